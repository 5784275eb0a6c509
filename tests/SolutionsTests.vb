Imports belraRen
Imports Xunit

''' <summary>Reading SUSTAINOPT solutions, picking among them and graphing them.</summary>
Public Class SolutionsTests
    ''' <summary>Four solutions after the counts of constituents and categories: cost, then percent of SED and of NO3N remaining, then units.</summary>
    Private Shared Function FourSolutions() As String
        ' Fields are split by tab: Fields(0) is the ID, 2 the cost, 3 and 4 the SED and NO3N
        ' percents, and 5 the units.
        Dim lFile As String = IO.Path.Combine(CopyToNewFolder, "CECurve_Solutions.out")
        IO.File.WriteAllLines(lFile, {"2" & vbTab & "1", "ID" & vbTab & "Solution#" & vbTab & "Cost" & vbTab & "1000_SED_AAL_%_1" & vbTab & "1000_NO3N_AAL_%_1" & vbTab & "1_NUMUNIT", _
                                      "1" & vbTab & "1" & vbTab & "100" & vbTab & "80" & vbTab & "90" & vbTab & "1", _
                                      "2" & vbTab & "2" & vbTab & "300" & vbTab & "40" & vbTab & "70" & vbTab & "3", _
                                      "3" & vbTab & "3" & vbTab & "200" & vbTab & "60" & vbTab & "60" & vbTab & "2", _
                                      "4" & vbTab & "4" & vbTab & "500" & vbTab & "10" & vbTab & "50" & vbTab & "5"})
        Return lFile
    End Function

    Private Shared Function Ids(ByVal aSolutions As IEnumerable(Of clsSolution)) As String()
        Return aSolutions.Select(Function(aSolution) aSolution.Fields(0)).ToArray
    End Function

    <Fact>
    Public Sub PicksFollowCostAndPercentRemaining()
        Dim lSolutions As New clsSolutions(FourSolutions, "SED")
        Assert.Equal(2, lSolutions.NumConstituents)
        ' Field 5 is the first units column, after the ID, the solution number, the cost and the
        ' two constituent columns.
        Assert.Equal(5, lSolutions.FirstNumUnitsField)
        ' Solutions 2, 3 and 4 have SED at or under 65 (40, 60 and 10), and 3 is the cheapest at
        ' 200.
        Assert.Equal("3", lSolutions.MinCostUnderPercent(65).Fields(0)) 'cheapest at or under 65% of SED
        Assert.Equal("4", lSolutions.MinCostUnderPercent(5).Fields(0)) 'none that low: the closest
        ' Three picks between 10 and 80 aim at 10, 45 and 80: solution 4 has 10, solution 2's 40
        ' is nearest to 45, and solution 1 has 80.
        Assert.Equal({"4", "2", "1"}, Ids(lSolutions.PickSolutionsEvenlySpacedByPercent(3, 10, 80)))
        ' With limits of 50 for SED and 60 for NO3N, only solution 4 (10, 50) meets both.
        Assert.Equal({"4"}, Ids(lSolutions.SolutionsMeetingTheMostCriteria(New List(Of Double) From {50, 60})))
        ' With limits of 60 and 65, solution 3 (60, 60) and solution 4 (10, 50) both meet both
        ' limits, while solution 2 fails NO3N at 70.
        Assert.Equal({"3", "4"}, Ids(lSolutions.SolutionsMeetingTheMostCriteria(New List(Of Double) From {60, 65}))) 'in cost order
        ' NO3N at or under 75 leaves solutions 2, 3 and 4, and 3 costs least at 200.
        Assert.Equal("3", New clsSolutions(FourSolutions, "NO3N").MinCostUnderPercent(75).Fields(0)) 'the NO3N column decides
    End Sub

    <Fact>
    Public Sub GraphOfSolutionFilesIsSavedAsPicture()
        Dim lFile As String = FourSolutions()
        Dim lAttributes As New atcData.atcDataAttributes 'as the Graph button gathers them
        lAttributes.Add("AllSolutionsFile", "")
        lAttributes.Add("BestSolutionsObject1", New clsSolutions(lFile, "SED"))
        lAttributes.Add("Subbasin", "Custom")
        lAttributes.Add("Filename", "CECurve")
        ' The call returns the full path of the saved picture, which is placed in the folder given
        ' as the first argument.
        Dim lPicture As String = clsCECurve.GenerateCEGraph(IO.Path.GetDirectoryName(lFile), "SED", lAttributes, 0.45, 0.55)
        Assert.Equal("", clsCECurve.GenerateCEGraph(lPicture & ".gone", "SED", lAttributes)) 'no such folder: no picture
        Assert.Equal(IO.Path.GetDirectoryName(lFile), IO.Path.GetDirectoryName(lPicture))
        Using lImage As Drawing.Image = Drawing.Image.FromFile(lPicture)
            Assert.Equal(Drawing.Imaging.ImageFormat.Png, lImage.RawFormat)
        End Using
    End Sub

    <Fact>
    Public Sub ReportOptionsAreReadByKeyword()
        Dim lFile As String = IO.Path.Combine(CopyToNewFolder, "options.txt")
        IO.File.WriteAllLines(lFile, {"Flow 10, 100", "Screening SED 5 20", "WetThreshold 0.2", "WetDays 4", "WetQA", "Statistics Mean Max", "Other 1"})
        Dim lOptions As New clsReportOptions(lFile)
        ' The two flow limits, with or without a comma, are followed by positive infinity as the
        ' top of the last range.
        Assert.Equal({10, 100, Double.PositiveInfinity}, lOptions.FlowRangeLimits.ToArray)
        Assert.Equal({5.0, 20.0}, CType(lOptions.AllScreeningLevels.GetValue("SED"), List(Of Double)).ToArray)
        Assert.Equal(0.2, lOptions.WetDailyThreshold)
        Assert.Equal(4, lOptions.WetPlusDays)
        Assert.True(lOptions.WetQA)
        Assert.Equal({"Mean", "Max"}, lOptions.Stats.ToArray)
        Assert.Contains("FlowWeightedMean", New clsReportOptions("None").Stats) 'defaults
        ' A missing options file throws, while the unknown Other line above raised nothing.
        Assert.ThrowsAny(Of ApplicationException)(Function() New clsReportOptions(lFile & ".gone"))
    End Sub
End Class
