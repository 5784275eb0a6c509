Imports atcUtility
Imports PostProcessorData.clsPostProcessorScenario

Public Module ModuleUtility

  Public gInternalSimulation As Boolean
  Public gExternalSimulation As Boolean
  Public BMPSpreadsheet As clsBMPSpreadsheet = Nothing
  Public PPScenario As New PostProcessorData.clsPostProcessorScenario()

  Public Sub WriteLandUseAreas(ByVal aSelectedSubbasins As atcCollection, ByVal aSaveInFolder As String)
    PPScenario.LanduseAreasTable.FullPath = IO.Path.Combine(aSaveInFolder, PPScenario.LanduseAreasTable.BaseFileName())
    Dim lBmpracID As Integer = -1
    Dim lRchID As Integer = -1
    For Each lSubId As String In aSelectedSubbasins
      lBmpracID = -1
      lRchID = -1
      ' A plain integer is taken directly as the id; other strings are split into BMPRAC and reach
      ' ids.
      If Not Integer.TryParse(lSubId, lRchID) Then
        Call clsSpecificationFile.GetBmpracRchIds(lSubId, " ", lBmpracID, lRchID)
        ' When the string yields a BMPRAC id, the reach id is cleared so the BMPRAC id is used for
        ' lookup and output.
        If lBmpracID > 0 Then lRchID = -1
      End If
      Dim lAreas As atcUtility.atcCollection = Nothing ' a lump of urban landuse
      If lRchID > 0 Then
        lAreas = GetBmpAreas(lRchID)
      ElseIf lBmpracID > 0 Then
        lAreas = GetBmpAreas(lBmpracID)
      Else
        Continue For
      End If

      ' Rows are written in sorted location order.
      Dim locations As New SortedSet(Of String)
      For Each lLoc As String In lAreas.Keys
        locations.Add(lLoc)
      Next

      For Each lLocation As String In locations
        Dim lArea As Double = lAreas.ItemByKey(lLocation)
        If lRchID > 0 Then
          ' The colon in the location key becomes a tab, splitting it into two columns; both area
          ' columns get the same value.
          PPScenario.LanduseAreasTable.AppendLine(lRchID, lLocation.Replace(":", vbTab), _
                              DoubleToString(lArea, 10, , , "#", 5), _
                              DoubleToString(lArea, 10, , , "#", 5))
        ElseIf lBmpracID > 0 Then
          PPScenario.LanduseAreasTable.AppendLine(lBmpracID, lLocation.Replace(":", vbTab), _
                              DoubleToString(lArea, 10, , , "#", 5), _
                              DoubleToString(lArea, 10, , , "#", 5))
        End If
      Next
    Next
    PPScenario.LanduseAreasTable.Open(PPScenario.LanduseAreasTable.FullPath)
  End Sub

End Module
