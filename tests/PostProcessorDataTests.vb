Imports PostProcessorData
Imports Xunit

Public Class PostProcessorDataTests
    ''' <summary>Writes a compiled folder the way the compile job appends its tables.</summary>
    Private Shared Function MakeCompiledFolder() As String
        ' A new, uniquely named folder for each call keeps the tables of one test apart from those
        ' of the others.
        Dim lFolder As String = IO.Path.Combine(IO.Path.GetTempPath, "Compiled" & Guid.NewGuid.ToString("N"))
        Dim lScenario As New clsPostProcessorScenario
        With lScenario
            ' Each table's FullPath is pointed into the folder before any row is appended, so
            ' AppendLine writes its rows there.
            For Each lTable As clsInputTable In .AllTables
                lTable.FullPath = IO.Path.Combine(lFolder, lTable.BaseFileName)
            Next
            .LanduseAreasTable.AppendLine(12, "P_101" & vbTab & "Forest", "100", "100")
            .LanduseAreasTable.AppendLine(12, "I_101" & vbTab & "Urban", "20", "20")
            ' This is a second row for the same subbasin and land use; the reader keeps the first,
            ' so the forest area stays 100 and not 999.
            .LanduseAreasTable.AppendLine(12, "P_101" & vbTab & "Forest", "999", "999")
            ' Subbasin 13 gets an area but no loads, so it is listed with no constituents; the
            ' '#14' row below is skipped, which leaves two subbasins.
            .LanduseAreasTable.AppendLine(13, "P_101" & vbTab & "Forest", "50", "5")
            .LanduseAreasTable.AppendLine("#14", "P_101" & vbTab & "Forest", "50", "5") 'commented out
            .LanduseLoadsTable.AppendLine(12, "P_101", "Forest", "SED", 0.25, "t/ac/yr")
            .LanduseLoadsTable.AppendLine("#12", "I_101", "Urban", "SED", 1.5, "t/ac/yr")
            .SubbasinLoadsTable.AppendLine(12, "SED", 55, 30, "t/yr")
            .SubbasinLoadsTable.AppendLine(12, "NO3N", 4, 3, "lb/yr")
            .BMPEffectivenessTable.AppendLine(12, "P_101", "BioRetention", "SED", 0.4)
            .BMPEffectivenessTable.AppendLine(12, "P_101", "BioRetention", "NO3N", 0.1)
            ' Swale's zero reduction keeps it out of the built watershed, yet AllowedBMPs still
            ' lists it for I_101.
            .BMPEffectivenessTable.AppendLine(12, "I_101", "Swale", "SED", 0)
            .BMPEffectivenessTable.AppendLine(12, "I_101", "BioRetention", "SED", 0.7)
            .BMPEffectivenessTable.AppendLine(12, "P_101", "Pond", "SED", 0.2) 'no spec row
            .BMPSpecsTable.AppendLine("BioRetention", 0.5, 0.02, 1000, 50)
            ' This repeats a spec name: its values of 9 are dropped, and BioRetention keeps the
            ' construction cost of 1000 from the row above.
            .BMPSpecsTable.AppendLine("BioRetention", 9, 9, 9, 9)
            .BMPSpecsTable.AppendLine("Swale", 1, 0.1, 200, 10)
        End With
        ' Metadata.txt holds one tab-separated key and value, plus a line without a tab that is
        ' not read in, which leaves a count of 1.
        IO.File.WriteAllText(IO.Path.Combine(lFolder, "Metadata.txt"), "UCI" & vbTab & "C:\model\sample.uci" & vbCrLf & "Note without value" & vbCrLf)
        ' From this report text OptimalResults takes the unit count, here 3, keyed by the
        ' subbasin, a tab and the BMP name before the colon.
        IO.File.WriteAllText(IO.Path.Combine(lFolder, "SustainOpt_Report.txt"), _
            "Subbasin 12:" & vbLf & "SED: Target=40% Actual=45%   Target Met" & vbLf & "BMP Implementation Summary" & vbLf & _
            "BioRetention_P_101-BioRetention-P_101:  Number of units=3;  Area = 1.5ac" & vbLf & "Total Cost $3000" & vbLf)
        Return lFolder
    End Function

    <Fact>
    Public Sub OpenBuildsWatershedFromCompiledTables()
        Dim lScenario As New clsPostProcessorScenario
        lScenario.Open(MakeCompiledFolder)
        ' SetupWatershed builds the subbasin, land use and BMP objects from the tables that Open
        ' read; the table queries in the next test need only Open.
        lScenario.SetupWatershed()

        Assert.Equal(2, lScenario.Watershed.Subbasins.Count)
        Dim lSubbasin As clsSubbasin = lScenario.Watershed.GetSubbasin("12")
        Assert.Equal(2, lSubbasin.Landuses.Count)
        Dim lForest As clsLanduse = lSubbasin.GetLanduse("P_101")
        Assert.Equal("Forest", lForest.sType)
        Assert.Equal(100, lForest.Area) 'the repeated row does not replace the first
        Assert.Equal(0.25, lForest.GetConstituent("SED").LoadOriginalUnitArea)
        Assert.Empty(lSubbasin.GetLanduse("I_101").Constituents) 'row commented out with #
        Assert.Equal(30, lSubbasin.GetConstituent("SED").LoadTarget)
        Assert.Equal("lb/yr", lSubbasin.GetConstituent("NO3N").Unit)

        Dim lBMP As clsBMPSpec = lForest.GetBMPByName("BioRetention")
        Assert.Equal(1000, lBMP.Construction) 'the first spec row of a name is kept
        Assert.Same(lForest, lBMP.Landuse)
        Assert.Equal(2, lBMP.Constituents.Count)
        Dim lUrbanBMP As clsBMPSpec = lSubbasin.GetLanduse("I_101").GetBMPByName("BioRetention")
        Assert.NotSame(lBMP, lUrbanBMP) 'each land use has its own copy
        Assert.Equal(0.7, lUrbanBMP.GetConstituent("SED").UnitBMPLoadReduction)
        Assert.Null(lSubbasin.GetLanduse("I_101").GetBMPByName("Swale")) 'zero reduction is skipped
        Assert.Null(lForest.GetBMPByName("Pond"))

        Assert.Equal(3, CInt(lScenario.OptimalResults.OptimalNumber.ItemByKey("12" & vbTab & "BioRetention_P_101-BioRetention-P_101")))
        Assert.Equal("C:\model\sample.uci", lScenario.Metadata.ItemByKey("UCI"))
        Assert.Equal(1, lScenario.Metadata.Count)
    End Sub

    <Fact>
    Public Sub TableQueriesAnswerFromCompiledTables()
        Dim lScenario As New clsPostProcessorScenario
        lScenario.Open(MakeCompiledFolder)

        ' Subbasins and land uses come back in the order of their first rows, with the
        ' commented-out 14 left out.
        Assert.Equal({12, 13}, lScenario.Subbasins.ToArray)
        Assert.Equal({"SED", "NO3N"}, lScenario.Constituents(12).ToArray)
        Assert.Empty(lScenario.Constituents(13))
        Assert.Equal({"P_101", "I_101"}, lScenario.LandUses(12).ToArray)
        Assert.Equal(50, lScenario.LandUseArea(13, "P_101"))
        ' A land use missing from a subbasin gives an area of 0 rather than an error.
        Assert.Equal(0, lScenario.LandUseArea(13, "I_101"))
        Assert.Equal({"Swale", "BioRetention"}, lScenario.AllowedBMPs(12, "I_101").ToArray)
        Assert.Equal(0.1, lScenario.GetBMPEffectiveness(12, "P_101", "BioRetention", "NO3N"))
        ' In the same way, a BMP with no effectiveness row for that land use gives 0.
        Assert.Equal(0, lScenario.GetBMPEffectiveness(12, "P_101", "Swale", "SED"))
    End Sub

    <Fact>
    Public Sub GetUCIFilenameListsModelFilesOfTheFolder()
        Dim lScenario As New clsPostProcessorScenario
        Dim lFolder As String = MakeCompiledFolder()
        lScenario.Open(lFolder)
        ' Metadata.txt named a UCI, but with no .uci file in the folder the call returns False and
        ' leaves no UCI entry.
        Assert.False(lScenario.GetUCIFilename)
        Assert.Null(lScenario.Metadata.ItemByKey("UCI"))

        IO.File.WriteAllText(IO.Path.Combine(lFolder, "a.uci"), "RUN")
        Assert.True(lScenario.GetUCIFilename)
        ' Once a .uci file exists, the entry becomes a list of full paths found in the folder, not
        ' the single string read from Metadata.txt.
        Assert.Equal({IO.Path.Combine(lFolder, "a.uci")}, CType(lScenario.Metadata.ItemByKey("UCI"), List(Of String)).ToArray)
    End Sub

    <Fact>
    Public Sub MissingTablesGiveAnEmptyWatershed()
        Dim lFolder As String = IO.Path.Combine(IO.Path.GetTempPath, "Empty" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(lFolder)
        Dim lScenario As New clsPostProcessorScenario
        ' A folder holding none of the tables opens without error; the watershed, the subbasin
        ' list and the effectiveness lookup all come back empty or 0.
        lScenario.Open(lFolder)
        lScenario.SetupWatershed()
        Assert.Empty(lScenario.Watershed.Subbasins)
        Assert.Empty(lScenario.Subbasins)
        Assert.Equal(0, lScenario.GetBMPEffectiveness(12, "P_101", "Swale", "SED"))
    End Sub
End Class
