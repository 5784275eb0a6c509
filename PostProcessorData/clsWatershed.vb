Option Explicit On

''' <summary>The subbasins that clsPostProcessorScenario.SetupWatershed builds.</summary>
Public Class clsWatershed
    Public Subbasins As New List(Of clsSubbasin)

    ''' <summary>The subbasin whose ID is the given text, or Nothing.</summary>
    Public Function GetSubbasin(ByVal aID As String) As clsSubbasin
        For Each lSubbasin As clsSubbasin In Subbasins
            If lSubbasin.ID.ToString = aID.Trim Then Return lSubbasin
        Next
        Return Nothing
    End Function
End Class
