Option Explicit On

Imports atcUtility

''' <summary>
''' The optimal numbers of BMP units found in SUSTAINOPT reports (SustainOpt_Report.txt).
''' OptimalNumber is keyed by subbasin and unit, "subbasin&lt;TAB&gt;unit"; reports opened one
''' after another add to it.
''' </summary>
Public Class clsOptimalResults
    Public OptimalNumber As New atcCollection

    ''' <summary>
    ''' Reads one report: a "Subbasin id:" line starts each subbasin, and each
    ''' "unit:  Number of units=n;  Area = a" line adds n units for that subbasin.
    ''' </summary>
    Public Sub Open(ByVal aFileName As String)
        Dim lSubbasin As String = ""
        For Each lLine As String In IO.File.ReadAllLines(aFileName)
            lLine = lLine.Trim
            If lLine.StartsWith("Subbasin ") AndAlso lLine.EndsWith(":") Then
                lSubbasin = lLine.Substring(9, lLine.Length - 10).Trim
            Else
                Dim lUnitsAt As Integer = lLine.IndexOf(":  Number of units=")
                Dim lNumber As Integer
                If lUnitsAt > 0 AndAlso Integer.TryParse(lLine.Substring(lUnitsAt + 19).Split(";"c)(0), lNumber) Then
                    OptimalNumber.Increment(lSubbasin & vbTab & lLine.Substring(0, lUnitsAt), lNumber)
                End If
            End If
        Next
    End Sub
End Class
