Imports System.Globalization

''' <summary>
''' One sheet of cells, 1-based, held in memory. A sheet read from a workbook holds the values of
''' its cells (the calculated value of a formula); a new sheet grows as cells are set, and SaveAs
''' writes it as text: one line a row, cells separated by tabs.
''' </summary>
Public Class atcWorksheet
    Private pRows As New List(Of List(Of Object))
    Private pName As String = ""

    Public Sub New(ByVal aRows As Integer, ByVal aColumns As Integer)
        Expand(aRows)
    End Sub

    Friend Sub New(ByVal aName As String)
        pName = aName
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    ''' <summary>The stored value of a cell, Nothing when blank; setting a cell beyond the sheet grows it.</summary>
    Public Property Cells(ByVal aRow As Integer, ByVal aColumn As Integer) As Object
        Get
            If aRow < 1 OrElse aRow > pRows.Count OrElse aColumn < 1 OrElse aColumn > pRows(aRow - 1).Count Then Return Nothing
            Return pRows(aRow - 1)(aColumn - 1)
        End Get
        Set(ByVal value As Object)
            Expand(aRow)
            Dim lRow As List(Of Object) = pRows(aRow - 1)
            While lRow.Count < aColumn
                lRow.Add(Nothing)
            End While
            lRow(aColumn - 1) = value
        End Set
    End Property

    ''' <summary>Makes room for at least aMinRows rows.</summary>
    Public Sub Expand(ByVal aMinRows As Integer)
        While pRows.Count < aMinRows
            pRows.Add(New List(Of Object))
        End While
    End Sub

    ''' <summary>
    ''' Text of a cell (1-based): numbers in invariant form, dates as yyyy-MM-dd; Nothing for a
    ''' blank cell or one beyond the sheet.
    ''' </summary>
    Public Function Value(ByVal aRow As Integer, ByVal aColumn As Integer) As String
        Dim lValue As Object = Cells(aRow, aColumn)
        If TypeOf lValue Is Date Then Return CDate(lValue).ToString("yyyy-MM-dd")
        Dim lText As String = Convert.ToString(lValue, CultureInfo.InvariantCulture)
        If String.IsNullOrEmpty(lText) Then Return Nothing
        Return lText
    End Function

    ''' <summary>The last row holding a value</summary>
    Public ReadOnly Property MaxRow() As Integer
        Get
            For lRow As Integer = pRows.Count To 1 Step -1
                For lColumn As Integer = 1 To pRows(lRow - 1).Count
                    If Value(lRow, lColumn) IsNot Nothing Then Return lRow
                Next
            Next
            Return 0
        End Get
    End Property

    ''' <summary>The last column holding a value in any row</summary>
    Public ReadOnly Property MaxColumn() As Integer
        Get
            Dim lMax As Integer = 0
            For lRow As Integer = 1 To pRows.Count
                For lColumn As Integer = pRows(lRow - 1).Count To lMax + 1 Step -1
                    If Value(lRow, lColumn) IsNot Nothing Then
                        lMax = lColumn
                        Exit For
                    End If
                Next
            Next
            Return lMax
        End Get
    End Property

    ''' <summary>Writes the sheet as text: one line a row up to MaxRow, cells separated by tabs.</summary>
    Public Sub SaveAs(ByVal aFileName As String)
        Dim lText As New Text.StringBuilder
        For lRow As Integer = 1 To MaxRow
            Dim lCells As New List(Of String)
            For lColumn As Integer = 1 To pRows(lRow - 1).Count
                lCells.Add(Value(lRow, lColumn))
            Next
            lText.AppendLine(String.Join(vbTab, lCells).TrimEnd(vbTab))
        Next
        IO.File.WriteAllText(aFileName, lText.ToString)
    End Sub
End Class
