' Builds a cost-effectiveness scatter chart, saved as a PNG, from optimization solution sets, and
' separately reads a report-options text file. GenerateCEGraph gathers an all-solutions set and
' one or more best-solution sets into a SolutionsOut. These come from passed attributes or from
' files in the output directory. ImportCEData on that object keeps the largest cost and smallest
' effectiveness seen across every imported set. PlotCECurve uses those extremes to pick the cost
' unit and the Y-axis minimum, turns each set into sorted cost/effectiveness points through
' SolutionsToXY, and renders an off-screen ZedGraph control to a file. clsReportOptions turns
' keyword lines into flow limits, screening levels, wet-weather settings and a statistics list,
' with defaults where lines are absent.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports atcUtility
Imports MapWinUtility

Public Class clsCECurve
    ''' <summary>
    ''' One shared generator colours the curves when several best-solution sets are plotted, so
    ''' those colours differ from run to run.
    ''' </summary>
    Private Shared rand As New Random

    Public Shared Function GenerateCEGraph(ByVal aOutputDir As String, _
                                           ByVal aOptimizeConstituent As String, _
                                           Optional ByVal args As atcDataAttributes = Nothing, _
                                           Optional ByVal aLegendX As Single = 0.45, _
                                           Optional ByVal aLegendY As Single = 0.55) As String
        ' Every failure path in this class returns an empty string instead of a file name.
        If Not Directory.Exists(aOutputDir) Then
            Return ""
        End If

        Dim lSubId As String = ""
        Dim lBaseFileName As String = ""

        Dim lCeSolutionOut As New SolutionsOut(aOutputDir)
        ' When args is Nothing, nothing is loaded, so the check below always returns an empty
        ' string.
        If args IsNot Nothing Then
            lSubId = args.GetValue("Subbasin", "")
            lBaseFileName = args.GetValue("Filename", "Graph")
            ' An in-memory set passed as "AllSolutions" takes precedence over any file; only when
            ' it is absent is a file opened. That file is AllSolutions.out in the output directory
            ' unless "AllSolutionsFile" names another.
            lCeSolutionOut.AllSolutions = args.GetValue("AllSolutions", Nothing)
            If lCeSolutionOut.AllSolutions Is Nothing Then
                Dim lAllSolutionsFileName As String = IO.Path.Combine(aOutputDir, "AllSolutions.out")
                lAllSolutionsFileName = args.GetValue("AllSolutionsFile", lAllSolutionsFileName)
                If File.Exists(lAllSolutionsFileName) Then
                    ' OpenSolutionsFile also imports the set into MaxCost and MinEffectiveness; an
                    ' AllSolutions object passed in directly is not imported, so it does not widen
                    ' those extremes.
                    lCeSolutionOut.AllSolutions = lCeSolutionOut.OpenSolutionsFile(lAllSolutionsFileName, aOptimizeConstituent)
                End If
            End If
            For i As Integer = 0 To args.Count - 1
                Dim lArg As atcData.atcDataAttribute = args.ItemByIndex(i)
                ' Each attribute whose name begins with this prefix, for example
                ' BestSolutionsObject1 and BestSolutionsObject2, adds one set and imports it, so
                ' the extremes cover all of them.
                If lArg.Definition.Name.StartsWith("BestSolutionsObject") Then
                    Dim lBestSolutions As clsSolutions = lArg.Value
                    lCeSolutionOut.BestSolutionsList.Add(lBestSolutions)
                    lCeSolutionOut.ImportCEData(lBestSolutions)
                End If
            Next
            ' BestSolutions.out, or the file named by "BestSolutionsFile", is read only when no
            ' best-solution objects were passed.
            If lCeSolutionOut.BestSolutionsList.Count = 0 Then
                Dim lBestSolutionsFileName As String = IO.Path.Combine(aOutputDir, "BestSolutions.out")
                lBestSolutionsFileName = args.GetValue("BestSolutionsFile", lBestSolutionsFileName)
                If File.Exists(lBestSolutionsFileName) Then
                    lCeSolutionOut.BestSolutionsList.Add(lCeSolutionOut.OpenSolutionsFile(lBestSolutionsFileName, aOptimizeConstituent))
                End If
            End If
        End If
        If lCeSolutionOut.AllSolutions Is Nothing AndAlso lCeSolutionOut.BestSolutionsList.Count = 0 Then
            Logger.Dbg("Cannot find solutions to graph")
            Return ""
        End If

        ' Example: Filename "Graph", Subbasin "12" and constituent "TN" give "Graph_Sub12_TN";
        ' PlotCECurve may append more before adding the .png extension.
        If Not String.IsNullOrWhiteSpace(lSubId) Then
            lBaseFileName &= "_Sub" & lSubId
        End If
        If Not String.IsNullOrWhiteSpace(aOptimizeConstituent) Then
            lBaseFileName &= "_" & aOptimizeConstituent
        End If

        Dim lOutFilename As String = PlotCECurve(lCeSolutionOut, aOutputDir, lBaseFileName, args, aLegendX, aLegendY)
        Logger.Progress(100, 100)
        Return lOutFilename
    End Function

    ''' <summary>
    ''' Generate CE curve graph from multiple scenario solution files
    ''' </summary>
    Public Shared Function PlotCECurve(ByVal aSolutionOut As SolutionsOut, ByVal aOutputDir As String, ByVal aBaseFileName As String, _
                                       ByVal args As atcDataAttributes, _
                                       Optional ByVal aLegendX As Single = 0.45, _
                                       Optional ByVal aLegendY As Single = 0.55) As String
        If aSolutionOut Is Nothing Then
            Return ""
        End If

        Dim lCostDiv As Double = 1
        Dim lCostUnit As String = ""
        ' The unit follows the largest imported cost. A MaxCost of 2,300,000 gives 2.3 millions,
        ' which is over 1.5, so costs are divided by 1e6. A MaxCost of 1,200,000 gives only 1.2
        ' millions and falls through to "Thousand", so it plots as 1200.0.
        If aSolutionOut.MaxCost / 1000000000.0 > 1.5 Then
            lCostUnit = "Billion"
            lCostDiv = 1000000000.0
        ElseIf aSolutionOut.MaxCost / 1000000.0 > 1.5 Then
            lCostUnit = "Million"
            lCostDiv = 1000000.0
        ElseIf aSolutionOut.MaxCost / 1000.0 > 1.5 Then
            lCostUnit = "Thousand"
            lCostDiv = 1000.0
        End If

        ' The control is never shown; it is only sized and refreshed so it can be rendered to a
        ' file.
        Dim lZgc As New ZedGraph.ZedGraphControl()
        With lZgc.MasterPane.PaneList(0)
            ' The legend stays hidden while curves are added and is turned back on once all are in
            ' place.
            .Legend.IsVisible = False

            With .XAxis
                .Type = ZedGraph.AxisType.Linear
                .Scale.Format = "$0.0"
                .Scale.MaxAuto = True
                .Scale.IsUseTenPower = False
                .Title.Text = "Cost ($" & lCostUnit & ")"
            End With
            With .YAxis
                .Type = ZedGraph.AxisType.Linear
                ' The "0%" format multiplies by 100, so a fraction of 0.35 from SolutionsToXY
                ' displays as 35%.
                .Scale.Format = "0%"
                .Scale.MaxAuto = True
                .Title.Text = "Effectiveness (% Reduction)"
            End With

            If aSolutionOut.AllSolutions IsNot Nothing AndAlso aSolutionOut.AllSolutions.Solutions.Count > 0 Then
                Dim lAllSolutionsLine As ZedGraph.LineItem = Nothing
                Dim lTotalCost() As Double = Nothing
                Dim lEffectiveness() As Double = Nothing
                SolutionsOut.SolutionsToXY(aSolutionOut.AllSolutions, lTotalCost, lEffectiveness, lCostDiv)
                ' The upper bound is the number of unique costs minus one; it picks the marker
                ' size so dense clouds stay readable.
                Dim lMaxSolutionIndex As Integer = lTotalCost.GetUpperBound(0)
                Dim lLineColor As Drawing.Color = Drawing.Color.DarkGray
                Dim lSymbolType As ZedGraph.SymbolType = ZedGraph.SymbolType.Circle
                lAllSolutionsLine = .AddCurve("All solutions", lTotalCost, lEffectiveness, lLineColor, lSymbolType)
                ' Over 1000 unique costs gives size 1, and 101 to 1000 gives size 2; smaller sets
                ' keep ZedGraph's default size.
                If lMaxSolutionIndex >= 1000 Then
                    lAllSolutionsLine.Symbol.Size = 1
                ElseIf lMaxSolutionIndex >= 100 Then
                    lAllSolutionsLine.Symbol.Size = 2
                End If
                lAllSolutionsLine.Line.IsVisible = False
            End If

            ' With several best sets, lRunName and lCommonEnd become the prefix and suffix that
            ' all their file names share. These shorten the legend labels and extend the output
            ' file name.
            Dim lCommonEnd As String = ""
            Dim lRunName As String = ""
            Dim lScenario As String = ""
            Dim lSameScenario As Boolean = True
            Dim lSameFileName As Boolean = True
            If aSolutionOut.BestSolutionsList.Count > 1 Then
                ' The shared prefix and suffix are only cut at one of these characters, so a
                ' partly matching word is never kept.
                Dim lDelimiter As String = " _-.,/\"

                Dim lThisScenario As String = ScenarioFromPath(aSolutionOut.BestSolutionsList(0).FileName)
                Dim lFirstFileName As String = Path.GetFileName(aSolutionOut.BestSolutionsList(0).FileName)
                Dim lFileName As String = lFirstFileName
                lRunName = Path.GetFileNameWithoutExtension(lFileName)
                lCommonEnd = lFileName
                lScenario = lThisScenario
                For Each lSolutions As clsSolutions In aSolutionOut.BestSolutionsList
                    lThisScenario = ScenarioFromPath(lSolutions.FileName)
                    ' Stays True only while every set comes from the same scenario directory.
                    ' lSameFileName likewise stays True only while every file name is
                    ' identical.
                    lSameScenario = lSameScenario AndAlso lThisScenario = lScenario
                    lFileName = Path.GetFileName(lSolutions.FileName)
                    lSameFileName = lSameFileName AndAlso lFileName = lFirstFileName
                    ' Example: the first file "Run_A.out" starts lRunName as "Run_A". Next,
                    ' "Run_B.out" matches through index 3, where "_" is a delimiter, so
                    ' lCommonStartCount is 4. lRunName then becomes "Run_".
                    If lRunName.Length > 0 AndAlso Not lFileName.StartsWith(lRunName) Then
                        Dim lCommonStartCount As Integer = 0
                        For lStartCompare As Integer = 0 To Math.Min(lRunName.Length, lFileName.Length) - 1
                            If lFileName.Substring(lStartCompare, 1) <> lRunName.Substring(lStartCompare, 1) Then
                                Exit For
                            End If
                            If lDelimiter.Contains(lFileName.Substring(lStartCompare, 1)) Then
                                lCommonStartCount = lStartCompare + 1
                            End If
                        Next
                        ' With no delimiter before the first difference, the prefix is cleared,
                        ' and the Length check keeps it empty for all later files.
                        If lCommonStartCount = 0 Then
                            lRunName = ""
                        Else
                            lRunName = lRunName.Substring(0, lCommonStartCount)
                        End If
                    End If
                    ' The suffix is compared from the last character backwards. For "Run_A.out"
                    ' against "Run_B.out", the "." at distance 4 is the last delimiter before "A"
                    ' differs from "B", so lCommonEnd becomes ".out".
                    If lCommonEnd.Length > 0 AndAlso Not lFileName.EndsWith(lCommonEnd) Then
                        Dim lCommonEndCount As Integer = 0
                        For lEndCompare As Integer = 1 To Math.Min(lCommonEnd.Length, lFileName.Length) - 1
                            If lFileName.Substring(lFileName.Length - lEndCompare, 1) <> lCommonEnd.Substring(lCommonEnd.Length - lEndCompare, 1) Then
                                Exit For
                            End If
                            If lDelimiter.Contains(lFileName.Substring(lFileName.Length - lEndCompare, 1)) Then
                                lCommonEndCount = lEndCompare
                            End If
                        Next
                        If lCommonEndCount = 0 Then
                            lCommonEnd = ""
                        Else
                            lCommonEnd = lCommonEnd.Substring(lCommonEnd.Length - lCommonEndCount)
                        End If
                    End If
                Next
            End If

            ' Each best set becomes its own curve; a set that yields no points adds no curve and
            ' no legend entry.
            For Each lSolutions As clsSolutions In aSolutionOut.BestSolutionsList
                Dim lTotalCost() As Double = Nothing
                Dim lEffectiveness() As Double = Nothing
                SolutionsOut.SolutionsToXY(lSolutions, lTotalCost, lEffectiveness, lCostDiv)
                If lTotalCost.Length > 0 Then
                    Dim lSymbolType As ZedGraph.SymbolType = ZedGraph.SymbolType.Circle
                    Dim lLineColor As Drawing.Color = Drawing.Color.Orange
                    Dim lLabel As String = "Cost-Effectiveness Curve"
                    If aSolutionOut.BestSolutionsList.Count > 1 Then
                        lLineColor = Drawing.Color.FromArgb(rand.Next(0, 255), rand.Next(0, 255), rand.Next(0, 255))
                    End If
                    ' The label starts from the header of the optimized constituent's percent
                    ' column; Replace removes every occurrence of each fragment, including any in
                    ' the middle of the header.
                    lLabel = lSolutions.Headers(lSolutions.OptimizeConstituentPercentColumn).Replace("1000_", "").Replace("_%_1", "").Replace("_1", "").Replace("_AAL", "")
                    ' When file names differ, the name minus the shared prefix and suffix is
                    ' appended: "Run_A.out" contributes just "A".
                    If Not lSameFileName Then
                        lLabel &= " " & Path.GetFileName(lSolutions.FileName)
                        If Not String.IsNullOrEmpty(lRunName) Then lLabel = lLabel.Replace(lRunName, "")
                        If Not String.IsNullOrEmpty(lCommonEnd) Then lLabel = lLabel.Replace(lCommonEnd, "")
                    End If
                    ' The scenario directory is appended only when the sets come from different
                    ' scenarios.
                    If Not lSameScenario Then
                        lLabel &= " " & ScenarioFromPath(lSolutions.FileName)
                    End If
                    Dim lBestSolutionLine As ZedGraph.LineItem = Nothing
                    lBestSolutionLine = .AddCurve(lLabel, lTotalCost, lEffectiveness, lLineColor, lSymbolType)

                    lBestSolutionLine.Line.IsVisible = False
                    If aSolutionOut.BestSolutionsList.Count > 1 Then
                        lBestSolutionLine.Symbol.Size = 5
                    End If
                End If
            Next

            .YAxis.Scale.Min = aSolutionOut.MinEffectiveness
            ' Effectiveness below zero is clamped to zero as the axis minimum.
            If aSolutionOut.MinEffectiveness < 0 Then .YAxis.Scale.Min = 0

            With .Title
                ' The output directory is the default title. It is replaced only when args supply
                ' both "Subbasin" and "OptimizeCons"; the constituent given to GenerateCEGraph is
                ' not used here.
                .Text = aSolutionOut.OutputDir
                Dim lSubId As String
                Dim lOptimizeCons As String
                If args IsNot Nothing Then
                    lSubId = args.GetValue("Subbasin", "")
                    lOptimizeCons = args.GetValue("OptimizeCons", "")
                    If Not String.IsNullOrEmpty(lSubId) AndAlso Not String.IsNullOrEmpty(lOptimizeCons) Then
                        .Text = "Subbasin:" & lSubId & " (Optimize-" & lOptimizeCons & ")"
                    End If
                End If
                .FontSpec.Size /= 2
            End With

            With .Legend
                .IsVisible = True
                .Position = ZedGraph.LegendPos.Float
                ' The location is a chart fraction supplied by the caller; an X of 1 or more
                ' floats the legend to the right of the plot, which the resize below makes room
                ' for.
                .Location = New ZedGraph.Location(aLegendX, aLegendY, ZedGraph.CoordType.ChartFraction, ZedGraph.AlignH.Left, ZedGraph.AlignV.Top)
                .IsHStack = False
                .FontSpec.Size -= 2
                .Border.IsVisible = False
                .Fill.IsVisible = False
            End With

            ' With one shared file name, the base name gains that name without its extension;
            ' otherwise it gains the common prefix and suffix, for example "Graph_TN" plus "_Run_"
            ' and ".out".
            If lSameFileName Then
                If aSolutionOut.BestSolutionsList.Count > 0 Then aBaseFileName &= "_" & Path.GetFileNameWithoutExtension(aSolutionOut.BestSolutionsList(0).FileName)
            Else
                If Not String.IsNullOrEmpty(lRunName) Then aBaseFileName &= "_" & lRunName
                If Not String.IsNullOrEmpty(lCommonEnd) Then aBaseFileName &= lCommonEnd
            End If
        End With

        Dim lOutFilename As String = atcUtility.modFile.GetTemporaryFileName(IO.Path.Combine(aOutputDir, aBaseFileName), ".png")
        ' When TryDelete reports failure the control is disposed and no file name is returned.
        If Not TryDelete(lOutFilename) Then
            lZgc.Dispose()
            Return ""
        End If

        ' The fixed 640 by 480 size and the Refresh let ZedGraph lay out the chart before the
        ' legend position is checked.
        lZgc.Width = 640
        lZgc.Height = 480
        lZgc.Refresh()
        Dim lChartWidth As Integer = CInt(lZgc.MasterPane.PaneList(0).Chart.Rect.Width)
        ' With the legend outside the chart, the plot rectangle is pinned and only the image
        ' widens to 1100 pixels. This keeps the plot the same size and gives the legend room on
        ' the right.
        If lZgc.MasterPane.PaneList(0).Legend.Location.X >= 1 Then
            lZgc.MasterPane.PaneList(0).Chart.IsRectAuto = False
            lZgc.MasterPane.PaneList(0).Chart.Rect = New Drawing.RectangleF(84.0!, 28.0!, 523.0!, 385.0!)
            lZgc.Width = 1100
            lZgc.Refresh()
        End If

        lZgc.SaveIn(lOutFilename)
        lZgc.Dispose()
        Return lOutFilename
    End Function

    Private Shared Function ScenarioFromPath(ByVal aPath As String) As String
        ScenarioFromPath = "None"
        Dim lMaxDashCount As Integer = 0
        ' Only the directory part of the path is examined; for "C:\runs\base-2-a\x\Best.out" the
        ' result is "base-2-a".
        For Each lDirectoryPart As String In IO.Path.GetDirectoryName(aPath).Split(g_PathChar)
            Dim lDashCount As Integer = lDirectoryPart.Length - lDirectoryPart.Replace("-", "").Length
            ' The most dashes win, and on a tie the longer segment. "None" is returned when no
            ' directory segment contains a dash.
            If lDashCount > lMaxDashCount OrElse lDashCount = lMaxDashCount AndAlso lDashCount > 0 AndAlso lDirectoryPart.Length > ScenarioFromPath.Length Then
                ScenarioFromPath = lDirectoryPart
                lMaxDashCount = lDashCount
            End If
        Next
    End Function

    ''' <summary>
    ''' Holds the loaded sets plus the running extremes used for axis scaling; GenerateCEGraph fills
    ''' its public fields directly before plotting.
    ''' </summary>
    Public Class SolutionsOut
        ''' <summary>
        ''' Directory containing all the sets of solutions
        ''' </summary>
        Public OutputDir As String

        ''' <summary>
        ''' Solutions loaded from AllSolutions.out
        ''' </summary>
        Public AllSolutions As clsSolutions

        ''' <summary>
        ''' Maximum cost of solutions used to label costs if billion or million
        ''' </summary>
        Public MaxCost As Double = 0

        ''' <summary>
        ''' Minimum effectiveness from solutions
        ''' </summary>
        Public MinEffectiveness As Double = 1001

        ''' <summary>
        ''' List of sets of solutions, each one representing a scenario or a run
        ''' </summary>
        Public BestSolutionsList As New List(Of clsSolutions)

        Public Sub New(ByVal aDir As String)
            OutputDir = aDir
        End Sub

        ''' <summary>
        ''' One point is kept per distinct total cost, taken from the first solution with that cost,
        ''' then sorted. A stored value of 70 becomes (100 - 70) / 100 = 0.30 effectiveness. A cost
        ''' of 2,500,000 with CostDiv 1e6 becomes 2.5. An empty set yields zero-length arrays, which
        ''' PlotCECurve skips.
        ''' </summary>
        Public Shared Sub SolutionsToXY(ByVal aSolutions As clsSolutions, ByRef aTotalCosts() As Double, ByRef aEffectiveness() As Double, ByVal CostDiv As Double)
            Dim lUniqueCosts As New atcCollection
            Dim lTotalCost As Double
            Dim lEffectiveness As Double
            For Each lSolution As clsSolution In aSolutions.Solutions
                lTotalCost = lSolution.Fields(aSolutions.TotalCostField)
                lEffectiveness = lSolution.Fields(aSolutions.OptimizeConstituentPercentColumn)
                lEffectiveness = (100 - lEffectiveness) / 100
                If Not lUniqueCosts.Keys.Contains(lTotalCost) Then
                    lUniqueCosts.Add(lTotalCost, lEffectiveness)
                End If
            Next
            lUniqueCosts.Sort()
            ReDim aTotalCosts(lUniqueCosts.Count - 1)
            ReDim aEffectiveness(lUniqueCosts.Count - 1)
            For lIndex As Integer = 0 To lUniqueCosts.Count - 1
                aTotalCosts(lIndex) = lUniqueCosts.Keys(lIndex) / CostDiv
                aEffectiveness(lIndex) = lUniqueCosts.ItemByIndex(lIndex)
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing when the file is absent; otherwise the loaded set is also imported into
        ''' this object's extremes before being returned.
        ''' </summary>
        Public Function OpenSolutionsFile(ByVal aFileName As String, ByVal aOptimizeConstituent As String) As clsSolutions
            If Not FileExists(aFileName, False, True) Then
                Return Nothing
            End If

            Dim lAllSolutions As Boolean = Not aFileName.Contains("AllSolutions")
            Dim lSolutions As New clsSolutions(aFileName, aOptimizeConstituent)
            ImportCEData(lSolutions)
            Return lSolutions
        End Function

        ''' <summary>
        ''' Applies the same effectiveness formula as SolutionsToXY. A cost or percent field that
        ''' fails to parse is skipped on its own, so one bad value leaves the other field and the
        ''' remaining solutions counted.
        ''' </summary>
        Public Sub ImportCEData(ByVal aSolutions As clsSolutions)
            For Each lSolution As clsSolution In aSolutions.Solutions
                Try
                    Dim lTotalCost As Double = Double.Parse(lSolution.Fields(aSolutions.TotalCostField))
                    If MaxCost < lTotalCost Then MaxCost = lTotalCost
                Catch
                End Try
                Try
                    Dim lEffectiveness As Double = Double.Parse(lSolution.Fields(aSolutions.OptimizeConstituentPercentColumn))
                    lEffectiveness = (100 - lEffectiveness) / 100
                    If MinEffectiveness > lEffectiveness Then MinEffectiveness = lEffectiveness
                Catch
                End Try
            Next
        End Sub
    End Class
End Class

''' <summary>
''' Report settings, each defaulting as initialised here unless an options line overrides it.
''' </summary>
Public Class clsReportOptions
    Public FlowRangeLimits As New Generic.List(Of Double)
    Public AllScreeningLevels As New atcDataAttributes
    Public WetDailyThreshold As Double = 0.1
    Public WetPlusDays As Integer = 3
    Public WetQA As Boolean = False
    Public Stats As New Generic.List(Of String)

    Public Sub New(ByVal aReportOptionsFilename As String)
        If FileExists(aReportOptionsFilename, False, True) Then
            For Each lLine As String In LinesInFile(aReportOptionsFilename)
                ' ", " and spaces become tabs and leftover commas are dropped before splitting. So
                ' "Flow 10, 100" splits into "Flow", "10" and "100".
                Dim lParts As String() = lLine.Replace(", ", vbTab).Replace(" ", vbTab).Replace(",", "").Replace(Space(1), vbTab).Split(vbTab)
                ' Only the first four letters of a line, in any case, choose the setting, so
                ' "Flows" and "flow" act alike.
                Select Case SafeSubstring(lLine, 0, 4).ToLowerInvariant
                    Case "flow"
                        Dim lLimit As Double
                        For Each lPart As String In lParts
                            If Double.TryParse(lPart, lLimit) Then
                                FlowRangeLimits.Add(lLimit)
                            End If
                        Next
                        ' Positive infinity closes the last flow range; it is added only once even
                        ' across several flow lines.
                        If Not FlowRangeLimits.Contains(Double.PositiveInfinity) Then
                            FlowRangeLimits.Add(Double.PositiveInfinity)
                        End If
                    Case "scre"
                        Dim lLimit As Double
                        Dim lLimits As New Generic.List(Of Double)
                        For Each lPart As String In lParts
                            If Double.TryParse(lPart, lLimit) Then
                                lLimits.Add(lLimit)
                            End If
                        Next
                        ' The second part is the key and every numeric part is a limit, so "Screen
                        ' TN 1, 2" stores [1, 2] under "TN".
                        AllScreeningLevels.SetValue(lParts(1), lLimits)
                    ' TryParse leaves the value at zero when the second part is not a number.
                    Case "wett" : Double.TryParse(lParts(1), WetDailyThreshold)
                    Case "wetd" : Integer.TryParse(lParts(1), WetPlusDays)
                    ' Any line starting with "wetq" turns the flag on, whatever follows.
                    Case "wetq" : WetQA = True
                    Case "stat"
                        ' Parts after the keyword become statistics, except single-character ones.
                        For lIndex As Integer = 1 To lParts.GetUpperBound(0)
                            If lParts(lIndex).Length > 1 Then
                                Stats.Add(lParts(lIndex))
                            End If
                        Next
                    Case Else : Logger.Dbg("Skip report options line: " & lLine)
                End Select
            Next
        ElseIf aReportOptionsFilename.ToLowerInvariant.Contains("none") Then
            'Use built in defaults
        Else
            Throw New ApplicationException("Did not find report options file '" & aReportOptionsFilename & "'")
        End If
        ' The default statistics apply whenever no "stat" line listed any, including when no file
        ' was read.
        If Stats.Count = 0 Then
            'Defaults
            Stats.AddRange("%All %Screen Min Mean FlowWeightedMean GeoMean FlowWeightedGeoMean Max Sum".Split(" "))
        End If
    End Sub
End Class
