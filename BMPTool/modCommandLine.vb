Imports atcData
Imports atcUtility
Imports belraRen
Imports MapWinUtility

''' <summary>
''' The command-line modes that frmMain starts when it is given arguments.
''' </summary>
Module modCommandLine

    ''' <summary>
    ''' Stands in for the run-time library's Command() under Mono, which quotes each argument holding
    ''' a space: the arguments after the program's name joined by a space, as given.
    ''' </summary>
    Friend Function Command() As String
        Return String.Join(" ", My.Application.CommandLineArgs)
    End Function

    ''' <summary>
    ''' Batch run for the command line
    ''' specfile[TAB report options file[TAB met WDM[TAB watershed TAB condition TAB bacteria level TAB BMP train TAB max rainfall]]]:
    ''' for every subbasin of the specification, writes the SUSTAINOPT inputs, runs SUSTAINOPT and
    ''' HSPF as the buttons of the run window do, in the same run folder, and saves
    ''' SustainOpt_Report.txt, HSPF_Report.txt and the table of HSPF results, HSPF_Table.txt.
    ''' </summary>
    Friend Sub RunBatchMode(ByVal aArgs() As String, ByRef aSpecFile As clsSpecificationFile)
        Dim lArgs As New List(Of String)(aArgs)
        While lArgs.Count < 8
            lArgs.Add("")
        End While
        aSpecFile = New clsSpecificationFile(lArgs(0))
        Using lRunForm As New frmRun
            lRunForm.SpecificationFile = aSpecFile
            Dim lRunFolder As String = lRunForm.txtFolder.Text
            aSpecFile.CompileResults = 0
            aSpecFile.OptimizationMode = 2
            If Not aSpecFile.WriteInputTextFiles(aSpecFile.ReadSubbasins, True, lRunFolder) Then
                Logger.Dbg("Batch: could not write SUSTAINOPT inputs in " & lRunFolder)
                Exit Sub
            End If
            Dim lSubbasins As New atcCollection
            For Each lInpFile As String In clsSpecificationFile.ExistingInpFiles(lRunFolder)
                lSubbasins.Add(IO.Path.GetFileNameWithoutExtension(lInpFile))
            Next
            Dim lRun As New clsRun
            lRun.txtReport = lRunForm.txtReport
            Dim lSustainOpt As String = FindSustainOpt()
            If lSustainOpt Is Nothing Then Exit Sub
            lRun.RunSustainOpt(lRunFolder, IO.Path.Combine(lRunFolder, "SustainOpt_Report.txt"), lSubbasins, lSustainOpt, aSpecFile, 20)

            lRunForm.txtReport.Text = ""
            If lRun.RunHSPF(lRunFolder, lSubbasins, aSpecFile, lArgs(2)) Then
                lRun.PostProcessHSPF(lRunFolder, lSubbasins, aSpecFile)
            End If
            IO.File.WriteAllText(IO.Path.Combine(lRunFolder, "HSPF_Report.txt"), lRunForm.txtReport.Text)

            Dim lReportOptions As String = lArgs(1)
            If lReportOptions.Length = 0 Then lReportOptions = "None"
            Dim lTable As atcTableDelimited = Nothing
            ' Without a met WDM argument, the model's own: RunHSPF left its name relative to the run folder.
            If lArgs(2).Length = 0 Then lArgs(2) = AbsolutePath(modUCI.GetMetWDM, lRunFolder)
            lRun.PostProcessHSPFTable(lTable, lArgs(3), lArgs(4), lArgs(5), lArgs(6), lArgs(7), lRunFolder, lSubbasins, _
                                      aSpecFile, New clsReportOptions(lReportOptions), lArgs(2))
            If lTable IsNot Nothing Then lTable.WriteFile(IO.Path.Combine(lRunFolder, "HSPF_Table.txt"))
        End Using
    End Sub
    ''' <summary>
    ''' Flood frequency for the command line LP3 TAB file [TAB constituent]: opens the timeseries
    ''' file with the registered data plugins, takes the annual maxima of each series (or of the
    ''' series whose Constituent matches), fits a log-Pearson type III distribution to them (mean,
    ''' standard deviation and skew of their base-10 logarithms) and writes the values for return
    ''' periods of 2 to 100 years, tab-separated, to file.LP3.txt beside the input.
    ''' </summary>
    Friend Sub GenLP3(ByVal aArgs() As String)
        Dim lFileName As String = aArgs(1)
        If Not atcDataManager.OpenDataSource(Nothing, lFileName, Nothing) Then
            Logger.Dbg("LP3: could not open " & lFileName)
            Exit Sub
        End If
        Dim lReturnPeriods() As Integer = {2, 5, 10, 25, 50, 100}
        Dim lTable As New Text.StringBuilder("Location" & vbTab & "Constituent" & vbTab & "Years" & vbTab & "MeanLog" & vbTab & "StdDevLog" & vbTab & "SkewLog")
        For Each lReturnPeriod As Integer In lReturnPeriods
            lTable.Append(vbTab & lReturnPeriod & "-year")
        Next
        lTable.AppendLine()
        Dim lSource As atcTimeseriesSource = atcDataManager.DataSources(atcDataManager.DataSources.Count - 1)
        For Each lTimeseries As atcTimeseries In lSource.DataSets
            Dim lConstituent As String = lTimeseries.Attributes.GetValue("Constituent", lTimeseries.Attributes.GetValue("CONS", ""))
            If aArgs.Length > 2 AndAlso Not String.Equals(lConstituent, aArgs(2), StringComparison.OrdinalIgnoreCase) Then Continue For
            ' The maximum of each calendar year, by the start of each value's interval
            Dim lMaxima As New SortedDictionary(Of Integer, Double)
            For lIndex As Integer = 1 To lTimeseries.numValues
                Dim lValue As Double = lTimeseries.Value(lIndex)
                Dim lYear As Integer = Date.FromOADate(lTimeseries.Dates.Value(lIndex - 1)).Year
                If Not Double.IsNaN(lValue) AndAlso (Not lMaxima.ContainsKey(lYear) OrElse lValue > lMaxima(lYear)) Then lMaxima(lYear) = lValue
            Next
            Dim lLogs As List(Of Double) = lMaxima.Values.Where(Function(aMax) aMax > 0).Select(Function(aMax) Math.Log10(aMax)).ToList
            Dim lCount As Integer = lLogs.Count
            Dim lMean As Double = lLogs.Sum / lCount
            Dim lStdDev As Double = Math.Sqrt(lLogs.Sum(Function(aLog) (aLog - lMean) ^ 2) / (lCount - 1))
            Dim lSkew As Double = lCount * lLogs.Sum(Function(aLog) (aLog - lMean) ^ 3) / ((lCount - 1) * (lCount - 2) * lStdDev ^ 3)
            lTable.Append(lTimeseries.Attributes.GetValue("Location", lTimeseries.Attributes.GetValue("LOC", "")) & vbTab & lConstituent & vbTab & lCount _
                          & vbTab & DoubleToString(lMean) & vbTab & DoubleToString(lStdDev) & vbTab & DoubleToString(lSkew))
            For Each lReturnPeriod As Integer In lReturnPeriods
                lTable.Append(vbTab & DoubleToString(10 ^ (lMean + FrequencyFactor(1 / lReturnPeriod, lSkew) * lStdDev)))
            Next
            lTable.AppendLine()
        Next
        IO.File.WriteAllText(lFileName & ".LP3.txt", lTable.ToString)
    End Sub

    ''' <summary>
    ''' Pearson type III frequency factor for exceedance probability aProbability (at most 0.5)
    ''' and skew aSkew: the standard normal deviate (Abramowitz and Stegun 26.2.23) adjusted for
    ''' skew by the Wilson-Hilferty transformation.
    ''' </summary>
    Private Function FrequencyFactor(ByVal aProbability As Double, ByVal aSkew As Double) As Double
        Dim lT As Double = Math.Sqrt(-2 * Math.Log(aProbability))
        Dim lZ As Double = lT - (2.515517 + 0.802853 * lT + 0.010328 * lT ^ 2) / (1 + 1.432788 * lT + 0.189269 * lT ^ 2 + 0.001308 * lT ^ 3)
        If Math.Abs(aSkew) < 0.000001 Then Return lZ
        Return 2 / aSkew * ((1 + aSkew * lZ / 6 - aSkew ^ 2 / 36) ^ 3 - 1)
    End Function
End Module
