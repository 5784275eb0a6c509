' Reads and writes a BMP optimization specification: one worksheet split into sections, each
' opened by a row whose column 1 holds the section name and closed by a row holding "END " plus
' that name. WriteNew builds a new file, either as a formatted Excel workbook or as plain text,
' taking areas from the UCI model and BMP properties from the shared BMPSpreadsheet. After Open,
' the Read methods scan the first worksheet. SectionStartRow caches the marker rows, and
' ReadSubbasins fills a row index that ReadBMPIDs uses to jump to a subbasin's block.
' WriteInputTextFiles then writes a folder and input file for each selected subbasin.
Imports atcData
Imports atcUtility
Imports atcWDM
Imports MapWinUtility
Imports System.IO
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' The specification lives in the first worksheet of the inherited workbook. The section cache and
''' the subbasin row index belong to each instance, and Close resets both.
''' </summary>
Public Class clsSpecificationFile : Inherits atcWorkbook

#Region "Variables"
    ''' <summary>
    ''' Extension of specification files; CleanFileName collapses doubled copies of it.
    ''' </summary>
    Public Const FileExtension As String = ".bmpspec"

    ''' <summary>
    ''' Written to the first cell of every file WriteNew produces.
    ''' </summary>
    Private Const FileHeader As String = "JALRIBEX Enhanced BMP Tool Specification File"

    ''' <summary>
    ''' Section names are compared exactly, case included, against column 1. The row holding the
    ''' name starts the section, and a row holding SectionEnd plus the name ends it.
    ''' </summary>
    Public Const SectionColors As String = "COLORS"

    Public Const SectionGlobal As String = "GLOBAL"

    Public Const SectionBMPDatabase As String = "BMPDatabase"

    Public Const SectionUCI As String = "UCI"

    ''' <summary>
    ''' GLOBAL key. WriteNew writes "Daily", and WriteInputTextFiles adds a climate file path only
    ''' when the value read back is exactly "Daily".
    ''' </summary>
    Public Const SectionClimate As String = "CLIMATE" 'options: Daily, Monthly

    Public Const SectionBMPTimestep As String = "BMP_Simulation_Timestep_minutes"

    Public Const SectionCRRAT As String = "CRRAT"

    ''' <summary>
    ''' GLOBAL key whose column 2 holds the number of runs per BMP and land-use pair passed to
    ''' WriteNew.
    ''' </summary>
    Public Const SectionRunsPerBmpLandUse As String = "RunsPerBmpLandUse"

    ''' <summary>
    ''' Used as the land-use name on each totals row and as the last legend label in COLORS. The
    ''' legend label sits in column 2, so the column-1 section scan never meets it.
    ''' </summary>
    Public Const SectionTotal As String = "Total"

    ''' <summary>
    ''' Written in the BMPName column of the per-subbasin land-use summary rows; ReadBMPIDs skips
    ''' rows under this name.
    ''' </summary>
    Public Const SectionReachTotal As String = "Reach Total"

    ''' <summary>
    ''' Prefix of every section-closing marker, trailing space included, as in "END BMPs".
    ''' </summary>
    Private Const SectionEnd As String = "END "

    ''' <summary>
    ''' First element of each row list from ReadSection, so that list index i holds worksheet column
    ''' i.
    ''' </summary>
    Public Const SkipColumnZero As String = "SkipColumnZero"

    Public Const SectionConstituents As String = "Constituents"

    Public Const SectionOptimize As String = "Optimize"

    Public Const SectionBMPs As String = "BMPs"

    ''' <summary>
    ''' Set by Open to worksheet 0 and cleared by Close. Every Read method and SectionStartRow index
    ''' into it, so they need an open file.
    ''' </summary>
    Private SpecificationWorksheet As atcWorksheet

    ''' <summary>
    ''' Upper bound on the size of pSubbasinStartPos. IDs at or above it get no index entry, and
    ''' lookups for them fall back to the start of the BMPs section.
    ''' </summary>
    Private pSubbasinStartPosMaxMax As Integer = 32000
    ''' <summary>
    ''' Current highest index of pSubbasinStartPos, set by ReadSubbasins and zeroed by Close;
    ''' ReadBMPIDs uses only indexes below it.
    ''' </summary>
    Private pSubbasinStartPosMax As Integer

    ''' <summary>
    ''' BMPRAC numbers share the same index space as subbasin numbers; a zero entry means no row was
    ''' recorded.
    ''' </summary>
    Private pSubbasinStartPos() As Integer 'Index is subbasin number, value is start of BMP data in SpecificationWorksheet

    ''' <summary>
    ''' Cache from section name to marker row, filled lazily by SectionStartRow; only sections that
    ''' were found are stored.
    ''' </summary>
    Private pSectionStartRow As New atcUtility.atcCollection

    ''' <summary>
    ''' Compared with eCompileResults.CompileDataOnly in WriteInputTextFiles to pick where land
    ''' responses are read from.
    ''' </summary>
    Public CompileResults As Integer = 0
    Public OptimizationMode As Integer = 2

    Public Enum eCompileResults
        CompileDataOnly = 1
    End Enum

    ''' <summary>
    ''' Values of OptimizationMode; 0 evaluates the placed units without optimizing.
    ''' </summary>
    Public Enum eOptimizationMode
        CompileBMPtracking = 0
    End Enum
#End Region

    ''' <summary>
    ''' Opens the workbook, then uses its GLOBAL rows to load the BMP database and set the UCI file
    ''' name. Both lookups go through SectionStartRow, whose cache only Close clears, so call Close
    ''' before opening another file with the same instance.
    ''' </summary>
    Public Overrides Sub Open(ByVal aFileName As String)
        MyBase.Open(aFileName)
        If Worksheets.Count > 0 Then
            SpecificationWorksheet = Me.Worksheets(0)
        End If

        'make sure BMP spreadsheet is available
        Dim lBmpSpreadsheetFilename As String = ReadSimpleValue(SectionBMPDatabase)

        ' With no BMP database loaded yet, one is created from the named file. An empty name
        ' leaves BMPSpreadsheet Nothing, which makes WriteNew leave out the BMPs section.
        If BMPSpreadsheet Is Nothing Then
            If Not String.IsNullOrEmpty(lBmpSpreadsheetFilename) Then
                BMPSpreadsheet = New clsBMPSpreadsheet(lBmpSpreadsheetFilename)
            End If
        Else
            ' A database that is already loaded is reopened only when the file named here differs
            ' and exists on disk; otherwise the loaded one stays.
            If BMPSpreadsheet.Filename <> lBmpSpreadsheetFilename Then
                If File.Exists(lBmpSpreadsheetFilename) Then
                    BMPSpreadsheet.Open(lBmpSpreadsheetFilename)
                End If
            End If
        End If

        'make sure UCI is available
        Dim lUciFilename As String = ReadSimpleValue(SectionUCI)

        ' UCIFilename is left unchanged when the named UCI file does not exist.
        If File.Exists(lUciFilename) Then
            modUCI.UCIFilename = lUciFilename
        End If
    End Sub

    ''' <summary>
    ''' Shrinks the index to one element with a zero bound, so ReadBMPIDs falls back to the BMPs
    ''' section start until ReadSubbasins runs again. The section cache is dropped here and rebuilt
    ''' on next use.
    ''' </summary>
    Public Overrides Sub Close()
        MyBase.Close()
        Me.SpecificationWorksheet = Nothing
        ReDim pSubbasinStartPos(0)
        pSubbasinStartPosMax = 0
        pSectionStartRow = Nothing
    End Sub

    Public Sub New(ByVal aFileName As String)
        MyBase.New(aFileName)
    End Sub

    ''' <summary>
    ''' Column numbers, 1-based, for land-use rows inside the BMPs section. Columns 3 to 5 coincide
    ''' with BMPColumns Downstream, BMPUnitArea and BMPFootprint, so BMP rows and their land-use
    ''' rows share those columns with different meanings.
    ''' </summary>
    Public Enum LandUseColumns
        Rchres = 1
        BMPName = 2
        LandUseName = 3
        DrainageArea = 4
        AvailableFootprint = 5
        MinBMPUnits = 6
        MaxBMPUnits = 7
        StepBMPUnits = 8
        Comment = 9
    End Enum

    ''' <summary>
    ''' Columns of the Optimize section; the enum names are written as its header row.
    ''' </summary>
    Public Enum OptimizeColumns
        Rchres = 1
        Exceedance = 2
        NameInBmpDatabase = 3
        StartDate = 4
        EndDate = 5
    End Enum

    ''' <summary>
    ''' Columns of the Constituents section. With 13 members it is the widest layout, so its count
    ''' sets the column count of the text-mode worksheet in WriteNew.
    ''' </summary>
    Public Enum ConstituentColumns
        Rchres = 1
        Constituent = 2
        NameInBmpDatabase = 3
        Multiplier = 4
        MultPervious = 5
        MultImpervious = 6
        TargetRemovalFraction = 7
        PerviousSand = 8
        PerviousSilt = 9
        PerviousClay = 10
        ImpSand = 11
        ImpSilt = 12
        ImpClay = 13
    End Enum

    ''' <summary>
    ''' Columns of a BMP row in the BMPs section. Header rows are written from these names in
    ''' declaration order, and readers spot header rows by comparing against them, so renaming or
    ''' reordering members changes both.
    ''' </summary>
    Public Enum BMPColumns
        Rchres = 1
        BMPName = 2
        Downstream = 3
        BMPUnitArea = 4
        BMPFootprint = 5
    End Enum

    ''' <summary>
    ''' Returns the member's name, which is the header text WriteNew writes; ReadSubbasins uses it
    ''' to skip the header row.
    ''' </summary>
    Public Shared Function BMPColumnTitle(ByVal aColumn As BMPColumns) As String
        Return [Enum].GetName(GetType(BMPColumns), aColumn)
    End Function

    ''' <summary>
    ''' Header text of a Constituents column. The readers compare column 1 with the Rchres title to
    ''' skip header rows.
    ''' </summary>
    Public Shared Function ConstituentColumnTitle(ByVal aColumn As ConstituentColumns) As String
        Return [Enum].GetName(GetType(ConstituentColumns), aColumn)
    End Function

    ''' <summary>
    ''' Fill colors, built with RGB, for cells the user edits, values from the BMP database, values
    ''' from the UCI, and totals. The COLORS legend shows each one.
    ''' </summary>
    Public Shared pCellColorUser As Integer = RGB(192, 255, 168) 'Light green
    Public Shared pCellColorBMPDB As Integer = RGB(170, 204, 255)
    Public Shared pCellColorUCI As Integer = RGB(255, 255, 172)
    Public Shared pCellColorTotal As Integer = RGB(255, 196, 200)

    ''' <summary>
    ''' Returns, for one subbasin, a collection keyed by BMP name, "-" and land use, with values of
    ''' BMP site name, "_" and land use, for land-use rows with a positive MaxBMPUnits. ReachID may
    ''' be an integer or a BMPRAC ID. The scan starts at the subbasin's recorded row when
    ''' ReadSubbasins has indexed it, otherwise at the BMPs marker.
    ''' </summary>
    Public Function ReadBMPIDs(ByVal ReachID As String) As atcCollection
        Dim lBmpNames As New atcCollection

        Dim lStartRow As Integer

        Dim lBmpracID As Integer = -1
        Dim lRchID As Integer = -1

        ' TryParse leaves lRchID at 0 when it fails. GetBmpracRchIds then sets both IDs, leaving
        ' lBmpracID at -1 for IDs that don't start with BMPRAC.
        If Not Integer.TryParse(ReachID, lRchID) Then
            '  Some BMPRAC have one Reach ID e.g.:  "COL_CREEK_RCH1"
            GetBmpracRchIds(ReachID, " ", lBmpracID, lRchID)
        End If

        ' BMPRAC IDs are looked up by their BMPRAC number, the same index ReadSubbasins stored
        ' them under.
        If Not pSubbasinStartPos Is Nothing AndAlso lBmpracID > 0 Then
            If lBmpracID < pSubbasinStartPosMax AndAlso pSubbasinStartPos(lBmpracID) > 0 Then
                lStartRow = pSubbasinStartPos(lBmpracID)
            Else
                lStartRow = SectionStartRow(SectionBMPs) 'Go to start of all BMPs in the file 
            End If
        Else
            ' Integer IDs are looked up by their own value. A zero entry, or an ID past the
            ' current bound, falls back to scanning from the BMPs marker row.
            If Not pSubbasinStartPos Is Nothing AndAlso CDbl(ReachID) < pSubbasinStartPosMax AndAlso pSubbasinStartPos(CInt(ReachID)) > 0 Then
                lStartRow = pSubbasinStartPos(CInt(ReachID))
            Else
                lStartRow = SectionStartRow(SectionBMPs) 'Go to start of all BMPs in the file 
            End If
        End If

        If lStartRow > 0 Then
            Dim lRow As Integer = lStartRow 'This relies on BMPs being sorted by subbasin number
            Dim lCurrentReachID As String = ""
            Dim lCurrentBMPName As String = ""
            Dim lBMPSiteName As String = Nothing
            Dim lFoundCurrentReachID As Boolean = False

            Dim lReachIDtemp As String
            Dim lRowBMPName As String
            Dim lExpectedEndOfBMPs As String = SectionEnd & SectionBMPs

            ' Each pass reads one row. The loop ends at the END BMPs marker, or at the first row
            ' of another subbasin once this subbasin's rows were found; rows before the subbasin's
            ' first row are passed over.
            Do
                ' A blank reach cell keeps the previous reach ID, so land-use heading rows and
                ' Total rows, which WriteNew leaves blank in column 1, count as part of the block
                ' above them.
                lReachIDtemp = SpecificationWorksheet.Value(lRow, BMPColumns.Rchres)
                If Not String.IsNullOrEmpty(lReachIDtemp) Then
                    lCurrentReachID = lReachIDtemp
                End If

                If lCurrentReachID Is Nothing Then
                    Exit Do
                End If

                'This compare will fail if the file has been sorted by the user
                If lCurrentReachID.Equals(lExpectedEndOfBMPs) Then 'all BMPs have been seen
                    ' Reaching the closing marker ends the scan even if the subbasin was never
                    ' found, giving an empty result.
                    Exit Do
                ElseIf Not lCurrentReachID.Replace(" ", "_").Equals(ReachID.Replace(" ", "_")) Then
                    If lFoundCurrentReachID Then 'We previously found our current Subbasin now we are done
                        Exit Do
                    End If
                Else
                    lFoundCurrentReachID = True

                    ' A non-empty name that differs from the last one starts a new BMP; repeated
                    ' or blank names mark land-use rows of the current BMP.
                    lRowBMPName = SpecificationWorksheet.Value(lRow, BMPColumns.BMPName)

                    If Not String.IsNullOrEmpty(lRowBMPName) AndAlso lRowBMPName <> lCurrentBMPName Then
                        lCurrentBMPName = lRowBMPName
                        ' The site name is looked up once per BMP and reused for all of its
                        ' land-use rows.
                        lBMPSiteName = BMPSpreadsheet.GetColumnValue(715, "BMPNAME", lCurrentBMPName, "cBMPSITE")
                        ' When no cBMPSITE is found, lBMPSiteName stays empty and every land-use
                        ' row under this BMP is skipped.
                        If String.IsNullOrEmpty(lBMPSiteName) Then
                            Logger.Dbg("ReadBMPIDs: did not find ID for " & lCurrentBMPName)
                        End If
                    Else
                        'Now this should be a land use within the same BMPName as the previous one
                        If Not String.IsNullOrEmpty(lBMPSiteName) Then
                            If lCurrentBMPName <> SectionReachTotal Then
                                ' Land-use rows whose MaxBMPUnits cell is not a number or is 0 are
                                ' left out. This also drops the heading row, whose cell reads
                                ' "MaxBMPUnits", and Total rows.
                                Dim lMaxUnitsText As String = SpecificationWorksheet.Value(lRow, LandUseColumns.MaxBMPUnits)
                                Dim lMaxUnits As Double = 0.0
                                If Double.TryParse(lMaxUnitsText, lMaxUnits) AndAlso lMaxUnits > 0.0 Then
                                    ' Column 3 holds the land-use name on land-use rows. Only
                                    ' names with a colon are taken, so the "LandUseName" heading
                                    ' and the "Total" label are skipped.
                                    Dim LUName As String = SpecificationWorksheet.Value(lRow, BMPColumns.Downstream)
                                    If Not String.IsNullOrEmpty(LUName) AndAlso LUName.Contains(":") Then
                                        LUName = TrimLandUseDescription(LUName)
                                        ' Example: BMP "Pond" on "P:Forest:desc" with site "S1"
                                        ' adds key "Pond-P:Forest" with value "S1_P:Forest".
                                        lBmpNames.Add(lCurrentBMPName & "-" & LUName, lBMPSiteName & "_" & LUName)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                lRow += 1
            Loop
        End If

        Return lBmpNames
    End Function

    Public Shared Function TrimLandUseDescription(ByVal aLandUseWithDescription As String) As String
        ' The search starts at index 2, so a colon in the first two characters is kept and the
        ' text from the next colon on is cut: "P:Forest:desc" gives "P:Forest". With no later
        ' colon the input comes back unchanged. Inputs shorter than two characters make IndexOf
        ' throw.
        Dim iColon = aLandUseWithDescription.IndexOf(":", 2)
        If iColon > 0 Then Return aLandUseWithDescription.Substring(0, iColon)
        Return aLandUseWithDescription
    End Function

    ''' <summary>
    ''' Builds a new specification for the given subbasins, BMPs and constituents and saves it. It
    ''' returns the saved path, or a message starting "Could not save Specification File". A name
    ''' ending in .txt is built in an in-memory atcWorksheet and saved as text. Any other name is
    ''' built in a new Excel workbook with colors and live formulas and saved with the Excel default
    ''' extension. A failed save can be retried, which rebuilds everything from the lSaveAs label.
    ''' </summary>
    Public Shared Function WriteNew(ByVal aSaveAs As String, _
                                    ByVal aSelectedSubbasins As atcCollection, _
                                    ByVal aOptimizeConstituents As List(Of String()), _
                                    ByVal aAllConstituents As List(Of String), _
                                    ByVal aConstituentBmpNames As List(Of String), _
                                    ByVal aSelectedBMPs As List(Of String), _
                                    ByVal aRunsPerBmpLandUse As Integer, ByVal aUseCEVDates As Boolean, _
         Optional ByVal aAvailableLands As atcTableDelimited = Nothing) As String

        Dim lAns As String = Nothing

        Logger.Status("Writing " & aSaveAs, True)

        ' The extension test is case-sensitive, so ".TXT" goes through Excel.
        Dim lLaunchExcel As Boolean = Not aSaveAs.EndsWith(".txt")

        ' An empty or missing selection means every RCHRES in the UCI.
        If aSelectedSubbasins Is Nothing OrElse aSelectedSubbasins.Count < 1 Then
            aSelectedSubbasins = AllRchresInUCI()
        End If

' A Retry after a failed save jumps back here and repeats the whole build.
lSaveAs:
        Dim lExcelUserSpecFile As Workbook = Nothing
        Dim lSpecWorksheet
        If lLaunchExcel Then

            ' Any open workbook with exactly this full name is closed, discarding its unsaved
            ' changes.
            For Each lCloseBook As Workbook In ExcelApp.Workbooks
                If lCloseBook.FullName = aSaveAs Then
                    lCloseBook.Close(False)
                End If
            Next

            ' A one-sheet workbook. Its palette is changed next so the four fill colors are
            ' available in it.
            lExcelUserSpecFile = ExcelApp.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)

            'set cell colors
            If lExcelUserSpecFile Is Nothing Then
                Throw New ApplicationException("Could not create new Excel workbook")
            End If

            ' Palette entries 35, 34, 36 and 39 take the four fill colors.
            lExcelUserSpecFile.Colors(35) = pCellColorUser
            lExcelUserSpecFile.Colors(34) = pCellColorBMPDB
            lExcelUserSpecFile.Colors(36) = pCellColorUCI
            lExcelUserSpecFile.Colors(39) = pCellColorTotal

            lSpecWorksheet = lExcelUserSpecFile.Sheets(1)
            If lSpecWorksheet Is Nothing Then
                Throw New ApplicationException("New Excel worksheet not created")
            End If
        Else
            ' Text mode starts with 100 rows and one column per ConstituentColumns member; Expand
            ' adds rows as the sections grow.
            lSpecWorksheet = New atcWorksheet(100, [Enum].GetValues(GetType(ConstituentColumns)).Length)
        End If


        Try
            Dim iRow As Integer = 0
            With lSpecWorksheet
                ' iRow is advanced before each write, so it always names the last row used.
                iRow += 1 : .Cells(iRow, 1) = FileHeader
                iRow += 1 : .Cells(iRow, 1) = SectionColors
                iRow += 1 : .Cells(iRow, 2) = "User Editable"
                If lLaunchExcel Then
                    ProcessCell(lSpecWorksheet, .Cells(iRow, 2), "", pCellColorUser)
                End If
                iRow += 1 : .Cells(iRow, 2) = "From BMP Database"
                If lLaunchExcel Then
                    ProcessCell(lSpecWorksheet, .Cells(iRow, 2), "", pCellColorBMPDB)
                End If
                iRow += 1 : .Cells(iRow, 2) = "From UCI File"
                If lLaunchExcel Then
                    ProcessCell(lSpecWorksheet, .Cells(iRow, 2), "", pCellColorUCI)
                End If
                iRow += 1 : .Cells(iRow, 2) = SectionTotal
                If lLaunchExcel Then
                    ProcessCell(lSpecWorksheet, .Cells(iRow, 2), "", pCellColorTotal)
                End If

                iRow += 1 : .Cells(iRow, 1) = "END COLORS"

                ' GLOBAL rows hold the key in column 1, the value in column 2 and an optional note
                ' in column 3; ReadSimpleValue reads column 2 of the key's row.
                iRow += 1 : .Cells(iRow, 1) = SectionGlobal
                ' The database row is written only when a BMP database is loaded; Open later reads
                ' it back to reload that database.
                If Not BMPSpreadsheet Is Nothing Then
                    iRow += 1 : .Cells(iRow, 1) = SectionBMPDatabase
                    .Cells(iRow, 2) = BMPSpreadsheet.Filename
                    .Cells(iRow, 2) = BMPSpreadsheet.Filename
                End If
                iRow += 1 : .Cells(iRow, 1) = SectionUCI
                .Cells(iRow, 2) = UCIFilename
                iRow += 1 : .Cells(iRow, 1) = SectionClimate
                .Cells(iRow, 2) = "Daily"
                .Cells(iRow, 3) = "Set to 'Daily' to use TMAX, TMIN, PET from HSPF; 'Monthly' to use average daily values (by month) provided by user"
                iRow += 1 : .Cells(iRow, 1) = SectionBMPTimestep
                .Cells(iRow, 2) = "5"
                iRow += 1 : .Cells(iRow, 1) = SectionCRRAT
                .Cells(iRow, 2) = "1.5"
                .Cells(iRow, 3) = "ratio of max velocity to mean velocity under typical flow conditions (value of 1.0 or greater, default = 1.5)"
                iRow += 1 : .Cells(iRow, 1) = SectionRunsPerBmpLandUse
                .Cells(iRow, 2) = aRunsPerBmpLandUse
                If lLaunchExcel Then
                    ProcessCell(lSpecWorksheet, .Cells(iRow, 2), "", pCellColorUser)
                End If
                .Cells(iRow, 3) = "Number of optimization runs per BMP+Land Use combination"
                iRow += 1 : .Cells(iRow, 1) = SectionEnd & SectionGlobal

                iRow += 1
                ' The BMPs section has a header row. Then, for each subbasin, it has a block per
                ' BMP (BMP row, land-use heading row, one row per land use, Total row), followed
                ' by a Reach Total block.
                iRow += 1 : .Cells(iRow, 1) = SectionBMPs
                Dim iCol As Integer
                iRow += 1
                iCol = 0
                For Each lColumn As String In [Enum].GetNames(GetType(BMPColumns))
                    iCol += 1
                    .Cells(iRow, iCol) = lColumn
                Next

                ' For each land use, comma-terminated lists of the D and E cells written for it
                ' under every BMP of the current subbasin; the Reach Total formulas sum them.
                Dim lDrainageAreaCells As New atcCollection
                Dim lFootprintCells As New atcCollection
                Dim lCellList As String = ""
                ' -99 marks "not yet set" for the first land-use row and for the longest names.
                Dim lFirstRowLandUse As Integer = -99
                Dim lLongestBmpName As Integer = -99
                Dim lLongestLandUseName As Integer = -99
                Dim lAreaFormat As String = "0.00"
                Dim lBmpracID As Integer = -1
                Dim lRchID As Integer = -1
                Dim lSubCount As Integer = 0
                Dim lProgressCount As Integer = 0
                ' Progress estimate: the subbasin and BMP counts, plus the land uses of each
                ' subbasin added by the loop below.
                Dim lEstimatedCount As Integer = aSelectedSubbasins.Count + aSelectedBMPs.Count
                If Not BMPSpreadsheet Is Nothing Then
                    ' This first pass only counts land uses for the progress estimate; the main
                    ' loop repeats the same area lookup.
                    For Each lSubBasin As String In aSelectedSubbasins
                        ' For an integer subbasin lBmpracID is -1, so areas come from the reach
                        ' number. For a BMPRAC ID they come from the BMPRAC number.
                        GetBmpracRchIds(lSubBasin, " ", lBmpracID, lRchID)
                        Dim lUciLandUseAreas As atcCollection = Nothing
                        If lBmpracID > 0 Then
                            lUciLandUseAreas = GetBmpAreas(lBmpracID)
                        Else
                            lUciLandUseAreas = GetBmpAreas(lRchID)
                        End If
                        If Not lUciLandUseAreas Is Nothing Then
                            lEstimatedCount += lUciLandUseAreas.Count
                        End If
                    Next
                    ' Allowed BMP and land-use pairs, and BMP trains, for the selected BMPs. An
                    ' empty pair list makes BMPIsSuitable accept every pair, and an empty train
                    ' list makes every Downstream "Outlet".
                    Dim lSuitableLandUses As List(Of String) = BMPSpreadsheet.GetBMP_Landuse(aSelectedBMPs)
                    Dim lSuitableBMPTrains As List(Of String) = BMPSpreadsheet.GetBMP_Trains(aSelectedBMPs)
                    Dim lFoundAnyCombinations As Boolean = False
                    'Loop thru all reaches
                    For Each lSubBasin As String In aSelectedSubbasins
                        lSubCount += 1
                        If aSelectedSubbasins.Count > 1 Then
                            Logger.Status("Writing subbasin '" & lSubBasin & "' [" & lSubCount & " of " & aSelectedSubbasins.Count & "]", True)
                        End If
                        GetBmpracRchIds(lSubBasin, " ", lBmpracID, lRchID)
                        Dim lUciLandUseAreas As atcCollection = Nothing
                        If lBmpracID > 0 Then
                            lUciLandUseAreas = GetBmpAreas(lBmpracID)
                        Else
                            lUciLandUseAreas = GetBmpAreas(lRchID)
                        End If
                        ' Subbasins without land-use areas are skipped and get no rows.
                        If lUciLandUseAreas Is Nothing Then
                            Continue For
                        End If
                        ' Links from upstream to downstream BMP chosen so far in this subbasin.
                        ' BMPDownstreamDefault reads and extends them so that no loop can form.
                        Dim lBmpConnections As New atcCollection
                        ' The SortedSet orders the land uses and drops duplicates, so rows come
                        ' out in the set's order.
                        Dim lLandUseNames As New SortedSet(Of String)
                        For Each lLandUseID As String In lUciLandUseAreas.Keys()
                            lLandUseNames.Add(lLandUseID)
                        Next
                        ' lUciLandUseAreas keeps the model areas. This copy becomes the available
                        ' areas, which equal the model areas unless a table of available lands is
                        ' given.
                        Dim lLandUseAreas As atcCollection = lUciLandUseAreas.Clone
                        Dim lLandUseDesignations As New atcCollection
                        ' The table's columns as read here: 1 subbasin, 2 land-use prefix, 3 text
                        ' the land-use name must contain, 4 available area, 5 the BMPs allowed
                        ' there or "*". Available areas start at 0, so land uses the table doesn't
                        ' mention have none.
                        If Not aAvailableLands Is Nothing Then
                            For iLU As Integer = 0 To lLandUseAreas.Count - 1
                                lLandUseAreas(iLU) = 0.0
                            Next
                            Dim lField() As Integer = {1}
                            Dim lString() As String = {"="}
                            Dim lLongValue() As Object = {lSubBasin}
                            ' Each match moves on by one record so the next search continues after
                            ' it; CurrentRecord is not reset between subbasins.
                            While aAvailableLands.FindMatch(lField, lString, lLongValue, False, aAvailableLands.CurrentRecord, -1)
                                Dim lLuName As String = aAvailableLands.Value(3)
                                ' Only the first land use, in the set's order, that passes both
                                ' tests takes the row's area and designation.
                                For Each landUse As String In lLandUseNames
                                    If landUse.StartsWith(aAvailableLands.Value(2)) AndAlso landUse.Contains(lLuName) Then
                                        lLandUseAreas.ItemByKey(landUse) = CDbl(aAvailableLands.Value(4))
                                        ' "*" designates every selected BMP, stored as a
                                        ' comma-separated list. Designations are later tested with
                                        ' a substring match on this text.
                                        If aAvailableLands.Value(5) = "*" Then
                                            Dim bmps As String = ""
                                            For ibmp As Integer = 0 To aSelectedBMPs.Count - 1
                                                bmps &= aSelectedBMPs(ibmp)
                                                If ibmp < aSelectedBMPs.Count - 1 Then bmps &= ", "
                                            Next
                                            lLandUseDesignations.Add(landUse, bmps)
                                        Else
                                            lLandUseDesignations.Add(landUse, aAvailableLands.Value(5))
                                        End If
                                        Exit For
                                    End If
                                Next
                                aAvailableLands.CurrentRecord += 1
                            End While
                        End If
                        Dim lBmpsAvailableByLandUse As New atcCollection
                        Dim lMaxBMPsAvailableByLandUse As New atcCollection
                        Dim lFittingBMPsByLandUse As New atcCollection
                        Dim lSuitableBMPLUcombos As New atcCollection
                        Dim lLandUsesByBMP As New atcCollection
                        Dim nSuitableBMPsByLandUse As Integer = 0

                        ' Counts, per land use, the BMPs that are both suitable and designated
                        ' (all suitable ones when there is no table), and per BMP the land uses it
                        ' may go on. A BMP absent from lLandUsesByBMP gets no rows in this
                        ' subbasin.
                        For Each lBmpName As String In aSelectedBMPs
                            For Each lLU As String In lLandUseNames
                                If BMPIsSuitable(lBmpName, lLU, lSuitableLandUses) Then
                                    ' Or evaluates both sides; with no table the left side alone
                                    ' decides.
                                    If aAvailableLands Is Nothing Or _
                                        (lLandUseDesignations.Keys.Contains(lLU) AndAlso lLandUseDesignations.ItemByKey(lLU).ToString.Contains(lBmpName)) Then
                                        nSuitableBMPsByLandUse += 1
                                        lBmpsAvailableByLandUse.Increment(lLU)
                                        lLandUsesByBMP.Increment(lBmpName)
                                    End If
                                End If
                            Next
                        Next

                        ' This second pass keeps only pairs where at least one whole unit fits in
                        ' an equal share of the land-use area. Example: area 30 shared by 3
                        ' available BMPs gives 10 each; DDAREA 2 and footprint 0.5 give min(5, 20)
                        ' = 5 units, so the pair fits. BMPs whose DDAREA is not numeric are
                        ' skipped here.
                        For Each lBmpName As String In aSelectedBMPs
                            Dim sDDA As String = BMPSpreadsheet.GetColumnValue(clsBMPSpreadsheet.eColumn.DDAreaImpervious, "BMPNAME", lBmpName, "DDAREA")
                            Dim lDDA As Double = 0.0
                            If Double.TryParse(sDDA, lDDA) Then
                                Dim lFootprint As Double = BMPSpreadsheet.GetBMPFootprint(lBmpName)
                                For Each lLU As String In lLandUseNames
                                    If BMPIsSuitable(lBmpName, lLU, lSuitableLandUses) Then
                                        Dim iLU As Integer = lUciLandUseAreas.Keys.IndexOf(lLU)
                                        If iLU >= 0 AndAlso lBmpsAvailableByLandUse.Keys.Contains(lLU) Then
                                            Dim lDrainAreaForBMP As Double = lUciLandUseAreas.ItemByIndex(iLU) / lBmpsAvailableByLandUse.ItemByKey(lLU)
                                            Dim lMaxUnits As Integer = ComputeMaxUnits(lFootprint, lDDA, lDrainAreaForBMP)
                                            If lMaxUnits > 0 Then
                                                If aAvailableLands Is Nothing Or _
                                                    (lLandUseDesignations.Keys.Contains(lLU) AndAlso lLandUseDesignations.ItemByKey(lLU).ToString.Contains(lBmpName)) Then
                                                    lFittingBMPsByLandUse.Increment(lLU)
                                                    ' Pairs are stored as the BMP name joined directly
                                                    ' to the land-use name.
                                                    lSuitableBMPLUcombos.Add(lBmpName & lLU)
                                                    lMaxBMPsAvailableByLandUse.Increment(lLU)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next

                        ' lFoundAnyCombinations records whether any subbasin had an eligible pair;
                        ' it decides the question asked after the loop.
                        If lLandUsesByBMP.Count = 0 Then
                            Logger.Dbg("No applicable BMP/LU combinations for " & lSubBasin)
                            Continue For
                        Else
                            lFoundAnyCombinations = True
                        End If

                        If Not lLaunchExcel Then
                            ' Row estimate for this subbasin: one row per pair, three per BMP for
                            ' its BMP, heading and Total rows, plus a margin. Expand must run
                            ' before the cells are written.
                            lSpecWorksheet.Expand(iRow + nSuitableBMPsByLandUse + (3 * lLandUsesByBMP.Count) + (aSelectedSubbasins.Count * (aConstituentBmpNames.Count)) + 5)
                        End If
                        ' The cell lists restart for each subbasin so the Reach Total sums cover
                        ' only its rows.
                        lDrainageAreaCells.Clear()
                        lFootprintCells.Clear()
                        Dim lDDACell As String = ""
                        Dim lFootprintCell As String = ""
                        ' BMPs are written in the order selected, which also sets the order in
                        ' which Downstream links are chosen.
                        For Each BmpName As String In aSelectedBMPs
                            If lLandUsesByBMP.Keys.Contains(BmpName) Then
                                iRow += 1
                                If BmpName.Length > lLongestBmpName Then lLongestBmpName = BmpName.Length
                                Dim sDDA As String = BMPSpreadsheet.GetColumnValue(clsBMPSpreadsheet.eColumn.DDAreaImpervious, "BMPNAME", BmpName, "DDAREA")
                                Dim lDDA As Double = 0.0
                                Double.TryParse(sDDA, lDDA)
                                Dim lFootprint As Double = BMPSpreadsheet.GetBMPFootprint(BmpName)
                                .Cells(iRow, BMPColumns.Rchres) = lSubBasin
                                .Cells(iRow, BMPColumns.BMPName) = BmpName
                                ' Chooses a downstream BMP from the trains and records the link;
                                ' see BMPDownstreamDefault.
                                .Cells(iRow, BMPColumns.Downstream) = BMPDownstreamDefault(BmpName, aSelectedBMPs, lSuitableBMPTrains, lBmpConnections)
                                .Cells(iRow, BMPColumns.BMPUnitArea) = sDDA
                                .Cells(iRow, BMPColumns.BMPFootprint) = DoubleToString(lFootprint, 8, "0.########", Nothing, "#", 5)
                                If lLaunchExcel Then
                                    ' Absolute addresses of this BMP's DDAREA and footprint cells,
                                    ' reused by the MaxBMPUnits formulas of its land-use rows.
                                    lDDACell = "$D$" & iRow
                                    lFootprintCell = "$E$" & iRow
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, BMPColumns.BMPUnitArea), "", pCellColorBMPDB)
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, BMPColumns.BMPFootprint), "", pCellColorBMPDB)
                                End If

                                Dim lTotalDrainageArea As Double = 0.0
                                Dim lTotalFootprintArea As Double = 0.0

                                iRow += 1 '  Land Use Headings 
                                iCol = 0
                                For Each lColumn As String In [Enum].GetNames(GetType(LandUseColumns))
                                    iCol += 1
                                    ' The heading row leaves columns 1 and 2 blank, and readers
                                    ' treat it as part of the current BMP.
                                    If iCol > LandUseColumns.BMPName Then
                                        .Cells(iRow, iCol) = lColumn
                                    End If
                                Next
                                ' Reset for each BMP so its Total formula sums only its own
                                ' land-use rows.
                                lFirstRowLandUse = -99 '  First Row with a Land Use Data for each BMP  

                                For Each lLanduseKey As String In lLandUseNames
                                    If lLanduseKey.Length > lLongestLandUseName Then lLongestLandUseName = lLanduseKey.Length
                                    iRow += 1
                                    If lFirstRowLandUse < 0 Then
                                        lFirstRowLandUse = iRow
                                    End If
                                    ' Appends this row's D and E cells to the land use's lists,
                                    ' e.g. "D20," and then "D20,D31,".
                                    lCellList = lDrainageAreaCells.ItemByKey(lLanduseKey)
                                    If String.IsNullOrEmpty(lCellList) Then
                                        lDrainageAreaCells.Add(lLanduseKey, "D" & iRow & ",")
                                    Else
                                        lDrainageAreaCells.ItemByKey(lLanduseKey) &= "D" & iRow & ","
                                    End If
                                    lCellList = lFootprintCells.ItemByKey(lLanduseKey)
                                    If String.IsNullOrEmpty(lCellList) Then
                                        lFootprintCells.Add(lLanduseKey, "E" & iRow & ",")
                                    Else
                                        lFootprintCells.ItemByKey(lLanduseKey) &= "E" & iRow & ","
                                    End If

                                    .Cells(iRow, BMPColumns.Rchres) = lSubBasin
                                    .Cells(iRow, BMPColumns.BMPName) = BmpName

                                    ' The names came from these keys, so IndexOf finds each one.
                                    Dim iLU As Integer = lUciLandUseAreas.Keys.IndexOf(lLanduseKey)
                                    Dim lLUarea As Double = lUciLandUseAreas.ItemByIndex(iLU)
                                    Dim lDrainAreaForBMP As Double = lLUarea
                                    Dim lMaxBMPsOnLU As Integer = 0
                                    ' Drainage share for this BMP. When some BMP fits a unit on
                                    ' this land use, the area is split among the fitting ones and
                                    ' every other BMP gets 0. When BMPs are available but none
                                    ' fits, it is split among the available ones; otherwise it is
                                    ' split among all selected BMPs. Example: area 30 with 2
                                    ' fitting BMPs gives 15 to each of them and 0 to the rest.
                                    If lFittingBMPsByLandUse.Keys.Contains(lLanduseKey) Then
                                        If lSuitableBMPLUcombos.Contains(BmpName & lLanduseKey) Then
                                            lDrainAreaForBMP = lLUarea / lFittingBMPsByLandUse.ItemByKey(lLanduseKey)
                                            lMaxBMPsOnLU = ComputeMaxUnits(lFootprint, lDDA, lDrainAreaForBMP)
                                        End If
                                        ' A BMP that is not among the fitting ones, or that fits
                                        ' no whole unit, is given no drainage area.
                                        If lMaxBMPsOnLU = 0 Then
                                            lDrainAreaForBMP = 0.0
                                        End If
                                    ElseIf lBmpsAvailableByLandUse.Keys.Contains(lLanduseKey) Then
                                        lDrainAreaForBMP = lLUarea / lBmpsAvailableByLandUse.ItemByKey(lLanduseKey)
                                        lMaxBMPsOnLU = ComputeMaxUnits(lFootprint, lDDA, lDrainAreaForBMP)
                                    Else
                                        lDrainAreaForBMP = lLUarea / aSelectedBMPs.Count
                                        lMaxBMPsOnLU = ComputeMaxUnits(lFootprint, lDDA, lDrainAreaForBMP)
                                    End If

                                    Dim lAvailableArea As Double = lDrainAreaForBMP
                                    ' With a table, the available footprint is the land use's
                                    ' available area divided among the BMPs that fit there,
                                    ' none when no BMP fits a unit there.
                                    ' The unit limit is lowered to the whole units that footprint holds.
                                    ' A zero footprint makes the quotient infinite or NaN, and
                                    ' the limit is then left as it was.
                                    If aAvailableLands IsNot Nothing And lDrainAreaForBMP > 0.0 Then
                                        lAvailableArea = 0.0
                                        If lLandUseDesignations.Keys.Contains(lLanduseKey) AndAlso lLandUseDesignations.ItemByKey(lLanduseKey).ToString.Contains(BmpName) _
                                           AndAlso lMaxBMPsAvailableByLandUse.Keys.Contains(lLanduseKey) Then
                                            lAvailableArea = lLandUseAreas.ItemByKey(lLanduseKey) / lMaxBMPsAvailableByLandUse.ItemByKey(lLanduseKey)
                                        End If
                                        ' Example: available area 12 shared by 2 BMPs gives 6
                                        ' each; a footprint of 0.5 then holds 12 units, so a limit
                                        ' of 15 is lowered to 12.
                                        Dim nUnits As Double = lAvailableArea / lFootprint
                                        If nUnits < lMaxBMPsOnLU Then lMaxBMPsOnLU = Math.Floor(nUnits)
                                        ' The exception is caught below, so the whole build stops
                                        ' and WriteNew returns the message.
                                        If lAvailableArea > lDrainAreaForBMP Then Throw New ApplicationException("Invalid Available Area value (" & lAvailableArea & ") exceeds model area (" & lDrainAreaForBMP & ")")
                                    End If
                                    ' Min units always starts at 0; the user edits min, max and
                                    ' step in the colored cells.
                                    .Cells(iRow, LandUseColumns.LandUseName) = lLanduseKey
                                    .Cells(iRow, LandUseColumns.MinBMPUnits) = "0"
                                    If lLaunchExcel Then
                                        ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), "", pCellColorUser)
                                        ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MinBMPUnits), "", pCellColorUser)
                                        ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MaxBMPUnits), "", pCellColorUser)
                                        ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.StepBMPUnits), "", pCellColorUser)
                                    End If
                                    ' Unsuitable pairs still get a row, so every BMP lists every
                                    ' land use.
                                    If BMPIsSuitable(BmpName, lLanduseKey, lSuitableLandUses) Then
                                        .Cells(iRow, LandUseColumns.DrainageArea) = DoubleToString(lDrainAreaForBMP, 10, "0.########", Nothing, "#", 6)
                                        .Cells(iRow, LandUseColumns.AvailableFootprint) = DoubleToString(lAvailableArea, 10, "0.########", Nothing, "#", 6)
                                        lTotalDrainageArea += lDrainAreaForBMP
                                        lTotalFootprintArea += lAvailableArea
                                        If lLaunchExcel Then
                                            ' The Excel formula computes the unit limit live: the
                                            ' floor of the smaller of drainage over DDAREA and
                                            ' available footprint over BMP footprint, or drainage
                                            ' over DDAREA alone when the footprint cell is not
                                            ' positive. Edits to columns D and E or to the BMP row
                                            ' recompute it.
                                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MaxBMPUnits), "=FLOOR(IF(" & lFootprintCell & ">0,MIN(D" & iRow & "/" & lDDACell & ", E" & _
                                                        iRow & "/" & lFootprintCell & "),D" & iRow & "/" & lDDACell & "), 1)", -99, "FORMULA")
                                            ' Step is a tenth of the maximum, but at least 1.
                                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.StepBMPUnits), "=MAX(FLOOR(G" & iRow & "/10,1),1)", -99, "FORMULA")
                                        Else
                                            ' Text mode writes the computed limit, including any
                                            ' cap from available area, where Excel mode writes a
                                            ' formula.
                                            .Cells(iRow, LandUseColumns.MaxBMPUnits) = DoubleToString(lMaxBMPsOnLU, 10, "0", Nothing, "#", 5)
                                            ' Reads back the text just written. For example, a
                                            ' maximum of 37 gives step 3, and a maximum of 5 gives
                                            ' 0, raised to 1.
                                            Dim lStep As Integer = Math.Floor(CDbl(.Cells(iRow, LandUseColumns.MaxBMPUnits) / 10))
                                            If lStep < 1 Then lStep = 1
                                            .Cells(iRow, LandUseColumns.StepBMPUnits) = lStep
                                        End If
                                    Else
                                        Logger.Dbg("For " & BmpName & ":" & lLanduseKey & ", combination not enabled in BMP_LanduseMatrix")
                                        ' If other BMPs are available on this land use, its area
                                        ' goes to them and this row gets 0; otherwise the share
                                        ' computed above is shown.
                                        If lBmpsAvailableByLandUse.Keys.Contains(lLanduseKey) Then
                                            .Cells(iRow, LandUseColumns.DrainageArea) = 0
                                            .Cells(iRow, LandUseColumns.AvailableFootprint) = 0
                                        Else
                                            .Cells(iRow, LandUseColumns.DrainageArea) = lDrainAreaForBMP
                                            .Cells(iRow, LandUseColumns.AvailableFootprint) = lDrainAreaForBMP
                                        End If
                                        .Cells(iRow, LandUseColumns.Comment) = "Unsuitable BMP/LU combination"
                                        .Cells(iRow, LandUseColumns.MaxBMPUnits) = 0
                                        .Cells(iRow, LandUseColumns.StepBMPUnits) = 1
                                    End If
                                    If lLaunchExcel Then
                                        ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), lAreaFormat, -99, "NUMBERFORMAT")
                                        ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), lAreaFormat, -99, "NUMBERFORMAT")
                                    End If
                                Next
                                iRow += 1
                                .Cells(iRow, LandUseColumns.LandUseName) = SectionTotal
                                ' The D-column sum is reused for E, F and G by replacing the
                                ' letter, which works because no other D appears in the text;
                                ' "=SUM(D12:D20)" becomes "=SUM(E12:E20)".
                                Dim lTotalFormula As String = "=SUM(D" & lFirstRowLandUse & ":D" & (iRow - 1) & ")"
                                If lLaunchExcel Then
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), lTotalFormula, -99, "FORMULA")
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), lTotalFormula.Replace("D", "E"), -99, "FORMULA")
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MinBMPUnits), lTotalFormula.Replace("D", "F"), -99, "FORMULA")
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MaxBMPUnits), lTotalFormula.Replace("D", "G"), -99, "FORMULA")
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), "", pCellColorTotal)
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), "", pCellColorTotal)
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MinBMPUnits), "", pCellColorTotal)
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MaxBMPUnits), "", pCellColorTotal)
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.StepBMPUnits), "", pCellColorTotal)
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), lAreaFormat, -99, "NUMBERFORMAT")
                                    ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), lAreaFormat, -99, "NUMBERFORMAT")
                                Else
                                    ' Text mode writes the running totals instead of formulas.
                                    .Cells(iRow, LandUseColumns.DrainageArea) = DoubleToString(lTotalDrainageArea, 10, "0.########", Nothing, "#", 5)
                                    .Cells(iRow, LandUseColumns.AvailableFootprint) = DoubleToString(lTotalFootprintArea, 10, "0.########", Nothing, "#", 5)
                                End If
                            Else
                                Logger.Dbg("Skipping BMP " & BmpName & ": not suitable for any land uses")
                            End If
                            lProgressCount += 1
                            Logger.Progress(lProgressCount, lEstimatedCount)
                        Next

                        ' Reach Total block: heading labels only in columns 3 to 5, then for each
                        ' land use the summed areas and the UCI area for comparison.
                        iRow += 1
                        iCol = 0
                        For Each lColumn As String In [Enum].GetNames(GetType(LandUseColumns))
                            iCol += 1
                            If iCol >= LandUseColumns.LandUseName AndAlso iCol <= LandUseColumns.AvailableFootprint Then
                                .Cells(iRow, iCol) = lColumn
                            End If
                        Next

                        ' Columns F and G of this block hold the UCI totals and the difference
                        ' instead of unit counts.
                        .Cells(iRow, LandUseColumns.MinBMPUnits) = "TotalAcresUCI"
                        .Cells(iRow, LandUseColumns.MaxBMPUnits) = "Total-UCI=missing"

                        Dim lLandUseTotalDrainageArea As Double = 0.0
                        Dim lLandUseTotalFootprintArea As Double = 0.0
                        lFirstRowLandUse = -99

                        For Each lLanduseKey As String In lLandUseNames
                            iRow += 1
                            If lFirstRowLandUse < 0 Then
                                lFirstRowLandUse = iRow
                            End If

                            .Cells(iRow, BMPColumns.Rchres) = lSubBasin
                            .Cells(iRow, BMPColumns.BMPName) = SectionReachTotal

                            Dim iLU As Integer = lUciLandUseAreas.Keys.IndexOf(lLanduseKey)
                            Dim lLUarea As Double = lUciLandUseAreas.ItemByIndex(iLU)
                            ' With a table, this is the table's available area; without one it
                            ' equals the UCI area.
                            Dim lAvailableLUarea As Double = lLandUseAreas.ItemByKey(lLanduseKey)

                            lLandUseTotalDrainageArea += lLUarea
                            If aAvailableLands Is Nothing Then
                                lLandUseTotalFootprintArea += lLUarea
                            Else
                                lLandUseTotalFootprintArea += lAvailableLUarea
                            End If

                            .Cells(iRow, LandUseColumns.LandUseName) = lLanduseKey
                            If lLaunchExcel Then
                                ' Sums this land use's D cells under every BMP, e.g.
                                ' "=SUM(D20,D31)" once the trailing comma is trimmed.
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), "=SUM(" & lDrainageAreaCells.ItemByKey(lLanduseKey).TrimEnd(",") & ")", -99, "FORMULA")
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), "=SUM(" & lFootprintCells.ItemByKey(lLanduseKey).TrimEnd(",") & ")", -99, "FORMULA")
                            Else
                                .Cells(iRow, LandUseColumns.DrainageArea) = DoubleToString(lLUarea, 10, "0.########", Nothing, "#", 5)
                                .Cells(iRow, LandUseColumns.AvailableFootprint) = DoubleToString(lAvailableLUarea, 10, "0.########", Nothing, "#", 5)
                            End If
                            ' Column F holds the UCI area, to compare against the summed shares in
                            ' D.
                            .Cells(iRow, LandUseColumns.MinBMPUnits) = DoubleToString(lLUarea, 10, "0.########", Nothing, "#", 5)
                            ' Shows D minus F when they differ by more than 0.05, otherwise empty
                            ' text. Example: D 30.0 and F 29.9 show 0.1.
                            Dim lMissingAreaFormula As String = "=IF(ABS(D" & iRow & "-F" & iRow & ")>0.05,D" & iRow & "-F" & iRow & ",""""" & ")"

                            If lLaunchExcel Then
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MaxBMPUnits), lMissingAreaFormula, -99, "FORMULA")
                                With .Cells(iRow, LandUseColumns.MaxBMPUnits).Characters
                                    .Font.Bold = True
                                    .Font.Color = RGB(255, 0, 0)
                                End With
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), "", pCellColorTotal)
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), "", pCellColorTotal)
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MinBMPUnits), "", pCellColorUCI)
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), lAreaFormat, -99, "NUMBERFORMAT")
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), lAreaFormat, -99, "NUMBERFORMAT")
                                ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MinBMPUnits), lAreaFormat, -99, "NUMBERFORMAT")
                            End If
                            lProgressCount += 1
                            Logger.Progress(lProgressCount, lEstimatedCount)
                        Next

                        iRow += 1
                        .Cells(iRow, LandUseColumns.LandUseName) = SectionTotal
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), "=SUM(D" & lFirstRowLandUse & ":D" & (iRow - 1) & ")", -99, "FORMULA")
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), "=SUM(E" & lFirstRowLandUse & ":E" & (iRow - 1) & ")", -99, "FORMULA")
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MinBMPUnits), "=SUM(F" & lFirstRowLandUse & ":F" & (iRow - 1) & ")", -99, "FORMULA")
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MaxBMPUnits), "=SUM(G" & lFirstRowLandUse & ":G" & (iRow - 1) & ")", -99, "FORMULA")
                            With .Cells(iRow, LandUseColumns.MaxBMPUnits).Characters
                                .Font.Bold = True
                                .Font.Color = RGB(255, 0, 0)
                            End With
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), "", pCellColorTotal)
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), "", pCellColorTotal)
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MinBMPUnits), "", pCellColorTotal)
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MaxBMPUnits), "", pCellColorTotal)
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.DrainageArea), lAreaFormat, -99, "NUMBERFORMAT")
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.AvailableFootprint), lAreaFormat, -99, "NUMBERFORMAT")
                            ProcessCell(lSpecWorksheet, .Cells(iRow, LandUseColumns.MinBMPUnits), lAreaFormat, -99, "NUMBERFORMAT")
                        Else
                            .Cells(iRow, LandUseColumns.DrainageArea) = DoubleToString(lLandUseTotalDrainageArea, 10, "0.########", Nothing, "#", 5)
                            .Cells(iRow, LandUseColumns.AvailableFootprint) = DoubleToString(lLandUseTotalFootprintArea, 10, "0.########", Nothing, "#", 5)
                        End If
                    Next

                    ' Answering Yes keeps an empty BMPs section, as for a base run; No aborts
                    ' through the Catch below.
                    If Not lFoundAnyCombinations Then
                        If Logger.Msg("No valid BMP/LU combinations found." & vbCrLf & "Is this run a base condition with no BMPs?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            Throw New ApplicationException("No valid BMP/LU combinations found.")
                        End If
                    End If
                    ' This marker is written only inside the database branch, so without a
                    ' database the file has no BMPs section at all.
                    iRow += 1 : .Cells(iRow, 1) = SectionEnd & SectionBMPs
                End If

                iRow += 1
                iRow += 1 : .Cells(iRow, 1) = SectionConstituents
                iRow += 1
                iCol = 0
                For Each lColumn As String In [Enum].GetNames(GetType(ConstituentColumns))
                    iCol += 1
                    .Cells(iRow, iCol) = lColumn
                Next

                lSubCount = 0
                If Not lLaunchExcel Then
                    ' Rows for the Constituents and Optimize sections, plus a small margin.
                    Dim lRowsNeeded As Integer = iRow + aSelectedSubbasins.Count * aAllConstituents.Count + 9
                    If aOptimizeConstituents IsNot Nothing Then lRowsNeeded += aOptimizeConstituents.Count
                    lSpecWorksheet.Expand(lRowsNeeded)
                End If

                For Each lSubBasin As String In aSelectedSubbasins
                    If aSelectedSubbasins.Count > 1 Then
                        lSubCount += 1
                        Logger.Progress("Writing Constituents for subbasin " & lSubBasin, lSubCount, aSelectedSubbasins.Count)
                    End If
                    GetBmpracRchIds(lSubBasin, " ", lBmpracID, lRchID)
                    ' aAllConstituents and aConstituentBmpNames are parallel lists: entry i of one
                    ' goes with entry i of the other.
                    For iConstituent As Integer = 0 To aAllConstituents.Count - 1
                        Dim lConstituent As String = aAllConstituents(iConstituent)
                        Dim lConstituentBmpName As String = aConstituentBmpNames(iConstituent)
                        Dim lPSand, lPSilt, lPClay, lISand, lISilt, lIClay As Double
                        GetSandSiltClayPartitions(lConstituent, lPSand, lPSilt, lPClay, lISand, lISilt, lIClay)
                        iRow += 1
                        iCol = ConstituentColumns.Rchres : .Cells(iRow, iCol) = lSubBasin
                        iCol = ConstituentColumns.Constituent : .Cells(iRow, iCol) = lConstituent
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUCI)
                        End If
                        iCol = ConstituentColumns.NameInBmpDatabase : .Cells(iRow, iCol) = lConstituentBmpName
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorBMPDB)
                        End If
                        iCol = ConstituentColumns.Multiplier : .Cells(iRow, iCol) = GetConstituentMultiplierToPounds(lConstituent)
                        ' Pervious and impervious multipliers are looked up by reach number, for
                        ' BMPRAC subbasins as well.
                        iCol = ConstituentColumns.MultPervious : .Cells(iRow, iCol) = GetConstituentMultiplierLink(lRchID, lConstituent, False)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUser)
                        End If
                        iCol = ConstituentColumns.MultImpervious : .Cells(iRow, iCol) = GetConstituentMultiplierLink(lRchID, lConstituent, True)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUser)
                        End If
                        Dim lRemoval As Double = 0.0
                        ' Target removal comes from the BMP at the BMPRAC number when there is
                        ' one, otherwise from the one at the reach number.
                        If lBmpracID > 0 Then
                            lRemoval = GetBmpRemoval(GetBMP(lBmpracID), lConstituent)
                        Else
                            lRemoval = GetBmpRemoval(GetBMP(lRchID), lConstituent)
                        End If
                        iCol = ConstituentColumns.TargetRemovalFraction : .Cells(iRow, iCol) = DoubleToString(lRemoval, 10, "0.########", Nothing, "#", 5)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUser)
                        End If
                        iCol = ConstituentColumns.PerviousSand : .Cells(iRow, iCol) = DoubleToString(lPSand, 10, "0.########", Nothing, "#", 5)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUCI)
                        End If
                        iCol = ConstituentColumns.PerviousSilt : .Cells(iRow, iCol) = DoubleToString(lPSilt, 10, "0.########", Nothing, "#", 5)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUCI)
                        End If
                        iCol = ConstituentColumns.PerviousClay : .Cells(iRow, iCol) = DoubleToString(lPClay, 10, "0.########", Nothing, "#", 5)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUCI)
                        End If
                        iCol = ConstituentColumns.ImpSand : .Cells(iRow, iCol) = DoubleToString(lISand, 10, "0.########", Nothing, "#", 5)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUCI)
                        End If
                        iCol = ConstituentColumns.ImpSilt : .Cells(iRow, iCol) = DoubleToString(lISilt, 10, "0.########", Nothing, "#", 5)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUCI)
                        End If
                        iCol = ConstituentColumns.ImpClay : .Cells(iRow, iCol) = DoubleToString(lIClay, 10, "0.########", Nothing, "#", 5)
                        If lLaunchExcel Then
                            ProcessCell(lSpecWorksheet, .Cells(iRow, iCol), "", pCellColorUCI)
                        End If
                    Next
                Next
                iRow += 1 : .Cells(iRow, 1) = SectionEnd & SectionConstituents
                iRow += 1

                ' The Optimize section is written only when targets are given.
                If aOptimizeConstituents IsNot Nothing AndAlso aOptimizeConstituents.Count > 0 Then
                    iRow += 1 : .Cells(iRow, 1) = SectionOptimize
                    iRow += 1
                    iCol = 0
                    For Each lColumn As String In [Enum].GetNames(GetType(OptimizeColumns))
                        iCol += 1
                        .Cells(iRow, iCol) = lColumn
                    Next
                    For Each lOptimize As String() In aOptimizeConstituents
                        Dim lOptimizeReach As String = lOptimize(0)
                        ' A target applies when its reach is "all", or a numeric reach among the
                        ' selected subbasins; other targets are dropped.
                        If lOptimizeReach = "all" OrElse (IsNumeric(lOptimizeReach) AndAlso aSelectedSubbasins.Contains(lOptimizeReach)) Then
                            iRow += 1
                            .Cells(iRow, OptimizeColumns.Rchres) = lOptimizeReach
                            .Cells(iRow, OptimizeColumns.Exceedance) = lOptimize(1)
                            .Cells(iRow, OptimizeColumns.NameInBmpDatabase) = lOptimize(2)
                            Dim lStartDate As Date
                            Dim lEndDate As Date
                            With UCIFile.GlobalBlock
                                ' DateTime rejects hour 24. A 24:00 start is therefore advanced
                                ' one hour with TIMADD and its hour forced to 0 before the date is
                                ' built, and the end date is handled the same way.
                                If .SDate(3) = 24 Then
                                    Dim lDate() As Integer = {.SDate(0), .SDate(1), .SDate(2), .SDate(3), .SDate(4), .SDate(5)}
                                    Dim lNextDate(5) As Integer
                                    TIMADD(lDate, atcTimeUnit.TUHour, 1, 1, lNextDate)
                                    lNextDate(3) = 0
                                    lStartDate = New DateTime(lNextDate(0), lNextDate(1), lNextDate(2), lNextDate(3), lNextDate(4), lNextDate(5))
                                Else
                                    lStartDate = New DateTime(.SDate(0), .SDate(1), .SDate(2), .SDate(3), .SDate(4), .SDate(5))
                                End If
                                If .EDate(3) = 24 Then
                                    Dim lDate() As Integer = {.EDate(0), .EDate(1), .EDate(2), .EDate(3), .EDate(4), .EDate(5)}
                                    Dim lNextDate(5) As Integer
                                    TIMADD(lDate, atcTimeUnit.TUHour, 1, 1, lNextDate)
                                    lNextDate(3) = 0
                                    lEndDate = New DateTime(lNextDate(0), lNextDate(1), lNextDate(2), lNextDate(3), lNextDate(4), lNextDate(5))
                                Else
                                    lEndDate = New DateTime(.EDate(0), .EDate(1), .EDate(2), .EDate(3), .EDate(4), .EDate(5))
                                End If
                            End With
                            ' Element 3, when present, overrides the start date. Split on slash,
                            ' dash, space and colon, its parts are read as year, month, day and an
                            ' optional hour, and the end defaults to one day later; "2001/07/15"
                            ' gives 2001-07-15 to 2001-07-16. Other part counts keep the UCI
                            ' dates.
                            If lOptimize.Length > 3 Then
                                Dim lStartParts() As String = lOptimize(3).Split("/"c, "-"c, " "c, ":"c)
                                Select Case lStartParts.Length
                                    Case Is > 3
                                        lStartDate = New DateTime(CInt(lStartParts(0)), CInt(lStartParts(1)), CInt(lStartParts(2)), CInt(lStartParts(3)), 0, 0)
                                        lEndDate = lStartDate.AddDays(1)
                                    Case 3
                                        lStartDate = New DateTime(CInt(lStartParts(0)), CInt(lStartParts(1)), CInt(lStartParts(2)))
                                        lEndDate = lStartDate.AddDays(1)
                                End Select
                            End If
                            ' Element 4 overrides the end date, parsed the same way.
                            If lOptimize.Length > 4 Then
                                Dim lEndParts() As String = lOptimize(4).Split("/"c, "-"c, " "c, ":"c)
                                Select Case lEndParts.Length
                                    Case Is > 3
                                        lEndDate = New DateTime(CInt(lEndParts(0)), CInt(lEndParts(1)), CInt(lEndParts(2)), CInt(lEndParts(3)), 0, 0)
                                    Case 3
                                        lEndDate = New DateTime(CInt(lEndParts(0)), CInt(lEndParts(1)), CInt(lEndParts(2)))
                                End Select
                            End If
                            ' Only the date is written, so any hour given is not kept in the file.
                            .Cells(iRow, OptimizeColumns.StartDate) = lStartDate.ToString("yyyy-MM-dd")
                            .Cells(iRow, OptimizeColumns.EndDate) = lEndDate.ToString("yyyy-MM-dd")
                        End If
                    Next
                    iRow += 1 : .Cells(iRow, 1) = SectionEnd & SectionOptimize
                End If

                If lLaunchExcel Then
                    ' Widths are set in characters from the longest names written, where any were.
                    If lLongestBmpName > 0 Then .Columns(LandUseColumns.BMPName).ColumnWidth = lLongestBmpName
                    If lLongestLandUseName > 0 Then .Columns(LandUseColumns.LandUseName).ColumnWidth = lLongestLandUseName
                    ' Area and unit columns are sized to fit their content.
                    .Columns("D:H").AutoFit()
                End If
            End With
        Catch ex As Exception
            ' On a build failure the new workbook is closed unsaved, the COM references are
            ' released and no save is attempted.
            If lLaunchExcel Then
                If lSpecWorksheet IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(lSpecWorksheet)
                    Catch

                    End Try
                    lSpecWorksheet = Nothing
                End If

                If lExcelUserSpecFile IsNot Nothing Then
                    Try
                        lExcelUserSpecFile.Close(False)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(lExcelUserSpecFile)
                    Catch

                    End Try
                    lExcelUserSpecFile = Nothing
                End If
            End If

            ' The message doubles as the return value; control skips the save and goes straight to
            ' the return.
            Logger.Dbg("Could not save Specification File:  " & aSaveAs & vbCrLf & ex.Message)
            lAns = "Could not save Specification File:  " & aSaveAs & vbCrLf & ex.Message
            GoTo lDoneSaving
        End Try
        'Done populating the workbook
        Dim bmpfilename As String = Nothing
        ' Kept so that a retry can reopen the same database after disposing of it.
        If Not BMPSpreadsheet Is Nothing Then
            bmpfilename = BMPSpreadsheet.Filename
        End If
        Dim lAnsSavedName As String = aSaveAs.Trim
        ' The target folder is created first. In Excel mode the extension then becomes
        ' atcWorkbook.ExcelDefaultExtension, while text mode keeps ".txt".
        MkDirPath(IO.Path.GetDirectoryName(lAnsSavedName))
        Try
            If lLaunchExcel Then
                lAnsSavedName = System.IO.Path.ChangeExtension(aSaveAs, atcWorkbook.ExcelDefaultExtension)
                ' Closing with True saves under the new name and closes the workbook in one call.
                lExcelUserSpecFile.Close(True, lAnsSavedName, Nothing)
            Else
                lAnsSavedName = System.IO.Path.ChangeExtension(aSaveAs, ".txt")
                lSpecWorksheet.SaveAs(lAnsSavedName)
            End If
        Catch ex As Exception
            ' Retry disposes and reopens the BMP spreadsheet, then rebuilds everything from
            ' lSaveAs. Cancel returns the failure message instead of the intended name.
            Dim lResponse As MsgBoxResult = Logger.Msg(aSaveAs & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Exit Excel if open, then use Task Manager to end Excel processes", _
                                                        MsgBoxStyle.RetryCancel, "Could not save specification file")
            If lResponse = MsgBoxResult.Retry Then
                If Not BMPSpreadsheet Is Nothing Then
                    BMPSpreadsheet.Dispose()
                    BMPSpreadsheet = New clsBMPSpreadsheet(bmpfilename)
                End If
                ' Finally runs as control leaves through this GoTo, so the old COM references are
                ' released before the rebuild.
                GoTo lSaveAs
            End If
            lAnsSavedName = "Could not save Specification File:  " & aSaveAs & vbCrLf & ex.Message
        Finally
            ' Runs after every save attempt, whether it worked or not. It releases the Excel COM
            ' objects this method created and ends the progress display.
            If lLaunchExcel Then
                If lSpecWorksheet IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(lSpecWorksheet)
                    Catch

                    End Try
                    lSpecWorksheet = Nothing
                End If

                If lExcelUserSpecFile IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(lExcelUserSpecFile)
                    Catch

                    End Try
                    lExcelUserSpecFile = Nothing
                End If
            End If
            Logger.Progress("", 1, 1)
        End Try
        ' Either the saved path or the failure message set in the Catch.
        lAns = lAnsSavedName
lDoneSaving:
        Return lAns
    End Function

    'Number of F-MAX BMP Units = largest whole number of BMP units that can fit in the available land area, based on BMP area and Footprint area
    Private Shared Function ComputeMaxUnits(ByVal aFootprintArea As Double, ByVal aDDArea As Double, ByVal aArea As Double) As Double
        ' Example: aArea 10, aDDArea 2 and aFootprintArea 0.5 give Floor(Min(5, 20)) = 5
        ' units. A size that is zero or negative is left out of the limit, and with both
        ' non-positive the result is 0.
        If aFootprintArea > 0.0 AndAlso aDDArea > 0.0 Then
            ' Callers store the result in Integer variables; it is already whole, so the
            ' conversion changes nothing.
            Return Math.Floor(Math.Min(aArea / aDDArea, aArea / aFootprintArea))
        ElseIf aDDArea > 0.0 Then
            Return Math.Floor(aArea / aDDArea)
        ElseIf aFootprintArea > 0.0 Then
            Return Math.Floor(aArea / aFootprintArea)
        Else
            Return 0.0
        End If
    End Function

    ''' <summary>
    ''' Returns True for every pair when no allowed list is given. Otherwise the land use is
    ''' shortened to its first character plus the text from its first colon, and "BMP:short" must be
    ''' in the list. For example, "Pxyz:Forest" becomes "P:Forest" and is checked as
    ''' "Pond:P:Forest". A land-use name without a colon makes Substring throw.
    ''' </summary>
    Private Shared Function BMPIsSuitable(ByVal aBMPName As String, ByVal aLandUseName As String, ByVal aAllowedBMPLanduses As List(Of String)) As Boolean
        If aAllowedBMPLanduses Is Nothing OrElse aAllowedBMPLanduses.Count = 0 Then Return True
        Dim shortLU = aLandUseName.Substring(0, 1) & aLandUseName.Substring(aLandUseName.IndexOf(":"))
        Return aAllowedBMPLanduses.Contains(aBMPName & ":" & shortLU)
    End Function

    ''' <summary>
    ''' Find BMPs in aExistingBmpConnections that have aBMPName as their downstream reach,
    ''' for each found bmp, repeat search with that bmp as the downstream element
    ''' This recursive approach allows BMP trains in any topological configuration
    ''' </summary>
    ''' <param name="aBMPName"></param>
    ''' <param name="aExistingBmpConnections"></param>
    ''' <param name="aBmpsAlreadyUpstream"></param>
    ''' <remarks></remarks>
    Private Shared Sub AddBmpsAlreadyUpstream(ByVal aBMPName As String, _
                                              ByVal aExistingBmpConnections As atcCollection, _
                                              ByRef aBmpsAlreadyUpstream As List(Of String))
        ' Keys of aExistingBmpConnections are upstream BMPs; each value is the BMP that key drains
        ' to.
        Dim lBmpsCurrentlyUpstream As New List(Of String)
        For iBmp As Integer = aExistingBmpConnections.Count - 1 To 0 Step -1
            If aExistingBmpConnections.ItemByIndex(iBmp) = aBMPName Then
                lBmpsCurrentlyUpstream.Add(aExistingBmpConnections.Keys(iBmp))
            End If
        Next
        ' Recurses into each direct upstream BMP before adding aBMPName, so the list ends with
        ' aBMPName after all BMPs draining into it. The recursion ends because
        ' BMPDownstreamDefault never links a BMP to one already upstream of it, so the links form
        ' no loop.
        For Each priorBmp As String In lBmpsCurrentlyUpstream
            AddBmpsAlreadyUpstream(priorBmp, aExistingBmpConnections, aBmpsAlreadyUpstream)
        Next
        aBmpsAlreadyUpstream.Add(aBMPName)
    End Sub

    Private Shared Function BMPDownstreamDefault(ByVal aBMPName As String, ByVal aSelectedBMPs As List(Of String), _
                                                 ByVal aBMPTrains As List(Of String), ByVal aExistingBmpConnections As atcCollection) As String
        ' Returns "Outlet" unless a train lists a selected BMP that is not already upstream of
        ' aBMPName. The first such BMP is chosen, and the link is recorded in
        ' aExistingBmpConnections, where later calls see it.
        Dim lDefaultDownstreamBMP As String = "Outlet"
        If aBMPTrains Is Nothing OrElse aBMPTrains.Count = 0 Then Return lDefaultDownstreamBMP
        Dim lBmpsAlreadyUpstream As New List(Of String)
        AddBmpsAlreadyUpstream(aBMPName, aExistingBmpConnections, lBmpsAlreadyUpstream)
        Dim lBMPname As String
        For Each lBMPtrain As String In aBMPTrains
            ' StartsWith is a prefix test, so a train for a BMP whose name begins with aBMPName is
            ' read as well.
            If lBMPtrain.StartsWith(aBMPName) Then
                ' InStr is 1-based, so Substring of its result drops everything up to and
                ' including the first colon.
                lBMPtrain = lBMPtrain.Substring(InStr(lBMPtrain, ":"))
                ' StrRetRem returns the next name and shortens lBMPtrain; the loop ends when the
                ' text is used up or a name is taken.
                While lBMPtrain.Length > 0
                    lBMPname = StrRetRem(lBMPtrain)
                    If aSelectedBMPs.Contains(lBMPname) Then
                        If Not lBmpsAlreadyUpstream.Contains(lBMPname) Then
                            ' Example: with no links yet and a train of A that lists B, A gets B
                            ' and A to B is stored. A later train of B that lists A is then
                            ' refused, since A is upstream of B, and B keeps Outlet.
                            aExistingBmpConnections.Add(aBMPName, lBMPname)
                            lDefaultDownstreamBMP = lBMPname
                            ' Exit For leaves the While and the For Each together, so only the
                            ' first acceptable name of the first matching train is used.
                            Exit For
                        End If
                    End If
                End While
            End If
        Next
        Return lDefaultDownstreamBMP
    End Function

    ''' <summary>
    ''' Applies one Excel setting to one cell. With empty aParm it fills the cell with aColor;
    ''' otherwise it writes aParm as the formula or number format named by aSetting. Any Excel error
    ''' is swallowed and returns False, which the callers here ignore.
    ''' </summary>
    Private Shared Function ProcessCell(ByVal aWorksheet As Worksheet, ByVal aCell As Range, Optional ByVal aParm As String = "", _
                                     Optional ByVal aColor As Integer = -99, Optional ByVal aSetting As String = "FORMULA") As Boolean
        Try
            With aWorksheet
                If String.IsNullOrEmpty(aParm) Then
                    With .Range(aCell, aCell)
                        ' Border color, style and weight are read before the fill and written back
                        ' after it.
                        Dim lBorderColor = .Borders.Color
                        Dim lBorderLineStyle = .Borders.LineStyle
                        Dim lBorderWeight = .Borders.Weight
                        .Interior.Color = aColor
                        .Borders.Color = lBorderColor
                        .Borders.LineStyle = lBorderLineStyle
                        .Borders.Weight = lBorderWeight
                    End With
                Else
                    ' An aSetting other than these two names does nothing.
                    Select Case aSetting
                        Case "FORMULA"
                            .Range(aCell, aCell).Formula = aParm
                        Case "NUMBERFORMAT"
                            .Range(aCell, aCell).NumberFormat = aParm
                    End Select
                End If
            End With
            Return True
        Catch ex As Exception
            ' A failed Excel call leaves the cell as it was while the build goes on.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the subbasin IDs in the BMPs section and builds pSubbasinStartPos from the first row
    ''' of each ID, so ReadBMPIDs can start there. Integer IDs are stored as Integer and BMPRAC IDs
    ''' as their full text. Only the first row of each ID is kept, so each subbasin's rows must be
    ''' grouped together.
    ''' </summary>
    Public Function ReadSubbasins() As atcCollection
        Logger.Status("Reading Subbasins")

        Dim Subbasins As New atcCollection
        Dim lSubbasin As Integer

        Dim lInBmpSection As Boolean = False
        Dim lExpectedEndOfBMPs As String = SectionEnd & SectionBMPs
        Dim lReachID As String

        Dim lMaxRow As Integer
        Dim lCount As Integer = 0
        With SpecificationWorksheet
            lMaxRow = .MaxRow
            ' The initial bound is 100 slots per worksheet row, at most 32000; 50 rows give 5000.
            pSubbasinStartPosMax = Math.Min(pSubbasinStartPosMaxMax, lMaxRow * 100)
            ReDim pSubbasinStartPos(pSubbasinStartPosMax)

            ' Rows before the BMPs marker are passed over. The marker row only switches the flag,
            ' after its own checks.
            For lRow As Integer = 1 To .MaxRow
                lReachID = .Value(lRow, 1)

                If Not lReachID Is Nothing Then
                    ' Scanning stops at the first row whose column 1 is exactly the END BMPs
                    ' marker.
                    If lReachID.Equals(lExpectedEndOfBMPs) Then 'we should not come to this
                        Exit For
                    End If

                    If lInBmpSection = True Then
                        Try

                            ' The header row, whose column 1 is "Rchres", is not an ID.
                            If Not lReachID.Equals(BMPColumnTitle(BMPColumns.Rchres)) Then
                                If Integer.TryParse(lReachID, lSubbasin) Then
                                    If Not Subbasins.Contains(lSubbasin) Then
                                        Subbasins.Add(lSubbasin)

                                        ' IDs at or above 32000 are listed but not indexed.
                                        If lSubbasin < pSubbasinStartPosMaxMax Then
                                            If lSubbasin >= pSubbasinStartPosMax Then
                                                ' An ID beyond the bound grows the array to twice
                                                ' the ID, at most 32000, keeping its entries; ID
                                                ' 6000 with bound 5000 gives 12000.
                                                pSubbasinStartPosMax = Math.Min(pSubbasinStartPosMaxMax, lSubbasin * 2)
                                                ReDim Preserve pSubbasinStartPos(pSubbasinStartPosMax)
                                            End If
                                            pSubbasinStartPos(lSubbasin) = lRow
                                        End If

                                    End If
                                ElseIf lReachID.StartsWith("BMPRAC ") Then
                                    ' BMPRAC IDs are indexed by their BMPRAC number, which is 0
                                    ' when it does not parse.
                                    Dim lBmpracID As Integer = -1
                                    Dim lRchID As Integer = -1
                                    GetBmpracRchIds(lReachID, " ", lBmpracID, lRchID)

                                    If Not Subbasins.Contains(lReachID) Then
                                        Subbasins.Add(lReachID)

                                        If lBmpracID < pSubbasinStartPosMaxMax Then
                                            If lBmpracID >= pSubbasinStartPosMax Then
                                                pSubbasinStartPosMax = Math.Min(pSubbasinStartPosMaxMax, lBmpracID * 2)
                                                ReDim Preserve pSubbasinStartPos(pSubbasinStartPosMax)
                                            End If
                                            pSubbasinStartPos(lBmpracID) = lRow
                                        End If

                                    End If
                                End If
                            End If
                        Catch
                            'Continue processing after an unimportant error
                        End Try
                    End If

                    If lReachID.Equals(SectionBMPs) Then
                        lInBmpSection = True
                    End If
                End If
                lCount += 1
                Logger.Progress(lCount, lMaxRow)
            Next
        End With
        Logger.Progress("", lMaxRow, lMaxRow)
        Subbasins.SortByValue()
        Return Subbasins
    End Function


    ''' <summary>
    ''' Maps constituent name to BMP database name for the Constituents rows, read from just below
    ''' the Constituents marker up to END Constituents. For rows with an integer ID, the ID text
    ''' must equal aSubbasin.
    ''' </summary>
    Public Function ReadConstituents(ByVal aSubbasin As String) As atcCollection
        'Get constituents used in specification file
        Dim lConstituents As New atcCollection
        Dim lInConstituentSection As Boolean = False

        Dim Lastrow As Integer = SpecificationWorksheet.MaxRow

        Dim lSubID As String = ""
        Dim lConstituent As String = ""
        Dim lBMPname As String = ""

        ' The marker row is found through the SectionStartRow cache.
        Dim lFirstRowConstituents As Integer = SectionStartRow(SectionConstituents) + 1

        For lRow As Integer = lFirstRowConstituents To Lastrow

            Dim lcStatus As String
            lcStatus = SpecificationWorksheet.Value(lRow, ConstituentColumns.Rchres)

            If Not lcStatus Is Nothing Then
                If lcStatus.Equals("END Constituents") Then
                    Exit For 'all constituents have been seen
                Else

                    If Not lcStatus.Equals(ConstituentColumnTitle(ConstituentColumns.Rchres)) Then
                        ' ToString on an empty cell throws, so rows missing any of the three
                        ' values are skipped.
                        Try
                            lSubID = SpecificationWorksheet.Value(lRow, ConstituentColumns.Rchres).ToString
                            lConstituent = SpecificationWorksheet.Value(lRow, ConstituentColumns.Constituent).ToString
                            lBMPname = SpecificationWorksheet.Value(lRow, ConstituentColumns.NameInBmpDatabase).ToString
                        Catch
                            Continue For
                        End Try

                        Dim lSubIDInt As Integer
                        If Integer.TryParse(lSubID, lSubIDInt) Then 'Prior to BMPRAC
                            ' This is a text comparison, so "07" does not match "7".
                            If lSubID = aSubbasin Then
                                lConstituents.Add(lConstituent, lBMPname)
                            End If
                        Else
                            If Not String.IsNullOrEmpty(lSubID) AndAlso lSubID.StartsWith("BMPRAC") Then
                                lConstituents.Add(lConstituent, lBMPname)
                            End If
                        End If
                    End If

                    If lcStatus.Equals(SectionConstituents) Then
                        lInConstituentSection = True
                    End If
                End If
            End If
        Next 'Read Constituents row
        Return lConstituents
    End Function


    ''' <summary>
    ''' Returns the pervious or impervious multiplier from the first Constituents row whose reach
    ''' number is aSubbasin and whose constituent is aConstituent. It returns 1.0 when no row
    ''' matches or when the header row lacks the MultImpervious title.
    ''' </summary>
    Public Function ReadMultiplierLink(ByVal aSubbasin As Integer, ByVal aConstituent As String, ByVal aImpervious As Boolean) As Double
        Dim lInConstituentSection As Boolean = False

        Dim Lastrow As Integer = SpecificationWorksheet.MaxRow

        Dim lFirstRowConstituents As Integer = SectionStartRow(SectionConstituents) + 1

        For lRow As Integer = lFirstRowConstituents To Lastrow

            Dim lcStatus As String
            lcStatus = SpecificationWorksheet.Value(lRow, ConstituentColumns.Rchres)

            If Not lcStatus Is Nothing Then
                If lcStatus.Equals("END Constituents") Then
                    Exit For 'all constituents have been seen
                Else

                    If lcStatus.Equals(ConstituentColumnTitle(ConstituentColumns.Rchres)) Then
                        ' A header whose MultImpervious cell holds other text returns 1.0 at once,
                        ' without reading any data rows.
                        If SpecificationWorksheet.Value(lRow, ConstituentColumns.MultImpervious) <> ConstituentColumnTitle(ConstituentColumns.MultImpervious) Then
                            Return 1.0
                        End If
                    Else
                        Dim lSubID As String = SpecificationWorksheet.Value(lRow, ConstituentColumns.Rchres)
                        Dim lSubIDInt As Integer
                        Dim lBmpracID As Integer = -1
                        ' For BMPRAC IDs, only the reach number part is compared with aSubbasin.
                        If Not Integer.TryParse(lSubID, lSubIDInt) Then 'Prior to BMPRAC
                            GetBmpracRchIds(lSubID, " ", lBmpracID, lSubIDInt)
                        End If

                        If lSubIDInt = aSubbasin Then
                            If SpecificationWorksheet.Value(lRow, ConstituentColumns.Constituent) = aConstituent Then
                                If aImpervious Then
                                    ' Double.Parse throws on a blank or non-numeric multiplier
                                    ' cell.
                                    Return Double.Parse(SpecificationWorksheet.Value(lRow, ConstituentColumns.MultImpervious))
                                Else
                                    Return Double.Parse(SpecificationWorksheet.Value(lRow, ConstituentColumns.MultPervious))
                                End If
                            End If
                        End If
                    End If

                    If lcStatus.Equals(SectionConstituents) Then
                        lInConstituentSection = True
                    End If
                End If
            End If
        Next 'Read Constituents row
        Return 1.0
    End Function

    ''' <summary>
    ''' Fills the six fractions from the first Constituents row that matches the subbasin and
    ''' constituent, treating underscores and spaces in subbasins alike. With no match, the ByRef
    ''' values are left as passed. On a match, a cell that does not parse sets its value to 0, since
    ''' TryParse writes 0 on failure.
    ''' </summary>
    Public Sub ReadSandSiltClayPartitions(ByVal aSubbasin As String, ByVal aConstituent As String, _
                                          ByRef aPSand As Double, ByRef aPSilt As Double, ByRef aPClay As Double, _
                                          ByRef aISand As Double, ByRef aISilt As Double, ByRef aIClay As Double)
        Dim lInConstituentSection As Boolean = False

        Dim Lastrow As Integer = SpecificationWorksheet.MaxRow

        Dim lFirstRowConstituents As Integer = SectionStartRow(SectionConstituents) + 1

        For lRow As Integer = lFirstRowConstituents To Lastrow

            Dim lcStatus As String
            lcStatus = SpecificationWorksheet.Value(lRow, ConstituentColumns.Rchres)

            If Not lcStatus Is Nothing Then
                If lcStatus.Equals("END Constituents") Then
                    Exit Sub
                Else
                    If Not lcStatus.Equals(ConstituentColumnTitle(ConstituentColumns.Rchres)) Then

                        Dim lSubID As String = ""
                        Dim lNameInBMPDB As String = ""
                        Dim lConsID As String = ""

                        Try
                            lSubID = SpecificationWorksheet.Value(lRow, ConstituentColumns.Rchres).ToString
                            lConsID = SpecificationWorksheet.Value(lRow, ConstituentColumns.Constituent).ToString
                            lNameInBMPDB = SpecificationWorksheet.Value(lRow, ConstituentColumns.NameInBmpDatabase).ToString
                        Catch
                            Continue For
                        End Try

                        If lSubID.Replace("_", " ") = aSubbasin.Replace("_", " ") AndAlso _
                             lConsID = aConstituent Then
                            Double.TryParse(SpecificationWorksheet.Value(lRow, ConstituentColumns.PerviousSand), aPSand)
                            Double.TryParse(SpecificationWorksheet.Value(lRow, ConstituentColumns.PerviousSilt), aPSilt)
                            Double.TryParse(SpecificationWorksheet.Value(lRow, ConstituentColumns.PerviousClay), aPClay)
                            Double.TryParse(SpecificationWorksheet.Value(lRow, ConstituentColumns.ImpSand), aISand)
                            Double.TryParse(SpecificationWorksheet.Value(lRow, ConstituentColumns.ImpSilt), aISilt)
                            Double.TryParse(SpecificationWorksheet.Value(lRow, ConstituentColumns.ImpClay), aIClay)
                            Exit For
                        End If
                    End If

                    If lcStatus.Equals(SectionConstituents) Then
                        lInConstituentSection = True
                    End If
                End If
            End If
        Next 'Read Constituents row
    End Sub

    ''' <summary>
    ''' Lists, in first-seen order and without repeats, the BMPName-column names in the BMPs section
    ''' whose DDAREA in the BMP database is a positive number. A row whose lookup yields no such
    ''' value adds nothing, and any error on a row skips it.
    ''' </summary>
    Public Function ReadBMPNames() As List(Of String)
        Dim lBMPNames As New List(Of String)
        Dim lInBMPSection As Boolean = False
        Dim Lastrow As Integer = SpecificationWorksheet.MaxRow
        Dim lExpectedEndOfBMPs As String = SectionEnd & SectionBMPs
        For lRow As Integer = 1 To Lastrow

            Dim lcStatus As String
            lcStatus = SpecificationWorksheet.Value(lRow, 1)

            If Not lcStatus Is Nothing AndAlso lcStatus.Equals(lExpectedEndOfBMPs) Then
                Exit For 'all BMPs have been seen
            End If

            If lInBMPSection Then
                Try
                    Dim lBMPName As String = SpecificationWorksheet.Value(lRow, BMPColumns.BMPName)
                    Dim lDDAtext As String = BMPSpreadsheet.GetColumnValue(clsBMPSpreadsheet.eColumn.DDAreaImpervious, "BMPNAME", lBMPName, "DDAREA")
                    Dim lDDA As Double = 0.0
                    Double.TryParse(lDDAtext, lDDA)
                    If lDDA > 0.0 Then
                        AddUnique(lBMPNames, lBMPName)
                    End If
                Catch
                End Try
            End If

            ' The flag is set after the row is handled, so the marker row itself is not read as a
            ' BMP.
            If Not String.IsNullOrEmpty(lcStatus) AndAlso lcStatus.Equals(SectionBMPs) Then
                lInBMPSection = True
            End If

            Logger.Progress(lRow, Lastrow)
        Next 'Read Constituents row
        Return lBMPNames
    End Function

    ''' <summary>
    ''' Returns the rows strictly between the aSectionName marker and its END marker, each as a list
    ''' of every column's text with SkipColumnZero at index 0. With aFirstField Nothing, every row
    ''' with a non-blank column 1 is returned, header included. Otherwise only rows whose column 1
    ''' equals aFirstField, with spaces and underscores treated alike, are returned. A missing
    ''' section gives an empty list.
    ''' </summary>
    Public Function ReadSection(ByVal aSectionName As String, ByVal aFirstField As String) As List(Of List(Of String))
        Dim lValuesList As New List(Of List(Of String))
        Dim lInSection As Boolean = False
        Dim LastRow As Integer = SpecificationWorksheet.MaxRow
        Dim LastColumn As Integer = SpecificationWorksheet.MaxColumn
        Dim lcStatus As String
        For lRow As Integer = 1 To LastRow
            lcStatus = SpecificationWorksheet.Value(lRow, 1)
            If Not lcStatus Is Nothing Then
                If lcStatus.Equals(SectionEnd & aSectionName) Then
                    Exit For 'all constituents have been seen
                End If
                If lInSection = True Then
                    If aFirstField Is Nothing OrElse lcStatus.Replace(" ", "_") = aFirstField.Replace(" ", "_") Then
                        Dim lValues As New List(Of String)
                        lValues.Add(SkipColumnZero)
                        For iColumn As Integer = 1 To LastColumn
                            Try
                                ' A cell that throws is returned as empty text, so every list has
                                ' MaxColumn plus one entries.
                                lValues.Add(SpecificationWorksheet.Value(lRow, iColumn))
                            Catch
                                lValues.Add("")
                            End Try
                        Next
                        lValuesList.Add(lValues)
                    End If
                End If
                If lcStatus.Equals(aSectionName) Then
                    lInSection = True
                End If
            Else
                'empty cell - blank row
            End If
        Next
        Return lValuesList
    End Function

    ''' <summary>
    ''' Returns the first row whose column 1 is exactly aSectionName, or -1. Found rows stay cached
    ''' until Close; a missing section is not cached, so each call for it rescans the sheet.
    ''' </summary>
    Public Function SectionStartRow(ByVal aSectionName As String) As Integer
        If pSectionStartRow Is Nothing Then
            pSectionStartRow = New atcUtility.atcCollection
        Else
            If pSectionStartRow.Keys.Contains(aSectionName) Then
                Return pSectionStartRow.ItemByKey(aSectionName)
            End If
        End If
        Dim lLastRow = SpecificationWorksheet.MaxRow
        For lRow As Integer = 1 To lLastRow
            Dim lcStatus As String = SpecificationWorksheet.Value(lRow, 1)
            If Not lcStatus Is Nothing AndAlso lcStatus.Equals(aSectionName) Then
                pSectionStartRow.Add(aSectionName, lRow)
                Return lRow
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Column 2 of the section's marker row, such as the UCI path beside "UCI"; empty text when the
    ''' section is absent.
    ''' </summary>
    Public Function ReadSimpleValue(ByVal aSectionName As String) As String
        Dim lRow As Integer = SectionStartRow(aSectionName)
        If lRow > 0 Then
            Return SpecificationWorksheet.Value(lRow, 2)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Writes one input file per selected subbasin, as aSaveInFolder\name\name.inp, where name is
    ''' the subbasin made fit for a file name with spaces turned to underscores. Returns True only
    ''' when no ApplicationException was raised and every selected subbasin got its file. Subbasins
    ''' missing from the specification, or skipped after a failed delete, count against that.
    ''' </summary>
    Public Function WriteInputTextFiles(ByVal aSelectedSubbasins As atcCollection, ByVal aRewriteTimeseries As Boolean, ByVal aSaveInFolder As String) As Boolean
        Dim errmsg As String = ""
        Dim lFilesDone As Integer = 0
        Dim lWriteCount As Integer = 0

        ' This also rebuilds the subbasin row index that ReadBMPIDs uses.
        Dim lAllSubbasins As atcCollection = ReadSubbasins()

        For Each lsubbasin As String In aSelectedSubbasins
            Dim lBmpracID As Integer = -1
            Dim lRchID As Integer = -1
            GetBmpracRchIds(lsubbasin, " ", lBmpracID, lRchID)

            ' A subbasin matches by its full ID or by its reach number as an Integer.
            If lAllSubbasins.Contains(lsubbasin) OrElse lAllSubbasins.Contains(lRchID) Then
                Dim lsubName As String = SafeFilename(lsubbasin, "_").Replace(" ", "_")
                Dim lOutLocation As String = IO.Path.Combine(aSaveInFolder, lsubName)
                Dim lsubInpFile As String = IO.Path.Combine(lOutLocation, lsubName & ".inp")
                ' Rewriting timeseries clears the whole folder; otherwise only the old input file
                ' is removed and other files stay. A failed delete skips the subbasin.
                If aRewriteTimeseries Then
                    'Delete old subbasin directory
                    If Not TryDelete(lOutLocation, True) Then
                        Logger.Msg("Unable to delete existing folder, skipping subbasin " & vbCrLf & lOutLocation, "Write Input")
                        Continue For
                    End If
                Else
                    'delete only inp file
                    If Not TryDelete(lsubInpFile, True) Then
                        Logger.Msg("Unable to delete existing inp file, skipping subbasin " & vbCrLf & lOutLocation, "Write Input")
                        Continue For
                    End If
                End If

                'recreate subbasin directory
                MkDirPath(lOutLocation)

                Logger.Status("Writing SUSTAINOPT input for reach " & lsubbasin)
                Using pl As New ProgressLevel(False, aSelectedSubbasins.Count = 1)
                    Try
                        Dim lInputFile As New InputFile(BMPSpreadsheet, lsubbasin)
                        Dim lRelLandUsePath As String
                        ' In compile-data-only mode, land responses are read from a folder named
                        ' for the subbasin inside the land-responses folder next to aSaveInFolder;
                        ' otherwise they come from the subbasin's Input folder.
                        If CompileResults = eCompileResults.CompileDataOnly Then
                            lRelLandUsePath = IO.Path.Combine(IO.Path.GetDirectoryName(aSaveInFolder), "HSPFLandResponses", lsubName) ' Hspf output file needed 2 level up from current Excel file
                        Else
                            lRelLandUsePath = IO.Path.Combine(lOutLocation, "Input")
                        End If
                        Dim lClimate As String = "0"
                        ' "Daily" passes "1", a tab and the climate file path; any other value
                        ' passes "0".
                        If ReadSimpleValue(SectionClimate) = "Daily" Then
                            lClimate = "1" & vbTab & IO.Path.Combine(lRelLandUsePath, "CLIMATE.txt")
                        End If
                        lInputFile.WriteInputTextFile(lsubInpFile, Me, lRelLandUsePath, IO.Path.Combine(lOutLocation, "Output"), lClimate)

                        ' A file counts as written only when it exists afterwards.
                        If MapWinUtility.modFile.FileExists(lsubInpFile, False, True) Then
                            lFilesDone += 1
                            Logger.Dbg("Wrote SUSTAINOPT input for subbasin " & lsubName & " to file " & vbCrLf & lsubInpFile, "Enhanced BMP Tool", "Ok")
                        Else
                            Logger.MsgCustom("Did NOT write SUSTAINOPT input for subbasin " & lsubName & " to file " & vbCrLf & lsubInpFile, "Enhanced BMP Tool", "Ok")
                        End If
                    Catch ex As ApplicationException
                        ' Only ApplicationException is collected, and its message is shown once
                        ' after all subbasins; other exceptions propagate.
                        errmsg &= ex.Message & vbCrLf
                    End Try
                End Using
            End If
            If aSelectedSubbasins.Count > 1 Then
                lWriteCount += 1
                Logger.Progress(lWriteCount, aSelectedSubbasins.Count)
            End If
        Next 'each aSelectedSubbasins

        If errmsg.Length > 0 Then
            Logger.Msg(errmsg, "Write SUSTAINOPT Input")
            Return False
        Else
            Return (lFilesDone = aSelectedSubbasins.Count)
        End If
    End Function

    ''' <summary>
    ''' Splits an ID into BMPRAC and reach numbers, both -1 for empty input. A plain integer sets
    ''' only the reach: "42" gives -1 and 42. An ID starting with BMPRAC is split on aDelim, with
    ''' token 1 as the BMPRAC number and token 3 as the reach; tokens BMPRAC, 7, x, 3 give 7 and 3.
    ''' TryParse writes 0 on failure, so other text leaves the reach at 0 and a token that fails to
    ''' parse gives 0. Too few tokens make the array index throw.
    ''' </summary>
    Public Shared Sub GetBmpracRchIds(ByVal aID As String, ByVal aDelim As String, ByRef aBmpracID As Integer, ByRef aRchID As Integer)
        aBmpracID = -1
        aRchID = -1
        If Not String.IsNullOrEmpty(aID) Then
            If Not Integer.TryParse(aID, aRchID) Then
                If aID.StartsWith("BMPRAC") Then
                    Dim BMPRACarray() As String = aID.Split(aDelim)
                    If Integer.TryParse(BMPRACarray(1), aBmpracID) Then
                        Integer.TryParse(BMPRACarray(3), aRchID)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds input files laid out as WriteInputTextFiles writes them: in each direct subfolder, a
    ''' file named after the subfolder with .inp. A folder that does not exist gives an empty list.
    ''' </summary>
    Public Shared Function ExistingInpFiles(ByVal aRunFolder As String) As List(Of String)
        Dim lOldInpFiles As New List(Of String)
        If IO.Directory.Exists(aRunFolder) Then
            For Each subdir As String In IO.Directory.GetDirectories(aRunFolder)
                Dim lInpFilename As String = IO.Path.Combine(subdir, IO.Path.GetFileName(subdir) & ".inp")
                If IO.File.Exists(lInpFilename) Then
                    lOldInpFiles.Add(lInpFilename)
                End If
            Next
        End If
        Return lOldInpFiles
    End Function

    ''' <summary>
    ''' Returns CleanFileName cleaned up if previously saved with multiple .bmpspec suffixes
    ''' </summary>
    ''' <param name="aFileName"></param>
    ''' <returns></returns>
    Public Shared Function CleanFileName(ByVal aFileName As String) As String
        ' Each pass replaces non-overlapping pairs, so "a.bmpspec.bmpspec.bmpspec" becomes
        ' "a.bmpspec.bmpspec" and then "a.bmpspec".
        Do While aFileName IsNot Nothing AndAlso aFileName.Contains(".bmpspec.bmpspec")
            aFileName = aFileName.Replace(".bmpspec.bmpspec", FileExtension)
        Loop
        Return aFileName
    End Function

End Class
