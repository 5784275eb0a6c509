Imports MapWinUtility

''' <summary>
''' A workbook read into memory as worksheets. A .txt file is one sheet, one line a row with cells
''' separated by tabs; any other file is an Excel workbook read through ExcelApp.
''' </summary>
Public Class atcWorkbook
    Implements IDisposable

    Public Shared ReadOnly ExcelDefaultExtension As String = ".xlsx"
    Private Shared pExcelApp As Microsoft.Office.Interop.Excel.Application

    Public Worksheets As New List(Of atcWorksheet)
    Private pFilename As String = ""

    ''' <summary>The Excel application, started when first needed</summary>
    Public Shared ReadOnly Property ExcelApp() As Microsoft.Office.Interop.Excel.Application
        Get
            If pExcelApp Is Nothing Then pExcelApp = CreateObject("Excel.Application")
            Return pExcelApp
        End Get
    End Property

    Public Sub New(ByVal aFileName As String)
        Open(aFileName)
    End Sub

    ''' <summary>The file as it was named to Open</summary>
    Public ReadOnly Property Filename() As String
        Get
            Return pFilename
        End Get
    End Property

    Public ReadOnly Property LastModified() As Date
        Get
            Return IO.File.GetLastWriteTime(pFilename)
        End Get
    End Property

    ''' <summary>Reads every sheet of the file; a missing file gives no sheets.</summary>
    Public Overridable Sub Open(ByVal aFileName As String)
        pFilename = aFileName
        Worksheets.Clear()
        If Not IO.File.Exists(aFileName) Then
            Logger.Dbg("Workbook not found: " & aFileName)
        ElseIf aFileName.ToLower.EndsWith(".txt") Then
            Dim lSheet As New atcWorksheet(IO.Path.GetFileNameWithoutExtension(aFileName))
            Dim lRow As Integer = 0
            For Each lLine As String In IO.File.ReadAllLines(aFileName)
                lRow += 1
                Dim lColumn As Integer = 0
                For Each lCell As String In lLine.Split(vbTab)
                    lColumn += 1
                    If lCell.Length > 0 Then lSheet.Cells(lRow, lColumn) = lCell.Trim(""""c)
                Next
            Next
            Worksheets.Add(lSheet)
        Else
            Dim lBook As Microsoft.Office.Interop.Excel.Workbook = ExcelApp.Workbooks.Open(aFileName)
            For Each lExcelSheet As Microsoft.Office.Interop.Excel.Worksheet In lBook.Worksheets
                Dim lSheet As New atcWorksheet(lExcelSheet.Name)
                With lExcelSheet.UsedRange
                    For lRow As Integer = .Row To .Row + .Rows.Count - 1
                        For lColumn As Integer = .Column To .Column + .Columns.Count - 1
                            Dim lValue As Object = lExcelSheet.Cells(lRow, lColumn).Value
                            If lValue IsNot Nothing Then lSheet.Cells(lRow, lColumn) = lValue
                        Next
                    Next
                End With
                Worksheets.Add(lSheet)
            Next
            lBook.Close(False)
        End If
    End Sub

    ''' <summary>Lets go of the sheets; Filename and LastModified still answer.</summary>
    Public Overridable Sub Close()
        Worksheets.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Public Function GetWorksheetByName(ByVal aName As String) As atcWorksheet
        For Each lSheet As atcWorksheet In Worksheets
            If String.Equals(lSheet.Name, aName, StringComparison.OrdinalIgnoreCase) Then Return lSheet
        Next
        Logger.Dbg("Did not find worksheet " & aName & " in " & pFilename)
        Throw New ApplicationException("Did not find worksheet " & aName & " in " & pFilename)
    End Function

    ''' <summary>
    ''' The sheet of a BMP database card: the sheet named by the card number (optionally after a
    ''' "c" and followed by other text, e.g. "c715 BMP Site Information"), else the sheet whose
    ''' first cell starts with "c" and the number. Nothing when there is none.
    ''' </summary>
    Public Function GetWorksheetByCardNumber(ByVal aCard As Integer) As atcWorksheet
        Dim lCardPattern As New Text.RegularExpressions.Regex("^[cC]?" & aCard & "(\D|$)")
        For Each lSheet As atcWorksheet In Worksheets
            If lCardPattern.IsMatch(lSheet.Name) Then Return lSheet
        Next
        For Each lSheet As atcWorksheet In Worksheets
            If lSheet.Value(1, 1) IsNot Nothing AndAlso lCardPattern.IsMatch(lSheet.Value(1, 1)) AndAlso lSheet.Value(1, 1).StartsWith("c") Then Return lSheet
        Next
        Return Nothing
    End Function
End Class
