' Loads a scenario folder of five tab-based input tables, optimization report files and a metadata
' file, then builds an in-memory watershed of subbasins, land uses, constituents and BMPs from
' those tables. Open must run first: it fills the tables and sets Folder, which GetUCIFilename
' also reads. SetupWatershed then walks the tables in a fixed order, each pass attaching objects
' to ones made by an earlier pass. The query functions Subbasins, Constituents, LandUses,
' LandUseArea, AllowedBMPs and GetBMPEffectiveness read the tables directly rather than the built
' watershed, and each moves its table's current-record cursor.
Option Explicit On

Imports atcUtility
Imports MapWinUtility
Imports System.IO

Public Class clsPostProcessorScenario
    ''' <summary>
    ''' The values line up with the positions of the matching tables in AllTables, from LanduseAreas
    ''' at 0 to BMPSpecs at 4.
    ''' </summary>
    Enum InputTabs
        LanduseAreas = 0
        LanduseLoads = 1
        SubbasinLoads = 2
        BMPEffect = 3
        BMPSpecs = 4
    End Enum

    ''' <summary>
    ''' The integer array lists the 1-based positions of the numeric header columns; here 4 and 5
    ''' are the drainage and footprint area columns.
    ''' </summary>
    Public LanduseAreasTable As New clsInputTable _
    ("LandUseAreas.txt", _
     New String() {"Subbasin", "LandUseCode", "LandUseName", "Drainage Area (ac)", "Footprint Area (ac)"}, _
     New Integer() {4, 5})

    Public LanduseLoadsTable As New clsInputTable _
    ("LandUseLoads.txt", _
     New String() {"Subbasin", "LandUseCode", "LandUseName", "Constituent", "UnitAreaLoad", "Units"}, _
     New Integer() {5})

    Public SubbasinLoadsTable As New clsInputTable _
    ("SubbasinLoads.txt", _
     New String() {"Subbasin", "Constituent", "CurrentTotalLoad", "TargetTotalLoad", "Units"}, _
     New Integer() {3, 4})

    Public BMPEffectivenessTable As New clsInputTable _
    ("BMPEffectiveness.txt", _
     New String() {"Subbasin", "LandUseCode", "BMP", "Constituent", "UnitBMPLoadReduction"}, _
     New Integer() {5})

    Public BMPSpecsTable As New clsInputTable _
    ("BMPSpecs.txt", _
     New String() {"BMP", "DDAREA (ac)", "Footprint Area (ac)", "CostConstruction ($)", "CostOM ($)"}, _
     New Integer() {2, 3, 4, 5})

    Public OptimalResults As New clsOptimalResults

    Public Metadata As New atcCollection

    ''' <summary>
    ''' Field initializers run in declaration order, so the five tables already exist when this
    ''' array is filled; Open iterates it to load them all.
    ''' </summary>
    Public AllTables() As clsInputTable = _
    {LanduseAreasTable, _
     LanduseLoadsTable, _
     SubbasinLoadsTable, _
     BMPEffectivenessTable, _
     BMPSpecsTable}

    ''' <summary>
    ''' Column positions and operators for FindMatch: the two-column set keys on subbasin and
    ''' land-use code, and the four-column set adds BMP and constituent for effectiveness lookups.
    ''' </summary>
    Private Match2() As Integer = {1, 2}
    Private Match4() As Integer = {1, 2, 3, 4}
    Private Equal2() As String = {"=", "="}
    Private Equal4() As String = {"=", "=", "=", "="}

    Public Watershed As New clsWatershed

    Public Folder As String
    Public MapFileName As String = ""

    ''' <summary>
    ''' Template BMP specs keyed by name, filled from BMPSpecsTable; land uses receive clones of
    ''' these, not the templates themselves.
    ''' </summary>
    Private BMPs As Generic.Dictionary(Of String, clsBMPSpec)
    ''' <summary>
    ''' Tables must be read in this order. BMP specs come first because effectiveness rows copy them
    ''' by name. Subbasins and land uses are created only from the areas table, and the load and
    ''' effectiveness passes silently skip rows whose subbasin, land use or BMP spec is not already known.
    ''' </summary>
    Public Sub SetupWatershed()
        ' The dictionary is created only once, so a later call keeps earlier specs, and the name
        ' check below skips repeats.
        If BMPs Is Nothing Then BMPs = New Generic.Dictionary(Of String, clsBMPSpec)

        With BMPSpecsTable
            .CurrentRecord = 1
            While Not .EOF
                ' Rows whose first field begins with "#" are comment rows and are skipped in every
                ' pass.
                If Not .Value(1).StartsWith("#") Then
                    If Not BMPs.ContainsKey(.Value(1)) Then
                        Dim lBMP As New clsBMPSpec
                        lBMP.ID = -99
                        lBMP.Name = .Value(1)
                        ' TryParse leaves a field at 0 when its text is blank or not numeric, so a
                        ' bad spec value does not stop the load.
                        Double.TryParse(.Value(2), lBMP.DDArea)
                        Double.TryParse(.Value(3), lBMP.FootPrint)
                        Double.TryParse(.Value(4), lBMP.Construction)
                        Double.TryParse(.Value(5), lBMP.OperationMaint)
                        BMPs.Add(.Value(1), lBMP)
                    End If
                End If
                .MoveNext()
            End While
        End With

        With LanduseAreasTable
            .CurrentRecord = 1
            While Not .EOF
                If Not .Value(1).StartsWith("#") Then
                    ' A subbasin is created on the first row carrying its ID; Integer.Parse throws
                    ' if the ID text is not a whole number.
                    Dim lSubbasin As clsSubbasin = Watershed.GetSubbasin(.Value(1))
                    If lSubbasin Is Nothing Then
                        lSubbasin = New clsSubbasin
                        Watershed.Subbasins.Add(lSubbasin)
                        lSubbasin.ID = Integer.Parse(.Value(1))
                    End If

                    Dim lLanduse As clsLanduse = lSubbasin.GetLanduse(.Value(2))
                    ' Only the first row for a subbasin and land-use pair is kept; later
                    ' duplicates are ignored. Unlike the spec pass, Double.Parse throws on a
                    ' non-numeric area.
                    If lLanduse Is Nothing Then
                        Dim lNewLanduse As New clsLanduse
                        lNewLanduse.SubbasinID = lSubbasin.ID
                        lNewLanduse.Subbasin = lSubbasin
                        lNewLanduse.sID = .Value(2)
                        lNewLanduse.sType = .Value(3)
                        lNewLanduse.Area = Double.Parse(.Value(4))
                        lNewLanduse.AreaBMP = Double.Parse(.Value(5))
                        lSubbasin.Landuses.Add(lNewLanduse)
                    End If
                End If
                .MoveNext()
            End While
        End With

        With LanduseLoadsTable
            .CurrentRecord = 1
            While Not .EOF
                If Not .Value(1).StartsWith("#") Then
                    Dim lSubbasin As clsSubbasin = Watershed.GetSubbasin(.Value(1))
                    If Not lSubbasin Is Nothing Then
                        Dim lLanduse As clsLanduse = lSubbasin.GetLanduse(.Value(2))
                        If Not lLanduse Is Nothing Then
                            ' Each land use holds at most one constituent per name, with its
                            ' unit-area load from column 5; a row for an unknown subbasin or land
                            ' use is dropped.
                            Dim lConstituent As clsConstituent = lLanduse.GetConstituent(.Value(4))
                            If lConstituent Is Nothing Then
                                lConstituent = New clsConstituent
                                lConstituent.Name = .Value(4)
                                lConstituent.LoadOriginalUnitArea = Double.Parse(.Value(5))
                                lConstituent.Landuse = lLanduse
                                lConstituent.Unit = .Value(6)
                                lLanduse.Constituents.Add(lConstituent)
                            End If
                        End If
                    End If
                End If
                .MoveNext()
            End While
        End With

        With SubbasinLoadsTable
            .CurrentRecord = 1
            While Not .EOF
                If Not .Value(1).StartsWith("#") Then
                    Dim lSubbasin As clsSubbasin = Watershed.GetSubbasin(.Value(1))
                    If Not lSubbasin Is Nothing Then
                        ' Subbasin constituents are separate objects from land-use ones and carry
                        ' the current and target totals for the whole subbasin.
                        Dim lConstituent As clsConstituent = lSubbasin.GetConstituent(.Value(2))
                        If lConstituent Is Nothing Then
                            lConstituent = New clsConstituent
                            lSubbasin.Constituents.Add(lConstituent)
                            lConstituent.Name = .Value(2)
                            lConstituent.LoadCurrent = Double.Parse(.Value(3))
                            lConstituent.LoadTarget = Double.Parse(.Value(4))
                            ' The unit is set from column 5 only when the new constituent does not
                            ' already carry one.
                            If String.IsNullOrEmpty(lConstituent.Unit) Then lConstituent.Unit = .Value(5)
                        End If
                    End If
                End If
                .MoveNext()
            End While
        End With

        With BMPEffectivenessTable
            .CurrentRecord = 1
            While Not .EOF
                If Not .Value(1).StartsWith("#") Then
                    Dim lUnitBMPLoadReduction As Double
                    ' A row is skipped before any lookup when its reduction is not numeric or is
                    ' zero or negative, so "0" or "n/a" attach nothing.
                    If Double.TryParse(.Value(5), lUnitBMPLoadReduction) AndAlso lUnitBMPLoadReduction > 0 Then
                        Dim lSubbasin As clsSubbasin = Watershed.GetSubbasin(.Value(1))
                        If Not lSubbasin Is Nothing Then
                            Dim lLanduse As clsLanduse = lSubbasin.GetLanduse(.Value(2))
                            ' The BMP must also be named in the specs table; otherwise the row is
                            ' dropped even if the subbasin and land use exist.
                            If Not lLanduse Is Nothing AndAlso BMPs.ContainsKey(.Value(3)) Then
                                Dim lBMP As clsBMPSpec = lLanduse.GetBMPByName(.Value(3))
                                ' The first matching row gives the land use its own clone of the
                                ' template spec; later rows for the same pair reuse that clone to
                                ' add constituents.
                                If lBMP Is Nothing Then
                                    ' ContainsKey was checked above, so this lookup finds the
                                    ' template.
                                    lBMP = GetBMPByName(.Value(3))
                                    lBMP = lBMP.Clone(False)
                                    lBMP.Landuse = lLanduse
                                    lLanduse.BMPs.Add(lBMP)
                                End If

                                ' One reduction per constituent per land-use BMP; the first row
                                ' wins.
                                Dim lConstituent As clsConstituent = lBMP.GetConstituent(.Value(4))
                                If lConstituent Is Nothing Then
                                    lConstituent = New clsConstituent
                                    lConstituent.Name = .Value(4)
                                    lConstituent.UnitBMPLoadReduction = lUnitBMPLoadReduction
                                    lBMP.Constituents.Add(lConstituent)
                                End If
                            End If
                        End If
                    End If
                End If
                .MoveNext()
            End While
        End With

    End Sub

    ''' <summary>
    ''' Linear search over the templates by Name, returning Nothing when no name matches; the
    ''' dictionary key is the same name.
    ''' </summary>
    Private Function GetBMPByName(ByVal aName As String) As clsBMPSpec
        For Each bmp As clsBMPSpec In BMPs.Values
            If bmp.Name = aName Then
                Return bmp
            End If
        Next
        Return Nothing
    End Function


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Distinct subbasin IDs in file order, so IDs 3, 3, 5 give {3, 5}; CInt throws on a
    ''' non-numeric ID.
    ''' </summary>
    Public Function Subbasins() As Generic.List(Of Integer)
        Dim lSubBasins As New List(Of Integer)
        With LanduseAreasTable
            .CurrentRecord = 1
            While Not .EOF
                If Not .Value(1).StartsWith("#") Then 'a comment row, as in SetupWatershed
                    Dim lID As Integer = CInt(.Value(1))
                    If Not lSubBasins.Contains(lID) Then lSubBasins.Add(lID)
                End If
                .CurrentRecord += 1
            End While
        End With
        Return lSubBasins
    End Function

    ''' <summary>
    ''' Looks in SubbasinLoadsTable for all constituents considered for this subbasin
    ''' </summary>
    ''' <param name="aSubBasin">Subbasin to get constituents for</param>
    Public Function Constituents(ByVal aSubBasin As Integer) As Generic.List(Of String)
        ' FindFirst searches column 1 from lRow; restarting one past each hit makes the loop stop
        ' when no later row matches. A comment row cannot match because a number's text never
        ' begins with "#".
        Dim lConstituents As New List(Of String)
        With SubbasinLoadsTable
            Dim lRow As Integer = 1
            While .FindFirst(1, CStr(aSubBasin), lRow, -1)
                If Not lConstituents.Contains(.Value(2)) Then lConstituents.Add(.Value(2))
                lRow = .CurrentRecord + 1
            End While
        End With
        Return lConstituents
    End Function

    ''' <summary>
    ''' Same search as Constituents, run on the areas table, collecting distinct land-use codes.
    ''' </summary>
    Public Function LandUses(ByVal aSubBasin As Integer) As Generic.List(Of String)
        Dim lLandUses As New List(Of String)
        With LanduseAreasTable
            Dim lRow As Integer = 1
            While .FindFirst(1, CStr(aSubBasin), lRow, -1)
                If Not lLandUses.Contains(.Value(2)) Then lLandUses.Add(.Value(2))
                lRow = .CurrentRecord + 1
            End While
        End With
        Return lLandUses
    End Function
    ''' <summary>
    ''' Returns the drainage area from column 4 of the first row matching both keys, or 0 when none
    ''' matches, so a missing pair and a zero area look the same.
    ''' </summary>
    Public Function LandUseArea(ByVal aSubBasin As Integer, ByVal aLandUseCode As String) As Double
        Dim lMatchString() As String = {aSubBasin.ToString, aLandUseCode}
        With LanduseAreasTable
            If .FindMatch(Match2, Equal2, lMatchString, False, 1, -1) Then
                Return CDbl(.Value(4))
            End If
        End With
        Return 0
    End Function

    ''' <summary>
    ''' Collects every BMP named for the pair in the effectiveness table, whatever its reduction
    ''' value and whether or not it is in the specs table, unlike the filtering in SetupWatershed.
    ''' </summary>
    Public Function AllowedBMPs(ByVal aSubBasin As Integer, ByVal aLandUseCode As String) As Generic.List(Of String)
        Dim lAllowedBMPs As New List(Of String)

        Dim lMatchString() As String = {aSubBasin.ToString, aLandUseCode}
        With BMPEffectivenessTable
            Dim lRow As Integer = 1
            While .FindMatch(Match2, Equal2, lMatchString, False, lRow, -1)
                If Not lAllowedBMPs.Contains(.Value(3)) Then lAllowedBMPs.Add(.Value(3))
                lRow = .CurrentRecord + 1
            End While
        End With
        Return lAllowedBMPs

    End Function
    ''' <summary>
    ''' Returns column 5 of the first row matching all four keys, or 0 when none does; CDbl throws
    ''' on non-numeric text, where SetupWatershed would skip that row.
    ''' </summary>
    Public Function GetBMPEffectiveness(ByVal aSubBasin As Integer, ByVal aLandUseCode As String, ByVal aBMP As String, ByVal aConstituent As String) As Double
        Dim lMatchString() As String = {aSubBasin.ToString, aLandUseCode, aBMP, aConstituent}
        With BMPEffectivenessTable
            If .FindMatch(Match4, Equal4, lMatchString, False, 1, -1) Then
                Return CDbl(.Value(5))
            End If
        End With
        Return 0

    End Function
    Public Sub Open(ByVal aFolder As String)
        Folder = aFolder
        MapFileName = IO.Path.Combine(Folder, "Subbasins.png")

        For Each lTable As clsInputTable In AllTables
            lTable.Open(Folder)
        Next

        ' Counts are cleared once, then every report file is opened in turn, first the top-level
        ' SustainOpt_Report files and then any .txt in the SustainOpt_Report subfolder, so results
        ' from all of them accumulate.
        OptimalResults.OptimalNumber.Clear()
        For Each lFilename As String In IO.Directory.GetFiles(Folder, "SustainOpt_Report*.txt")
            OptimalResults.Open(lFilename)
        Next
        If IO.Directory.Exists(IO.Path.Combine(Folder, "SustainOpt_Report")) Then
            For Each lFilename As String In IO.Directory.GetFiles(IO.Path.Combine(Folder, "SustainOpt_Report"), "*.txt")
                OptimalResults.Open(lFilename)
            Next
        End If

        ' Each metadata line is split on tabs and kept only with exactly two fields, so a value
        ' holding a tab is dropped; a line whose Add throws is logged and skipped so the rest
        ' still load.
        Metadata.Clear()
        Dim lMetadataFileName As String = IO.Path.Combine(Folder, "Metadata.txt")
        If IO.File.Exists(lMetadataFileName) Then
            For Each lLine As String In IO.File.ReadAllLines(lMetadataFileName)
                Dim lFields() As String = lLine.Split(vbTab)
                If lFields.Length = 2 Then
                    Try
                        Metadata.Add(lFields(0), lFields(1))
                    Catch
                        Logger.Dbg("Unable to add metadata: " & lLine)
                    End Try
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Any earlier UCI entry is removed first so a stale list never survives a failed search. It
    ''' returns False when Folder does not exist or holds no .uci file; otherwise it stores the full
    ''' paths under "UCI" and returns True.
    ''' </summary>
    Public Function GetUCIFilename() As Boolean
        Metadata.RemoveByKey("UCI")
        Dim lUCIFileNames As New List(Of String)
        If Not IO.Directory.Exists(Folder) Then
            Return False
        Else
            Dim lFolderInfo As New DirectoryInfo(Folder)
            Dim lFiles As FileInfo() = lFolderInfo.GetFiles("*.uci")

            If lFiles.Count = 0 Then
                Return False
            Else
                For Each lFile As FileInfo In lFiles
                    lUCIFileNames.Add(lFile.FullName)
                Next
                Metadata.Add("UCI", lUCIFileNames)
                Return True
            End If

        End If
    End Function

End Class
