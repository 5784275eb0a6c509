' Runs selected subbasins through three stages. RunSustainOpt rewrites each SUSTAINOPT input,
' launches SUSTAINOPT in option 1 per exceedance line and then in option 3 batches, picks one
' cheapest solution and reports it. RunHSPF applies that solution's timeseries output to the
' loaded UCI, saves a .SEBT.uci copy and runs WinHSPFlt. The PostProcessHSPF methods compare the
' new and original output WDMs as flow-weighted concentrations and statistics. Files in each
' subbasin's Output folder and in the run folder carry data from one stage to the next. All
' reporting goes through AddRTF into txtReport, which must be assigned first, and two Shared flags
' change how earlier optimization output is reused.
Imports atcData
Imports atcUtility
Imports MapWinUtility
Imports atcUCI
Imports atcTimeseriesSUSTAIN
Imports System.IO

''' <summary>
''' Besides the report control and two Shared flags, the class keeps no state. Each public method is
''' a separate stage that only needs the files an earlier stage left behind, so stages can be rerun
''' on their own.
''' </summary>
Public Class clsRun
    ''' <summary>
    ''' AddRTF rewrites this control's RTF after every message, and RunSustainOpt saves its plain
    ''' Text to disk after each subbasin. It must be assigned before any public method runs.
    ''' </summary>
    Public txtReport As RichTextBox

    ''' <summary>
    ''' When True, RunSustainOpt keeps the aggregated CECurve_Solutions.all.out file. It also skips
    ''' option 1 for any exceedance line whose -1.inp file already exists, and skips the option 3
    ''' batch runs, so whatever output those files already hold is reused.
    ''' </summary>
    Public Shared g_KeepExistingOptimization As Boolean = False
    ''' <summary>
    ''' When True, the final choice among option 3 results uses only the constituent being
    ''' optimized. Otherwise every constituent listed for the subbasin in the specification file is
    ''' loaded, graphed and counted as one selection criterion.
    ''' </summary>
    Public Shared g_ChooseOnlyOnOptimizationConstituent As Boolean = False

    ''' <summary>
    ''' Returns how many subbasins produced a report section. Only subbasins whose final option 3
    ''' run yielded at least one solution are counted. Each subbasin needs &lt;subbasin&gt;.inp in a
    ''' folder named after it under aRunFolder; the folder is created if missing but the file is
    ''' not. ApplicationExceptions for missing constituents, undeletable files or missing output are
    ''' not caught here and end the whole call.
    ''' </summary>
    Public Function RunSustainOpt(ByVal aRunFolder As String, ByVal aSaveReportAs As String, _
                                  ByVal aSelectedSubbasins As atcCollection, ByVal aSustainOptExe As String, _
                                  ByVal aSpecificationFile As clsSpecificationFile, ByVal aSolutionsPerExceedance As Integer) As Integer

        ' Two counters: lSubbasinsRun only numbers progress and report lines, while
        ' lSubbasinsReported becomes the return value.
        Dim lSubbasinsRun As Integer = 0
        Dim lSubbasinsReported As Integer = 0
        ' The report header uses the entry assembly file's creation and last-write dates, plus the
        ' current time, to identify the build and the run.
        AddRTF("Enhanced BMP Tool software created " & File.GetCreationTime(System.Reflection.Assembly.GetEntryAssembly.Location).ToShortDateString & _
            " (modified " & File.GetLastWriteTime(System.Reflection.Assembly.GetEntryAssembly.Location).ToShortDateString & ")" & _
            ", report date " & Now())

        Logger.Dbg("Running " & aSelectedSubbasins.Count & " subbasins")

        For Each lSubbasin As String In aSelectedSubbasins
            ' Every file this iteration touches lives under this subfolder, so subbasins never
            ' share SUSTAINOPT inputs or outputs.
            Dim lSubFolder As String = IO.Path.Combine(aRunFolder, lSubbasin)
            MkDirPath(lSubFolder)

            Dim lInpFilename As String = IO.Path.Combine(lSubFolder, lSubbasin & ".inp")
            ' Progress is reported before the counter is incremented, so the first subbasin shows
            ' 0 of N here while the report line below numbers it from 1.
            Logger.Progress("Running SUSTAINOPT for subbasin " & lSubbasin & " using " & lInpFilename, lSubbasinsRun, aSelectedSubbasins.Count)
            lSubbasinsRun += 1
            AddRTF("Running SUSTAINOPT for subbasin " & lSubbasin & " (" & lSubbasinsRun & " of " & aSelectedSubbasins.Count & ")" & vbCrLf)

            With aSpecificationFile
                ' This subbasin's constituent rows supply the target removal fractions used both
                ' for the optimization limit and for the report's target column.
                Dim lSpecConstituentSection As List(Of List(Of String)) = .ReadSection("Constituents", lSubbasin)
                Dim lOutputFolder As String = IO.Path.Combine(lSubFolder, "Output")
                ' All the output names below sit in the Output folder under the subfolder. They
                ' are fixed names, so each Optimize row renames or clears them before the next row
                ' can overwrite them.
                Dim lAllSolutionsFileName As String = IO.Path.Combine(lOutputFolder, "AllSolutions.out")
                Dim lBestSolutionsFileName As String = IO.Path.Combine(lOutputFolder, "BestSolutions.out")
                ' Solutions picked from every Optimize row accumulate here for the whole subbasin.
                ' The final selection later matches an option 3 result against them.
                Dim lBestSolutions As New List(Of clsSolution)
                Dim lCESolutionsFileName As String = IO.Path.Combine(lOutputFolder, "CECurve_Solutions.out")
                Dim lAllCESolutionsFileName As String = IO.Path.Combine(lOutputFolder, "CECurve_Solutions.all.out")
                Dim lOptimizeRequests As New List(Of List(Of String))
                ' An Optimize row applies when its reach column is "all" or names this subbasin,
                ' with underscores and spaces treated alike; e.g. "Sub_3" matches subbasin "Sub
                ' 3". Each matching row becomes one pass of the loop below, in file order.
                For Each lOptimize As List(Of String) In .ReadSection("Optimize", Nothing) 'Use all Optimize sections
                    Dim lOptimizeSubbasin As String = lOptimize(clsSpecificationFile.OptimizeColumns.Rchres)
                    If lOptimizeSubbasin = "all" _
                        OrElse lOptimizeSubbasin.Replace("_", " ") = lSubbasin.Replace("_", " ") _
                        Then
                        lOptimizeRequests.Add(lOptimize)
                    End If
                Next

                ' RunOption3 only appends to the aggregated all-exceedance CE file, so it is
                ' cleared once per subbasin here. Keeping it is the only effect of the
                ' keep-existing flag at this point.
                If g_KeepExistingOptimization Then
                Else
                    If Not TryDelete(lAllCESolutionsFileName) Then
                        Throw New ApplicationException("Unable to delete old " & lAllCESolutionsFileName)
                    End If
                End If

                ' One-based position of the current Optimize row. The final solution selection
                ' runs only when it equals the row count.
                Dim lOptimizeIndex As Integer = 1
                For Each lOptimize As List(Of String) In lOptimizeRequests
                    ' The exceedance value is used verbatim in file names. For "90" the per-row
                    ' files are <subbasin>-90-1.inp, BestSolutions.out.orig.90,
                    ' AllSolutions.out.orig.90 and CECurve_Solutions.90.out.
                    Dim lPercentModel As String = lOptimize(clsSpecificationFile.OptimizeColumns.Exceedance)
                    If lOptimizeRequests.Count > 1 Then
                        Logger.Progress("Running optimization for percentile " & lPercentModel, lOptimizeIndex - 1, lOptimizeRequests.Count)
                    End If
                    Dim lCESolutionsFileNameThisLine As String = IO.Path.Combine(lOutputFolder, "CECurve_Solutions." & lPercentModel & ".out")
                    ' The constituent name from the row is used three ways: to find its target
                    ' removal, to pick its card 815 line in WriteInpFile1, and to read its columns
                    ' from the solution files.
                    Dim lOptimizeConstituent As String = lOptimize(clsSpecificationFile.OptimizeColumns.NameInBmpDatabase)
                    ' -1 marks "no target found": any failure reading the constituent row or
                    ' converting its fraction leaves it at -1. With a target removal fraction of
                    ' 0.4 the limit becomes (1 - 0.4) * 100 = 60 percent remaining.
                    Dim lMaxPercentRemaining As Double = -1
                    Try 'Set percent removal based on SUSTAIN output
                        Dim lConsValsFields As List(Of String) = GetConstituentRecord(lOptimizeConstituent, lSpecConstituentSection)
                        lMaxPercentRemaining = (1 - CDbl(lConsValsFields(clsSpecificationFile.ConstituentColumns.TargetRemovalFraction))) * 100
                    Catch 'Leave lMaxPercentRemaining = -1
                    End Try
                    ' This check comes after the Try on purpose. A missing constituent name also
                    ' makes GetConstituentRecord fail, and the order ensures that case is reported
                    ' with this message rather than the removal-factor one.
                    If lOptimizeConstituent Is Nothing Then
                        Throw New ApplicationException("No constituent found to optimize for subbasin " & lSubbasin)
                    End If
                    If lMaxPercentRemaining = -1 Then
                        Throw New ApplicationException("No removal factor found for constituent " & lOptimizeConstituent)
                    End If

                    ' Per-row input file that WriteInpFile1 builds from the base .inp. Its full
                    ' path is passed in quotes to option 1.
                    Dim lInpFilename1 As String = IO.Path.Combine(lSubFolder, lSubbasin & "-" & lPercentModel & "-1.inp")
                    ' True sends this row through the option 3 batches, and sends the subbasin's
                    ' final pick through the multi-constituent selection. False makes the final
                    ' pick MinCostUnderPercent on this row's option 1 solutions.
                    Dim lInpFile1ExistingOptimizeWriteResult As Boolean
                    Dim lExitCode As Integer
                    ' With the keep flag and an existing -1.inp, option 1 is not rerun. The flag
                    ' then comes from the optimization period length instead: a period under 6
                    ' days, e.g. 3 days, gives True.
                    If g_KeepExistingOptimization AndAlso IO.File.Exists(lInpFilename1) Then
                        lInpFile1ExistingOptimizeWriteResult = OptimizeDays(lOptimize) < 6
                    Else
                        ' WriteInpFile1 opens its target for appending, so the old copy is deleted
                        ' first. Without this, a rerun would add a second copy of the input after
                        ' the first.
                        TryDelete(lInpFilename1)
                        lInpFile1ExistingOptimizeWriteResult = WriteInpFile1(lInpFilename, lInpFilename1, lOptimize)

                        'Launch SustainOpt.exe
                        lExitCode = LaunchProgram(aSustainOptExe, lSubFolder, "1 """ & lInpFilename1 & """", True, False, False)
                        Logger.Dbg("SUSTAINOPT returned " & lExitCode)
                        ' AllSolutions.out is moved away after every successful row, so its
                        ' absence here means this launch produced none. The jump to
                        ' SkipPostProcess still advances lOptimizeIndex, so if this was the last
                        ' Optimize row, no final solution is chosen for the subbasin.
                        If Not IO.File.Exists(lAllSolutionsFileName) Then
                            AddRTF("SUSTAINOPT output not found: " & lAllSolutionsFileName)
                            GoTo SkipPostProcess
                        Else
                            ' The timestamp check compares against the base .inp, not the -1 copy.
                            ' Output that looks older is only warned about and is still used.
                            If IO.File.GetLastWriteTime(lAllSolutionsFileName) < IO.File.GetLastWriteTime(lInpFilename) Then
                                AddRTF("Warning: SUSTAINOPT output seems to be older than input, so may be from an earlier run: " & lAllSolutionsFileName)
                            End If
                        End If

                        ' Both result files get a per-exceedance suffix so each Optimize row keeps
                        ' its own results. BestSolutions.out is copied and left in place, while
                        ' AllSolutions.out is moved, which is what makes the existence check above
                        ' meaningful on the next row.
                        If Not TryCopy(lBestSolutionsFileName, lBestSolutionsFileName & ".orig." & lPercentModel) Then
                            Throw New ApplicationException("Unable to copy " & lBestSolutionsFileName)
                        End If
                        If Not TryMove(lAllSolutionsFileName, lAllSolutionsFileName & ".orig." & lPercentModel) Then
                            Throw New ApplicationException("Unable to move " & lAllSolutionsFileName)
                        End If

                        ' RunOption3 appends to the per-row CE file and reads the plain CE file,
                        ' so both must start empty for this row's batches. Failing to delete
                        ' either stops the whole call.
                        If Not TryDelete(lCESolutionsFileNameThisLine) Then
                            Throw New ApplicationException("Unable to delete old " & lCESolutionsFileNameThisLine)
                        End If
                        If Not TryDelete(lCESolutionsFileName) Then
                            Throw New ApplicationException("Unable to delete old " & lCESolutionsFileName)
                        End If
                    End If
                    ' This Try has only an empty Finally, so exceptions inside it still propagate
                    ' to the caller unchanged.
                    Try
                        ' Option 1 results for this row. They come either from the copy made above
                        ' or, when option 1 was skipped, from a file an earlier run left.
                        Dim lBestSolutionsFileNameThisPercent As String = lBestSolutionsFileName & ".orig." & lPercentModel
                        Dim lSolutions As New clsSolutions(lBestSolutionsFileNameThisPercent, lOptimizeConstituent)

                        If lInpFile1ExistingOptimizeWriteResult Then
                            lSolutions.MinCostUnderPercent(100, 0)
                            ' Counts the executable path plus one separating space toward the
                            ' 8100-character command-line budget used when batching solution IDs.
                            Dim lExeAndSpaceLength As Integer = aSustainOptExe.Length + 1
                            ' Option 3 takes the quoted base .inp and one quoted, space-separated
                            ' list of solution IDs, e.g. 3 "x.inp" "12 15 40".
                            Dim lOptionLine As String = "3 """ & lInpFilename & """ """
                            Dim OptionLineQuotePlaced As Boolean = True

                            ' Finds the span of non-negative percent keys; negative keys are
                            ' ignored. For keys -1, 35 and 80 the span is 35 to 80. With no
                            ' non-negative keys it stays at min 100 and max 0.
                            Dim lMinPercent As Double = 100
                            Dim lMaxPercent As Double = 0
                            For Each lPercent As Double In lSolutions.Solutions.Keys
                                If lPercent >= 0 Then
                                    If lPercent < lMinPercent Then lMinPercent = lPercent
                                    If lPercent > lMaxPercent Then lMaxPercent = lPercent
                                End If
                            Next

                            ' The picked solutions go into lBestSolutions for the whole subbasin.
                            ' That lets the final selection map an option 3 result back to an
                            ' option 1 solution from any row.
                            Dim lPercentSolutionsToWrite As List(Of clsSolution) = lSolutions.PickSolutionsEvenlySpacedByPercent(aSolutionsPerExceedance, lMinPercent, lMaxPercent)
                            lBestSolutions.AddRange(lPercentSolutionsToWrite)

                            If g_KeepExistingOptimization Then
                            Else
                                ' Each ID is appended with a trailing space. Once the line, plus
                                ' the executable, passes 8100 characters, the trailing space
                                ' becomes the closing quote and the batch runs, e.g. 3
                                ' "C:\r\S1\S1.inp" "12 15 40". A fresh line then starts with only
                                ' the opening quote.
                                For Each lPercentSolution As clsSolution In lPercentSolutionsToWrite
                                    lOptionLine &= lPercentSolution.Fields(lSolutions.SolutionIdField) & " "
                                    If (lOptionLine.Length + lExeAndSpaceLength) > 8100 Then
                                        lOptionLine = lOptionLine.Substring(0, lOptionLine.Length - 1) & """"
                                        RunOption3(aSustainOptExe, lSubFolder, lOptionLine, lOutputFolder, _
                                                   lCESolutionsFileName, lAllCESolutionsFileName, lCESolutionsFileNameThisLine)
                                        lOptionLine = "3 """ & lInpFilename & """ """
                                    End If
                                Next
                                ' A trailing space means IDs were added since the last batch. A
                                ' freshly reset line ends in a quote, so no empty batch is
                                ' launched after an exact flush or when no solutions were picked.
                                If lOptionLine.EndsWith(" ") Then
                                    lOptionLine = lOptionLine.Substring(0, lOptionLine.Length - 1) & """"
                                    RunOption3(aSustainOptExe, lSubFolder, lOptionLine, lOutputFolder, _
                                               lCESolutionsFileName, lAllCESolutionsFileName, lCESolutionsFileNameThisLine)
                                End If
                            End If

                            'write cost-effectiveness curve for optimized constituent
                            Try
                                ' Graphs this exceedance row alone, from the per-row file
                                ' RunOption3 filled. Any graph failure is shown to the user and
                                ' the run continues.
                                If FileExists(lCESolutionsFileNameThisLine, False, True) Then
                                    Dim lGraphAttributes As New atcDataAttributes
                                    With lGraphAttributes
                                        .Add("Subbasin", lSubbasin)
                                        .Add("BestSolutionsFile", lCESolutionsFileNameThisLine)
                                        .Add("AllSolutionsFile", "")
                                        .Add("Filename", "CECurve_Exceedance" & lPercentModel)
                                        Logger.Status("Plotting CE Graph")
                                        ' The curve is fitted with the fixed 0.45 and 0.55
                                        ' arguments, the same values every graph call in this file
                                        ' passes.
                                        Dim lGraphfilename As String = clsCECurve.GenerateCEGraph(lOutputFolder, lOptimizeConstituent, lGraphAttributes, 0.45, 0.55)
                                        If FileExists(lGraphfilename, False, True) Then AddRTF("Cost-effectiveness graph created: " & lGraphfilename)
                                        .Clear()
                                    End With
                                End If
                            Catch ex As Exception
                                Logger.Msg("Cancelled generating curve for " & lOptimizeConstituent & " in subbasin " & lSubbasin & vbCrLf & _
                                            ex.Message, MsgBoxStyle.OkOnly, "Error generating curve")
                            End Try
                        End If

                        ' Final selection happens once per subbasin, after the last Optimize row.
                        ' It uses that row's lSolutions, flag value and BestSolutions.out.orig
                        ' file, while lBestSolutions holds picks from every row.
                        If lOptimizeIndex = lOptimizeRequests.Count Then
                            'We have (presumably) just made the last (all output or other percent) run, so now gather the answers we need for all percents

                            'Pick cheapest solutions that meet percent requirements for this percent line.
                            'increase the percent until the same solution as the previous percent is selected.
                            'at this point need to calculate the results for all criteria * the calculated reductions on this line -- if matches an initial pick then select it and run 3 for the new selected solutions
                            'if it turns out to be a different solution than previous percents then...yikes.
                            'iterate to look at original but increase percents by 5% and try again.
                            'if all is well then done.

                            Dim lCheapestSolution As clsSolution
                            ' This branch is taken when the last row went through option 3. The
                            ' aggregated file, which holds batch output from every row, is then
                            ' the source of candidate solutions.
                            If lInpFile1ExistingOptimizeWriteResult Then
                                'Need to run SUSTAINOPT option 3 here to gather info needed for most solutions and graphing
                                Dim lConstituentsToInclude As atcCollection
                                ' A one-item collection makes the loops below behave as if the
                                ' subbasin had a single constituent.
                                If g_ChooseOnlyOnOptimizationConstituent Then
                                    lConstituentsToInclude = New atcCollection
                                    lConstituentsToInclude.Add(lOptimizeConstituent)
                                Else
                                    lConstituentsToInclude = aSpecificationFile.ReadConstituents(lSubbasin)
                                End If

                                Logger.Status("Reading results from SUSTAINOPT for " & lSubbasin)
                                Using pl As New ProgressLevel(False)
                                    Dim lCESolutions As clsSolutions = Nothing
                                    Dim lCheapestCESolution As clsSolution = Nothing
                                    Dim lAllCEGraphAttributes As New atcDataAttributes
                                    With lAllCEGraphAttributes
                                        .Add("Subbasin", lSubbasin)
                                        .Add("AllSolutionsFile", "")
                                        .Add("Filename", "CECurve_AllConstituents")
                                    End With
                                    ' Each constituent gets its own clsSolutions over the same
                                    ' aggregated file, plus its own graph. Each object is also
                                    ' stored under a per-constituent key for the combined graph.
                                    ' After the loop, lCESolutions is the last constituent's
                                    ' object, and its headers and field offsets are used below.
                                    For Each lConstituent As String In lConstituentsToInclude 'Solutions for each constituent from aggregated output file (containing solutions for each percent)
                                        lCESolutions = New clsSolutions(lAllCESolutionsFileName, lConstituent)
                                        lAllCEGraphAttributes.Add("BestSolutionsObject" & lConstituent, lCESolutions)
                                        Try 'write cost-effectiveness curve for this constituent
                                            Dim lGraphAttributes As New atcDataAttributes
                                            With lGraphAttributes
                                                .Add("Subbasin", lSubbasin)
                                                .Add("BestSolutionsObject", lCESolutions)
                                                .Add("AllSolutionsFile", "")
                                                .Add("Filename", "CECurve_All")
                                                Logger.Status("Plotting CE Graph")
                                                Dim lGraphfilename As String = clsCECurve.GenerateCEGraph(lOutputFolder, lConstituent, lGraphAttributes, 0.45, 0.55)
                                                If FileExists(lGraphfilename, False, True) Then AddRTF("Cost-effectiveness graph created: " & lGraphfilename)
                                                .Clear()
                                            End With
                                        Catch ex As Exception
                                            Logger.Msg("Cancelled generating curve for " & lConstituent & " in subbasin " & lSubbasin & vbCrLf & _
                                                        ex.Message, MsgBoxStyle.OkOnly, "Error generating curve")
                                        End Try
                                    Next

                                    ' The combined graph is drawn only for more than one
                                    ' constituent; with one it would duplicate the graph above.
                                    If lConstituentsToInclude.Count > 1 Then
                                        'Now write graph for all constituents in this percent file
                                        Logger.Status("Plotting All Constituents CE Graph")

                                        Dim lAllConstituentsGraphFilename As String = clsCECurve.GenerateCEGraph(lOutputFolder, "", lAllCEGraphAttributes, 0.45, 0.55)
                                        If FileExists(lAllConstituentsGraphFilename, False, True) Then AddRTF("Cost-effectiveness graph created: " & lAllConstituentsGraphFilename)
                                    End If

                                    ' Builds one percent-remaining limit per constituent column,
                                    ' in column order. The first constituent whose name appears in
                                    ' the column header supplies (1 - removal) * 100, so a 0.3
                                    ' removal gives 70. A limit of 100, meaning no limit, is used
                                    ' when no name matches or its row can't be read.
                                    Dim lExceedancePercentsForCheapestSelection As New List(Of Double)
                                    For lPercentField As Integer = lCESolutions.FirstPercentRemainingField To lCESolutions.FirstPercentRemainingField + lCESolutions.NumConstituents - 1
                                        Dim lPercentLimit As Double = 100
                                        For Each lConstituent As String In lConstituentsToInclude
                                            If lCESolutions.Headers(lPercentField).Contains(lConstituent) Then
                                                Try
                                                    Dim lConsValsFields As List(Of String) = GetConstituentRecord(lConstituent, lSpecConstituentSection)
                                                    lPercentLimit = (1 - CDbl(lConsValsFields(clsSpecificationFile.ConstituentColumns.TargetRemovalFraction))) * 100
                                                Catch 'Leave lPercentLimit = 100
                                                End Try
                                                Exit For
                                            End If
                                        Next
                                        lExceedancePercentsForCheapestSelection.Add(lPercentLimit)
                                    Next

                                    ' Among the solutions meeting the largest number of those
                                    ' limits, the one with the smallest PercentDeficit wins. With
                                    ' equal deficits the earliest in the list is kept, because the
                                    ' comparison is strict.
                                    Dim lOverallCheapestSolutions As List(Of clsSolution) = lCESolutions.SolutionsMeetingTheMostCriteria(lExceedancePercentsForCheapestSelection)
                                    lCheapestCESolution = lOverallCheapestSolutions(0)
                                    For Each lSolution As clsSolution In lOverallCheapestSolutions
                                        If lSolution.PercentDeficit < lCheapestCESolution.PercentDeficit Then lCheapestCESolution = lSolution
                                    Next

                                    ' Maps the option 3 choice back to a stored option 1 solution
                                    ' by comparing the unit count of every BMP. The two files use
                                    ' different field offsets, hence the two FirstNumUnitsField
                                    ' values. The first candidate with identical counts is used.
                                    lCheapestSolution = Nothing
                                    'Look to see if we already have this solution stored for this exceedance percent for this subbasin
                                    For Each lBestSolution As clsSolution In lBestSolutions
                                        Dim lMatched As Boolean = True
                                        For i As Integer = 0 To lSolutions.NumBMPs - 1
                                            If lBestSolution.Fields(lSolutions.FirstNumUnitsField + i) <> lCheapestCESolution.Fields(lCESolutions.FirstNumUnitsField + i) Then
                                                'This solution does not match (isn't this exact same BMP combination)
                                                lMatched = False
                                                Exit For
                                            End If
                                        Next
                                        If lMatched Then
                                            lCheapestSolution = lBestSolution
                                            Exit For
                                        End If
                                    Next
                                    ' Without a match the choice cannot be tied to a stored
                                    ' solution, so the subbasin skips the final run and its
                                    ' report. The GoTo leaves the Using block, which still
                                    ' disposes the ProgressLevel.
                                    If lCheapestSolution Is Nothing Then
                                        Logger.Msg("Failed to find cheapest solution in best solutions: " & vbCrLf & String.Join(", ", lCheapestCESolution.Fields))
                                        GoTo SkipPostProcess 'no solution to run for this subbasin
                                    End If
                                    Logger.Dbg("Found solution: " & String.Join(vbTab, lCheapestSolution.Fields))
                                End Using
                            Else
                                'Find solutions (for this subbasin) that are below the removal (inflicted by PostProcessHSPF), select the cheapest one.
                                'Will need to find corresponding solution in output created when running option 3
                                Try 'write cost-effectiveness curve for optimized constituent
                                    ' Without option 3 output, the graph uses this row's option 1
                                    ' best solutions together with its moved AllSolutions file.
                                    Dim lGraphAttributes As New atcDataAttributes
                                    With lGraphAttributes
                                        .Add("Subbasin", lSubbasin)
                                        .Add("BestSolutionsObject", lSolutions)
                                        .Add("AllSolutionsFile", lAllSolutionsFileName & ".orig." & lPercentModel)
                                        .Add("Filename", "CECurve_All")
                                        Logger.Status("Plotting CE Graph")
                                        Dim lGraphfilename As String = clsCECurve.GenerateCEGraph(lOutputFolder, lOptimizeConstituent, lGraphAttributes, 0.45, 0.55)
                                        If FileExists(lGraphfilename, False, True) Then AddRTF("Cost-effectiveness graph created: " & lGraphfilename)
                                        .Clear()
                                    End With
                                Catch ex As Exception
                                    Logger.Msg("Cancelled generating curve for " & lOptimizeConstituent & " in subbasin " & lSubbasin & vbCrLf & _
                                                ex.Message, MsgBoxStyle.OkOnly, "Error generating curve")
                                End Try
                                ' Picks the cheapest option 1 solution within the target, e.g. at
                                ' most 60 percent remaining for a 0.4 removal fraction.
                                lCheapestSolution = lSolutions.MinCostUnderPercent(lMaxPercentRemaining, 0)
                                Logger.Dbg("Found solution: " & String.Join(vbTab, lCheapestSolution.Fields))
                            End If

                            ' BestSolutions.out is rebuilt to hold only the two header lines
                            ' copied from this row's original, followed by the chosen solution.
                            ' The option 3 run below therefore evaluates exactly that one
                            ' solution.
                            If Not TryDelete(lBestSolutionsFileName) Then
                                Throw New ApplicationException("Unable to replace " & lBestSolutionsFileName)
                            End If
                            Dim lSolutionIndex As Integer = 1
                            For Each lLine As String In LinesInFile(lBestSolutionsFileNameThisPercent)
                                If lSolutionIndex > 2 Then Exit For
                                File.AppendAllText(lBestSolutionsFileName, lLine & vbCrLf)
                                lSolutionIndex += 1
                            Next

                            ' The solution is renumbered to 1 to match the "1" passed to option 3.
                            ' This changes the solution object itself, including the same object
                            ' held in lBestSolutions.
                            lCheapestSolution.Fields(0) = "1" 'This is the solution ID field
                            File.AppendAllText(lBestSolutionsFileName, (String.Join(vbTab, lCheapestSolution.Fields) & vbCrLf))

                            Logger.Status("Computing results for all constituents")
                            ' Evaluates the chosen solution for all constituents. Unlike
                            ' RunOption3, nothing here deletes BestPop output files afterwards,
                            ' and RunHSPF later opens BestPop1_Junction_1000.out from this Output
                            ' folder.
                            Dim lCExitCode As Integer = LaunchProgram(aSustainOptExe, lSubFolder, "3 """ & lInpFilename & """ ""1""", True, False, False, "SUSTAINOPT")
                            Logger.Dbg("SUSTAINOPT returned " & lCExitCode)
                            ' A missing CE file at this point stops the whole call with an
                            ' exception, not just this subbasin.
                            If Not FileExists(lCESolutionsFileName, False, True) Then
                                Throw New ApplicationException("SUSTAINOPT did not create file " & lCESolutionsFileName)
                            End If

                            'Record results from CECurve_Solutions.out in CECurve_Exceedance?.out
                            'Choose solution from BestSolutions.out.orig to be how the solution is going to be implemented
                            Dim lPostProcessSolutions As New clsSolutions(lBestSolutionsFileName, lOptimizeConstituent)
                            ' The report pairs the first solution of the freshly computed CE
                            ' results, used for removals and BMP units, with the first solution in
                            ' the rebuilt BestSolutions.out, used for cost categories.
                            Dim lCESolutionsPerPercent As New clsSolutions(lCESolutionsFileName, lOptimizeConstituent)
                            ' An empty CE file gives a plain note in the report, and the subbasin
                            ' is not counted in the return value.
                            If lCESolutionsPerPercent.Solutions.Count = 0 Then
                                AddRTF("No SUSTAINOPT solutions found in " & lCESolutionsFileName)
                            Else
                                'Write solutions to report
                                Dim lBMPIDs As atcCollection = aSpecificationFile.ReadBMPIDs(lSubbasin.Replace("_", " "))
                                ' True is passed because SustainOptReport already returns RTF with
                                ' line and bold codes that must not be escaped.
                                AddRTF(SustainOptReport(lSubbasin, lCESolutionsPerPercent, lPostProcessSolutions, lBMPIDs, lSpecConstituentSection), True)
                                lSubbasinsReported += 1
                            End If
                            ' The result of the move is ignored. If it fails, BestSolutions.out
                            ' stays holding only the chosen solution.
                            TryMove(lBestSolutionsFileName, lBestSolutionsFileName & ".optimal") 'Needs to be done after AddRTF above.
                        End If
                    Finally 'One percent line has been processed

                    End Try
' Reached after every Optimize row, including rows that jumped here because option 1 output or a
' matching solution was missing.
SkipPostProcess:
                    'Update timeseries read from text in 
                    For Each lTs As atcTimeseries In atcDataManager.DataSets
                        If Not lTs.ValuesNeedToBeRead Then
                            lTs.ValuesNeedToBeRead = True
                        End If
                    Next

                    lOptimizeIndex += 1
                    ' Row progress is shown only when there is more than one row, mirroring the
                    ' per-row progress call at the top of the loop.
                    If lOptimizeRequests.Count > 1 Then
                        If lOptimizeIndex > lOptimizeRequests.Count Then Logger.Progress(lOptimizeRequests.Count, lOptimizeRequests.Count)
                    End If
                Next 'lOptimize
            End With 'aSpecificationFile

            ' The whole accumulated report, taken as plain text from the control, overwrites
            ' aSaveReportAs after every subbasin. A later failure therefore still leaves the
            ' earlier subbasins saved.
            Try 'Save report for this subbasin
                File.WriteAllText(aSaveReportAs, txtReport.Text)
            Catch
                Try
                    ' Fallback name: the report path without its extension, plus "_Subbasin" and
                    ' the subbasin, with the original extension kept, is passed to
                    ' GetTemporaryFileName. For example, report.rtf and subbasin 7 give the base
                    ' report_Subbasin7 and extension .rtf. A second failure is ignored.
                    File.WriteAllText(atcUtility.modFile.GetTemporaryFileName(Path.ChangeExtension(aSaveReportAs, "").TrimEnd("."c) & "_Subbasin" & lSubbasin, Path.GetExtension(aSaveReportAs)), txtReport.Text)
                Catch
                End Try
            End Try
        Next

        ' Completes the progress bar even when subbasins were skipped partway.
        Logger.Progress(aSelectedSubbasins.Count, aSelectedSubbasins.Count)
        Return lSubbasinsReported
    End Function

    ''' <summary>
    ''' Runs one option 3 batch and collects its output. BestPop*_Junction_1000.out files in the
    ''' Output folder are deleted first. CECurve_Solutions.out is then appended, with a line break,
    ''' to both the per-subbasin aggregate and the per-exceedance file, and deleted so the next
    ''' batch's output is not appended twice. ReadAllText throws if the batch produced no CE file.
    ''' </summary>
    Private Sub RunOption3(ByVal aSustainOptExe As String, ByVal aSubFolder As String, ByVal aArgs As String, _
                           ByVal aOutputFolder As String, ByVal aCESolutionsFileName As String, _
                           ByVal aAllCESolutionsFileName As String, ByVal aExceedanceSolutionsFileName As String)
        Dim lCExitCode As Integer = LaunchProgram(aSustainOptExe, aSubFolder, aArgs, True, False, False, "SUSTAINOPT")
        Logger.Dbg("SUSTAINOPT returned " & lCExitCode)

        'Clean up extra output files
        For Each lFilename As String In IO.Directory.GetFiles(aOutputFolder, "BestPop*_Junction_1000.out")
            TryDelete(lFilename)
        Next

        ' The same text goes to both files, so the per-exceedance file always equals this row's
        ' share of the aggregate.
        Dim lAppendText As String = File.ReadAllText(aCESolutionsFileName) & vbCrLf
        File.AppendAllText(aAllCESolutionsFileName, lAppendText)
        File.AppendAllText(aExceedanceSolutionsFileName, lAppendText)
        TryDelete(aCESolutionsFileName)
    End Sub

    ''' <summary>
    ''' Copies the base .inp line by line into aInpFilename1 with two changes. The first two
    ''' year/month/day lines inside card 700 become the optimization start and end dates. After the
    ''' c815 marker, non-comment lines not naming the optimized constituent are commented out.
    ''' Returns True when either date had to change and False when both already matched. Throws if
    ''' no line after c815 names the constituent.
    ''' </summary>
    Private Function WriteInpFile1(ByVal aInpFilename As String, ByVal aInpFilename1 As String, ByVal aOptimize As List(Of String)) As Boolean
        Dim lOptimizeDaysAreEnough As Boolean = False
        ' The writer opens the target for appending, so callers delete any existing file first.
        Dim lOutputFile As StreamWriter = File.AppendText(aInpFilename1)
        Dim InCard700 As Boolean = False
        Dim InCard700Section1 As Boolean = False
        Dim InCard815 As Boolean = False
        Dim OptimizeConsPid As String = Nothing
        Dim lEndDate As DateTime
        Dim lStartDate As DateTime
        ' The start and end dates come from the Optimize row, the same source OptimizeDays uses.
        InputFile.GetStartEndDates(lStartDate, lEndDate, aOptimize)

        For Each lLine As String In LinesInFile(aInpFilename)
            ' Card 700 is tracked from a line starting c700 up to one starting c705. Once the end
            ' date is written, InCard700 is cleared early, so later numeric lines are left alone.
            If lLine.StartsWith("c700") Then InCard700 = True
            If InCard700 AndAlso lLine.StartsWith("c705") Then InCard700 = False

            ' Only lines with exactly three numeric tab-separated fields count as dates. The first
            ' such line is taken as the start date and the second as the end date.
            If InCard700 AndAlso Not lLine.StartsWith("c") Then
                Dim lFields As String() = lLine.Split(vbTab)
                If lFields.Length = 3 AndAlso IsNumeric(lFields(0)) AndAlso IsNumeric(lFields(1)) AndAlso IsNumeric(lFields(2)) Then
                    If InCard700Section1 Then
                        ' The flag stays False only while every date seen so far matched, and once
                        ' True it stays True. For example, a card start of 2000 1 1 matching the
                        ' requested start keeps False; a card end of 2005 12 31 against a
                        ' requested 2001 12 31 then sets True.
                        lOptimizeDaysAreEnough = Not (lOptimizeDaysAreEnough = False AndAlso Integer.Parse(lFields(0)) = lEndDate.Year AndAlso Integer.Parse(lFields(1)) = lEndDate.Month AndAlso Integer.Parse(lFields(2)) = lEndDate.Day)
                        lLine = lEndDate.Year & vbTab & lEndDate.Month & vbTab & lEndDate.Day
                        InCard700 = False
                    Else
                        lOptimizeDaysAreEnough = Not (lOptimizeDaysAreEnough = False AndAlso Integer.Parse(lFields(0)) = lStartDate.Year AndAlso Integer.Parse(lFields(1)) = lStartDate.Month AndAlso Integer.Parse(lFields(2)) = lStartDate.Day)
                        lLine = lStartDate.Year & vbTab & lStartDate.Month & vbTab & lStartDate.Day
                        InCard700Section1 = True
                    End If
                End If
            ElseIf lLine.StartsWith("c815") Then
                InCard815 = True
            ElseIf InCard815 AndAlso Not lLine.StartsWith("c") Then
                ' Looks for the constituent name followed by an underscore anywhere in the line,
                ' and takes the second tab field as its PID. If several lines match, the last
                ' one's PID is kept.
                If lLine.Contains(aOptimize(clsSpecificationFile.OptimizeColumns.NameInBmpDatabase) & "_") Then 'Find the optimization constituent
                    Dim lFields As String() = lLine.Split(vbTab)
                    OptimizeConsPid = lFields(1) 'This is the constituent to be optimized
                Else
                    ' Prefixing "c " turns the line into a comment, so SUSTAINOPT sees only the
                    ' chosen constituent.
                    lLine = "c " & lLine 'Prepend a comment so we only run the constituent we need
                End If
            End If

            lOutputFile.WriteLine(lLine)
        Next
        ' The writer is closed before the check below, so the partly written file stays on disk
        ' when the exception is thrown.
        lOutputFile.Close()
        If OptimizeConsPid Is Nothing Then
            'Since aOptimize comes from Card 817, it should be the first PID
            Throw New ApplicationException("Optimization constituent not found in card 815 in " & aInpFilename)
        End If
        Return lOptimizeDaysAreEnough
    End Function

    ''' <summary>
    ''' Length of the optimization period in days, from the same start and end dates WriteInpFile1
    ''' writes; e.g. Jan 1 to Jan 4 gives 3.
    ''' </summary>
    Private Function OptimizeDays(ByVal aOptimize As List(Of String)) As Double
        Dim lStart As DateTime
        Dim lEnd As DateTime
        InputFile.GetStartEndDates(lStart, lEnd, aOptimize)
        Return lEnd.Subtract(lStart).TotalDays
    End Function

    ''' <summary>
    ''' Copies the base .inp and replaces the first two date lines of card 700 with the start and
    ''' end dates from the loaded UCI's global block. Unlike WriteInpFile1, it leaves card 815 lines
    ''' as they are. It opens the target for appending, so an existing file must be deleted first.
    ''' </summary>
    Private Function WriteInpFile3(ByVal aInpFilename As String, ByVal aInpFilename3 As String) As Boolean
        Dim lReturnGlobal As Boolean = False
        Dim lOutputFile As StreamWriter = File.AppendText(aInpFilename3)
        Dim InCard700 As Boolean = False
        Dim InCard700Section1 As Boolean = False
        Dim InCard815 As Boolean = False
        For Each lLine As String In LinesInFile(aInpFilename)
            If lLine.StartsWith("c700") Then InCard700 = True
            If InCard700 AndAlso lLine.StartsWith("c705") Then InCard700 = False

            If InCard700 AndAlso Not lLine.StartsWith("c") Then
                Dim lFields As String() = lLine.Split(vbTab)
                If lFields.Length = 3 AndAlso IsNumeric(lFields(0)) AndAlso IsNumeric(lFields(1)) AndAlso IsNumeric(lFields(2)) Then
                    ' Elements 0 to 2 of SDate and EDate are compared with the card's year, month
                    ' and day fields, and are written back in that order.
                    Dim lGlob As atcUCI.HspfGlobalBlk = modUCI.UCIFile.GlobalBlock
                    If InCard700Section1 Then
                        If lReturnGlobal = False AndAlso CInt(lFields(0)) = lGlob.EDate(0) AndAlso CInt(lFields(1)) = lGlob.EDate(1) Then
                            lReturnGlobal = (CInt(lFields(2)) = lGlob.EDate(2))
                        Else
                            lReturnGlobal = False
                        End If
                        lOutputFile.WriteLine(lGlob.EDate(0) & vbTab & lGlob.EDate(1) & vbTab & lGlob.EDate(2))
                        InCard700 = False
                    Else
                        If lReturnGlobal = False AndAlso CInt(lFields(0)) = lGlob.SDate(0) AndAlso CInt(lFields(1)) = lGlob.SDate(1) Then
                            lReturnGlobal = (CInt(lFields(2)) = lGlob.SDate(2))
                        Else
                            lReturnGlobal = False
                        End If
                        lOutputFile.WriteLine(lGlob.SDate(0) & vbTab & lGlob.SDate(1) & vbTab & lGlob.SDate(2))
                        InCard700Section1 = True
                    End If
                    lGlob = Nothing
                Else
                    ' Card 700 lines that are not three numbers, and all lines outside card 700,
                    ' are copied unchanged.
                    lOutputFile.WriteLine(lLine)
                End If
            Else
                lOutputFile.WriteLine(lLine)
            End If
        Next
        lOutputFile.Close()
        Return lReturnGlobal
    End Function

    ''' <summary>
    ''' Appends text to the report by editing the control's RTF as a string. Everything up to the
    ''' last closing brace is kept, the new text is added with each CR turned into \line, and a
    ''' closing brace is put back. For example, "{\rtf1\ansi a \line } " plus "b" becomes
    ''' "{\rtf1\ansi a \line b \line } ". Plain text has its backslashes doubled first, so a path
    ''' like C:\x shows as written.
    ''' </summary>
    Private Sub AddRTF(ByVal aRTF As String, Optional ByVal aContainsRtfCodes As Boolean = False)
        If Not aContainsRtfCodes Then
            'Need to add some code to replace any "\"s with "\\" so user can print filenames if report is finished
            aRTF = aRTF.Replace("\", "\\")
        End If
        Dim lExistingRtf As String = txtReport.Rtf
        ' Searching for the last brace keeps any header and font tables the control generated;
        ' only its final closing brace is replaced.
        Dim lEndOfRtfLoc As Integer = lExistingRtf.LastIndexOf("}")
        If lEndOfRtfLoc >= 0 Then
            'Cut off end of RTF but leave opening stuff, tack on new line
            txtReport.Rtf = lExistingRtf.Substring(0, lEndOfRtfLoc) & aRTF.Replace(vbCr, " \line ") & " \line } "
        Else
            ' When the control holds no RTF yet, a minimal document is started. CR characters are
            ' not converted to \line in this branch.
            txtReport.Rtf = ("{\rtf1\ansi " & aRTF & " \line } ")
        End If

        ' Moves the caret to the end and repaints, so the newest line stays visible while long
        ' runs continue.
        txtReport.Select(txtReport.TextLength, 0)
        txtReport.ScrollToCaret()
        txtReport.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the first constituent row whose BMP-database name occurs anywhere inside aNameInBMP,
    ''' so a row named TP matches TP_Load. Row order decides when several names are substrings, and
    ''' a row with an empty name matches every input. Throws ApplicationException when nothing
    ''' matches; callers that catch this fall back to their defaults.
    ''' </summary>
    Private Function GetConstituentRecord(ByVal aNameInBMP As String, _
                                          ByVal aSpecificationConstituentSectionThisSubbasin As List(Of List(Of String))) _
                                          As List(Of String)

        For Each lRecord As List(Of String) In aSpecificationConstituentSectionThisSubbasin
            If aNameInBMP.Contains(lRecord(clsSpecificationFile.ConstituentColumns.NameInBmpDatabase)) Then
                Return lRecord
            End If
        Next
        Throw New ApplicationException("Did not find '" & _
                                       aNameInBMP & "' in specification constituents")
    End Function

    ''' <summary>
    ''' Builds one subbasin's report section from two places: the first solution in aCESolutions
    ''' supplies removals and BMP units, and the first solution in aCheapestSolutions supplies cost
    ''' categories. Any exception ends the section with an error line but keeps what was already
    ''' written. CRLFs become \line and bold uses \b, so the result must go to AddRTF with
    ''' aContainsRtfCodes True.
    ''' </summary>
    Private Function SustainOptReport(ByVal aSubbasin As String, _
                                      ByVal aCESolutions As clsSolutions, _
                                      ByVal aCheapestSolutions As clsSolutions, _
                                      ByVal aBMPIDs As atcCollection, _
                                      ByVal aSpecificationConstituentSectionThisSubbasin As List(Of List(Of String))) _
                                      As String

        Dim lQualSuccess As Boolean = True
        Dim lReport As String = "Subbasin " & aSubbasin & ":" & vbCrLf & vbCrLf & _
            "Constituent Reduction Summary" & vbCrLf

        Try 'First create summary of cost-effectiveness among constituents, noting if we met goals
            Dim lConstituentTarget As Double = -1
            Dim lConstituentActual As Double = -1
            ' Only the first CE solution is reported; the final option 3 run evaluates a single
            ' solution.
            Dim lCEBest As clsSolution = aCESolutions.Solutions(0)
            For lCEField As Integer = aCESolutions.FirstPercentRemainingField To aCESolutions.FirstPercentRemainingField + aCESolutions.NumConstituents - 1
                Dim lConstituent As String = aCESolutions.Headers(lCEField)
                ' Actual removal is 100 minus percent remaining; the target is the removal
                ' fraction times 100. The target counts as met only when actual is strictly
                ' greater. For example, 55 remaining gives 45 against a 0.4 target of 40 and is
                ' met, while exactly 40 is not.
                lConstituentActual = 100 - CDbl(lCEBest.Fields(lCEField))
                Dim lConsValsFields As List(Of String) = GetConstituentRecord(lConstituent, aSpecificationConstituentSectionThisSubbasin)
                lConstituentTarget = CDbl(lConsValsFields(clsSpecificationFile.ConstituentColumns.TargetRemovalFraction)) * 100
                Dim lQualPhrase As String = "Target Not Met"
                Dim lQualOutcome As Boolean = (lConstituentActual > lConstituentTarget)
                ' One missed target clears lQualSuccess for the whole subbasin, which decides the
                ' closing recommendation.
                If lQualOutcome Then lQualPhrase = "Target Met" Else lQualSuccess = False
                lReport &= lConstituent & ": " & _
                            "Target=" & DoubleToString(lConstituentTarget, 10, , , "#", 3) & "% " & _
                            "Actual=" & DoubleToString(lConstituentActual, 10, , , "#", 3) & "%   " & _
                            "\b " & lQualPhrase & "\b0 " & vbCrLf
            Next
            lReport &= vbCrLf & vbCrLf & "BMP Implementation Summary" & vbCrLf

            Dim lFields() As String = lCEBest.Fields
            ' Collects total unit counts per "BMPTYPE:BMPNAME" key, used later to list BMPs under
            ' each cost category. Consecutive unit fields with the same BMP name are summed before
            ' being stored, and a repeated key merges into its existing entry.
            Dim lBMPs As New atcCollection()
            Dim lBMPCount As Integer = 0
            Dim lLastBmpKey As String = ""
            Dim lLastBmpName As String = ""
            Dim lThisBmpName As String
            Dim lThisBmpNum As String

            ' Unit fields beyond the header array are skipped. Each field's errors are swallowed,
            ' so one bad field drops only its own line and count.
            For lCEField As Integer = aCESolutions.FirstNumUnitsField To aCESolutions.FirstNumUnitsField + aCESolutions.NumBMPs - 1
                If lCEField <= aCESolutions.Headers.GetUpperBound(0) Then
                    Try
                        ' The header text before its last underscore, minus 1, is the zero-based
                        ' index into aBMPIDs; e.g. header 12_x gives index 11. That entry's key,
                        ' cut before its last hyphen, is the BMP name, so ABC-2 gives ABC.
                        Dim lUnitIndex As Integer = aCESolutions.Headers(lCEField).Substring(0, aCESolutions.Headers(lCEField).LastIndexOf("_")) - 1
                        Dim lUnitCount As Integer = CInt(lFields(lCEField))
                        Dim lUnitId As String = aBMPIDs.Keys(lUnitIndex).ToString
                        lThisBmpName = lUnitId.Substring(0, lUnitId.LastIndexOf("-"))
                        ' When the BMP name changes, the finished group's count is stored, added
                        ' to any earlier count for the same key, and the running count restarts at
                        ' 0.
                        If lThisBmpName <> lLastBmpName Then
                            If lLastBmpName.Length > 0 Then
                                lLastBmpKey = BMPSpreadsheet.GetColumnValue(715, "BMPNAME", lLastBmpName, "BMPTYPE") & ":" & lLastBmpName
                                If lBMPs.Keys.Contains(lLastBmpKey) Then
                                    lBMPCount += lBMPs.ItemByKey(lLastBmpKey)
                                    lBMPs.RemoveByKey(lLastBmpKey)
                                End If
                                lBMPs.Add(lLastBmpKey, lBMPCount)
                                lBMPCount = 0
                            End If
                            lLastBmpName = lThisBmpName
                        End If
                        lBMPCount += lUnitCount
                        ' Area is the DDAREA value for this BMP name multiplied by the number of
                        ' units.
                        Dim lBmpArea As Double = BMPSpreadsheet.GetColumnValue(clsBMPSpreadsheet.eColumn.DDAreaImpervious, "BMPNAME", lThisBmpName, "DDAREA") * lUnitCount
                        lReport &= aBMPIDs(lUnitIndex) & "-" & lUnitId & ": " & _
                                        " Number of units=" & lUnitCount & _
                                        ";  Area = " & DoubleToString(lBmpArea, 10, , , "#", 5) & "ac" & vbCrLf
                    Catch
                    End Try
                End If
            Next
            ' Stores the last group, which the loop itself never flushes.
            lLastBmpKey = BMPSpreadsheet.GetColumnValue(715, "BMPNAME", lLastBmpName, "BMPTYPE") & ":" & lLastBmpName
            If lBMPs.Keys.Contains(lLastBmpKey) Then
                lBMPCount += lBMPs.ItemByKey(lLastBmpKey)
                lBMPs.RemoveByKey(lLastBmpKey)
            End If
            lBMPs.Add(lLastBmpKey, lBMPCount)

            'Add costs to report after finding the cheapest (if multiple) solution meeting criteria
            lReport &= vbCrLf & "Costs" & vbCrLf
            Dim lCheapestBest As clsSolution = aCheapestSolutions.Solutions(0) 'aCheapestSolutions only has solutions for lCEBest weights, just one for Solutions(0)
            ' For each cost column, the category cost is added to a running total and followed by
            ' the BMPs whose key starts with the column header. For example, header Type and key
            ' Type:ABC with 4 units prints "4 ABC".
            Dim lCheapestTotalCost As Double = 0
            For lFieldIndex As Integer = aCheapestSolutions.FirstCostField To aCheapestSolutions.FirstCostField + aCheapestSolutions.NumBMPCategories - 1
                Dim lCostThisCat As Double = CDbl(lCheapestBest.Fields(lFieldIndex))
                lCheapestTotalCost += lCostThisCat
                lReport &= "  " & aCheapestSolutions.Headers(lFieldIndex) & ":  $" & _
                    DoubleToString(lCostThisCat, 15, , , "#", 5) & "  ("
                For iBMP As Integer = 0 To lBMPs.Count - 1
                    If lBMPs.Keys(iBMP).StartsWith(aCheapestSolutions.Headers(lFieldIndex)) Then
                        ' The key's text after the header and its colon is the BMP name, so only
                        ' the name and count appear inside the brackets.
                        lReport &= lBMPs(iBMP) & " " & lBMPs.Keys(iBMP).ToString.Substring(aCheapestSolutions.Headers(lFieldIndex).Length + 1) & ";  "
                    End If
                Next
                ' Drops the trailing ";  " separator, if a BMP was listed, before closing the bracket.
                If lReport.EndsWith(";  ") Then lReport = lReport.Substring(0, lReport.Length - 3)
                lReport &= ")" & vbCrLf
            Next
            ' The total shown is the CE solution's own total cost field. When it formats
            ' differently from the summed categories, the summed value is shown beside it.
            Dim lCheapestSolutionCESolsCost As Double = CDbl(lFields(aCESolutions.TotalCostField))
            Dim lCheapestSolutionCESolsCostString As String = DoubleToString(lCheapestSolutionCESolsCost, 15, , , "#", 5)
            Dim lCheapestReportCostString As String = DoubleToString(lCheapestTotalCost, 15, , , "#", 5)
            lReport &= "Total Cost $" & lCheapestSolutionCESolsCostString
            If lCheapestSolutionCESolsCostString <> lCheapestReportCostString Then
                lReport &= " (Was $" & lCheapestReportCostString & " in solutions output)"
            End If
            lReport &= vbCrLf & vbCrLf

            ' The recommendation depends on every constituent meeting its target; a single miss
            ' changes it.
            If lQualSuccess Then
                lReport &= "All reduction targets have been met. " & _
                     "Running HSPF with the revised SUSTAINOPT loads is recommended."
            Else
                lReport &= "Not all reduction targets have been met. " & _
                     "Running HSPF with the revised SUSTAINOPT loads is NOT recommended."
            End If
        Catch ex As Exception
            ' The error text follows whatever was already built, so a partial section is still
            ' returned.
            lReport &= "Error processing SUSTAINOPT output: " & ex.Message
        End Try

        Return lReport.Replace(vbCrLf, "\line ") & "\line \line "
    End Function

    ''' <summary>
    ''' Returns True once HSPF has been launched, even when it did not reach end of job; the report
    ''' then carries warnings. Returns False when WinHSPFlt can't be found, when no subbasin was
    ''' modified, when opening output fails and the user doesn't continue, when the sediment
    ''' question is cancelled, or when the echo file can't be cleared. Changes the in-memory UCI
    ''' through AfterSustainOpt before saving a .SEBT.uci copy in aRunFolder.
    ''' </summary>
    Public Function RunHSPF(ByVal aRunFolder As String, _
                            ByVal aSelectedSubbasins As atcCollection, _
                            ByVal aSpecificationFile As clsSpecificationFile, _
                            ByVal aMetWDMFileName As String) As Boolean
        Dim lRunSuccess As Boolean = False
        ' Looks for WinHSPFlt twice; the second call differs only in its fifth argument. Each
        ' result must exist and end in winhspflt.exe, ignoring case.
        Dim lWinHspfLtPath As String = FindFile("Please locate WinHSPFlt.exe", "WinHSPFlt.exe", , , False, False)
        If Not File.Exists(lWinHspfLtPath) OrElse Not lWinHspfLtPath.ToLower.EndsWith("winhspflt.exe") Then 'Try to find it elsewhere
            lWinHspfLtPath = FindFile("Please locate WinHSPFlt.exe", "WinHSPFlt.exe", , , True, False)
            If Not File.Exists(lWinHspfLtPath) OrElse Not lWinHspfLtPath.ToLower.EndsWith("winhspflt.exe") Then 'Still not found
                Logger.Msg("Unable to locate WinHSPFlt, not running HSPF.", "WinHSPFlt")
                Return lRunSuccess
            End If
        End If

        ' All open data sources are cleared and dropped before the SUSTAIN output is read, so
        ' nothing from earlier stages stays loaded.
        For Each lDataSource As atcTimeseriesSource In atcDataManager.DataSources
            lDataSource.Clear()
        Next
        atcDataManager.DataSources.Clear()

        ' An existing alternative met WDM replaces the one named in the UCI. A given name that
        ' doesn't exist leaves the UCI's original in place. GetMetWDM failures only lose the log
        ' line.
        If FileExists(aMetWDMFileName, False, True) Then
            AddRTF("Setting met WDM: " & aMetWDMFileName)
            Try
                AddRTF("Replacing original met WDM: " & GetMetWDM())
            Catch
            End Try
            SetMetWDM(aMetWDMFileName)
        ElseIf Not String.IsNullOrWhiteSpace(aMetWDMFileName) Then 'Someone had the checkbox True but not chosen an alternative Met WDM
            Try
                AddRTF("Could not find alternative met WDM: " & aMetWDMFileName & _
                       ", so using original version from UCI: " & GetMetWDM())
            Catch
            End Try
        End If

        ' Copies the model's WDMs into the run folder. The returned data source is handed to
        ' AfterSustainOpt for every constituent.
        Dim lNewWDM As atcWDM.atcDataSourceWDM = CopyWDMsTo(aRunFolder)
        Dim lSubbasinsModified As Integer = 0
        AddRTF("Enhanced BMP Tool software version " & File.GetCreationTime(System.Reflection.Assembly.GetEntryAssembly.Location).ToShortDateString & _
            ", report date " & Now())

        For Each lSubbasin As String In aSelectedSubbasins
            Dim lSubFolder As String = IO.Path.Combine(aRunFolder, lSubbasin)
            Dim lOutputFolder As String = IO.Path.Combine(lSubFolder, "Output")
            ' Reads the fixed BestPop1 file that the final option 3 run of RunSustainOpt leaves in
            ' each subbasin's Output folder.
            Dim lBestPop1FileName As String = IO.Path.Combine(lOutputFolder, "BestPop1_Junction_1000.out")

            Dim lOptimizedTs As New atcTimeseriesSUSTAIN.atcTimeseriesSUSTAIN
            Dim lOK As Boolean = False
            Try
                ' If opening throws and several subbasins are selected, the user is asked whether
                ' to continue with the rest; Yes moves to the next subbasin. No, or a single
                ' subbasin, ends the method with False before HSPF runs.
                lOK = lOptimizedTs.Open(lBestPop1FileName, Nothing)
            Catch ex As Exception
                If aSelectedSubbasins.Count > 1 Then
                    If Logger.Msg("Could not open " & lBestPop1FileName & vbCrLf & ex.ToString & vbCrLf & "Run HSPF for other subbasins?", MsgBoxStyle.YesNo, "Could not open Sustain output") = MsgBoxResult.Yes Then Continue For
                Else
                    Logger.Msg("Could not open " & lBestPop1FileName & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "Could not open Sustain output")
                End If
                Return False
            End Try
            If lOK Then
                ' Output counts as usable only when there is at least one dataset and the first
                ' series has more than one value.
                If lOptimizedTs.DataSets.Count > 0 AndAlso CType(lOptimizedTs.DataSets(0), atcTimeseries).numValues > 1 Then
                    With aSpecificationFile
                        Dim lConstituentsToOptimize As atcCollection = .ReadConstituents(lSubbasin)
                        Dim lMassOutIndex As Integer = 1
                        Dim lSedimentAssoc As atcTimeseries = Nothing
                        Logger.Status("Reading results from SUSTAINOPT for " & lSubbasin & " and adding to HSPF input")
                        Using pl As New ProgressLevel(False)
                            ' Finds the Mass_out series of the first constituent whose name starts
                            ' with "sed", by its position among the constituents; with keys TN,
                            ' Sediment, TP it is Mass_out_2. It stays Nothing when there is no
                            ' sediment constituent, and is passed to AfterSustainOpt for every
                            ' constituent.
                            For Each lConstituent As String In lConstituentsToOptimize.Keys
                                If lConstituent.ToLower.StartsWith("sed") Then
                                    lSedimentAssoc = lOptimizedTs.DataSets.FindData("Constituent", "Mass_out_" & lMassOutIndex)(0)
                                    Exit For
                                Else
                                    lMassOutIndex += 1
                                End If
                            Next

                            lMassOutIndex = 1 'This is the index of the Sustainopt-BestOptimi Timeseries
                            ' Constituents map to Mass_out_1, Mass_out_2 and so on, in
                            ' specification order. The index advances once per constituent, and
                            ' twice more when sediment series are combined below. For example,
                            ' keys Sediment and TP with combining give Sediment = 1+2+3 and TP =
                            ' 4.
                            For Each lConstituent As String In lConstituentsToOptimize.Keys
                                Logger.Progress("Reading " & lConstituent, lMassOutIndex - 1, lOptimizedTs.DataSets.Count)

                                Dim lOptimizedConstituent As atcTimeseries = lOptimizedTs.DataSets.FindData("Constituent", "Mass_out_" & lMassOutIndex)(0)
                                Dim lPSand As Double = 0.0
                                Dim lPSilt As Double = 0.0
                                Dim lPClay As Double = 0.0
                                Dim lISand As Double = 0.0
                                Dim lISilt As Double = 0.0
                                Dim lIClay As Double = 0.0

                                'Read the sediment splits
                                aSpecificationFile.ReadSandSiltClayPartitions(lSubbasin, lConstituent, _
                                                   lPSand, lPSilt, lPClay, lISand, lISilt, lIClay)
                                ' The sediment question is asked only while
                                ' AskedToEnableSustainoptSediment is False, so one answer covers
                                ' later subbasins. Cancel returns False at once, leaving the UCI
                                ' unsaved and HSPF not run.
                                If lConstituent.ToLower.StartsWith("sed") Then
                                    If Not InputFile.AskedToEnableSustainoptSediment Then
                                        Select Case Logger.Msg("Was this a sediment association SUSTAINOPT run?", MsgBoxStyle.YesNoCancel, "Sediment")
                                            Case MsgBoxResult.Yes
                                                InputFile.EnableSustainoptSediment = True
                                                InputFile.AskedToEnableSustainoptSediment = True
                                            Case MsgBoxResult.No
                                                InputFile.EnableSustainoptSediment = False
                                                InputFile.AskedToEnableSustainoptSediment = True
                                            Case MsgBoxResult.Cancel
                                                Return lRunSuccess
                                        End Select
                                    End If
                                    If InputFile.EnableSustainoptSediment Then
                                        ' When any partition is nonzero, the next two Mass_out
                                        ' series are added into the sediment series, and the index
                                        ' moves past them.
                                        If (lPSand + lPSilt + lPClay + lISand + lISilt + lIClay > 0.0) Then
                                            lMassOutIndex += 1
                                            lOptimizedConstituent += lOptimizedTs.DataSets.FindData("Constituent", "Mass_out_" & lMassOutIndex)(0)
                                            lMassOutIndex += 1
                                            lOptimizedConstituent += lOptimizedTs.DataSets.FindData("Constituent", "Mass_out_" & lMassOutIndex)(0)
                                        End If
                                    End If
                                End If
                                Logger.Dbg("Read SUSTAIN output for " & lConstituent & " mean = " & lOptimizedConstituent.Attributes.GetValue("Mean"))
                                ' Each constituent's SUSTAIN series is applied to the UCI and new
                                ' WDM before the next constituent is read.
                                AfterSustainOpt(lSubbasin, lConstituent, lOptimizedConstituent, lSedimentAssoc, aRunFolder, _
                                                lNewWDM, lPSand, lPSilt, lPClay)
                                lMassOutIndex += 1
                            Next
                        End Using
                        ' The count rises once per subbasin whose output was usable, whether or
                        ' not each constituent changed anything.
                        lSubbasinsModified += 1
                    End With
                Else
                    AddRTF("Warning: SUSTAINOPT run not completed for subbasin " & lSubbasin)
                    Logger.Msg("Problem reading SUSTAINOPT timeseries results " & vbCrLf & _
                               "(likely due to Cancel of SUSTAINOPT run)," & vbCrLf & _
                               "so not modifying HSPF input for subbasin " & lSubbasin, _
                               MsgBoxStyle.Exclamation, "Post-processing SUSTAINOPT")
                End If
                ' Releases the SUSTAIN series before the next subbasin's file is opened.
                lOptimizedTs.Clear()
            Else
                AddRTF("Unable to open SUSTAINOPT output for subbasin " & lSubbasin)
                Logger.Msg("Unable to open SUSTAINOPT output file" & vbCrLf & _
                           lBestPop1FileName & vbCrLf & "so not modifying HSPF input for subbasin " & lSubbasin, _
                           MsgBoxStyle.Exclamation, "Post-processing SUSTAINOPT")
            End If
        Next
        If lSubbasinsModified > 0 Then
            AddRTF(lSubbasinsModified & " of " & aSelectedSubbasins.Count & " selected subbasins modified for HSPF run")
            ' The saved UCI is named after the loaded UCI, placed in aRunFolder, with .SEBT.uci;
            ' e.g. model.uci becomes model.SEBT.uci. A name already ending in .SEBT.uci is kept as
            ' it is.
            Dim lNewUciName As String = IO.Path.Combine(aRunFolder, IO.Path.GetFileName(UCIFilename)) 'If we have a name (UCIFilename), find proper path to reference for save
            If lNewUciName Is Nothing OrElse Not lNewUciName.EndsWith(".SEBT.uci") Then
                lNewUciName = IO.Path.ChangeExtension(lNewUciName, ".SEBT.uci")
            End If
            Logger.Dbg("Saving " & lNewUciName)
            modUCI.SaveUciFileAs(lNewUciName)
            Dim lNewUciFile As New HspfUci
            ' The saved UCI is read back only to learn its echo file name, which is resolved
            ' relative to the UCI's folder.
            lNewUciFile.FastReadUciForStarter(modUCI.UCIFile.Msg, lNewUciName)

            Logger.Status("HSPF running " & lNewUciName & " (" & lWinHspfLtPath & ")")
            AddRTF("HSPF run: " & lWinHspfLtPath & " " & lNewUciName & vbCrLf)

            Dim lEchoFileName As String = AbsolutePath(lNewUciFile.EchoFileName, IO.Path.GetDirectoryName(lNewUciName))
            ' The previous echo file must be removed before HSPF starts, so the end-of-job check
            ' afterwards sees this run's echo file. The user can close the file and retry, or
            ' cancel, which returns False.
            Do While Not TryDelete(lEchoFileName)
                If Logger.Msg("Unable to delete echo file, please close it if open in another application:" & vbCrLf & lEchoFileName, MsgBoxStyle.OkCancel, "HSPF") = MsgBoxResult.Cancel Then
                    lRunSuccess = False
                    Exit Function
                End If
            Loop

            Dim lModified = DateTime.Now
            MapWinUtility.modLaunch.LaunchProgram(lWinHspfLtPath, IO.Path.GetDirectoryName(lNewUciName), lNewUciName, True)

            ' An incomplete run still returns True so post-processing can go ahead; the report
            ' lines below mark its values as unreliable.
            If lNewUciFile.ReachedEndOfJob() Then
                lRunSuccess = True 'HSPF finished
            Else
                Dim lMsg As String = "HSPF run did not reach end of job, see echo file for details: " & vbCrLf & lNewUciFile.EchoFileName & vbCrLf & " in " & vbCrLf & IO.Path.GetDirectoryName(lNewUciName)
                AddRTF(lMsg)
                AddRTF("Attempting to generate report from incomplete/failed HSPF run.")
                AddRTF("ALL VALUES IN THIS REPORT ARE LIKELY TO BE INCORRECT!")
                lRunSuccess = True
            End If
        Else
            ' With nothing modified, HSPF is not run and False is returned.
            If aSelectedSubbasins.Count = 1 Then
                AddRTF("Selected subbasin was not modified, so not running HSPF.")
            Else
                AddRTF("None of the " & aSelectedSubbasins.Count & " selected subbasins were modified for HSPF run, so not running HSPF.")
            End If
        End If
        Return lRunSuccess
    End Function

    ''' <summary>
    ''' Reports the flow-weighted concentration for each selected subbasin and each constituent in
    ''' the specification, first from the new output WDM, then from the original. lCodeExecutionStep
    ''' records the last step reached, and any exception is shown with it rather than thrown.
    ''' Nothing is reported when the new WDM is missing or can't be opened.
    ''' </summary>
    Public Sub PostProcessHSPF(ByVal aRunFolder As String, _
                               ByVal aSelectedSubbasins As atcCollection, _
                               ByVal aSpecificationFile As clsSpecificationFile)
        Dim lCodeExecutionStep As String = "Start"
        Try
            ' The new output WDM is the file named by GetExtTargetsWDM, looked for in aRunFolder.
            Dim lNewWdmFullPath As String = IO.Path.Combine(aRunFolder, IO.Path.GetFileName(GetExtTargetsWDM))
            lCodeExecutionStep = "lNewWDM As atcWDM.atcDataSourceWDM"
            Dim lNewWDM As atcWDM.atcDataSourceWDM = Nothing
            Dim lReachLocationPrefix As String = "SUB"
            lCodeExecutionStep = "If System.IO.File.Exists(lNewWdmFullPath)"
            If IO.File.Exists(lNewWdmFullPath) Then
                lCodeExecutionStep = "Logger.Status(Reading HSPF results: & lNewWdmFullPath)"
                Logger.Status("Reading HSPF results: " & lNewWdmFullPath)
                lCodeExecutionStep = "lNewWDM = belraRen.OpenWDM(lNewWdmFullPath)"
                lNewWDM = OpenWDM(lNewWdmFullPath)
                lCodeExecutionStep = "If lNewWDM IsNot Nothing Then"
                If lNewWDM IsNot Nothing Then
                    lCodeExecutionStep = "Dim lRchs As New atcCollection"
                    Dim lRchs As New atcCollection
                    lCodeExecutionStep = " Dim lCons As New atcCollection"
                    Dim lCons As New atcCollection
                    lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lNewWDM.DataSets 1"
                    ' First pass over the new WDM: collects reach locations starting with SUB or
                    ' RCH, and their constituents. The location prefix used later comes from the
                    ' last such series, defaulting to SUB.
                    For Each lTimeseries As atcTimeseries In lNewWDM.DataSets
                        lCodeExecutionStep = "Dim lLocation As String = lTimeseries.Attributes.GetValue(LOC, String.Empty)"
                        Dim lLocation As String = lTimeseries.Attributes.GetValue("LOC", String.Empty)
                        lCodeExecutionStep = "If String.IsNullOrEmpty(lLocation)"
                        ' Series with no location, or with "<unk>", are only logged and take no
                        ' part in reach or constituent collection.
                        If String.IsNullOrEmpty(lLocation) OrElse lLocation = "<unk>" Then
                            lCodeExecutionStep = "Logger.Dbg(Missing Location: & lTimeseries.Attributes.ToString)"
                            Logger.Dbg("Missing Location: " & lTimeseries.Attributes.ToString)
                        Else
                            lCodeExecutionStep = "If lLocation.StartsWith(SUB) Then"
                            If lLocation.StartsWith("SUB") OrElse lLocation.StartsWith("RCH") Then
                                lReachLocationPrefix = lLocation.Substring(0, 3)
                                lCodeExecutionStep = "If Not lRchs.Contains(lLocation)"
                                If Not lRchs.Contains(lLocation) Then
                                    lCodeExecutionStep = "lRchs.Add(lLocation)"
                                    lRchs.Add(lLocation)
                                End If
                                lCodeExecutionStep = "Dim lConstituent As String = lTimeseries.Attributes.GetValue(CONS, String.Empty)"
                                Dim lConstituent As String = lTimeseries.Attributes.GetValue("CONS", String.Empty)
                                If String.IsNullOrEmpty(lConstituent) OrElse lConstituent = "<unk>" Then
                                    lCodeExecutionStep = "Logger.Dbg(Missing Constituent: & lTimeseries.Attributes.ToString)"
                                    Logger.Dbg("Missing Constituent: " & lTimeseries.Attributes.ToString)
                                Else
                                    lCodeExecutionStep = "If Not lCons.Contains(lConstituent)"
                                    If Not lCons.Contains(lConstituent) Then
                                        lCodeExecutionStep = "lCons.Add(lConstituent)"
                                        lCons.Add(lConstituent)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    lCodeExecutionStep = "Dim lConsToRemove As New atcCollection"
                    ' Every constituent missing at any of the collected reaches is removed, then
                    ' FLOW and TEMP, leaving only constituents present at every reach.
                    Dim lConsToRemove As New atcCollection
                    lCodeExecutionStep = "For Each lRch As String In lRchs"
                    For Each lRch As String In lRchs
                        lCodeExecutionStep = "For Each lCon As String In lCons"
                        For Each lCon As String In lCons
                            lCodeExecutionStep = "Dim lFound As Boolean = False"
                            Dim lFound As Boolean = False
                            lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lNewWDM.DataSets 3"
                            For Each lTimeseries As atcTimeseries In lNewWDM.DataSets
                                lCodeExecutionStep = "If lCon = lTimeseries.Attributes.GetValue(CONS, String.Empty) AndAlso lRch = lTimeseries.Attributes.GetValue(LOC, String.Empty)"
                                If lCon = lTimeseries.Attributes.GetValue("CONS", String.Empty) AndAlso lRch = lTimeseries.Attributes.GetValue("LOC", String.Empty) Then
                                    lFound = True
                                    Exit For
                                End If
                            Next
                            If Not lFound Then
                                lCodeExecutionStep = "lConsToRemove.Add(lCon)"
                                lConsToRemove.Add(lCon)
                            End If
                        Next
                    Next
                    lCodeExecutionStep = "For Each lCon As String In lConsToRemove"
                    For Each lCon As String In lConsToRemove
                        lCodeExecutionStep = "lCons.Remove(lCon)"
                        lCons.Remove(lCon)
                    Next
                    lCodeExecutionStep = "lCons.Remove(FLOW)"
                    lCons.Remove("FLOW")
                    lCodeExecutionStep = "lCons.Remove(TEMP)"
                    lCons.Remove("TEMP")

                    lCodeExecutionStep = "Dim lOrigWDMfilename As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(lNewWdmFullPath)), IO.Path.GetFileName(lNewWdmFullPath))"
                    ' The original WDM is looked for in the run folder's parent with .SEBT removed
                    ' from the name, e.g. C:\m\run\x.SEBT.wdm becomes C:\m\x.wdm. Next it is
                    ' looked for beside the UCI; last, the user is asked to locate it.
                    Dim lOrigWDMfilename As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(lNewWdmFullPath)), IO.Path.GetFileName(lNewWdmFullPath))
                    lCodeExecutionStep = "lOrigWDMfilename = lOrigWDMfilename.Replace(.SEBT, String.Empty)"
                    lOrigWDMfilename = lOrigWDMfilename.Replace(".SEBT", String.Empty)
                    lCodeExecutionStep = "If Not IO.File.Exists(lOrigWDMfilename)"
                    If Not IO.File.Exists(lOrigWDMfilename) Then
                        lCodeExecutionStep = "lOrigWDMfilename = IO.Path.Combine(IO.Path.GetDirectoryName(belraRen.UCIFilename), IO.Path.GetFileName(lNewWdmFullPath)).Replace(.SEBT, String.Empty)"
                        lOrigWDMfilename = IO.Path.Combine(IO.Path.GetDirectoryName(UCIFilename), IO.Path.GetFileName(lNewWdmFullPath)).Replace(".SEBT", String.Empty)
                        lCodeExecutionStep = "If Not IO.File.Exists(lOrigWDMfilename) 2"
                        If Not IO.File.Exists(lOrigWDMfilename) Then
                            'Work-around for SUSTAINOPT wrongly-labeled WDM files
                            lCodeExecutionStep = "lOrigWDMfilename = FindFile"
                            lOrigWDMfilename = FindFile("Please locate original WDM output file", IO.Path.GetFileName(lNewWdmFullPath).Replace(".SEBT", ""))
                        End If
                    End If
                    lCodeExecutionStep = "Dim lOriginalDataSource As atcWDM.atcDataSourceWDM = belraRen.OpenWDM(lOrigWDMfilename)"
                    Dim lOriginalDataSource As atcWDM.atcDataSourceWDM = OpenWDM(lOrigWDMfilename)
                    lCodeExecutionStep = "For Each lReachNumber As String In aSelectedSubbasins"
                    ' Each reach is matched by number rather than text: a location is the prefix
                    ' followed by digits equal to the subbasin number, so SUB012 matches subbasin
                    ' 12.
                    For Each lReachNumber As String In aSelectedSubbasins
                        lCodeExecutionStep = "Dim lRchName As String = lReachLocationPrefix & lReachNumber.PadLeft(3, 0)"
                        Dim lRchName As String = lReachLocationPrefix & lReachNumber.PadLeft(3, "0"c)
                        lCodeExecutionStep = "Dim lOutputConstituents As New Generic.List(Of String)"
                        Dim lOutputConstituents As New Generic.List(Of String)
                        lCodeExecutionStep = "Dim lFlowts As atcTimeseries = Nothing"
                        Dim lFlowts As atcTimeseries = Nothing
                        lCodeExecutionStep = "AddRTF(HSPF Output Flow-weighted concentrations for Subbasin & lReachNumber)"
                        AddRTF("HSPF Output Flow-weighted concentrations for Subbasin " & lReachNumber)

                        lCodeExecutionStep = "For Each lRecord As Generic.List(Of String) In aSpecificationFile.ReadSection(belraRen.clsSpecificationFile.SectionConstituents, lReachNumber)"
                        ' The constituent list comes from the specification file for this
                        ' subbasin, not from the constituents collected above.
                        For Each lRecord As Generic.List(Of String) In aSpecificationFile.ReadSection("Constituents", lReachNumber)
                            lCodeExecutionStep = "Dim lConName As String = lRecord(belraRen.clsSpecificationFile.ConstituentColumns.NameInBmpDatabase)"
                            Dim lConName As String = lRecord(clsSpecificationFile.ConstituentColumns.NameInBmpDatabase)

                            lCodeExecutionStep = "For Each lDataSource As atcWDM.atcDataSourceWDM In {lNewWDM, lOriginalDataSource}"
                            ' Sources are scanned new first, then original. The labels below
                            ' depend on the source's Specification equalling the original file
                            ' name exactly.
                            For Each lDataSource As atcWDM.atcDataSourceWDM In {lNewWDM, lOriginalDataSource}
                                lCodeExecutionStep = "Dim lWQts As atcTimeseries = Nothing"
                                Dim lWQts As atcTimeseries = Nothing
                                lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lDataSource.DataSets"
                                ' lFlowts is kept across constituents and sources within a reach.
                                ' A constituent series met before its own source's FLOW series is
                                ' therefore paired with the flow already found. The first
                                ' constituent-and-flow pair found ends the scan of that source.
                                For Each lTimeseries As atcTimeseries In lDataSource.DataSets
                                    lCodeExecutionStep = "If lTimeseries.Attributes.GetValue(LOC, String.Empty).StartsWith(lReachLocationPrefix)"
                                    Dim lLocation As String = lTimeseries.Attributes.GetValue("LOC", String.Empty)
                                    If lLocation.StartsWith(lReachLocationPrefix) AndAlso _
                                      IsNumeric(lLocation.Substring(lReachLocationPrefix.Length)) AndAlso _
                                      CInt(lLocation.Substring(lReachLocationPrefix.Length)) = CInt(lReachNumber) Then
                                        lCodeExecutionStep = "Dim lThisConstituent As String = lTimeseries.Attributes.GetValue(CONS, String.Empty).Trim"
                                        Dim lThisConstituent As String = lTimeseries.Attributes.GetValue("CONS", String.Empty).Trim
                                        lCodeExecutionStep = "If String.IsNullOrEmpty(lThisConstituent)"
                                        If String.IsNullOrEmpty(lThisConstituent) Then
                                            lCodeExecutionStep = "Logger.Dbg(Missing constituent: & lTimeseries.Attributes.ToString)"
                                            Logger.Dbg("Missing constituent: " & lTimeseries.Attributes.ToString)
                                        End If
                                        lCodeExecutionStep = "If lThisConstituent = lConName"
                                        If lThisConstituent = lConName Then
                                            lCodeExecutionStep = "lWQts = lTimeseries"
                                            lWQts = lTimeseries
                                        End If
                                        lCodeExecutionStep = "If lThisConstituent = FLOW"
                                        If lThisConstituent = "FLOW" Then
                                            lCodeExecutionStep = "lFlowts = lTimeseries"
                                            lFlowts = lTimeseries
                                        End If
                                        lCodeExecutionStep = "If lWQts IsNot Nothing AndAlso lFlowts IsNot Nothing"
                                        If lWQts IsNot Nothing AndAlso lFlowts IsNot Nothing Then
                                            lCodeExecutionStep = "Dim lLogTransform As Boolean = lConName = BACT"
                                            ' BACT is averaged in log space, so its result is a
                                            ' flow-weighted geometric mean; every other
                                            ' constituent gets an arithmetic flow-weighted mean.
                                            Dim lLogTransform As Boolean = lConName = "BACT"
                                            lCodeExecutionStep = "Dim lFWConc As Double = FlowWeightedConc(lWQts, lFlowts, lLogTransform)"
                                            Dim lFWConc As Double = FlowWeightedConc(lWQts, lFlowts, lLogTransform)
                                            lCodeExecutionStep = "If lDataSource.Specification = lOrigWDMfilename"
                                            If lDataSource.Specification = lOrigWDMfilename Then
                                                lCodeExecutionStep = "AddRTF(Load Reduction Tool: & lConName & = & DoubleToString(lFWConc))"
                                                AddRTF("  Load Reduction Tool: " & lConName & " = " & DoubleToString(lFWConc))
                                            Else
                                                lCodeExecutionStep = "AddRTF(Enhanced BMP Tool: & lConName & = & DoubleToString(lFWConc))"
                                                AddRTF("  Enhanced BMP Tool: " & lConName & " = " & DoubleToString(lFWConc))
                                            End If
                                            lCodeExecutionStep = "lWQts.ValuesNeedToBeRead = True"
                                            ' The series is flagged so its values are read from
                                            ' the WDM again on next use.
                                            lWQts.ValuesNeedToBeRead = True
                                            lCodeExecutionStep = "lWQts = Nothing"
                                            lWQts = Nothing
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                        Next
                        lCodeExecutionStep = "If lFlowts IsNot Nothing Then"
                        ' Flow is released once per reach, after all constituents and both sources
                        ' have used it.
                        If lFlowts IsNot Nothing Then
                            lCodeExecutionStep = "lFlowts.ValuesNeedToBeRead = True"
                            lFlowts.ValuesNeedToBeRead = True
                            lCodeExecutionStep = "lFlowts = Nothing"
                            lFlowts = Nothing
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' The message names the last recorded step, which locates the failure without a
            ' debugger.
            Logger.Msg("At step " & lCodeExecutionStep & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "PostProcessHSPF: unsuccessful")
        End Try
    End Sub

    ''' <summary>
    ''' Works like PostProcessHSPF, with three differences: it falls back to the original WDM when
    ''' no new one exists, it reports each constituent per screening band and per flow range through
    ''' AddStats, and it takes subbasins as integers. When aReportOptions is Nothing, one built from
    ''' "None" is used.
    ''' </summary>
    Public Sub PostProcessHSPFIntermediateVersion(ByVal aRunFolder As String, _
                                                  ByVal aSelectedSubbasins As SortedSet(Of Integer), _
                                                  ByVal aSpecificationFile As clsSpecificationFile, _
                                                  ByVal aReportOptions As clsReportOptions)
        Dim lCodeExecutionStep As String = "Start"
        Try
            ' Empty fallback for constituents without their own screening levels. An empty list
            ' means only the unscreened series is reported.
            Dim lScreeningValuesThroughoutWatershed As New List(Of Double)
            If aReportOptions Is Nothing Then aReportOptions = New clsReportOptions("None")
            Dim lNewWdmFullPath As String = IO.Path.Combine(aRunFolder, IO.Path.GetFileName(GetExtTargetsWDM))
            'Look for original files in archive (full output WDM), next look in Model directory
            lCodeExecutionStep = "Dim lOrigWDMfilename As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(lNewWdmFullPath)), IO.Path.GetFileName(lNewWdmFullPath))"
            Dim lOrigWDMfilename As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(lNewWdmFullPath)), IO.Path.GetFileName(lNewWdmFullPath))
            lCodeExecutionStep = "lOrigWDMfilename = lOrigWDMfilename.Replace(.SEBT, String.Empty)"
            lOrigWDMfilename = lOrigWDMfilename.Replace(".SEBT", String.Empty)
            lCodeExecutionStep = "If Not IO.File.Exists(lOrigWDMfilename)"
            If Not IO.File.Exists(lOrigWDMfilename) Then
                lCodeExecutionStep = "lOrigWDMfilename = IO.Path.Combine(IO.Path.GetDirectoryName(belraRen.UCIFilename), IO.Path.GetFileName(lNewWdmFullPath)).Replace(.SEBT, String.Empty)"
                lOrigWDMfilename = IO.Path.Combine(IO.Path.GetDirectoryName(UCIFilename), IO.Path.GetFileName(lNewWdmFullPath)).Replace(".SEBT", String.Empty)
                lCodeExecutionStep = "If Not IO.File.Exists(lOrigWDMfilename) 2"
                If Not IO.File.Exists(lOrigWDMfilename) Then
                    'Work-around for SUSTAINOPT wrongly-labeled WDM files
                    lCodeExecutionStep = "lOrigWDMfilename = FindFile"
                    lOrigWDMfilename = FindFile("Please locate original WDM output file", IO.Path.GetFileName(lNewWdmFullPath).Replace(".SEBT", ""))
                End If
            End If
            lCodeExecutionStep = "Dim lOriginalDataSource As atcWDM.atcDataSourceWDM = belraRen.OpenWDM(lOrigWDMfilename)"
            Dim lOriginalDataSource As atcWDM.atcDataSourceWDM = OpenWDM(lOrigWDMfilename)

            ' With no new WDM, the original is used on its own, and the path comparison further
            ' down then limits each constituent to one pass over it.
            If Not FileExists(lNewWdmFullPath, False, True) Then
                lNewWdmFullPath = lOrigWDMfilename 'Try to fall back on the original file
                AddRTF("New WDM file not found, using base WDM file: " & lOrigWDMfilename)
            End If

            lCodeExecutionStep = "Dim lNewWDM As atcWDM.atcDataSourceWDM"
            Dim lNewWDM As atcWDM.atcDataSourceWDM = Nothing
            Dim lReachLocationPrefix As String = "SUB"
            lCodeExecutionStep = "If IO.File.Exists(lNewWdmFullPath)"
            If IO.File.Exists(lNewWdmFullPath) Then
                lCodeExecutionStep = "Logger.Status(Reading HSPF results: & lNewWdmFullPath)"
                Logger.Status("Reading HSPF results: " & lNewWdmFullPath)
                lCodeExecutionStep = "lNewWDM = belraRen.OpenWDM(lNewWdmFullPath)"
                lNewWDM = OpenWDM(lNewWdmFullPath)
                lCodeExecutionStep = "If lNewWDM IsNot Nothing Then"
                If lNewWDM IsNot Nothing Then
                    lCodeExecutionStep = "Dim lRchs As New atcCollection"
                    Dim lRchs As New atcCollection
                    lCodeExecutionStep = " Dim lCons As New atcCollection"
                    Dim lCons As New atcCollection
                    lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lNewWDM.DataSets 1"
                    For Each lTimeseries As atcTimeseries In lNewWDM.DataSets
                        lCodeExecutionStep = "Dim lLocation As String = lTimeseries.Attributes.GetValue(LOC, String.Empty)"
                        Dim lLocation As String = lTimeseries.Attributes.GetValue("LOC", String.Empty)
                        lCodeExecutionStep = "If String.IsNullOrEmpty(lLocation)"
                        If String.IsNullOrEmpty(lLocation) OrElse lLocation = "<unk>" Then
                            lCodeExecutionStep = "Logger.Dbg(Missing Location: & lTimeseries.Attributes.ToString)"
                            Logger.Dbg("Missing Location: " & lTimeseries.Attributes.ToString)
                        Else
                            lCodeExecutionStep = "If lLocation.StartsWith(SUB) Then"
                            If lLocation.StartsWith("SUB") OrElse lLocation.StartsWith("RCH") Then
                                lReachLocationPrefix = lLocation.Substring(0, 3)
                                lCodeExecutionStep = "If Not lRchs.Contains(lLocation)"
                                If Not lRchs.Contains(lLocation) Then
                                    lCodeExecutionStep = "lRchs.Add(lLocation)"
                                    lRchs.Add(lLocation)
                                End If
                                lCodeExecutionStep = "Dim lConstituent As String = lTimeseries.Attributes.GetValue(CONS, String.Empty)"
                                Dim lConstituent As String = lTimeseries.Attributes.GetValue("CONS", String.Empty)
                                lCodeExecutionStep = "If String.IsNullOrEmpty(lConstituent)"
                                If String.IsNullOrEmpty(lConstituent) OrElse lConstituent = "<unk>" Then
                                    lCodeExecutionStep = "Logger.Dbg(Missing Constituent: & lTimeseries.Attributes.ToString)"
                                    Logger.Dbg("Missing Constituent: " & lTimeseries.Attributes.ToString)
                                Else
                                    lCodeExecutionStep = "If Not lCons.Contains(lConstituent)"
                                    If Not lCons.Contains(lConstituent) Then
                                        lCodeExecutionStep = "lCons.Add(lConstituent)"
                                        lCons.Add(lConstituent)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    lCodeExecutionStep = "Dim lConsToRemove As New atcCollection"
                    Dim lConsToRemove As New atcCollection
                    lCodeExecutionStep = "For Each lRch As String In lRchs"
                    For Each lRch As String In lRchs
                        lCodeExecutionStep = "For Each lCon As String In lCons"
                        For Each lCon As String In lCons
                            lCodeExecutionStep = "Dim lFound As Boolean = False"
                            Dim lFound As Boolean = False
                            lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lNewWDM.DataSets 3"
                            For Each lTimeseries As atcTimeseries In lNewWDM.DataSets
                                lCodeExecutionStep = "If lCon = lTimeseries.Attributes.GetValue(CONS, String.Empty) AndAlso lRch = lTimeseries.Attributes.GetValue(LOC, String.Empty)"
                                If lCon = lTimeseries.Attributes.GetValue("CONS", String.Empty) AndAlso lRch = lTimeseries.Attributes.GetValue("LOC", String.Empty) Then
                                    lFound = True
                                    Exit For
                                End If
                            Next
                            If Not lFound Then
                                lCodeExecutionStep = "lConsToRemove.Add(lCon)"
                                lConsToRemove.Add(lCon)
                            End If
                        Next
                    Next
                    lCodeExecutionStep = "For Each lCon As String In lConsToRemove"
                    For Each lCon As String In lConsToRemove
                        lCodeExecutionStep = "lCons.Remove(lCon)"
                        lCons.Remove(lCon)
                    Next
                    lCodeExecutionStep = "lCons.Remove(FLOW)"
                    lCons.Remove("FLOW")
                    lCodeExecutionStep = "lCons.Remove(TEMP)"
                    lCons.Remove("TEMP")

                    lCodeExecutionStep = "For Each lReachNumber As String In aSelectedSubbasins"
                    ' aSelectedSubbasins holds integers, which are converted to text here for
                    ' padding and for the numeric reach match.
                    For Each lReachNumber As String In aSelectedSubbasins
                        lCodeExecutionStep = "Dim lRchName As String = lReachLocationPrefix & lReachNumber.PadLeft(3, 0)"
                        Dim lRchName As String = lReachLocationPrefix & lReachNumber.PadLeft(3, "0"c)
                        lCodeExecutionStep = "Dim lOutputConstituents As New Generic.List(Of String)"
                        Dim lOutputConstituents As New Generic.List(Of String)
                        lCodeExecutionStep = "Dim lFlowts As atcTimeseries = Nothing"
                        Dim lFlowts As atcTimeseries = Nothing
                        AddRTF("HSPF Output Flow-weighted concentrations for Subbasin " & lReachNumber)

                        lCodeExecutionStep = "For Each lRecord As Generic.List(Of String) In aSpecificationFile.ReadSection(belraRen.clsSpecificationFile.SectionConstituents, lReachNumber)"
                        For Each lRecord As Generic.List(Of String) In aSpecificationFile.ReadSection("Constituents", lReachNumber)
                            lCodeExecutionStep = "Dim lConName As String = lRecord(belraRen.clsSpecificationFile.ConstituentColumns.NameInBmpDatabase)"
                            Dim lConName As String = lRecord(clsSpecificationFile.ConstituentColumns.NameInBmpDatabase)

                            lCodeExecutionStep = "For Each lDataSource As atcWDM.atcDataSourceWDM In {lNewWDM, lOriginalDataSource}"
                            Dim lCompareDataSources As atcWDM.atcDataSourceWDM() = {lNewWDM, lOriginalDataSource}
                            ' Comparing paths after the fallback: equal paths mean the original is
                            ' the only source.
                            If lNewWdmFullPath = lOrigWDMfilename Then
                                'No new file to compare against, so only report on the original file once
                                lCompareDataSources = {lOriginalDataSource}
                            End If
                            For Each lDataSource As atcWDM.atcDataSourceWDM In lCompareDataSources

                                Dim lOpt As String
                                Logger.Status("  Reporting on " & lDataSource.Specification)
                                ' The tab-terminated label prefixes every line written for this
                                ' source, so the report reads as tab-separated columns.
                                If lDataSource.Specification = lOrigWDMfilename Then
                                    lOpt = "Load Reduction Tool" & vbTab
                                Else
                                    lOpt = "Enhanced BMP Tool" & vbTab
                                End If

                                lCodeExecutionStep = "Dim lWQts As atcTimeseries = Nothing"
                                Dim lWQts As atcTimeseries = Nothing
                                lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lDataSource.DataSets"
                                For Each lTimeseries As atcTimeseries In lDataSource.DataSets
                                    lCodeExecutionStep = "If lTimeseries.Attributes.GetValue(LOC, String.Empty).StartsWith(lReachLocationPrefix)"
                                    Dim lLocation As String = lTimeseries.Attributes.GetValue("LOC", String.Empty)
                                    If lLocation.StartsWith(lReachLocationPrefix) AndAlso _
                                      IsNumeric(lLocation.Substring(lReachLocationPrefix.Length)) AndAlso _
                                      CInt(lLocation.Substring(lReachLocationPrefix.Length)) = CInt(lReachNumber) Then
                                        lCodeExecutionStep = "Dim lThisConstituent As String = lTimeseries.Attributes.GetValue(CONS, String.Empty).Trim"
                                        Dim lThisConstituent As String = lTimeseries.Attributes.GetValue("CONS", String.Empty).Trim
                                        lCodeExecutionStep = "If String.IsNullOrEmpty(lThisConstituent)"
                                        If String.IsNullOrEmpty(lThisConstituent) Then
                                            lCodeExecutionStep = "Logger.Dbg(Missing constituent: & lTimeseries.Attributes.ToString)"
                                            Logger.Dbg("Missing constituent: " & lTimeseries.Attributes.ToString)
                                        End If
                                        lCodeExecutionStep = "If lThisConstituent = lConName"
                                        If lThisConstituent = lConName Then
                                            lCodeExecutionStep = "lWQts = lTimeseries"
                                            lWQts = lTimeseries
                                        End If
                                        lCodeExecutionStep = "If lThisConstituent = FLOW"
                                        If lThisConstituent = "FLOW" Then
                                            lCodeExecutionStep = "lFlowts = lTimeseries"
                                            lFlowts = lTimeseries
                                        End If
                                        lCodeExecutionStep = "If lWQts IsNot Nothing AndAlso lFlowts IsNot Nothing"
                                        If lWQts IsNot Nothing AndAlso lFlowts IsNot Nothing Then

                                            '----------------Added for reporting options---------------------------------------------------
                                            Dim lNumValues As Integer = lWQts.numValues
                                            ' The group starts with the unscreened series,
                                            ' labelled All Values, and gets one masked clone per
                                            ' screening band.
                                            Dim lScreenedTs As New atcTimeseriesGroup()
                                            lScreenedTs.Add(lWQts)
                                            lWQts.Attributes.SetValue("Screening Level", "All Values")
                                            Dim lScreeningValuesThisConstituent As List(Of Double) _
                                                = aReportOptions.AllScreeningLevels.GetValue(lThisConstituent, lScreeningValuesThroughoutWatershed)

                                            'List is smallest to largest screening criteria, add 'any' to the list (plus one?)
                                            'List is: 'Any', C1, C3, C2, 'Any',...
                                            If lScreeningValuesThisConstituent.Count > 0 Then
                                                ' Bands are (previous level, level]. Double.MaxValue
                                                ' closes the top band; this appends to the list held
                                                ' by aReportOptions, and since it is then last it is
                                                ' not added again on later use. Levels 10 and 100
                                                ' give Value <= 10, 10 < Value <= 100, and 100 <
                                                ' Value.
                                                If lScreeningValuesThisConstituent.Last < Double.MaxValue Then
                                                    lScreeningValuesThisConstituent.Add(Double.MaxValue)
                                                End If
                                                Dim lPriorValue As Double = Double.MinValue
                                                Dim lScreeningRange As String = " "
                                                Dim lScreenedTsThisConstituent As atcTimeseries
                                                For Each lScreeningValue As Double In lScreeningValuesThisConstituent
                                                    lScreeningRange &= "Value"
                                                    If lScreeningValue < Double.MaxValue Then
                                                        lScreeningRange &= " <= " & DoubleToString(lScreeningValue)
                                                    End If

                                                    lCodeExecutionStep = "Screen " & lScreeningRange
                                                    lScreenedTsThisConstituent = lWQts.Clone
                                                    ' Values at or below the previous level, or above
                                                    ' this one, become NaN so later statistics skip
                                                    ' them. The first band's lower bound is
                                                    ' Double.MinValue.
                                                    For iVal As Integer = 1 To lNumValues
                                                        If lScreenedTsThisConstituent.Value(iVal) <= lPriorValue OrElse _
                                                            lScreenedTsThisConstituent.Value(iVal) > lScreeningValue Then
                                                            lScreenedTsThisConstituent.Value(iVal) = Double.NaN
                                                        End If
                                                    Next
                                                    lScreenedTsThisConstituent.Attributes.SetValue("Screening Level", lScreeningRange)
                                                    lScreenedTs.Add(lScreenedTsThisConstituent)

                                                    lPriorValue = lScreeningValue
                                                    lScreeningRange = " " & DoubleToString(lPriorValue) & " < "
                                                Next
                                            End If

                                            For Each lScreenedTsThisConstituent As atcTimeseries In lScreenedTs
                                                Dim lScreeningDescription As String = "Screen "
                                                ' Band labels are not numeric, so they are appended
                                                ' as they stand; the numeric branch only formats a
                                                ' label that is purely a number.
                                                If IsNumeric(lScreenedTsThisConstituent.Attributes.GetValue("Screening Level", "0")) Then
                                                    lScreeningDescription &= DoubleToString(lScreenedTsThisConstituent.Attributes.GetValue("Screening Level", "0"))
                                                Else
                                                    lScreeningDescription &= lScreenedTsThisConstituent.Attributes.GetValue("Screening Level", "0")
                                                End If
                                                lCodeExecutionStep = "Dim lLogTransform As Boolean = lConName = BACT"
                                                Dim lLogTransform As Boolean = lConName = "BACT"
                                                lCodeExecutionStep = "Dim lFWConc As Double = FlowWeightedConc(lWQts, lFlowts, lLogTransform)"
                                                ' Each band is weighted by the full flow series; NaN
                                                ' band values drop out of both sums.
                                                Dim lFWConc As Double = FlowWeightedConc(lScreenedTsThisConstituent, lFlowts, lLogTransform)

                                                AddStats(lWQts, lScreenedTsThisConstituent, lScreenedTsThisConstituent, lOpt & lConName & vbTab & lScreeningDescription & vbTab & "All Flow", lFWConc, aReportOptions.Stats)

                                                lCodeExecutionStep = "If aFlowRangeLimits IsNot Nothing"
                                                ' Flow bands work like screening bands but mask on
                                                ' the flow at each step: (previous limit, limit],
                                                ' starting from Double.MinValue. Labels read Q <= 5
                                                ' and then 5 < Q <= 20.
                                                If aReportOptions.FlowRangeLimits.Count > 0 Then
                                                    Dim lFlowPriorValue As Double = Double.MinValue
                                                    Dim lFlowRange As String = ""
                                                    For Each lFlowValue As Double In aReportOptions.FlowRangeLimits
                                                        lFlowRange &= "Q <= " & DoubleToString(lFlowValue)
                                                        lCodeExecutionStep = "Compute " & lConName & " for flows " & lFlowRange
                                                        Dim lFlowRangeTs As atcTimeseries = lScreenedTsThisConstituent.Clone
                                                        ' Flow and concentration are indexed together, so
                                                        ' they must share time steps and the flow series
                                                        ' must hold at least lNumValues values.
                                                        For iVal As Integer = 1 To lNumValues
                                                            If lFlowts.Value(iVal) <= lFlowPriorValue OrElse lFlowts.Value(iVal) > lFlowValue Then
                                                                lFlowRangeTs.Value(iVal) = Double.NaN
                                                            End If
                                                        Next
                                                        lFWConc = FlowWeightedConc(lFlowRangeTs, lFlowts, lLogTransform)

                                                        AddStats(lWQts, lScreenedTsThisConstituent, lFlowRangeTs, lOpt & lConName & vbTab & lScreeningDescription & vbTab & lFlowRange, lFWConc, aReportOptions.Stats)
                                                        lFlowPriorValue = lFlowValue
                                                        lFlowRange = DoubleToString(lFlowPriorValue) & " < "
                                                        ' Each flow-band clone is cleared after its
                                                        ' statistics are written, so only one band's copy is
                                                        ' held at a time.
                                                        lFlowRangeTs.Clear()
                                                    Next
                                                End If
                                            Next

                                            '----------------------------------------------------------------------------------------------

                                            lCodeExecutionStep = "lWQts.ValuesNeedToBeRead = True"
                                            lWQts.ValuesNeedToBeRead = True
                                            lCodeExecutionStep = "lWQts = Nothing"
                                            lWQts = Nothing
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                        Next
                        lCodeExecutionStep = "If lFlowts IsNot Nothing Then"
                        If lFlowts IsNot Nothing Then
                            lCodeExecutionStep = "lFlowts.ValuesNeedToBeRead = True"
                            lFlowts.ValuesNeedToBeRead = True
                            lCodeExecutionStep = "lFlowts = Nothing"
                            lFlowts = Nothing
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Logger.Msg("At step " & lCodeExecutionStep & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "PostProcessHSPF: unsuccessful")
        End Try
    End Sub

    ''' <summary>
    ''' Returns a clone of aValuesToFilter with NaN wherever the day does not match the requested
    ''' condition. Precipitation is summed to days, and a day is wet if it reaches aDailyThreshold
    ''' or, with aPlusDays above 0, if any of the previous aPlusDays days did. For example,
    ''' threshold 0.1, plus 2 and daily values 0.5, 0, 0, 0 give wet, wet, wet, dry.
    ''' </summary>
    Private Function FilterForWetOrDry(ByVal aWet As Boolean, ByVal aDailyThreshold As Double, ByVal aPlusDays As Integer, ByVal aPrecip As atcTimeseries, ByVal aValuesToFilter As atcTimeseries) As atcTimeseries
        Dim lFilteredTs As atcTimeseries = aValuesToFilter.Clone
        Dim lValueIndex As Integer = 1
        Dim lDateSave(5) As Integer
        Dim lDailyPrecip As atcTimeseries = modTimeseriesMath.Aggregate(aPrecip, atcTimeUnit.TUDay, 1, atcTran.TranSumDiv)
        J2Date(lDailyPrecip.Dates.Value(0), lDateSave)

        For iTimeStep As Integer = 1 To lDailyPrecip.numValues
            Dim lWetDay As Boolean = lDailyPrecip.Value(iTimeStep) >= aDailyThreshold
            If Not lWetDay AndAlso aPlusDays > 0 Then
                ' The look-back window never starts before the first day, so early days only check
                ' the days that exist.
                For i As Integer = Math.Max(iTimeStep - aPlusDays, 1) To iTimeStep - 1
                    If lDailyPrecip.Value(i) >= aDailyThreshold Then
                        lWetDay = True
                        Exit For
                    End If
                Next
            End If
            Dim lValueDate As Double = lDailyPrecip.Dates.Value(iTimeStep)
            ' Walks the values in date order and gives each value dated up to this day's date that
            ' day's wet or dry state.
            While lFilteredTs.Dates.Value(lValueIndex) <= lValueDate
                'If any day has rain, then the whole day is "wet", otherwise it is "dry"
                If (aWet AndAlso Not lWetDay) OrElse (Not aWet AndAlso lWetDay) Then
                    lFilteredTs.Value(lValueIndex) = Double.NaN
                End If
                lValueIndex += 1
                ' Exit For leaves the outer day loop too. Without it, the While condition would
                ' read a date past the end of the series.
                If lValueIndex > lFilteredTs.numValues Then Exit For
            End While
        Next

        Return lFilteredTs
    End Function

    ''' <summary>
    ''' Table version of the reporting methods. For each subbasin, wet/dry mask, constituent,
    ''' source, screening band and flow range, AddStatsTable adds one row to aTable. The unmasked,
    ''' unscreened flow-weighted concentration also goes to the RTF report. aTable may be Nothing; a
    ''' new table is then created and passed back through ByRef. When given, aConsList replaces the
    ''' specification's constituent list.
    ''' </summary>
    Public Sub PostProcessHSPFTable(ByRef aTable As atcUtility.atcTableDelimited, _
                                    ByVal aWatershed As String, ByVal aCondition As String, _
                                    ByVal aBacLevel As String, ByVal aBmpTrain As String, _
                                    ByVal aMaxRainfall As String, ByVal aRunFolder As String, _
                                    ByVal aSelectedSubbasins As atcCollection, _
                                    ByVal aSpecificationFile As clsSpecificationFile, _
                                    ByVal aReportOptions As clsReportOptions, ByVal aMetWDMFileName As String, _
                                    Optional ByVal aConsList As List(Of String) = Nothing)

        Dim lCodeExecutionStep As String = "Start"
        ' Defaults must be in place before the table layout is built from their Stats list.
        If aReportOptions Is Nothing Then aReportOptions = New clsReportOptions("None")
        ' Built outside the Try, so a heading mismatch with an existing table propagates to the
        ' caller instead of being shown as a message.
        Dim lHspfReportTable As New HspfReportTable(aTable, aReportOptions, aWatershed, aCondition, aBacLevel, aBmpTrain, aMaxRainfall)
        Try
            Dim lScreeningValuesThroughoutWatershed As New List(Of Double)
            Dim lNewWdmFullPath As String = IO.Path.Combine(aRunFolder, IO.Path.GetFileName(GetExtTargetsWDM))
            'Look for original files in archive (full output WDM), next look in Model directory
            lCodeExecutionStep = "Dim lOrigWDMfilename As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(lNewWdmFullPath)), IO.Path.GetFileName(lNewWdmFullPath))"
            Dim lOrigWDMfilename As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(lNewWdmFullPath)), IO.Path.GetFileName(lNewWdmFullPath))
            lCodeExecutionStep = "lOrigWDMfilename = lOrigWDMfilename.Replace(.SEBT, String.Empty)"
            lOrigWDMfilename = lOrigWDMfilename.Replace(".SEBT", String.Empty)
            lCodeExecutionStep = "If Not IO.File.Exists(lOrigWDMfilename)"
            If Not File.Exists(lOrigWDMfilename) Then
                lCodeExecutionStep = "lOrigWDMfilename = IO.Path.Combine(IO.Path.GetDirectoryName(belraRen.UCIFilename), IO.Path.GetFileName(lNewWdmFullPath)).Replace(.SEBT, String.Empty)"
                lOrigWDMfilename = IO.Path.Combine(IO.Path.GetDirectoryName(UCIFilename), IO.Path.GetFileName(lNewWdmFullPath)).Replace(".SEBT", String.Empty)
                lCodeExecutionStep = "If Not IO.File.Exists(lOrigWDMfilename) 2"
                If Not File.Exists(lOrigWDMfilename) Then
                    'Work-around for SUSTAINOPT wrongly-labeled WDM files
                    lCodeExecutionStep = "lOrigWDMfilename = FindFile"
                    lOrigWDMfilename = FindFile("Please locate original WDM output file", IO.Path.GetFileName(lNewWdmFullPath).Replace(".SEBT", ""))
                End If
            End If

            Dim lOriginalDataSource As atcWDM.atcDataSourceWDM = OpenWDM(lOrigWDMfilename)

            If Not FileExists(lNewWdmFullPath, False, True) Then
                'Work-around for when SUSTAINOPT wrongly-labeled WDM files
                lNewWdmFullPath = lOrigWDMfilename 'Try to fall back on the original file
                Logger.Dbg("New WDM file not found: " & lNewWdmFullPath)
                Logger.Dbg("Using base WDM file: " & lOrigWDMfilename)
            End If

            lCodeExecutionStep = "Dim lNewWDM As atcWDM.atcDataSourceWDM"
            Dim lNewWDM As atcWDM.atcDataSourceWDM = Nothing
            Dim lMetWdm As atcWDM.atcDataSourceWDM = Nothing
            Dim lReachLocationPrefix As String = "SUB"
            lCodeExecutionStep = "If IO.File.Exists(lNewWdmFullPath)"
            If FileExists(lNewWdmFullPath, False, True) Then
                lCodeExecutionStep = "Logger.Status(Reading HSPF results: & lNewWdmFullPath)"
                Logger.Status("Reading HSPF results: " & lNewWdmFullPath)
                lCodeExecutionStep = "lNewWDM = belraRen.OpenWDM(lNewWdmFullPath)"
                lNewWDM = OpenWDM(lNewWdmFullPath)

                Dim lMetWdmFile As String = aMetWDMFileName
                ' The met WDM is aMetWDMFileName if it exists, otherwise the UCI's met WDM
                ' resolved against the UCI folder. Without either, no wet/dry masks are made.
                If Not FileExists(lMetWdmFile, False, True) Then
                    lMetWdmFile = AbsolutePath(modUCI.GetMetWDM, Path.GetDirectoryName(modUCI.UCIFilename))
                End If
                If FileExists(lMetWdmFile, False, True) Then
                    lMetWdm = OpenWDM(lMetWdmFile)
                End If

                lCodeExecutionStep = "If lNewWDM IsNot Nothing Then"
                If lNewWDM IsNot Nothing Then

                    lCodeExecutionStep = "Dim lRchs As New atcCollection"
                    Dim lRchs As New atcCollection
                    lCodeExecutionStep = " Dim lCons As New atcCollection"
                    Dim lCons As New atcCollection
                    lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lNewWDM.DataSets 1"
                    For Each lTimeseries As atcTimeseries In lNewWDM.DataSets
                        lCodeExecutionStep = "Dim lLocation As String = lTimeseries.Attributes.GetValue(LOC, String.Empty)"
                        Dim lLocation As String = lTimeseries.Attributes.GetValue("LOC", String.Empty)
                        lCodeExecutionStep = "If String.IsNullOrEmpty(lLocation)"
                        If String.IsNullOrEmpty(lLocation) OrElse lLocation = "<unk>" Then
                            lCodeExecutionStep = "Logger.Dbg(Missing Location: & lTimeseries.Attributes.ToString)"
                            Logger.Dbg("Missing Location: " & lTimeseries.Attributes.ToString)
                        Else
                            lCodeExecutionStep = "If lLocation.StartsWith(SUB) Then"
                            ' Also accepts R: locations, whose prefix is two characters instead of
                            ' three.
                            If lLocation.StartsWith("SUB") OrElse lLocation.StartsWith("RCH") OrElse lLocation.StartsWith("R:") Then
                                If lLocation.StartsWith("R:") Then
                                    lReachLocationPrefix = lLocation.Substring(0, 2)
                                Else
                                    lReachLocationPrefix = lLocation.Substring(0, 3)
                                End If
                                lCodeExecutionStep = "If Not lRchs.Contains(lLocation)"
                                If Not lRchs.Contains(lLocation) Then
                                    lCodeExecutionStep = "lRchs.Add(lLocation)"
                                    lRchs.Add(lLocation)
                                End If
                                lCodeExecutionStep = "Dim lConstituent As String = lTimeseries.Attributes.GetValue(CONS, String.Empty)"
                                Dim lConstituent As String = lTimeseries.Attributes.GetValue("CONS", String.Empty)
                                lCodeExecutionStep = "If String.IsNullOrEmpty(lConstituent)"
                                If String.IsNullOrEmpty(lConstituent) OrElse lConstituent = "<unk>" Then
                                    lCodeExecutionStep = "Logger.Dbg(Missing Constituent: & lTimeseries.Attributes.ToString)"
                                    Logger.Dbg("Missing Constituent: " & lTimeseries.Attributes.ToString)
                                Else
                                    lCodeExecutionStep = "If Not lCons.Contains(lConstituent)"
                                    If Not lCons.Contains(lConstituent) Then
                                        lCodeExecutionStep = "lCons.Add(lConstituent)"
                                        lCons.Add(lConstituent)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    lCodeExecutionStep = "Dim lConsToRemove As New atcCollection"
                    Dim lConsToRemove As New atcCollection
                    lCodeExecutionStep = "For Each lRch As String In lRchs"
                    For Each lRch As String In lRchs
                        lCodeExecutionStep = "For Each lCon As String In lCons"
                        For Each lCon As String In lCons
                            lCodeExecutionStep = "Dim lFound As Boolean = False"
                            Dim lFound As Boolean = False
                            lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lNewWDM.DataSets 3"
                            For Each lTimeseries As atcTimeseries In lNewWDM.DataSets
                                lCodeExecutionStep = "If lCon = lTimeseries.Attributes.GetValue(CONS, String.Empty) AndAlso lRch = lTimeseries.Attributes.GetValue(LOC, String.Empty)"
                                If lCon = lTimeseries.Attributes.GetValue("CONS", String.Empty) AndAlso lRch = lTimeseries.Attributes.GetValue("LOC", String.Empty) Then
                                    lFound = True
                                    Exit For
                                End If
                            Next
                            If Not lFound Then
                                lCodeExecutionStep = "lConsToRemove.Add(lCon)"
                                lConsToRemove.Add(lCon)
                            End If
                        Next
                    Next
                    lCodeExecutionStep = "For Each lCon As String In lConsToRemove"
                    For Each lCon As String In lConsToRemove
                        lCodeExecutionStep = "lCons.Remove(lCon)"
                        lCons.Remove(lCon)
                    Next
                    lCodeExecutionStep = "lCons.Remove(FLOW)"
                    lCons.Remove("FLOW")
                    lCodeExecutionStep = "lCons.Remove(TEMP)"
                    lCons.Remove("TEMP")

                    lCodeExecutionStep = "For Each lReachNumber As String In aSelectedSubbasins"
                    For Each lReachNumber As String In aSelectedSubbasins
                        ' Every row written for this reach carries this subbasin value.
                        lHspfReportTable.Subbasin = lReachNumber
                        AddRTF("HSPF Output Flow-weighted concentrations for Subbasin " & lReachNumber)

                        Dim lPrecipPermutations As New atcDataGroup
                        ' Masks hold 1 where a step counts and NaN where it doesn't. They follow
                        ' the precipitation series from the global start to one day past the end:
                        ' All, Wet, Wet+N, Dry and Dry-N, with N taken from WetPlusDays.
                        If lMetWdm IsNot Nothing Then 'Compute precip input for each day (all, wet, wet+c, dry, dry+c)
                            Dim lSubNumber As Integer
                            If Integer.TryParse(lReachNumber, lSubNumber) Then
                                ' The precipitation DSN is derived from the subbasin number; 0 or
                                ' less means no series. Any error while building the masks is
                                ' swallowed, leaving only the masks already added, or none.
                                Dim lPrecipDsn As Integer = GetDSNFromSubbasinID("PREC", lSubNumber)
                                If lPrecipDsn > 0 Then
                                    Try 'Has the potential to error out if precip record is in KG format from an old WDM file
                                        Dim lPrecipTs As atcTimeseries = lMetWdm.DataSets.FindData("ID", lPrecipDsn, 0)(0)
                                        lPrecipTs = SubsetByDate(lPrecipTs, UCIFile.GlobalBlock.SDateJ, UCIFile.GlobalBlock.EdateJ + 1, Nothing)
                                        'add an "All" group to compute results during any precipitation event and on each constituent screening
                                        Dim lAllTs As New atcTimeseries(Nothing)
                                        lAllTs.Dates = lPrecipTs.Dates
                                        lAllTs.numValues = lAllTs.Dates.numValues
                                        ' Index 0 holds no step value, so it is set to NaN and the
                                        ' all-ones values start at index 1.
                                        lAllTs.Value(0) = GetNaN
                                        For iVal = 1 To lAllTs.numValues
                                            lAllTs.Value(iVal) = 1
                                        Next
                                        lAllTs.Attributes.SetValue("Wet/Dry", "All")
                                        lPrecipPermutations.Add(lAllTs)

                                        Dim lPrecipFilterTs As atcTimeseries
                                        ' Every later mask is a NaN-filtered clone of the all-ones
                                        ' series, using the same daily threshold. With plus days,
                                        ' Dry-N excludes both wet days and the N days after one.
                                        lPrecipFilterTs = FilterForWetOrDry(True, aReportOptions.WetDailyThreshold, 0, lPrecipTs, lAllTs)
                                        lPrecipFilterTs.Attributes.SetValue("Wet/Dry", "Wet")
                                        lPrecipPermutations.Add(lPrecipFilterTs)
                                        lPrecipFilterTs = FilterForWetOrDry(True, aReportOptions.WetDailyThreshold, aReportOptions.WetPlusDays, lPrecipTs, lAllTs)
                                        lPrecipFilterTs.Attributes.SetValue("Wet/Dry", "Wet+" & aReportOptions.WetPlusDays)
                                        lPrecipPermutations.Add(lPrecipFilterTs)
                                        lPrecipFilterTs = FilterForWetOrDry(False, aReportOptions.WetDailyThreshold, 0, lPrecipTs, lAllTs)
                                        lPrecipFilterTs.Attributes.SetValue("Wet/Dry", "Dry")
                                        lPrecipPermutations.Add(lPrecipFilterTs)
                                        lPrecipFilterTs = FilterForWetOrDry(False, aReportOptions.WetDailyThreshold, aReportOptions.WetPlusDays, lPrecipTs, lAllTs)
                                        lPrecipFilterTs.Attributes.SetValue("Wet/Dry", "Dry-" & aReportOptions.WetPlusDays)
                                        lPrecipPermutations.Add(lPrecipFilterTs)
                                        ' Optional QA dump: seven label rows holding attributes of
                                        ' the precipitation series, then one row per value with
                                        ' the amount and Y or - for each mask. It is written
                                        ' beside aMetWDMFileName; e.g. met.wdm gives
                                        ' met.PREC.12.txt for subbasin 12.
                                        If aReportOptions.WetQA Then
                                            Dim lWetDryTable As New atcTableDelimited
                                            With lWetDryTable
                                                .Delimiter = vbTab
                                                .NumFields = lPrecipPermutations.Count + 2
                                                .NumRecords = (lAllTs.numValues + 5)
                                                .FieldName(1) = "Date"
                                                .FieldName(2) = "Value"
                                                .CurrentRecord = 1
                                                .Value(1) = "History 1"
                                                .Value(2) = lPrecipTs.Attributes.GetValue("History 1", "<none>")
                                                .CurrentRecord += 1
                                                .Value(1) = "Constituent"
                                                .Value(2) = lPrecipTs.Attributes.GetValue("Constituent", "<none>")
                                                .CurrentRecord += 1
                                                .Value(1) = "Id"
                                                .Value(2) = lPrecipTs.Attributes.GetValue("Id", "<none>")
                                                .CurrentRecord += 1
                                                .Value(1) = "Min"
                                                .Value(2) = lPrecipTs.Attributes.GetValue("Min", "<none>")
                                                .CurrentRecord += 1
                                                .Value(1) = "Max"
                                                .Value(2) = lPrecipTs.Attributes.GetValue("Max", "<none>")
                                                .CurrentRecord += 1
                                                .Value(1) = "Mean"
                                                .Value(2) = lPrecipTs.Attributes.GetValue("Mean", "<none>")
                                                .CurrentRecord += 1
                                                .Value(1) = "Wet/Dry"
                                                .Value(2) = "Value"
                                                Dim lFieldNum As Integer = 3
                                                For Each lPrecipFilterTs In lPrecipPermutations
                                                    .Value(lFieldNum) = lPrecipFilterTs.Attributes.GetValue("Wet/Dry", "N/A")
                                                    .FieldName(lFieldNum) = .Value(lFieldNum)
                                                    lFieldNum += 1
                                                Next
                                                For iVal As Integer = 1 To lPrecipTs.numValues
                                                    .CurrentRecord += 1
                                                    lFieldNum = 1
                                                    .Value(lFieldNum) = DumpDate(lPrecipTs.Dates.Value(iVal))
                                                    lFieldNum += 1
                                                    .Value(lFieldNum) = lPrecipTs.Value(iVal)
                                                    lFieldNum += 1
                                                    For Each lPrecipFilterTs In lPrecipPermutations
                                                        If Not Double.IsNaN(lPrecipFilterTs.Value(iVal)) Then
                                                            .Value(lFieldNum) = "Y"
                                                        Else
                                                            .Value(lFieldNum) = "-"
                                                        End If
                                                        lFieldNum += 1
                                                    Next
                                                Next
                                                .WriteFile(Path.ChangeExtension(aMetWDMFileName, ".PREC." & lSubNumber & ".txt"))
                                            End With
                                        End If
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                        ' Without masks, a single Nothing entry keeps the loop running once, with
                        ' WetDry "All" and AddStatsTable using the flow band alone.
                        If lPrecipPermutations.Count = 0 Then lPrecipPermutations.Add("Nothing", Nothing)

                        lCodeExecutionStep = "For Each lPrecipPermutation As String In lPrecipPermutations"
                        For Each lPrecipFilterTs As atcTimeseries In lPrecipPermutations
                            If lPrecipFilterTs Is Nothing Then
                                lHspfReportTable.WetDry = "All"
                            Else
                                lHspfReportTable.WetDry = lPrecipFilterTs.Attributes.GetValue("Wet/Dry", "All")
                            End If
                            lCodeExecutionStep = "Dim lRchName As String = lReachLocationPrefix & lReachNumber.PadLeft(3, 0)"
                            Dim lRchName As String = lReachLocationPrefix & lReachNumber.PadLeft(3, "0"c)
                            lCodeExecutionStep = "Dim lOutputConstituents As New Generic.List(Of String)"
                            Dim lOutputConstituents As New Generic.List(Of String)
                            lCodeExecutionStep = "Dim lFlowts As atcTimeseries = Nothing"
                            Dim lFlowts As atcTimeseries = Nothing

                            Dim lConstituentsToOptimize As New List(Of String)
                            ' A supplied list is used as it is; otherwise names come from the
                            ' specification rows for this subbasin.
                            If aConsList IsNot Nothing Then
                                'Control from SUSTAIN UI, so all applicable constituent lines are processed
                                lConstituentsToOptimize = aConsList
                            Else
                                'Called from batch run, so only selected constituents are processed
                                For Each lRecord As Generic.List(Of String) In aSpecificationFile.ReadSection("Constituents", lReachNumber)
                                    'lRecord has been read from the specification file, in which the constituent name is in BMP_DB format
                                    lConstituentsToOptimize.Add(lRecord(clsSpecificationFile.ConstituentColumns.NameInBmpDatabase))
                                Next
                            End If

                            lCodeExecutionStep = "For Each lConName As String In lConstituentsToOptimize"
                            For Each lConName As String In lConstituentsToOptimize
                                lHspfReportTable.Constituent = lConName
                                lCodeExecutionStep = "For Each lDataSource As atcWDM.atcDataSourceWDM In {lNewWDM, lOriginalDataSource}"
                                Dim lCompareDataSources As atcWDM.atcDataSourceWDM() = {lNewWDM, lOriginalDataSource}
                                ' Equal paths mean the fallback to the original WDM happened, so
                                ' each constituent is reported from one source only.
                                If lNewWdmFullPath = lOrigWDMfilename Then
                                    'No new file to compare against, so only report on the original file once
                                    lCompareDataSources = {lOriginalDataSource}
                                End If
                                For Each lDataSource As atcWDM.atcDataSourceWDM In lCompareDataSources

                                    Logger.Status("  Reporting on " & lDataSource.Specification)
                                    If lDataSource.Specification = lOrigWDMfilename Then
                                        ' The Opt column is B for the original WDM and A for the
                                        ' new one.
                                        lHspfReportTable.Opt = "B" 'Load Reduction Tool
                                    Else
                                        lHspfReportTable.Opt = "A" 'Enhanced BMP Tool
                                    End If

                                    lCodeExecutionStep = "Dim lWQts As atcTimeseries = Nothing"
                                    Dim lWQts As atcTimeseries = Nothing
                                    lCodeExecutionStep = "For Each lTimeseries As atcTimeseries In lDataSource.DataSets"
                                    For Each lTimeseries As atcTimeseries In lDataSource.DataSets
                                        lCodeExecutionStep = "If lTimeseries.Attributes.GetValue(LOC, String.Empty).StartsWith(lReachLocationPrefix)"
                                        Dim lLocation As String = lTimeseries.Attributes.GetValue("LOC", String.Empty)
                                        If lLocation.StartsWith(lReachLocationPrefix) AndAlso _
                                          IsNumeric(lLocation.Substring(lReachLocationPrefix.Length)) AndAlso _
                                          CInt(lLocation.Substring(lReachLocationPrefix.Length)) = CInt(lReachNumber) Then
                                            lCodeExecutionStep = "Dim lThisConstituent As String = lTimeseries.Attributes.GetValue(CONS, String.Empty).Trim"
                                            Dim lThisConstituent As String = lTimeseries.Attributes.GetValue("CONS", String.Empty).Trim
                                            lCodeExecutionStep = "If String.IsNullOrEmpty(lThisConstituent)"
                                            If String.IsNullOrEmpty(lThisConstituent) Then
                                                lCodeExecutionStep = "Logger.Dbg(Missing constituent: & lTimeseries.Attributes.ToString)"
                                                Logger.Dbg("Missing constituent: " & lTimeseries.Attributes.ToString)
                                            End If
                                            lCodeExecutionStep = "If lThisConstituent = lConName"
                                            If lThisConstituent = lConName Then
                                                lCodeExecutionStep = "lWQts = lTimeseries"
                                                lWQts = lTimeseries
                                            End If
                                            lCodeExecutionStep = "If lThisConstituent = FLOW"
                                            If lThisConstituent = "FLOW" Then
                                                lCodeExecutionStep = "lFlowts = lTimeseries"
                                                lFlowts = lTimeseries
                                            End If
                                            lCodeExecutionStep = "If lWQts IsNot Nothing AndAlso lFlowts IsNot Nothing"
                                            If lWQts IsNot Nothing AndAlso lFlowts IsNot Nothing Then

                                                '----------------Added for reporting options---------------------------------------------------
                                                Dim lNumValues As Integer = lWQts.numValues
                                                Dim lScreenedTs As New atcTimeseriesGroup()
                                                lScreenedTs.Add(lWQts)
                                                lWQts.Attributes.SetValue("Screening Level", "All Values")
                                                Dim lScreeningValuesThisConstituent As List(Of Double) _
                                                    = aReportOptions.AllScreeningLevels.GetValue(lThisConstituent, lScreeningValuesThroughoutWatershed)

                                                'List is smallest to largest screening criteria, add 'any' to the list (plus one?)
                                                'List is: 'Any', C1, C3, C2, 'Any',...
                                                If lScreeningValuesThisConstituent.Count > 0 Then
                                                    If lScreeningValuesThisConstituent.Last < Double.MaxValue Then
                                                        lScreeningValuesThisConstituent.Add(Double.MaxValue)
                                                    End If
                                                    Dim lPriorValue As Double = Double.MinValue
                                                    Dim lScreeningRange As String = " "
                                                    Dim lScreenedTsThisConstituent As atcTimeseries
                                                    For Each lScreeningValue As Double In lScreeningValuesThisConstituent
                                                        lScreeningRange &= "Value"
                                                        If lScreeningValue < Double.MaxValue Then
                                                            lScreeningRange &= " <= " & DoubleToString(lScreeningValue)
                                                        End If

                                                        lCodeExecutionStep = "Screen " & lScreeningRange
                                                        lScreenedTsThisConstituent = lWQts.Clone
                                                        For iVal As Integer = 1 To lNumValues
                                                            If lScreenedTsThisConstituent.Value(iVal) <= lPriorValue OrElse _
                                                                lScreenedTsThisConstituent.Value(iVal) > lScreeningValue Then
                                                                lScreenedTsThisConstituent.Value(iVal) = Double.NaN
                                                            End If
                                                        Next
                                                        lScreenedTsThisConstituent.Attributes.SetValue("Screening Level", lScreeningRange)
                                                        lScreenedTs.Add(lScreenedTsThisConstituent)

                                                        lPriorValue = lScreeningValue
                                                        lScreeningRange = " " & DoubleToString(lPriorValue) & " < "
                                                    Next
                                                End If

                                                For Each lScreenedTsThisConstituent As atcTimeseries In lScreenedTs
                                                    Dim lScreeningDescription As String = "Screen "
                                                    If IsNumeric(lScreenedTsThisConstituent.Attributes.GetValue("Screening Level", "0")) Then
                                                        lScreeningDescription &= DoubleToString(lScreenedTsThisConstituent.Attributes.GetValue("Screening Level", "0"))
                                                    Else
                                                        lScreeningDescription &= lScreenedTsThisConstituent.Attributes.GetValue("Screening Level", "0")
                                                    End If
                                                    ' Sets the row's identifying columns before
                                                    ' AddStatsTable calls AddRecord.
                                                    lHspfReportTable.ConstituentScreening = lScreeningDescription
                                                    lHspfReportTable.FlowRange = "All"

                                                    AddStatsTable(lHspfReportTable, aTable, lWQts, lScreenedTsThisConstituent, lScreenedTsThisConstituent, lFlowts, lPrecipFilterTs, aReportOptions.Stats)

                                                    ' Only the unmasked, unscreened pass writes to the
                                                    ' RTF report, so each constituent and source appears
                                                    ' there once per subbasin and not once per band or
                                                    ' mask.
                                                    If lHspfReportTable.WetDry = "All" AndAlso lScreeningDescription = "Screen All Values" Then
                                                        lCodeExecutionStep = "Dim lLogTransform As Boolean = lConName = BACT"
                                                        Dim lLogTransform As Boolean = lConName = "BACT"
                                                        lCodeExecutionStep = "Dim lFWConc As Double = FlowWeightedConc(lWQts, lFlowts, lLogTransform)"
                                                        Dim lFWConc As Double = FlowWeightedConc(lWQts, lFlowts, lLogTransform)

                                                        lCodeExecutionStep = "If lDataSource.Specification = lOrigWDMfilename"
                                                        If lDataSource.Specification = lOrigWDMfilename Then
                                                            lCodeExecutionStep = "AddRTF(Load Reduction Tool: & lConName & = & DoubleToString(lFWConc))"
                                                            AddRTF("  Load Reduction Tool: " & lConName & " = " & DoubleToString(lFWConc))
                                                        Else
                                                            lCodeExecutionStep = "AddRTF(Enhanced BMP Tool: & lConName & = & DoubleToString(lFWConc))"
                                                            AddRTF("  Enhanced BMP Tool: " & lConName & " = " & DoubleToString(lFWConc))
                                                        End If

                                                    End If

                                                    lCodeExecutionStep = "If aFlowRangeLimits IsNot Nothing"
                                                    If aReportOptions.FlowRangeLimits.Count > 0 Then
                                                        Dim lFlowPriorValue As Double = Double.MinValue
                                                        Dim lFlowRange As String = ""
                                                        For Each lFlowValue As Double In aReportOptions.FlowRangeLimits
                                                            lFlowRange &= "Q"
                                                            ' An infinite last limit gets no upper bound in its
                                                            ' label; limits 5 and infinity give Q <= 5 and 5 <
                                                            ' Q.
                                                            If lFlowValue < Double.PositiveInfinity Then
                                                                lFlowRange &= " <= " & DoubleToString(lFlowValue)
                                                            End If
                                                            lCodeExecutionStep = "Compute " & lConName & " for flows " & lFlowRange
                                                            'Make a copy of lScreenedTsThisConstituent for this particular flow segment (then set the values outside of that segment to missing)
                                                            Dim lFlowRangeTs As atcTimeseries = lScreenedTsThisConstituent.Clone
                                                            For iVal As Integer = 1 To lNumValues
                                                                If lFlowts.Value(iVal) <= lFlowPriorValue OrElse lFlowts.Value(iVal) > lFlowValue Then
                                                                    lFlowRangeTs.Value(iVal) = Double.NaN
                                                                End If
                                                            Next

                                                            ' Every flow band adds its own row, after the "All"
                                                            ' flow row for the same screening band.
                                                            lHspfReportTable.FlowRange = lFlowRange
                                                            AddStatsTable(lHspfReportTable, aTable, lWQts, lScreenedTsThisConstituent, lFlowRangeTs, lFlowts, lPrecipFilterTs, aReportOptions.Stats)

                                                            lFlowPriorValue = lFlowValue
                                                            lFlowRange = DoubleToString(lFlowPriorValue) & " < "
                                                            lFlowRangeTs.Clear()
                                                        Next
                                                    End If
                                                Next
                                                lCodeExecutionStep = "lWQts.ValuesNeedToBeRead = True"
                                                lWQts.ValuesNeedToBeRead = True
                                                lCodeExecutionStep = "lWQts = Nothing"
                                                lWQts = Nothing
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Next
                            Next
                            lCodeExecutionStep = "If lFlowts IsNot Nothing Then"
                            If lFlowts IsNot Nothing Then
                                lCodeExecutionStep = "lFlowts.ValuesNeedToBeRead = True"
                                lFlowts.ValuesNeedToBeRead = True
                                lCodeExecutionStep = "lFlowts = Nothing"
                                lFlowts = Nothing
                            End If
                        Next
                    Next
                End If
            End If

        Catch ex As Exception
            ' Exceptions from the table layout are not caught here; everything after it is
            ' reported with the last step reached.
            Logger.Msg("At step " & lCodeExecutionStep & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "PostProcessHSPF: unsuccessful")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one tab-separated RTF line per requested statistic. Options are the given
    ''' flow-weighted mean; %All, the band count over the raw series count; %Screen, the band count
    ''' over the screening band count; or any other name, looked up on the band series' attributes.
    ''' Names are matched case-sensitively here, unlike in AddStatsTable.
    ''' </summary>
    Private Sub AddStats(ByVal aWQts As atcTimeseries, ByVal aScreenRangeTs As atcTimeseries, ByVal aFlowRangeTs As atcTimeseries, ByVal aLabel As String, ByVal aFWConc As Double, ByVal aStats As List(Of String))
        For Each lStat As String In aStats
            Select Case lStat
                Case "FlowWeightedMean"
                    AddRTF(aLabel & vbTab & "FlowWeightedMean" & vbTab & DoubleToString(aFWConc))
                Case "%All" 'Percent of all values over all flow
                    AddRTF(aLabel & vbTab & "% of All" & vbTab & FormatPercent(aFlowRangeTs.Attributes.GetValue("Count"), aWQts.Attributes.GetValue("Count")))
                Case "%Screen" 'Percent of all values that meet the screening criteria
                    AddRTF(aLabel & vbTab & "% of Screen" & vbTab & FormatPercent(aFlowRangeTs.Attributes.GetValue("Count"), aScreenRangeTs.Attributes.GetValue("Count")))
                Case Else
                    AddRTF(aLabel & vbTab & lStat & vbTab & aFlowRangeTs.Attributes.GetFormattedValue(lStat))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Adds a row through AddRecord, then fills statistics columns from just after Flow Range, in
    ''' aStats order; HspfReportTable built its headings from the same list, so columns line up.
    ''' With a wet/dry mask the flow band is multiplied by it, so masked steps become NaN. Count is
    ''' always written; other statistics need at least one value and otherwise show N/A.
    ''' </summary>
    Private Sub AddStatsTable(ByRef aFields As HspfReportTable, ByVal aTable As atcTableDelimited, ByVal aWQts As atcTimeseries, ByVal aScreenRangeTs As atcTimeseries, ByVal aFlowRangeTs As atcTimeseries, ByVal aFlowTs As atcTimeseries, ByVal aPrecipFilter As atcTimeseries, ByVal aStats As List(Of String))

        aFields.AddRecord()
        Dim lStatFieldNumber As Integer = aFields.FlowRangeField + 1
        Dim lPrecipDependent As atcTimeseries
        Dim lPrecipDependentComponent As atcTimeseries
        If aPrecipFilter Is Nothing Then
            lPrecipDependentComponent = aFlowRangeTs
            lPrecipDependent = aFlowRangeTs
        Else
            lPrecipDependentComponent = aPrecipFilter
            lPrecipDependent = aFlowRangeTs * lPrecipDependentComponent
        End If
        ' Percent columns all use this count as numerator and differ in denominator: %all the raw
        ' series, %screen the screening band, %flow the flow band, %wetdry the mask, and %scenario
        ' the steps in both the screening band and the mask.
        Dim lCount As Integer = lPrecipDependent.Attributes.GetValue("Count", 0)
        For Each lStat As String In aStats
            Dim lValue As String = "N/A"
            Try
                If lStat.ToLowerInvariant = "count" Then
                    lValue = lCount
                Else
                    If lCount > 0 Then
                        Select Case lStat.ToLowerInvariant
                            Case "flowweightedmean"
                                ' Flow-weighted values use the full flow series, so steps removed
                                ' by screening, flow band or mask drop out through their NaN.
                                lValue = DoubleToString(FlowWeightedConc(lPrecipDependent, aFlowTs, False), , , , , 5)
                            Case "flowweightedgeomean"
                                lValue = DoubleToString(FlowWeightedConc(lPrecipDependent, aFlowTs, True), , , , , 5)
                            Case "geomean"
                                lValue = DoubleToString(GeometricMeanSkippingZeroes(lPrecipDependent), , "#.#", "#.###e#", "#", 5)
                            Case "%all" 'Percent of all values over all flow
                                lValue = FormatPercent(lCount, aWQts.Attributes.GetValue("Count"))
                            Case "%screen" 'Percent of all values that meet the screening criteria
                                lValue = FormatPercent(lCount, aScreenRangeTs.Attributes.GetValue("Count"))
                            Case "%flow"
                                lValue = FormatPercent(lCount, aFlowRangeTs.Attributes.GetValue("Count"))
                            Case "%wetdry"
                                lValue = FormatPercent(lCount, lPrecipDependentComponent.Attributes.GetValue("Count"))
                            Case "%scenario"
                                lValue = FormatPercent(lCount, CountIntersection(aScreenRangeTs, lPrecipDependentComponent))
                            Case "sum"
                                ' Sum is formatted with thousands separators and a wider field
                                ' than the other statistics.
                                lValue = DoubleToString(CDbl(lPrecipDependent.Attributes.GetValue(lStat, "N/A")), 20, "#,###.##", , "#", 9)
                            Case Else
                                lValue = lPrecipDependent.Attributes.GetFormattedValue(lStat)
                        End Select
                    End If
                End If
            Catch
                lValue = "N/A"
            End Try
            ' Errors and NaN results both appear in the table as N/A.
            If lValue = "NaN" Then lValue = "N/A"
            ' aTable and the HspfReportTable's own table are the same object, so this writes into
            ' the row AddRecord just started.
            aTable.Value(lStatFieldNumber) = lValue
            lStatFieldNumber += 1
        Next
    End Sub

    ''' <summary>
    ''' Counts the indexes, from 1 to the first series' length, where no series holds NaN. Every
    ''' series must be at least that long.
    ''' </summary>
    Private Function CountIntersection(ParamArray aTs As atcTimeseries()) As Integer
        Dim lCountIntersection As Integer = 0
        For iVal = 1 To aTs(0).numValues
            For Each lTs As atcTimeseries In aTs
                ' Jumping to NextVal skips the increment for this index as soon as any series is
                ' NaN.
                If Double.IsNaN(lTs.Value(iVal)) Then GoTo NextVal
            Next
            lCountIntersection += 1
NextVal:
        Next
        Return lCountIntersection
    End Function

    ''' <summary>
    ''' Returns aNumber as a percent of aTotal, to three decimals, or "0" when either is below 1;
    ''' e.g. 25 of 200 gives 12.5.
    ''' </summary>
    Private Function FormatPercent(ByVal aNumber As Integer, ByVal aTotal As Integer) As String
        If aNumber < 1 OrElse aTotal < 1 Then
            Return "0"
        Else
            Return DoubleToString(aNumber * 100 / aTotal, 10, "#.####", , "#", 3)
        End If
    End Function

    ''' <summary>
    ''' Sums concentration times flow, and flow, over steps where both are finite and non-negative,
    ''' and returns the ratio, or 0 when the flow sum is 0. In log mode, log10 of each concentration
    ''' is weighted instead, with a zero concentration counting as log 0, and 10 to the mean is
    ''' returned. Concentrations 10 and 1000 at equal flow give 100 in log mode and 505 in linear
    ''' mode.
    ''' </summary>
    Private Function FlowWeightedConc(ByRef aWQts As atcTimeseries, ByVal aFlowts As atcTimeseries, ByVal aLogTransform As Boolean) As Double
        Dim lFWConc As Double = 0
        Dim lLogSum As Double = 0
        Dim lFlowSum As Double = 0
        Dim lConcVal As Double
        Dim lFlowVal As Double
        ' The loop runs over the concentration series' length and indexes flow at the same
        ' positions.
        For lIndex As Integer = 1 To aWQts.numValues
            lConcVal = aWQts.Values(lIndex)
            lFlowVal = aFlowts.Values(lIndex)
            If lConcVal >= 0 AndAlso lFlowVal >= 0 AndAlso Double.IsNaN(lConcVal) = False AndAlso Double.IsNaN(lFlowVal) = False AndAlso Double.IsInfinity(lConcVal) = False AndAlso Double.IsInfinity(lFlowVal) = False Then
                If aLogTransform Then
                    If lConcVal > 0 Then
                        lConcVal = Math.Log10(lConcVal)
                    Else
                        lConcVal = 0
                    End If
                End If
                lLogSum += lConcVal * lFlowVal
                lFlowSum += lFlowVal
            End If
        Next

        If lFlowSum > 0 Then
            If aLogTransform Then
                lFWConc = 10 ^ (lLogSum / lFlowSum)
            Else
                lFWConc = ((lLogSum / lFlowSum))
            End If
        End If
        Return lFWConc
    End Function

    ''' <summary>
    ''' Returns 10 to the average log10 over finite, non-negative values. Zeros add 0 to the log sum
    ''' but still count, so 10, 1000 and 0 give 10^(4/3). With no qualifying value the division is
    ''' 0/0, which yields NaN in floating point rather than an exception.
    ''' </summary>
    Private Function GeometricMeanSkippingZeroes(ByRef aWQts As atcTimeseries) As Double
        Dim lCountNotZero As Integer = 0
        Dim lConcSum As Double = 0
        Dim lConcVal As Double
        For lIndex As Integer = 1 To aWQts.numValues
            lConcVal = aWQts.Values(lIndex)
            If lConcVal >= 0 AndAlso Double.IsNaN(lConcVal) = False AndAlso Double.IsInfinity(lConcVal) = False Then
                If lConcVal > 0 Then
                    lConcVal = Math.Log10(lConcVal)
                Else
                    lConcVal = 0
                End If
                lConcSum += lConcVal
                lCountNotZero += 1
            End If
        Next

        Return 10 ^ (lConcSum / lCountNotZero)
    End Function

    ''' <summary>
    ''' Holds the delimited table layout: eleven identifying columns followed by one column per
    ''' statistic. The caller sets the public value fields for the current row and then calls
    ''' AddRecord. Watershed, Condition, BacLevel, BmpTrain and MaxRainfall keep the values given to
    ''' the constructor.
    ''' </summary>
    Private Class HspfReportTable
        Public WatershedFieldName As String = "Watershed"
        Public SubbasinFieldName As String = "Subbasin"
        Public OptFieldName As String = "OPT"
        Public ConditionFieldName As String = "Condition"
        Public BacLevelFieldName As String = "Bac Screening Level (#/dL)"
        Public BmpTrainFieldName As String = "BMP Train"
        Public ConstituentFieldName As String = "Constituent"
        Public ConstituentScreeningFieldName As String = "Constituent Screening Level"
        Public MaxRainfallFieldName As String = "Max Rain (in/day)"
        Public WetDryFieldName As String = "Wet/Dry"
        Public FlowRangeFieldName As String = "Flow Range"

        ''' <summary>
        ''' 1-based column numbers, looked up by heading name once the layout is fixed.
        ''' </summary>
        Public WatershedField As Integer
        Public SubbasinField As Integer
        Public OptField As Integer
        Public ConditionField As Integer
        Public BacLevelField As Integer
        Public BmpTrainField As Integer
        Public ConstituentField As Integer
        Public ConstituentScreeningField As Integer
        Public MaxRainfallField As Integer
        Public WetDryField As Integer
        Public FlowRangeField As Integer

        Public Watershed As String
        Public Subbasin As String
        Public Opt As String
        Public Condition As String
        Public BacLevel As String
        Public BmpTrain As String
        Public Constituent As String
        Public ConstituentScreening As String
        Public MaxRainfall As String
        Public WetDry As String
        Public FlowRange As String

        Private pTable As atcTableDelimited

        ''' <summary>
        ''' Adopts aTable, or creates one and passes it back through ByRef when Nothing. A table
        ''' that already has fields must match the requested headings in count and order, or
        ''' ApplicationException is thrown; new rows are then appended after its last record. An
        ''' empty table receives the headings.
        ''' </summary>
        Public Sub New(ByRef aTable As atcTableDelimited, ByVal aReportOptions As clsReportOptions, ByVal aWatershed As String, ByVal aCondition As String, ByVal aBacLevel As String, ByVal aBmpTrain As String, ByVal aMaxRain As String)
            If aTable Is Nothing Then aTable = New atcTableDelimited
            pTable = aTable
            Dim lExistingData As Boolean = (aTable.NumFields > 0)
            With aTable
                .Delimiter = vbTab

                Dim lHeadingNames As New List(Of String)
                lHeadingNames.Add(WatershedFieldName)
                lHeadingNames.Add(SubbasinFieldName)
                lHeadingNames.Add(OptFieldName)
                lHeadingNames.Add(ConditionFieldName)
                lHeadingNames.Add(BacLevelFieldName)
                lHeadingNames.Add(BmpTrainFieldName)
                lHeadingNames.Add(ConstituentFieldName)
                lHeadingNames.Add(ConstituentScreeningFieldName)
                lHeadingNames.Add(MaxRainfallFieldName)
                lHeadingNames.Add(WetDryFieldName)
                lHeadingNames.Add(FlowRangeFieldName)
                lHeadingNames.AddRange(aReportOptions.Stats)
                If lExistingData Then
                    ' Both checks compare against the full heading list, including statistics, so
                    ' a changed Stats list cannot be appended to an older table.
                    If .NumFields <> lHeadingNames.Count Then Throw New ApplicationException("Different number of fields requested than are in existing HSPF table, have '" & .NumFields & "' requested '" & lHeadingNames.Count & "'.")
                    For iField As Integer = 1 To .NumFields
                        If .FieldName(iField) <> lHeadingNames(iField - 1) Then Throw New ApplicationException("Field " & iField & " different, was '" & .FieldName(iField) & "' new is '" & lHeadingNames(iField - 1) & "'")
                    Next
                    ' Setting the current record to the last one makes the first AddRecord land on
                    ' a new row.
                    .CurrentRecord = .NumRecords
                Else
                    .NumFields = lHeadingNames.Count
                    For iField As Integer = 1 To .NumFields
                        .FieldName(iField) = lHeadingNames(iField - 1)
                    Next
                End If
            End With

            WatershedField = aTable.FieldNumber(WatershedFieldName)
            SubbasinField = aTable.FieldNumber(SubbasinFieldName)
            OptField = aTable.FieldNumber(OptFieldName)
            ConditionField = aTable.FieldNumber(ConditionFieldName)
            BacLevelField = aTable.FieldNumber(BacLevelFieldName)
            BmpTrainField = aTable.FieldNumber(BmpTrainFieldName)
            ConstituentField = aTable.FieldNumber(ConstituentFieldName)
            ConstituentScreeningField = aTable.FieldNumber(ConstituentScreeningFieldName)
            MaxRainfallField = aTable.FieldNumber(MaxRainfallFieldName)
            WetDryField = aTable.FieldNumber(WetDryFieldName)
            FlowRangeField = aTable.FieldNumber(FlowRangeFieldName)

            Watershed = aWatershed
            Condition = aCondition
            BacLevel = aBacLevel
            BmpTrain = aBmpTrain
            MaxRainfall = aMaxRain
        End Sub

        ''' <summary>
        ''' Advances to the next record and writes every identifying column from the current field
        ''' values. Statistics columns are left to the caller.
        ''' </summary>
        Public Sub AddRecord()
            With pTable
                .CurrentRecord += 1
                .Value(WatershedField) = Watershed
                .Value(SubbasinField) = Subbasin
                .Value(OptField) = Opt
                .Value(ConditionField) = Condition
                .Value(BacLevelField) = BacLevel
                .Value(BmpTrainField) = BmpTrain
                .Value(ConstituentField) = Constituent
                .Value(ConstituentScreeningField) = ConstituentScreening
                .Value(MaxRainfallField) = MaxRainfall
                .Value(WetDryField) = WetDry
                .Value(FlowRangeField) = FlowRange
            End With
        End Sub
    End Class
End Class
