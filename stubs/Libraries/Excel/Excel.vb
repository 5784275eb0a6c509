' Stand-in for Microsoft.Office.Interop.Excel, the Excel automation library, which can't be had here
' (no Excel and no COM). CreateObject("Excel.Application") makes the Application below (ProgId);
' the ClosedXML package holds, saves and reads the workbooks.
' File format: Office Open XML workbook (.xlsx) as ClosedXML writes it: cell values, formulas (with
' their values calculated on save), fill colours, fonts, borders, number formats and column widths.
' A formula's value is calculated again when read. Colours are Excel colour numbers:
' red + green * 256 + blue * 65536, as RGB() gives them.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlWBATemplate
        xlWBATWorksheet = -4167
    End Enum

    Friend Module modColor
        Function ToXLColor(ByVal aColor As Object) As XLColor
            Dim lColor As Integer = CInt(aColor)
            Return XLColor.FromArgb(lColor And 255, (lColor >> 8) And 255, (lColor >> 16) And 255)
        End Function

        Function FromXLColor(ByVal aColor As XLColor) As Integer
            Dim lColor As Drawing.Color = aColor.Color
            Return lColor.R + lColor.G * 256 + lColor.B * 65536
        End Function
    End Module

    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks
    End Class

    Public Class Workbooks : Implements IEnumerable
        Private pBooks As New List(Of Workbook)
        Private pNewBooks As Integer

        ''' <summary>New workbook "BookN" with one worksheet "Sheet1" (the only template the project passes).</summary>
        Public Function Add(Optional ByVal aTemplate As Object = Nothing) As Workbook
            pNewBooks += 1
            Dim lBook As New XLWorkbook
            lBook.AddWorksheet("Sheet1")
            Return Added(New Workbook(Me, lBook, "Book" & pNewBooks))
        End Function

        ''' <summary>Loads an .xlsx file.</summary>
        Public Function Open(ByVal aFileName As String) As Workbook
            Return Added(New Workbook(Me, New XLWorkbook(aFileName), IO.Path.GetFullPath(aFileName)))
        End Function

        Private Function Added(ByVal aBook As Workbook) As Workbook
            pBooks.Add(aBook)
            Return aBook
        End Function

        Friend Sub Remove(ByVal aBook As Workbook)
            pBooks.Remove(aBook)
        End Sub

        ''' <summary>Enumerates a copy, so workbooks may be closed inside the loop.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pBooks.ToArray.GetEnumerator
        End Function
    End Class

    Public Class Workbook
        Private pBooks As Workbooks
        Private pBook As XLWorkbook
        Private pFullName As String
        Private pColors As New Dictionary(Of Integer, Integer)

        Friend Sub New(ByVal aBooks As Workbooks, ByVal aBook As XLWorkbook, ByVal aFullName As String)
            pBooks = aBooks : pBook = aBook : pFullName = aFullName
        End Sub

        ''' <summary>Full path of the file, or "BookN" before the first save.</summary>
        Public ReadOnly Property FullName As String
            Get
                Return pFullName
            End Get
        End Property

        ''' <summary>Palette entry 1 to 56, kept with this open workbook; unset entries give the standard palette.</summary>
        Public Property Colors(ByVal aIndex As Integer) As Object
            Get
                If pColors.ContainsKey(aIndex) Then Return pColors(aIndex)
                Return FromXLColor(XLColor.FromIndex(aIndex + 7))
            End Get
            Set(ByVal aValue As Object)
                pColors(aIndex) = CInt(aValue)
            End Set
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(pBook)
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(pBook)
            End Get
        End Property

        ''' <summary>Saves when aSaveChanges is True (as aFileName when given, overwriting it), then closes.</summary>
        Public Sub Close(Optional ByVal aSaveChanges As Object = Nothing, Optional ByVal aFileName As Object = Nothing, Optional ByVal aRouteWorkbook As Object = Nothing)
            If CBool(aSaveChanges) Then
                If aFileName IsNot Nothing Then pFullName = IO.Path.GetFullPath(CStr(aFileName))
                pBook.SaveAs(pFullName, New SaveOptions With {.EvaluateFormulasBeforeSaving = True})
            End If
            pBook.Dispose()
            pBooks.Remove(Me)
        End Sub
    End Class

    Public Class Sheets : Implements IEnumerable
        Private pBook As XLWorkbook

        Friend Sub New(ByVal aBook As XLWorkbook)
            pBook = aBook
        End Sub

        ''' <summary>Worksheet by position, the first is 1.</summary>
        Default Public ReadOnly Property Item(ByVal aIndex As Integer) As Worksheet
            Get
                Return New Worksheet(pBook.Worksheet(aIndex))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pBook.Worksheets.Select(Function(aSheet) New Worksheet(aSheet)).ToArray.GetEnumerator
        End Function
    End Class

    Public Class Worksheet
        Private pSheet As IXLWorksheet

        Friend Sub New(ByVal aSheet As IXLWorksheet)
            pSheet = aSheet
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return pSheet.Name
            End Get
        End Property

        ''' <summary>The cell as a Range (1-based). Assigning to it sets the cell's Value, as in
        ''' `.Cells(r, c) = value`.</summary>
        Public Property Cells(ByVal aRow As Integer, ByVal aColumn As Integer) As Object
            Get
                Return New Range(pSheet.Range(aRow, aColumn, aRow, aColumn))
            End Get
            Set(ByVal aValue As Object)
                Cells(aRow, aColumn).Value = aValue
            End Set
        End Property

        ''' <summary>The block from the first cell of aCell1 to the last cell of aCell2.</summary>
        Public ReadOnly Property Range(ByVal aCell1 As Range, ByVal aCell2 As Range) As Range
            Get
                Return New Range(pSheet.Range(aCell1.XLRange.FirstCell, aCell2.XLRange.LastCell))
            End Get
        End Property

        ''' <summary>Whole columns: a column number, or letters such as "D:H".</summary>
        Public ReadOnly Property Columns(ByVal aIndex As Object) As Range
            Get
                If TypeOf aIndex Is String Then Return New Range(pSheet.Range(CStr(aIndex)))
                Return New Range(pSheet.Column(CInt(aIndex)).AsRange)
            End Get
        End Property

        ''' <summary>The block from the first to the last cell holding a value or formula (A1 when empty).</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Return New Range(If(pSheet.RangeUsed, pSheet.Range(1, 1, 1, 1)))
            End Get
        End Property
    End Class

    Public Class Range
        Friend ReadOnly XLRange As IXLRange
        Private pCountBy As Integer '0 = cells, 1 = rows, 2 = columns

        Friend Sub New(ByVal aRange As IXLRange, Optional ByVal aCountBy As Integer = 0)
            XLRange = aRange : pCountBy = aCountBy
        End Sub

        ''' <summary>Value of the first cell: Nothing when blank, Double, Date, Boolean or String;
        ''' a formula gives its calculated value. Setting it takes the value as Excel takes typed
        ''' input: text starting "=" becomes a formula, number or date text becomes a number or date.</summary>
        Public Property Value As Object
            Get
                With XLRange.FirstCell.Value
                    Select Case .Type
                        Case XLDataType.Blank : Return Nothing
                        Case XLDataType.Boolean : Return .GetBoolean
                        Case XLDataType.Number : Return .GetNumber
                        Case XLDataType.DateTime : Return .GetDateTime
                        Case XLDataType.TimeSpan : Return .GetTimeSpan.TotalDays
                        Case Else : Return .ToString
                    End Select
                End With
            End Get
            Set(ByVal aValue As Object)
                Dim lCell As IXLCell = XLRange.FirstCell
                Dim lText As String = TryCast(aValue, String), lNumber As Double, lDate As Date
                If lText Is Nothing Then
                    lCell.Value = XLCellValue.FromObject(aValue)
                ElseIf lText = "" Then
                    lCell.Value = Blank.Value
                ElseIf lText.StartsWith("=") Then
                    lCell.FormulaA1 = lText
                ElseIf Double.TryParse(lText, Globalization.NumberStyles.Float, Nothing, lNumber) Then
                    lCell.Value = lNumber
                ElseIf Date.TryParse(lText, lDate) Then
                    lCell.Value = lDate
                Else
                    lCell.Value = lText
                End If
            End Set
        End Property

        ''' <summary>"=..." for a formula cell, otherwise the value; setting works as Value does.</summary>
        Public Property Formula As Object
            Get
                If XLRange.FirstCell.HasFormula Then Return "=" & XLRange.FirstCell.FormulaA1
                Return Value
            End Get
            Set(ByVal aValue As Object)
                Value = aValue
            End Set
        End Property

        Public WriteOnly Property NumberFormat As Object
            Set(ByVal aValue As Object)
                XLRange.Style.NumberFormat.Format = CStr(aValue)
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(XLRange)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(XLRange)
            End Get
        End Property

        ''' <summary>All the text of the cells (only whole-cell font settings are made through it).</summary>
        Public ReadOnly Property Characters As Characters
            Get
                Return New Characters(XLRange)
            End Get
        End Property

        ''' <summary>Width, in characters, of every column the range spans: 0 to 255, as in Excel.</summary>
        Public WriteOnly Property ColumnWidth As Object
            Set(ByVal aValue As Object)
                If CDbl(aValue) < 0 OrElse CDbl(aValue) > 255 Then Throw New ArgumentOutOfRangeException("ColumnWidth", aValue, "Unable to set the ColumnWidth property")
                SheetColumns.Width = CDbl(aValue)
            End Set
        End Property

        Public Function AutoFit() As Object
            SheetColumns.AdjustToContents()
            Return True
        End Function

        Private Function SheetColumns() As IXLColumns
            Return XLRange.Worksheet.Columns(XLRange.RangeAddress.FirstAddress.ColumnNumber, XLRange.RangeAddress.LastAddress.ColumnNumber)
        End Function

        Public ReadOnly Property Row As Integer
            Get
                Return XLRange.RangeAddress.FirstAddress.RowNumber
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return XLRange.RangeAddress.FirstAddress.ColumnNumber
            End Get
        End Property

        ''' <summary>The range seen as rows: its Count is the number of rows.</summary>
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(XLRange, 1)
            End Get
        End Property

        ''' <summary>The range seen as columns: its Count is the number of columns.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(XLRange, 2)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case pCountBy
                    Case 1 : Return XLRange.RowCount
                    Case 2 : Return XLRange.ColumnCount
                    Case Else : Return XLRange.RowCount * XLRange.ColumnCount
                End Select
            End Get
        End Property
    End Class

    Public Class Interior
        Private pRange As IXLRange

        Friend Sub New(ByVal aRange As IXLRange)
            pRange = aRange
        End Sub

        ''' <summary>Solid fill colour.</summary>
        Public WriteOnly Property Color As Object
            Set(ByVal aValue As Object)
                pRange.Style.Fill.BackgroundColor = ToXLColor(aValue)
            End Set
        End Property
    End Class

    ''' <summary>The four edges of every cell of a range; reading gives the first cell's top edge.
    ''' A line is a ClosedXML border style, seen by Excel as a line style plus a weight.</summary>
    Public Class Borders
        Private pRange As IXLRange
        Private Shared pStyles() As XLBorderStyleValues = {XLBorderStyleValues.None, XLBorderStyleValues.Thin, XLBorderStyleValues.Medium,
            XLBorderStyleValues.Thick, XLBorderStyleValues.Hair, XLBorderStyleValues.Dashed, XLBorderStyleValues.MediumDashed,
            XLBorderStyleValues.Dotted, XLBorderStyleValues.Double, XLBorderStyleValues.DashDot, XLBorderStyleValues.MediumDashDot,
            XLBorderStyleValues.DashDotDot, XLBorderStyleValues.MediumDashDotDot, XLBorderStyleValues.SlantDashDot}
        'Excel line styles: none -4142, continuous 1, dash -4115, dot -4118, double -4119, dash-dot 4, dash-dot-dot 5, slant 13
        Private Shared pLineStyles() As Integer = {-4142, 1, 1, 1, 1, -4115, -4115, -4118, -4119, 4, 4, 5, 5, 13}
        'Excel weights: hairline 1, thin 2, medium -4138, thick 4
        Private Shared pWeights() As Integer = {2, 2, -4138, 4, 1, 2, -4138, 2, 4, 2, -4138, 2, -4138, -4138}

        Friend Sub New(ByVal aRange As IXLRange)
            pRange = aRange
        End Sub

        Public Property Color As Object
            Get
                Return FromXLColor(pRange.FirstCell.Style.Border.TopBorderColor)
            End Get
            Set(ByVal aValue As Object)
                pRange.Style.Border.OutsideBorderColor = ToXLColor(aValue)
                pRange.Style.Border.InsideBorderColor = ToXLColor(aValue)
            End Set
        End Property

        Public Property LineStyle As Object
            Get
                Return pLineStyles(Current)
            End Get
            Set(ByVal aValue As Object)
                SetLine(CInt(aValue), pWeights(Current))
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return pWeights(Current)
            End Get
            Set(ByVal aValue As Object)
                SetLine(pLineStyles(Current), CInt(aValue))
            End Set
        End Property

        Private Function Current() As Integer
            Return Array.IndexOf(pStyles, pRange.FirstCell.Style.Border.TopBorder)
        End Function

        ''' <summary>Style with this line style and weight, or else the first with this line style.</summary>
        Private Sub SetLine(ByVal aLineStyle As Integer, ByVal aWeight As Integer)
            Dim lIndex As Integer = Array.IndexOf(pLineStyles, aLineStyle)
            For lStyle As Integer = 0 To pStyles.Length - 1
                If pLineStyles(lStyle) = aLineStyle AndAlso pWeights(lStyle) = aWeight Then lIndex = lStyle
            Next
            pRange.Style.Border.OutsideBorder = pStyles(lIndex)
            pRange.Style.Border.InsideBorder = pStyles(lIndex)
        End Sub
    End Class

    Public Class Characters
        Private pRange As IXLRange

        Friend Sub New(ByVal aRange As IXLRange)
            pRange = aRange
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return New Font(pRange)
            End Get
        End Property
    End Class

    Public Class Font
        Private pRange As IXLRange

        Friend Sub New(ByVal aRange As IXLRange)
            pRange = aRange
        End Sub

        Public WriteOnly Property Bold As Object
            Set(ByVal aValue As Object)
                pRange.Style.Font.Bold = CBool(aValue)
            End Set
        End Property

        Public WriteOnly Property Color As Object
            Set(ByVal aValue As Object)
                pRange.Style.Font.FontColor = ToXLColor(aValue)
            End Set
        End Property
    End Class
End Namespace
