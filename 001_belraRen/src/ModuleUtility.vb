Imports atcUtility
Imports PostProcessorData.clsPostProcessorScenario

Public Module ModuleUtility

  Public gInternalSimulation As Boolean
  Public gExternalSimulation As Boolean
  Public BMPSpreadsheet As clsBMPSpreadsheet = Nothing
  Public PPScenario As New PostProcessorData.clsPostProcessorScenario()

  Public Sub WriteLandUseAreas(ByVal aSelectedSubbasins As atcCollection, ByVal aSaveInFolder As String)
    PPScenario.LanduseAreasTable.FullPath = IO.Path.Combine(aSaveInFolder, PPScenario.LanduseAreasTable.BaseFileName())
    Dim BMPStartID As Integer = -1
    Dim BMPEndID As Integer = -1
    For Each lSubId As String In aSelectedSubbasins
      BMPStartID = -1
      BMPEndID = -1
      ' A plain integer is taken directly as the id; other strings are split into start and end
      ' ids.
      If Not Integer.TryParse(lSubId, BMPEndID) Then
        Call clsSpecificationFile.GetBmpracRchIds(lSubId, " ", BMPStartID, BMPEndID)
        ' When the string yields a start id, the end id is cleared so the start id is used for
        ' lookup and output.
        If BMPStartID > 0 Then BMPEndID = -1
      End If
      Dim lAreas As atcUtility.atcCollection = Nothing ' a lump of urban landuse
      If BMPEndID > 0 Then
        lAreas = GetBmpAreas(BMPEndID)
      ElseIf BMPStartID > 0 Then
        lAreas = GetBmpAreas(BMPStartID)
      Else
        Continue For
      End If

      ' Rows are written in sorted location order.
      Dim locations As New SortedSet(Of String)
      For Each lLoc As String In lAreas.Keys
        locations.Add(lLoc)
      Next

      For Each lgrnd As String In locations
        Dim lArea As Double = lAreas.ItemByKey(lgrnd)
        If BMPEndID > 0 Then
          ' The colon in the location key becomes a tab, splitting it into two columns; both area
          ' columns get the same value.
          PPScenario.LanduseAreasTable.AppendLine(BMPEndID, lgrnd.Replace(":", vbTab), _
                              DoubleToString(lArea, 10, , , "#", 5), _
                              DoubleToString(lArea, 10, , , "#", 5))
        ElseIf BMPStartID > 0 Then
          PPScenario.LanduseAreasTable.AppendLine(BMPStartID, lgrnd.Replace(":", vbTab), _
                              DoubleToString(lArea, 10, , , "#", 5), _
                              DoubleToString(lArea, 10, , , "#", 5))
        End If
      Next
    Next
    PPScenario.LanduseAreasTable.Open(PPScenario.LanduseAreasTable.FullPath)
  End Sub

End Module
