Imports MapWinUtility
Imports atcUtility

''' <summary>
''' Class to add methods to help read and write SUSTAIN.INP files to the
''' general atcWorkbook class.
''' </summary>
''' <remarks></remarks>
Public Class clsBMPSpreadsheet
    Inherits atcWorkbook

    ''' <summary>
    ''' 43560 square feet make one acre. Used to turn footprints measured in feet into acres.
    ''' </summary>
    Public Const g_SquareFeetPerAcre As Integer = 43560

    ''' <summary>
    ''' Cards of the BMP database that hold a column, for GetColumnValue.
    ''' </summary>
    Public Enum eColumn
        DDAreaImpervious = 715
        ConstantCost = 805
    End Enum

    Sub New(ByVal aFileName As String)
        MyBase.New(aFileName)
    End Sub

    ''' <summary>
    ''' Items in BMP_LanduseMatrix
    ''' </summary>
    ''' <param name="aSelectedBMPs"></param>
    ''' <remarks>
    ''' Returns items like SWALE:I:NITU, where SWALE is BMPName, I is 1st character of Landuse, NITU is Landuse
    ''' </remarks>
    Public Function GetBMP_Landuse(ByVal aSelectedBMPs As List(Of String)) As List(Of String)
        ' Row 1 supplies each column's first letter and row 2 its land use name. A cell equal
        ' to "1" pairs the row's BMP with that column. An empty or Nothing selection list
        ' takes every BMP.
        Dim lBMP_Landuse As List(Of String) = New List(Of String)
        Dim lWorksheet As atcWorksheet
        Try
            ' A sheet that throws and one that returns Nothing are both treated as absent and
            ' give an empty list.
            lWorksheet = GetWorksheetByName("BMP_LanduseMatrix")
        Catch ex As Exception
            lWorksheet = Nothing
        End Try
        If lWorksheet Is Nothing Then
            Logger.Dbg("BMP_LanduseMatrix not found")
        Else
            If lWorksheet.MaxRow < 3 OrElse lWorksheet.MaxColumn < 1 Then
                Logger.Dbg("BMP_LanduseMatrix empty in spreadsheet")
            Else
                Dim oValue As Object
                For lRow As Integer = 1 To lWorksheet.MaxRow
                    oValue = lWorksheet.Value(lRow, 1)
                    If oValue IsNot Nothing Then
                        Dim lBMPName As String = oValue.ToString
                        If aSelectedBMPs Is Nothing OrElse aSelectedBMPs.Count = 0 OrElse aSelectedBMPs.Contains(lBMPName) Then
                            For lColumn As Integer = 1 To lWorksheet.MaxColumn
                                oValue = lWorksheet.Value(lRow, lColumn)
                                If oValue IsNot Nothing AndAlso oValue.ToString = "1" Then
                                    ' The row-1 cell must be non-empty or Substring throws.
                                    lBMP_Landuse.Add(lBMPName & ":" & lWorksheet.Value(1, lColumn).Substring(0, 1) & ":" & lWorksheet.Value(2, lColumn).Trim)
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        End If
        Return lBMP_Landuse
    End Function

    ''' <summary>
    ''' Items in BMP_Trains
    ''' </summary>
    ''' <param name="aSelectedBMPs"></param>
    ''' <remarks>
    ''' Returns items in form BMPName for valid BMP in BMPTypes list followed 
    ''' by BMP followed by optional space-delimited names of cBMP(4) rows
    ''' </remarks>
    Public Function GetBMP_Trains(ByVal aSelectedBMPs As List(Of String)) As List(Of String)
        Dim lBMPTrains As New List(Of String)
        Try
            Dim lWorksheet As atcWorksheet = GetWorksheetByName("BMP_Trains")
            If lWorksheet Is Nothing Then
                Logger.Dbg("BMP_Trains not found")
            Else
                If lWorksheet.MaxRow < 3 OrElse lWorksheet.MaxColumn < 1 Then
                    Logger.Dbg("BMP_Trains empty in spreadsheet")
                Else
                    Dim oValue As Object
                    ' Data rows start at 3 and column 2 holds the train. A blank train still
                    ' yields "name:" so every selected BMP appears.
                    For lRow As Integer = 3 To lWorksheet.MaxRow
                        oValue = lWorksheet.Value(lRow, 1)
                        If oValue IsNot Nothing Then
                            Dim lName As String = oValue.ToString
                            If aSelectedBMPs Is Nothing OrElse aSelectedBMPs.Count = 0 OrElse aSelectedBMPs.Contains(lName) Then
                                oValue = lWorksheet.Value(lRow, 2)
                                If oValue IsNot Nothing AndAlso oValue.ToString.Length > 0 Then
                                    lBMPTrains.Add(lName & ":" & oValue)
                                Else
                                    lBMPTrains.Add(lName & ":")
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Any failure is logged, and the entries gathered so far are returned.
            If ex.Message.StartsWith("Did not find worksheet") Then
                Logger.Dbg(ex.Message)
            Else
                Logger.Dbg(ex.ToString)
            End If
            'The "Did not find worksheet" exception has already been logged elsewhere.
        End Try
        Return lBMPTrains
    End Function

    ''' <summary>
    ''' Footprint in acres from the site dimensions on the card for the BMP's type: 735 swale,
    ''' 761 buffer strip, 762 area BMP, 725 otherwise. Reads through BMPSpreadsheet rather than
    ''' this instance.
    ''' </summary>
    Public Function GetBMPFootprint(ByVal aBMPname As String) As Double
        Dim lBMPSiteName As String = BMPSpreadsheet.GetColumnValue(715, "BMPNAME", aBMPname, "cBMPSITE")
        Dim lBMPType As String = BMPSpreadsheet.GetColumnValue(715, "BMPNAME", aBMPname, "BMPTYPE")

        Dim lWidth As String
        Dim lLength As String
        Select Case lBMPType
            Case "SWALE"
                lWidth = BMPSpreadsheet.GetColumnValue(735, "cBMPSITE", lBMPSiteName, "WIDTH")
                lLength = BMPSpreadsheet.GetColumnValue(735, "cBMPSITE", lBMPSiteName, "LENGTH")
            Case "BUFFERSTRIP"
                lWidth = BMPSpreadsheet.GetColumnValue(761, "cBMPSITE", lBMPSiteName, "Width")
                lLength = BMPSpreadsheet.GetColumnValue(761, "cBMPSITE", lBMPSiteName, "FLength")
            Case "AREABMP"
                lWidth = BMPSpreadsheet.GetColumnValue(762, "cBMPSITE", lBMPSiteName, "Area")
                ' The area stands in as width with a length of 1, so the same division applies
                ' and the area is taken as square feet.
                lLength = "1"
            Case Else
                lWidth = BMPSpreadsheet.GetColumnValue(725, "cBMPSITE", lBMPSiteName, "WIDTH")
                lLength = BMPSpreadsheet.GetColumnValue(725, "cBMPSITE", lBMPSiteName, "LENGTH")
        End Select

        Dim lLengthD As Double = 0.0
        ' A missing or non-numeric length gives 0 acres.
        If Double.TryParse(lLength, lLengthD) Then
            Dim lWidthD As Double = 0.0
            Double.TryParse(lWidth, lWidthD)
            ' A width that is missing, non-numeric or 0 makes length a diameter. For example,
            ' 100 by 435.6 ft is 43560 sq ft, or 1 acre, while a 100 ft diameter is about 7854
            ' sq ft, or 0.18 acre.
            If lWidthD > 0 Then
                'Must have a seperate factor for area units.
                'This code assumes Length and Width are both feet
                Return lLengthD * lWidthD / g_SquareFeetPerAcre
            Else
                'Assume Length is actually diameter in feet and convert to acres
                Return Math.PI * (lLengthD / 2) ^ 2 / g_SquareFeetPerAcre        'Divide by 2 to get the radius.
            End If
        Else
            Return 0.0
        End If
    End Function

    ''' <summary>
    ''' Build a list of unique BMP names
    ''' </summary>
    ''' <returns>List of unique names</returns>
    Public Function GetBMPNames() As List(Of String)
        Dim lBMPNames As New List(Of String)
        ' Card 715 has the row name in column 1, the BMP name in column 2 and the type in
        ' column 3, with data from row 3.
        Dim lWorksheet As atcWorksheet = GetWorksheetByCardNumber(715)
        If lWorksheet Is Nothing Then
            Logger.Dbg("Table 715 not found in spreadsheet")
        ElseIf lWorksheet Is Nothing OrElse lWorksheet.MaxRow < 3 OrElse lWorksheet.MaxColumn < 1 Then
            Logger.Dbg("Table 715 empty in spreadsheet")
        Else
            Dim lLastRow As Integer = lWorksheet.MaxRow
            Dim lLastColumn As Integer = lWorksheet.MaxColumn
            For lRow As Integer = 3 To lLastRow
                Dim lRowName As String = lWorksheet.Value(lRow, 1)
                If Not String.IsNullOrEmpty(lRowName) Then
                    If Not lRowName.StartsWith("c") Then 'This is a BMP
                        Dim lBMPName As String = lWorksheet.Value(lRow, 2)
                        If Not String.IsNullOrEmpty(lBMPName) Then
                            Dim lType As String = lWorksheet.Value(lRow, 3) & "" 'an empty cell reads as Nothing
                            Select Case lType.ToUpperInvariant
                                Case "CONDUIT", "JUNCTION", "BUFFERSTRIP"
                                    'There is a specific row in "other optional globals" section for these, not in card 715, so don't add it here.
                                Case Else
                                    ' Each call rescans card 715 and takes the first row with
                                    ' this name, so a repeated name is judged by its first row
                                    ' and is added again. A missing or non-numeric DDAREA
                                    ' counts as 0 and leaves the BMP out.
                                    Dim lDDArea As String = GetColumnValue(eColumn.DDAreaImpervious, "BMPNAME", lBMPName, "DDAREA")  'no data input required if section is done
                                    Dim lDDAreaD As Double = 0
                                    Double.TryParse(lDDArea, lDDAreaD)
                                    If lDDAreaD > 0 Then
                                        lBMPNames.Add(lBMPName)
                                    End If
                            End Select
                        End If
                    End If
                Else
                    Logger.Dbg("Skipping line with no value in first column. Sheet " & lWorksheet.Name & " (card 715) row " & lRow)
                End If
            Next
        End If
        Return lBMPNames
    End Function

    ''' <summary>
    ''' Build a list of constituent names from table 765
    ''' </summary>
    ''' <returns>List(of String) of constituent names</returns>
    Public Function GetConstituentNames() As List(Of String)
        Dim lConstituentNames As New List(Of String)
        Dim lWorksheet As atcWorksheet = GetWorksheetByCardNumber(765)
        If lWorksheet Is Nothing Then
            Logger.Dbg("Table 765 not found in spreadsheet")
        ElseIf lWorksheet Is Nothing OrElse lWorksheet.MaxRow < 3 OrElse lWorksheet.MaxColumn < 1 Then
            Logger.Dbg("Table 765 empty in spreadsheet")
        Else
            Dim lLastColumn As Integer = lWorksheet.MaxColumn
            Dim lRow As Integer = 2
            ' Constituent names are the row-2 headers from column 2 on, skipping QUALDECAY
            ' columns.
            For lColumn As Integer = 2 To lLastColumn
                Dim lColumnName As String = lWorksheet.Value(lRow, lColumn)
                If Not String.IsNullOrEmpty(lColumnName) Then
                    If Not lColumnName.StartsWith("QUALDECAY") Then
                        lConstituentNames.Add(lColumnName)
                    End If
                Else
                    Logger.Dbg("Skipping line with no value in first column. Sheet " & lWorksheet.Name & " (card 715) row " & lRow)
                End If
            Next
        End If
        Return lConstituentNames
    End Function

    ''' <summary>
    ''' Returns the aColumnNameToReturn cell from the first data row whose aColumnNameToSearch
    ''' cell matches aValueToMatch, ignoring case. A missing card, empty card, missing column or
    ''' no match all return "". Access failures are rethrown naming the card.
    ''' </summary>
    Public Function GetColumnValue(ByVal aCard As Integer, ByVal aColumnNameToSearch As String, ByVal aValueToMatch As String, _
                                    ByVal aColumnNameToReturn As String) As String
        Try
            Dim lWorksheet As atcWorksheet = GetWorksheetByCardNumber(aCard)
            If lWorksheet Is Nothing Then
                Logger.Dbg("Table " & aCard & " not found in spreadsheet")
            ElseIf lWorksheet Is Nothing OrElse lWorksheet.MaxRow < 3 OrElse lWorksheet.MaxColumn < 1 Then
                Logger.Dbg("Table empty in spreadsheet")
            Else
                Dim lLastRow As Integer = lWorksheet.MaxRow
                Dim lLastColumn As Integer = lWorksheet.MaxColumn
                Dim lSearchColumn As Integer = -1
                Dim lReturnColumn As Integer = -1
                'Find appropriate columns
                For lColumn As Integer = 1 To lLastColumn
                    Dim lColumnName As String = lWorksheet.Value(2, lColumn)
                    If Not String.IsNullOrEmpty(lColumnName) Then
                        ' A repeated header name resolves to its last column, because later
                        ' matches overwrite earlier ones.
                        If lColumnName.ToLower.Equals(aColumnNameToSearch.ToLower) Then 'found a matching column name
                            lSearchColumn = lColumn
                        End If
                        If lColumnName.ToLower.Equals(aColumnNameToReturn.ToLower) Then 'found a matching column name
                            lReturnColumn = lColumn
                        End If
                    End If
                Next
                If lSearchColumn < 0 OrElse lReturnColumn < 0 Then Return ""  'At least one of the requested columns was not found
                For lRow As Integer = 3 To lLastRow
                    Dim lCellValue As String = lWorksheet.Value(lRow, lSearchColumn)
                    If Not String.IsNullOrEmpty(lCellValue) Then
                        If lCellValue.ToLower.Equals(aValueToMatch.ToLower) Then
                            Return lWorksheet.Value(lRow, lReturnColumn)  'This is the answer!
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New ApplicationException("GetColumnValue: Unable to access card " & aCard, ex)
        End Try
        Return ""  'The correct row/column was never found
    End Function

    ''' <summary>
    ''' Write this card's data to the specified text file.
    ''' </summary>
    ''' <param name="aCardNumber">Card to write</param>
    ''' <param name="aFile">Open text file to which card data will be appended</param>
    ''' <param name="aBMPIDs">Collection of BMP names, each optionally followed by _99 where 99 is the ID</param>
    ''' <param name="aConsNames">Collection of constituent names to write</param>
    ''' <param name="aBMPIDLookup">Collection of original BMP names keyed by global BMP name (cBMP1 ...)</param>
    ''' <remarks></remarks>
    Public Sub WriteCard(ByVal aCardNumber As Integer, _
                         ByVal aFile As IO.StreamWriter, _
                         ByVal aBMPIDs As atcUtility.atcCollection, _
                         Optional ByVal aConsNames As atcUtility.atcCollection = Nothing, _
                         Optional ByVal aBMPIDLookup As atcUtility.atcCollection = Nothing)

        Dim lWorksheet As atcWorksheet = GetWorksheetByCardNumber(aCardNumber)
        If lWorksheet Is Nothing Then
            Logger.Dbg("Table " & aCardNumber & " not found in spreadsheet")
        ElseIf lWorksheet Is Nothing OrElse lWorksheet.MaxRow < 3 OrElse lWorksheet.MaxColumn < 1 Then
            Logger.Dbg("Table " & aCardNumber & " empty in spreadsheet")
        Else
            Dim lLastRow As Integer = lWorksheet.MaxRow
            Dim lLastColumn As Integer = lWorksheet.MaxColumn
            ' Every row from 1 is written, header rows included. A row whose name starts with
            ' c, or any row when aBMPIDs is Nothing, is written once under its own name.
            ' Otherwise one line goes out per ID starting with the row name and an underscore,
            ' labelled by the lookup value or the 1-based ID position. Rows matching no ID are
            ' left out.
            For lRow As Integer = 1 To lLastRow
                Dim lRowName As String = lWorksheet.Value(lRow, 1)
                If Not String.IsNullOrEmpty(lRowName) Then
                    Dim lBMPsForThisRowName As New atcUtility.atcCollection()
                    If lRowName.ToLower.StartsWith("c") OrElse aBMPIDs Is Nothing Then 'This is an output category or requested all BMPs
                        lBMPsForThisRowName.Add(lRowName)
                    Else
                        For lBMPIndex As Integer = 1 To aBMPIDs.Count
                            Dim lBMPIDOut As String = aBMPIDs.ItemByIndex(lBMPIndex - 1)
                            ' This is a prefix match, so a row named X also matches IDs of a
                            ' BMP named X_Y.
                            If lBMPIDOut.StartsWith(lRowName & "_") Then
                                If aBMPIDLookup IsNot Nothing Then
                                    ' The lookup is keyed by the ID, so each matching ID
                                    ' gets its own label.
                                    lBMPsForThisRowName.Add(aBMPIDLookup.ItemByKey(lBMPIDOut))
                                Else
                                    lBMPsForThisRowName.Add(lBMPIndex)
                                End If
                            End If
                        Next
                    End If

                    ' The loop reuses lRowName, so from here it holds the label being written.
                    For Each lRowName In lBMPsForThisRowName
                        aFile.Write(lRowName)
                        Dim lConsCollection As New atcUtility.atcCollection()
                        If aConsNames Is Nothing Then
                            lConsCollection.Add("") 'Only one column name, include all columns
                        Else
                            lConsCollection = aConsNames
                        End If
                        ' Columns are written in aConsNames order using exact, case-sensitive
                        ' header matches. A name that matches no header adds no column.
                        For Each lRequestedColumnName As String In lConsCollection
                            For lColumn As Integer = 2 To lLastColumn
                                Dim lColumnName As String = lWorksheet.Value(2, lColumn)
                                If lRequestedColumnName.Length = 0 OrElse lRequestedColumnName = lColumnName Then
                                    ' The tab is written before the cell is read, so a missing
                                    ' or unreadable cell still leaves an empty column and
                                    ' alignment holds.
                                    aFile.Write(vbTab)
                                    Try
                                        Dim oValue As Object = lWorksheet.Value(lRow, lColumn)
                                        If oValue IsNot Nothing Then aFile.Write(oValue.ToString)
                                    Catch
                                    End Try
                                End If
                            Next
                        Next
                        aFile.WriteLine()
                    Next
                Else
                    Logger.Dbg("Skipping line with no value in first column. Sheet " & lWorksheet.Name & " (card " & aCardNumber & ") row " & lRow)
                End If
            Next
            ' Each written card ends with this line, even when no row was written.
            aFile.WriteLine("c--------------------------------------------------------------------------------------------")
        End If
    End Sub
End Class
