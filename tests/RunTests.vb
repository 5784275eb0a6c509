Imports atcUtility
Imports belraRen
Imports MapWinUtility
Imports System.Windows.Forms
Imports Xunit

''' <summary>The jobs of the run window, through the calls its buttons make, on the sample model.</summary>
Public Class RunTests
    ''' <summary>Writes the sample specification and its SUSTAINOPT inputs as Write .inp does; returns the run folder.</summary>
    Friend Shared Function WriteSampleInputs(ByRef aSpec As clsSpecificationFile) As String
        Dim lFolder As String = SpecificationTests.UseSampleModel()
        NewMainForm.Dispose() 'registers the data plugins
        ' The specification is written next to the sample model and loaded, and its settings below
        ' are changed in memory before the inputs are written.
        aSpec = New clsSpecificationFile(SpecificationTests.WriteSampleSpecification(IO.Path.Combine(lFolder, "sample.bmpspec.txt")))
        aSpec.CompileResults = 0
        aSpec.OptimizationMode = 2
        Dim lRunFolder As String = IO.Path.Combine(lFolder, "sample_Run")
        ' The run folder, sample_Run beside the model, is where the later tests look for the 12
        ' subfolder and the reports.
        Assert.True(aSpec.WriteInputTextFiles(aSpec.ReadSubbasins, True, lRunFolder))
        Return lRunFolder
    End Function

    <Fact>
    Public Sub WriteInputsWritesCardsAndLandTimeseries()
        Dim lSpec As clsSpecificationFile = Nothing
        Dim lRunFolder As String = WriteSampleInputs(lSpec)
        lSpec.Close() 'Edit: a row inserted near the top and no NO3N reduction; Finished Editing; written again to minimize cost
        Dim lRows As List(Of String) = IO.File.ReadAllLines(lSpec.Filename).ToList
        ' FindIndex locates the row of subbasin 12 for NO3N by its leading fields, and
        ' String.Replace then turns every tab-bounded 0.3 in that row into 0.
        Dim lNO3N As Integer = lRows.FindIndex(Function(aRow) aRow.StartsWith("12" & vbTab & "NO3N" & vbTab))
        lRows(lNO3N) = lRows(lNO3N).Replace(vbTab & "0.3" & vbTab, vbTab & "0" & vbTab)
        ' An empty row after the first line checks that reading the file again copes with a blank
        ' line near the top.
        lRows.Insert(1, "")
        IO.File.WriteAllLines(lSpec.Filename, lRows)
        lSpec.Open(lSpec.Filename)
        lSpec.OptimizationMode = 1
        ' Deleting the earlier run folder makes every file checked below a product of this second
        ' write.
        IO.Directory.Delete(lRunFolder, True)
        Assert.True(lSpec.WriteInputTextFiles(lSpec.ReadSubbasins, True, lRunFolder))
        Dim lInp() As String = IO.File.ReadAllLines(IO.Path.Combine(lRunFolder, "12", "12.inp"))
        ' Like keeps lines such as 'c705 ...' (a c, then 7 or 8, two digits and a space), and
        ' Substring(1, 3) leaves '705'.
        Dim lCards As List(Of String) = lInp.Where(Function(aLine) aLine Like "c[78]## *").Select(Function(aLine) aLine.Substring(1, 3)).ToList
        ' These are the cards expected under mode 1, in file order; a missing, extra or reordered
        ' card fails the comparison.
        Assert.Equal({"700", "705", "710", "715", "725", "735", "765", "790", "795", "800", "805", "810", "815"}, lCards.ToArray)
        Assert.Contains("2000" & vbTab & "1" & vbTab & "10", lInp) 'end date from the model
        Assert.Contains("2" & vbTab & "SED" & vbTab & "2000" & vbTab & "0" & vbTab & "0" & vbTab & "0.0" & vbTab & "0.0" & vbTab & "0.0", lInp)
        Assert.Contains("2" & vbTab & "BioRetention_P_101" & vbTab & "BIORETENTION" & vbTab & "50" & vbTab & "0" & vbTab & "0.5" & vbTab & "1" & vbTab & "0", lInp)
        Assert.Contains("1" & vbTab & "NUMUNIT" & vbTab & "0" & vbTab & "40" & vbTab & "4", lInp)
        Assert.Contains("1000" & vbTab & "2" & vbTab & "1" & vbTab & "-99" & vbTab & "-99" & vbTab & "1" & vbTab & "60" & vbTab & "-99" & vbTab & "SED_AAL_%", lInp) 'SED is pollutant 2 of card 705

        Dim lLand() As String = IO.File.ReadAllLines(IO.Path.Combine(lRunFolder, "12", "Input", "Timeseries_P_101.txt"))
        ' Index 2 is the column heading line, below two other lines; the land columns follow the
        ' date and time columns.
        Assert.Equal("Year" & vbTab & "Month" & vbTab & "Day" & vbTab & "Hour" & vbTab & "Minute" & vbTab & "PERO" & vbTab & "AGWI" & vbTab & "POQUAL-NO3" & vbTab & "SOSED", lLand(2))
        Assert.Equal(3 + 240, lLand.Length) 'hourly over the ten days of the model
        Dim lClimate() As String = IO.File.ReadAllLines(IO.Path.Combine(lRunFolder, "12", "Input", "CLIMATE.txt"))
        Assert.All(lClimate.Skip(3), Sub(aRow) Assert.True(CDbl(aRow.Split(vbTab)(3)) < CDbl(aRow.Split(vbTab)(4)))) 'daily minimum, then maximum temperature

        ' This second path writes a single input file for subbasin 12 from the BMP spreadsheet
        ' into internal.inp, and only its True return is checked.
        Dim lInternal As New InputFile(ModuleUtility.BMPSpreadsheet, "12") With {.pLanduseSimulationOption = 1} 'land simulated by SUSTAINOPT
        Logger.Answers.Enqueue("Ok") 'would close an error message
        Assert.True(lInternal.WriteInputTextFile(IO.Path.Combine(lRunFolder, "internal.inp"), lSpec, lRunFolder, lRunFolder, "0"))
        ' Clearing the queue drops the answer when no message used it, so it cannot answer a
        ' message in a later test.
        Logger.Answers.Clear()
    End Sub
    <Fact>
    Public Sub RunSustainOptReportsTheCheapestSolutionMeetingTheTarget()
        Dim lSpec As clsSpecificationFile = Nothing
        Dim lRunFolder As String = WriteSampleInputs(lSpec)
        lSpec.Close() 'Edit, Finished Editing with no change
        ' Reopening the unchanged file leaves the specification as the run window would hold it
        ' after editing.
        lSpec.Open(lSpec.Filename)
        Dim lReport As String = RunSustainOpt(lRunFolder, lSpec)
        Assert.Contains("Subbasin 12:", lReport)
        ' The target of 40% is fixed, while the actual percent and the spacing before Target Met
        ' may vary.
        Assert.Matches("SED_AAL_%_1: Target=40% Actual=[0-9.]+%\s+Target Met", lReport)
        Assert.Matches("Number of units=[0-9]+;  Area = [0-9.]+ac", lReport)
        Assert.Contains("Total Cost $", lReport)
        Dim lBest() As String = IO.File.ReadAllLines(IO.Path.Combine(lRunFolder, "12", "Output", "BestSolutions.out.optimal"))
        Assert.Equal(3, lBest.Length) 'counts, headings and the one chosen solution
        ' At least one CECurve picture naming SED must be saved beside the solutions.
        Assert.True(IO.Directory.GetFiles(IO.Path.Combine(lRunFolder, "12", "Output"), "CECurve_*SED*.png").Length > 0)
    End Sub

    ''' <summary>Runs SUSTAINOPT for subbasin 12 as Run SUSTAINOPT does; returns the saved report.</summary>
    Private Shared Function RunSustainOpt(ByVal aRunFolder As String, ByVal aSpec As clsSpecificationFile) As String
        Dim lRun As New clsRun
        ' clsRun writes its report text into txtReport, as the last test reads back, so a box is
        ' supplied before running.
        lRun.txtReport = New RichTextBox
        Dim lSubbasins As New atcCollection
        lSubbasins.Add("12")
        Dim lReportFile As String = IO.Path.Combine(aRunFolder, "SustainOpt_Report.txt")
        ' The call must return 1 and save the report to lReportFile, which is returned whole for
        ' the caller's pattern checks.
        Assert.Equal(1, lRun.RunSustainOpt(aRunFolder, lReportFile, lSubbasins, ProgramFile("SUSTAINOPT.exe"), aSpec, 20))
        Return IO.File.ReadAllText(lReportFile)
    End Function

    <Fact>
    Public Sub RunHspfReportsConcentrationsOfTheOptimizedLoadsEachRound()
        Dim lSpec As clsSpecificationFile = Nothing
        Dim lRunFolder As String = WriteSampleInputs(lSpec)
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(ProgramFile("WinHSPFlt.exe"))
        For lRound As Integer = 1 To 2 'the run window closed and opened again
            ' Deleting the report first makes sure each round checks a report written in that
            ' round.
            IO.File.Delete(IO.Path.Combine(lRunFolder, "HSPF_Report.txt"))
            Using lForm As New BMPTool.frmRun
                lForm.Text = "Run SUSTAINOPT"
                lForm.SpecificationFile = lSpec
                Logger.Answers.Enqueue("Ok") 'Finished running SUSTAINOPT
                Click(lForm, "btnRunSustainopt_Click")
                Logger.Answers.Enqueue("Ok") 'HSPF report saved
                Click(lForm, "btnRunHSPF_Click")
            End Using
            ' An empty queue shows that both expected messages appeared and took their answers.
            Assert.Empty(Logger.Answers)
            Assert.Contains("END OF JOB", IO.File.ReadAllText(IO.Path.Combine(lRunFolder, "sample.ech")))
            Dim lUci As String = IO.File.ReadAllText(IO.Path.Combine(lRunFolder, "sample.SEBT.uci"))
            Assert.Contains("sample.SEBT.wdm", lUci)
            ' This is checked in each round: running HSPF a second time must not add another
            ' INFLOW NUIF1 line to the saved model.
            Assert.Equal(1, Text.RegularExpressions.Regex.Matches(lUci, "ENGL .*INFLOW NUIF1").Count) 'the optimized load added once
            Dim lReport As String = IO.File.ReadAllText(IO.Path.Combine(lRunFolder, "HSPF_Report.txt"))
            Dim lBMP As Double = CDbl(Text.RegularExpressions.Regex.Match(lReport, "Enhanced BMP Tool: SED = ([0-9.]+)").Groups(1).Value)
            Dim lOriginal As Double = CDbl(Text.RegularExpressions.Regex.Match(lReport, "Load Reduction Tool: SED = ([0-9.]+)").Groups(1).Value)
            ' For example, with an original SED of 10 the BMP value must lie between 0.01 and 6.
            Assert.InRange(lBMP, 0.01, lOriginal * 0.6) 'at least the 40% reduction the specification targets
        Next
    End Sub

    ''' <summary>Calls a button's Click handler as a click does.</summary>
    Private Shared Sub Click(ByVal aForm As Form, ByVal aHandler As String)
        ' GetMethod finds the private instance handler by name; a misspelt name returns Nothing,
        ' and Invoke then fails with NullReferenceException. The form is passed as sender, with
        ' empty event data.
        aForm.GetType.GetMethod(aHandler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(aForm, {aForm, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub RunRefusesInputsOlderThanTheSpecification()
        Dim lSpec As clsSpecificationFile = Nothing
        Dim lRunFolder As String = WriteSampleInputs(lSpec)
        ' Dating the specification a minute into the future makes it newer than every input
        ' written from it, which the run must refuse.
        IO.File.SetLastWriteTime(lSpec.Filename, Now.AddMinutes(1))
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(ProgramFile("SUSTAINOPT.exe"))
        Using lForm As New BMPTool.frmRun
            lForm.Text = "Run SUSTAINOPT"
            lForm.SpecificationFile = lSpec
            Assert.Equal(1, lForm.SelectedSubbasins.Count)
            ' This single answer closes the message that refuses the run; the Cancel result and
            ' the empty Output folder confirm that nothing ran.
            Logger.Answers.Enqueue("OK")
            Click(lForm, "btnRunSustainopt_Click")
            Assert.Equal(DialogResult.Cancel, lForm.DialogResult)
        End Using
        Assert.Empty(Logger.Answers)
        Assert.Empty(IO.Directory.GetFiles(IO.Path.Combine(lRunFolder, "12", "Output")))
    End Sub

    <Fact>
    Public Sub CompileWritesTablesThatThePostProcessorReadsEachTime()
        Dim lFolder As String = CopyToNewFolder()
        NewMainForm.Dispose() 'registers the data plugins
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(ProgramFile("SUSTAINOPT.exe"))
        Using lForm As New BMPTool.frmNewProject
            lForm.txtBMPDatabase.Text = IO.Path.Combine(lFolder, "BMPDatabase.xlsx")
            lForm.txtUCI.Text = IO.Path.Combine(lFolder, "sample.uci")
            lForm.txtSpecFile.Text = IO.Path.Combine(lFolder, "sample.bmpspec.xlsx")
            ' CompileMode is a private field, set by reflection so that the steps below run as a
            ' compile rather than an optimization.
            GetType(BMPTool.frmNewProject).GetField("CompileMode", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(lForm, True)
            For lStep As Integer = 0 To 4 'as Next does; the optimize step is skipped when compiling
                lForm.SetStep(lStep)
            Next
            ' Every subbasin and every BMP in the lists is checked before compiling.
            BMPTool.CheckAll(lForm.lstSubbasins, True)
            BMPTool.CheckAll(lForm.lstSelectBMPs, True)
            Logger.Answers.Enqueue("Ok")
            Click(lForm, "btnCompile_Click")
            Logger.Answers.Enqueue("Yes") 'compiled again: replace the folder
            Logger.Answers.Enqueue("Ok")
            Click(lForm, "btnCompile_Click")
        End Using
        Assert.Empty(Logger.Answers)

        Dim lScenario As New PostProcessorData.clsPostProcessorScenario
        ' Compile writes its tables under the model's name and Compiled inside the project folder,
        ' which is where Open reads them.
        lScenario.Open(IO.Path.Combine(lFolder, "sample", "Compiled"))
        lScenario.SetupWatershed()
        Dim lSubbasin As PostProcessorData.clsSubbasin = lScenario.Watershed.GetSubbasin("12")
        ' Here the compiled table lists I_101 before P_101, unlike the hand-written tables of the
        ' other test.
        Assert.Equal({"I_101", "P_101"}, lSubbasin.Landuses.Select(Function(aLanduse) aLanduse.sID).ToArray)
        Assert.Equal(100, lSubbasin.GetLanduse("P_101").Area)
        Assert.True(lSubbasin.GetLanduse("I_101").GetConstituent("SED").LoadOriginalUnitArea > 0)
        Assert.True(lSubbasin.GetConstituent("SED").LoadTarget < lSubbasin.GetConstituent("SED").LoadCurrent)
        Assert.Equal({"SURO", "AGWI", "NO3N", "SED"}, lScenario.Constituents(12).ToArray) 'flow from pervious land is SURO too
        Dim lFlow As PostProcessorData.clsConstituent = lSubbasin.GetConstituent("SURO")
        Assert.Equal("in/yr", lFlow.Unit)
        ' The subbasin's SURO load must equal the sum of each land use's area times its SURO unit
        ' load, compared to 0 decimal places.
        Assert.Equal(lSubbasin.Landuses.Sum(Function(aLanduse) aLanduse.Area * aLanduse.GetConstituent("SURO").LoadOriginalUnitArea), lFlow.LoadCurrent, 0)
        Assert.Null(lSubbasin.GetLanduse("I_101").GetBMPByName("GrassSwale")) 'not suited to urban land
        Dim lSwale As PostProcessorData.clsBMPSpec = lSubbasin.GetLanduse("P_101").GetBMPByName("GrassSwale")
        Assert.Equal(3000, lSwale.OperationMaint)
        Assert.True(lSwale.GetConstituent("SED").UnitBMPLoadReduction > 0)
        Assert.Equal(IO.Path.Combine(lFolder, "sample.uci"), lScenario.Metadata.ItemByKey("UCI"))
    End Sub

    <Fact>
    Public Sub BatchCommandLineRunsEveryStepAndSavesReportsAndTable()
        Dim lFolder As String = SpecificationTests.UseSampleModel()
        'the reach takes its rain, on 2 January only, from a met WDM that the model names and the command line leaves out
        IO.File.WriteAllText(modUCI.UCIFilename, IO.File.ReadAllText(modUCI.UCIFilename).Replace("BINO     92", "WDM2     26     met.wdm" & vbLf & "BINO     92") _
                             .Replace("END EXT SOURCES", "WDM2    11 PREC     ENGL              SAME RCHRES  12     EXTNL  PREC" & vbLf & "END EXT SOURCES"))
        Dim lMetWdm As String = IO.Path.Combine(lFolder, "met.wdm")
        ' This writes 240 hourly values; aHour \ 24 is 1 only for hours 24 to 47, the second day,
        ' so hour 30 gets 0.1 and hour 50 gets 0.
        IO.File.WriteAllText(lMetWdm, "DSN 11 2000/01/01 00:00 3 1" & vbLf & "CONS=PREC" & vbLf & String.Join(" ", Enumerable.Range(0, 240).Select(Function(aHour) If(aHour \ 24 = 1, "0.1", "0"))) & vbLf)
        Dim lOptions As String = IO.Path.Combine(lFolder, "report options.txt")
        ' Short keywords set flow limits of 0.05 and 1, a SED screening level of 20, the wet
        ' settings and two statistics, and the table labels checked below come from them.
        IO.File.WriteAllLines(lOptions, {"flow 0.05 1", "scre SED 20", "wett 0.5", "wetd 1", "stat Count FlowWeightedMean"})
        Dim lSpecFile As String = SpecificationTests.WriteSampleSpecification(IO.Path.Combine(lFolder, "sample.bmpspec.txt"))
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(ProgramFile("SUSTAINOPT.exe"))
        Dim lSpec As clsSpecificationFile = Nothing
        Using NewMainForm()
            Logger.Answers.Enqueue("Ok") 'would close an error message; none may come
            ' The batch arguments are the specification, the options file, an empty third value
            ' and five values that the next test also passes to PostProcessHSPFTable; lSpec
            ' receives the specification that was used.
            BMPTool.RunBatchMode({lSpecFile, lOptions, "", "Sample", "Existing", "None", "BioRetention", "2.5"}, lSpec)
        End Using
        ' One answer left over means that no error message was shown.
        Assert.Equal(1, Logger.Answers.Count)
        Logger.Answers.Clear()
        Assert.Equal(lSpecFile, lSpec.Filename)
        Dim lRunFolder As String = IO.Path.Combine(lFolder, "sample_Run")
        Assert.Contains("Target Met", IO.File.ReadAllText(IO.Path.Combine(lRunFolder, "SustainOpt_Report.txt")))
        Assert.Contains("Enhanced BMP Tool: SED = ", IO.File.ReadAllText(IO.Path.Combine(lRunFolder, "HSPF_Report.txt")))
        Dim lTable() As String = IO.File.ReadAllLines(IO.Path.Combine(lRunFolder, "HSPF_Table.txt"))
        Assert.StartsWith("Watershed" & vbTab, lTable(0))
        Dim lRows As List(Of String()) = lTable.Skip(1).Select(Function(aLine) aLine.Split(vbTab)).ToList
        ' Column 10 holds the flow range: all values first, then the three ranges cut at 0.05 and
        ' 1.
        Assert.Equal({"All", "Q <= 0.05", "0.05 < Q <= 1", "1 < Q"}, lRows.Take(4).Select(Function(aRow) aRow(10)).ToArray)
        Assert.Contains(lRows, Function(aRow) aRow(7) = "Screen  20 < Value")
        'B, the model's own output in sample.wdm, flow-weighted over the 24 wet hours of 2 January
        Dim lWet() As String = lRows.First(Function(aRow) aRow(2) = "B" AndAlso aRow(6) = "SED" AndAlso aRow(9) = "Wet" AndAlso aRow(10) = "All")
        ' Columns 11 and 12 hold the statistics in the order the options list them: Count 24, then
        ' FlowWeightedMean 6.786.
        Assert.Equal({"24", "6.786"}, lWet.Skip(11).ToArray)
        Assert.Contains(lRows, Function(aRow) aRow(11) = "0" AndAlso aRow(12) = "N/A") 'a statistic of no values
    End Sub

    <Fact>
    Public Sub ReportsOnTheModelOutputScreenEachLevelAndNeedNoOptions()
        Dim lFolder As String = SpecificationTests.UseSampleModel()
        NewMainForm.Dispose() 'registers the data plugins
        Dim lSpec As New clsSpecificationFile(SpecificationTests.WriteSampleSpecification(IO.Path.Combine(lFolder, "sample.bmpspec.txt")))
        Dim lOptions As String = IO.Path.Combine(lFolder, "report options.txt")
        ' No flow line is given, so rows carry All Flow, and Count and %Screen are the only
        ' statistics asked for.
        IO.File.WriteAllLines(lOptions, {"scre SED 20", "stat Count %Screen"})
        Dim lRun As New clsRun
        lRun.txtReport = New RichTextBox
        Logger.Answers.Enqueue("Ok") 'would close an error message; none may come
        ' The intermediate step for subbasin 12 runs first, and PostProcessHSPFTable then builds
        ' the table and report from the same folder.
        lRun.PostProcessHSPFIntermediateVersion(lFolder, New SortedSet(Of Integer)({12}), lSpec, New clsReportOptions(lOptions))
        Dim lTable As atcTableDelimited = Nothing
        Dim lSubbasins As New atcCollection
        lSubbasins.Add("12")
        ' lTable starts as Nothing and must be filled by the call, since its record count is
        ' checked below.
        lRun.PostProcessHSPFTable(lTable, "Sample", "Existing", "None", "BioRetention", "2.5", lFolder, lSubbasins, lSpec, Nothing, "")
        Assert.Equal(1, Logger.Answers.Count)
        Logger.Answers.Clear()
        'SED of sample.wdm is at most 20 mg/L in 211 of its 240 hours
        Assert.Contains("SED" & vbTab & "Screen  Value <= 20" & vbTab & "All Flow" & vbTab & "Count" & vbTab & "211", lRun.txtReport.Text)
        ' Both screen bands appear, and the band above 20 gives 100 for % of Screen.
        Assert.Contains("SED" & vbTab & "Screen  20 < Value" & vbTab & "All Flow" & vbTab & "% of Screen" & vbTab & "100", lRun.txtReport.Text)
        Assert.True(lTable.NumRecords > 0)
        Assert.Matches("Tool: SED = [0-9]", lRun.txtReport.Text) 'the table's flow-weighted concentration of all values
    End Sub

    ''' <summary>A stand-in program built beside the tests.</summary>
    Private Shared Function ProgramFile(ByVal aName As String) As String
        ' Programs are looked up in the folder of the test assembly.
        Return IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), aName)
    End Function
End Class
