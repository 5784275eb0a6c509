Imports belraRen

''' <summary>
''' Asks which constituents of dropped solution files to graph and where to put the legend.
''' </summary>
Public Class frmSpecifyGraph

    ''' <summary>
    ''' Shows the solution files and the constituents found in them, all ticked. On OK the ticked
    ''' names are added to aConstituents, in the form frmMain compares them: the bare name for a
    ''' file with one constituent, the column header for a file with several. The legend position
    ''' is given and returned as fractions of the graph.
    ''' </summary>
    Public Function AskUser(ByVal aSolutionFiles As List(Of String), ByVal aConstituents As List(Of String), _
                            ByRef aLegendX As Single, ByRef aLegendY As Single) As Boolean
        lstFiles.Items.AddRange(aSolutionFiles.ToArray)
        For Each lSolutionsFile As String In aSolutionFiles
            Dim lSolutions As New clsSolutions(lSolutionsFile, "*")
            For lField As Integer = lSolutions.FirstPercentRemainingField To lSolutions.FirstPercentRemainingField + lSolutions.NumConstituents - 1
                Dim lConstituent As String = lSolutions.Headers(lField)
                If lSolutions.NumConstituents = 1 Then lConstituent = lConstituent.Replace("1000_", "").Replace("_%_1", "").Replace("_1", "").Replace("_AAL", "")
                If Not lstConstituents.Items.Contains(lConstituent) Then lstConstituents.Items.Add(lConstituent, True)
            Next
        Next
        txtLegendX.Text = aLegendX.ToString
        txtLegendY.Text = aLegendY.ToString
        If ShowDialog() <> Windows.Forms.DialogResult.OK Then Return False
        For Each lConstituent As String In lstConstituents.CheckedItems
            aConstituents.Add(lConstituent)
        Next
        Single.TryParse(txtLegendX.Text, aLegendX)
        Single.TryParse(txtLegendY.Text, aLegendY)
        Return True
    End Function
End Class
