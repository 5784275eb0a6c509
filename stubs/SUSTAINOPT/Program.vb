' Stand-in for SUSTAINOPT.EXE, the outside BMP optimizer the tool launches, which can't be had here.
' It is not the optimizer: a plain model that lets the project's own code run, computing every output
' from the .inp it is given and the land timeseries files that .inp names. Called in the subbasin folder:
'   SUSTAINOPT 1 <inp>            tries NUMUNIT combinations: AllSolutions.out, BestSolutions.out
'   SUSTAINOPT 3 <inp> "<ids>"    evaluates the listed solutions of BestSolutions.out (first field = id):
'                                 CECurve_Solutions.out, and BestPop<k>_Junction_1000.out for the k-th id
'   SUSTAINOPT 2 <inp>            evaluates the units of card 715 and no units: Init_Eval.out, PostDev_Eval.out
' Files go to the model output folder of card 700 (LINE4, field 5).
' The .inp: TAB fields; a line "cNNN ..." starts card NNN, other lines starting with c are comments (the
' last one holding a TAB is the card's header line). Cards read: 700 start and end date (LINE2, LINE3,
' whole days), output folder; 705 pollutants (field 3: multiplier to lb); 710 land types and their series
' files (columns flow in/step per acre, AGWI, one per 705 pollutant); 715 sites (BMPTYPE, DArea, NUMUNIT,
' DDAREA; JUNCTION rows are no sites); 765 removal fraction per site, one column per 705 pollutant; 790 land
' rows (LANDTYPE, AREA, DS); 795 site routing (DS); 800 MaxRuns; 805 ConstantCost and CostExponent per site,
' found by name in its header line; 810 NUMUNIT FROM, TO, STEP per site; 815 assessment factors (site,
' FactorGroup = 705 pollutant or -1 for flow, FactorName).
' Model: a land row's series is its file's column times its area (times the 705 multiplier); it drains to its
' DS site and on down to junction 1000. A site with n units treats the share min(1, n * DDAREA / DArea) of
' what reaches it and takes out its 765 fraction of that share; flow passes unchanged. Percent remaining of a
' factor = 100 * its sum at its site over the card 700 period with the units / the same with no units.
' A site's cost is ConstantCost * n ^ CostExponent (none for no units); cost categories are the BMPTYPEs.
' Option 1 tries the card 810 grid, or MaxRuns points evenly spread over it; the best are those that leave
' less percent (of the first factor) than every cheaper one.
' Layouts (TAB separated; N factors, C categories):
'   AllSolutions.out, BestSolutions.out:
'     <N> <C>
'     SolutionID TotalCost TotalSurfaceArea TotalExcavation TotalSoilStorVol X5 X6 <site>_<FactorName>_1... <BMPTYPE>... <site>_NUMUNIT...
'     <id> <cost> 0 0 0 0 0 <percent remaining>... <category cost>... <units>...   (fields 3 to 7 are not modelled)
'   CECurve_Solutions.out (line 1 has no TAB, so the reader counts the _1 columns as its factors):
'     Solutions of <inp>
'     SolutionID Solution# TotalCost <site>_<FactorName>_1... <site>_NUMUNIT...
'     <id> <id> <cost> <percent remaining>... <units as in BestSolutions.out>...
'   BestPop<k>_Junction_1000.out: an atcTimeseriesSUSTAIN file, columns Mass_out_<p> for each 705 pollutant p:
'     lb per step leaving junction 1000.
'   Init_Eval.out (units of card 715), PostDev_Eval.out (no units):
'     <title>
'     Assessment point results
'     <site> <FactorName less _%> <annual average: lb/yr, flow ft3/yr> <total cost>   (rows by site, then 815 order)
Imports atcData

Module Program
    Private pInp As String
    Private pCards As New Dictionary(Of String, List(Of String()))
    Private pHeaders As New Dictionary(Of String, String())
    Private pOutput As String
    Private pSites As New List(Of String())
    Private pTypes As New List(Of String)
    Private pLoads As New List(Of Double()()) ' per 790 row, per column (0 flow, p pollutant): values in the period
    Private pDates() As Double ' start, then the end of each step
    Private pWatershed As Integer
    Private pAcres As Double

    Function Main(ByVal aArgs() As String) As Integer
        Try
            pInp = aArgs(1)
            ReadInp()
            Select Case aArgs(0)
                Case "1" : Optimize()
                Case "2"
                    WriteEval("Init_Eval.out", StartUnits(), "with the units of card 715")
                    WriteEval("PostDev_Eval.out", New Dictionary(Of String, Integer), "with no units")
                Case "3" : Evaluate(aArgs(aArgs.Length - 1).Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
                Case Else : Throw New ArgumentException("Unknown option " & aArgs(0))
            End Select
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("SUSTAINOPT: " & ex.ToString)
            Return 1
        End Try
    End Function

    Private Sub ReadInp()
        Dim lCard As String = ""
        For Each lLine As String In IO.File.ReadAllLines(pInp)
            If lLine.Length > 3 AndAlso lLine(0) = "c"c AndAlso lLine.Substring(1, 3).All(AddressOf Char.IsDigit) Then
                lCard = lLine.Substring(1, 3)
                pCards(lCard) = New List(Of String())
            ElseIf lLine.StartsWith("c", StringComparison.OrdinalIgnoreCase) Then
                If lLine.Contains(vbTab) AndAlso lCard.Length > 0 Then pHeaders(lCard) = lLine.Split(vbTab)
            ElseIf lLine.Trim.Length > 0 AndAlso lCard.Length > 0 Then
                pCards(lCard).Add(lLine.Split(vbTab))
            End If
        Next
        Dim l700 As List(Of String()) = pCards("700")
        Dim lStart As Double = New Date(CInt(l700(1)(0)), CInt(l700(1)(1)), CInt(l700(1)(2))).ToOADate
        Dim lEnd As Double = New Date(CInt(l700(2)(0)), CInt(l700(2)(1)), CInt(l700(2)(2))).AddDays(1).ToOADate
        pOutput = l700(3)(4)
        IO.Directory.CreateDirectory(pOutput)

        Dim lFiles As New Dictionary(Of String, atcTimeseriesSUSTAIN.atcTimeseriesSUSTAIN)
        For Each lRow As String() In pCards("710")
            lFiles(lRow(0)) = New atcTimeseriesSUSTAIN.atcTimeseriesSUSTAIN
            If Not lFiles(lRow(0)).Open(lRow(3)) Then Throw New IO.FileNotFoundException("Land timeseries not found", lRow(3))
        Next
        Dim lFirst As Integer = 0, lLast As Integer = 0
        With lFiles.Values.First
            pWatershed = .WatershedNumber
            Dim lDates() As Double = .DataSets(0).Dates.Values
            For lIndex As Integer = 1 To lDates.Length - 1
                If lDates(lIndex) > lStart + 0.00001 AndAlso lDates(lIndex) < lEnd + 0.00001 Then
                    If lFirst = 0 Then lFirst = lIndex
                    lLast = lIndex
                End If
            Next
            If lFirst = 0 Then Throw New ApplicationException("No land timeseries values in the card 700 period")
            pDates = lDates.Skip(lFirst - 1).Take(lLast - lFirst + 2).ToArray
        End With
        For Each lRow As String() In pCards("790")
            Dim lColumns(pCards("705").Count)() As Double
            pAcres += Num(lRow(2))
            For lColumn As Integer = 0 To lColumns.Length - 1
                Dim lFactor As Double = Num(lRow(2)) * If(lColumn = 0, 1, Num(pCards("705")(lColumn - 1)(2)))
                lColumns(lColumn) = lFiles(lRow(1)).DataSets(If(lColumn = 0, 0, lColumn + 1)).Values.Skip(lFirst).Take(lLast - lFirst + 1).Select(Function(aValue) aValue * lFactor).ToArray
            Next
            pLoads.Add(lColumns)
        Next
        For Each lRow As String() In pCards("715")
            If lRow(2).ToUpper <> "JUNCTION" Then
                pSites.Add(lRow)
                If Not pTypes.Contains(lRow(2)) Then pTypes.Add(lRow(2))
            End If
        Next
    End Sub

    Private Function Num(ByVal aText As String) As Double
        Dim lValue As Double
        Double.TryParse(aText, lValue)
        Return lValue
    End Function

    ''' <summary>The row of card aCard whose first field is aSite; Nothing when there is none.</summary>
    Private Function Row(ByVal aCard As String, ByVal aSite As String) As String()
        If Not pCards.ContainsKey(aCard) Then Return Nothing
        Return pCards(aCard).FirstOrDefault(Function(aRow) aRow(0) = aSite)
    End Function

    Private Function StartUnits() As Dictionary(Of String, Integer)
        Return pSites.ToDictionary(Function(aSite) aSite(0), Function(aSite) CInt(Num(aSite(4))))
    End Function

    ''' <summary>Share of each land row's column aColumn (keyed by 790 row index) that leaves aSite.</summary>
    Private Function Shares(ByVal aSite As String, ByVal aUnits As Dictionary(Of String, Integer), ByVal aColumn As Integer) As Dictionary(Of Integer, Double)
        Dim lShares As New Dictionary(Of Integer, Double)
        For lRow As Integer = 0 To pCards("790").Count - 1
            If pCards("790")(lRow)(3) = aSite Then lShares(lRow) = 1
        Next
        For Each lUpstream As String() In pCards("795").Where(Function(aRow) aRow(2) = aSite)
            For Each lShare As KeyValuePair(Of Integer, Double) In Shares(lUpstream(0), aUnits, aColumn)
                Dim lOld As Double
                lShares.TryGetValue(lShare.Key, lOld)
                lShares(lShare.Key) = lOld + lShare.Value
            Next
        Next
        Dim lSite As String() = Row("715", aSite)
        Dim lRemoval As String() = Row("765", aSite)
        Dim lUnits As Integer
        If aColumn > 0 AndAlso lRemoval IsNot Nothing AndAlso aColumn < lRemoval.Length AndAlso aUnits.TryGetValue(aSite, lUnits) AndAlso Num(lSite(3)) > 0 Then
            Dim lKeep As Double = 1 - Math.Min(1, lUnits * Num(lSite(5)) / Num(lSite(3))) * Num(lRemoval(aColumn))
            For Each lRow As Integer In lShares.Keys.ToList
                lShares(lRow) *= lKeep
            Next
        End If
        Return lShares
    End Function

    ''' <summary>Column aColumn leaving aSite with aUnits, one value per step of the period.</summary>
    Private Function Load(ByVal aSite As String, ByVal aUnits As Dictionary(Of String, Integer), ByVal aColumn As Integer) As Double()
        Dim lSeries(pDates.Length - 2) As Double
        For Each lShare As KeyValuePair(Of Integer, Double) In Shares(aSite, aUnits, aColumn)
            Dim lLand() As Double = pLoads(lShare.Key)(aColumn)
            For lIndex As Integer = 0 To lSeries.Length - 1
                lSeries(lIndex) += lShare.Value * lLand(lIndex)
            Next
        Next
        Return lSeries
    End Function

    Private Function Percent(ByVal aFactor As String(), ByVal aUnits As Dictionary(Of String, Integer)) As Double
        Dim lColumn As Integer = Math.Max(0, CInt(Num(aFactor(1))))
        Dim lWithout As Double = Load(aFactor(0), New Dictionary(Of String, Integer), lColumn).Sum
        Return Math.Round(If(lWithout = 0, 100, 100 * Load(aFactor(0), aUnits, lColumn).Sum / lWithout), 4)
    End Function

    ''' <summary>Cost of each BMPTYPE of pTypes.</summary>
    Private Function Costs(ByVal aUnits As Dictionary(Of String, Integer)) As Double()
        Dim lCosts(pTypes.Count - 1) As Double
        For Each lSite As String() In pSites
            Dim lCost As String() = Row("805", lSite(0))
            Dim lUnits As Integer
            If lCost IsNot Nothing AndAlso aUnits.TryGetValue(lSite(0), lUnits) AndAlso lUnits > 0 Then
                Dim lHeader As List(Of String) = pHeaders("805").Select(Function(aName) aName.ToLower).ToList
                Dim lExponent As Double = If(lHeader.Contains("costexponent"), Num(lCost(lHeader.IndexOf("costexponent"))), 1)
                lCosts(pTypes.IndexOf(lSite(2))) += Math.Round(Num(lCost(lHeader.IndexOf("constantcost"))) * lUnits ^ lExponent, 2)
            End If
        Next
        Return lCosts
    End Function

    Private Function FactorHeaders() As IEnumerable(Of String)
        Return pCards("815").Select(Function(aFactor) aFactor(0) & "_" & aFactor(8) & "_1")
    End Function

    Private Sub Optimize()
        Dim lGrid As List(Of String()) = If(pCards.ContainsKey("810"), pCards("810"), New List(Of String()))
        Dim lSteps As List(Of Double) = lGrid.Select(Function(aRow) Math.Floor((Num(aRow(3)) - Num(aRow(2))) / Num(aRow(4))) + 1).ToList
        Dim lCount As Double = lSteps.Aggregate(1.0, Function(aProduct, aSteps) aProduct * aSteps)
        Dim lTries As Integer = CInt(Math.Min(lCount, Math.Max(2, Num(pCards("800")(0)(3)))))
        Dim lAll As New List(Of Tuple(Of Double, Double, String)) ' cost, percent of the first factor, line
        For lTry As Integer = 0 To lTries - 1
            Dim lIndex As Double = If(lTries = 1, 0, Math.Round(lTry * (lCount - 1) / (lTries - 1)))
            Dim lUnits As Dictionary(Of String, Integer) = StartUnits()
            For lSite As Integer = 0 To lGrid.Count - 1
                lUnits(lGrid(lSite)(0)) = CInt(Num(lGrid(lSite)(2)) + (lIndex Mod lSteps(lSite)) * Num(lGrid(lSite)(4)))
                lIndex = Math.Floor(lIndex / lSteps(lSite))
            Next
            Dim lCosts() As Double = Costs(lUnits)
            Dim lPercents As List(Of Double) = pCards("815").Select(Function(aFactor) Percent(aFactor, lUnits)).ToList
            Dim lFields As IEnumerable(Of Object) = New Object() {lTry + 1, lCosts.Sum, 0, 0, 0, 0, 0}.Concat(lPercents.Cast(Of Object)).Concat(lCosts.Cast(Of Object)).Concat(pSites.Select(Function(aSite) CObj(lUnits(aSite(0)))))
            lAll.Add(Tuple.Create(lCosts.Sum, lPercents.FirstOrDefault, String.Join(vbTab, lFields) & vbCrLf))
        Next
        Dim lHeader As String = pCards("815").Count & vbTab & pTypes.Count & vbCrLf & String.Join(vbTab, _
            {"SolutionID", "TotalCost", "TotalSurfaceArea", "TotalExcavation", "TotalSoilStorVol", "X5", "X6"}.Concat(FactorHeaders).Concat(pTypes).Concat(pSites.Select(Function(aSite) aSite(0) & "_NUMUNIT"))) & vbCrLf
        IO.File.WriteAllText(IO.Path.Combine(pOutput, "AllSolutions.out"), lHeader & String.Concat(lAll.Select(Function(aSolution) aSolution.Item3)))
        Dim lBest As New Text.StringBuilder(lHeader)
        Dim lLeast As Double = Double.MaxValue
        For Each lSolution As Tuple(Of Double, Double, String) In lAll.OrderBy(Function(aSolution) aSolution.Item1).ThenBy(Function(aSolution) aSolution.Item2)
            If lSolution.Item2 < lLeast Then
                lLeast = lSolution.Item2
                lBest.Append(lSolution.Item3)
            End If
        Next
        IO.File.WriteAllText(IO.Path.Combine(pOutput, "BestSolutions.out"), lBest.ToString)
    End Sub

    Private Sub Evaluate(ByVal aIds() As String)
        Dim lLines() As String = IO.File.ReadAllLines(IO.Path.Combine(pOutput, "BestSolutions.out"))
        Dim lHeader() As String = lLines(1).Split(vbTab)
        Dim lUnitColumns As List(Of Integer) = Enumerable.Range(0, lHeader.Length).Where(Function(aColumn) lHeader(aColumn).EndsWith("_NUMUNIT")).ToList
        Dim lText As New Text.StringBuilder("Solutions of " & IO.Path.GetFileName(pInp) & vbCrLf & String.Join(vbTab, _
            {"SolutionID", "Solution#", "TotalCost"}.Concat(FactorHeaders).Concat(lUnitColumns.Select(Function(aColumn) lHeader(aColumn)))) & vbCrLf)
        For lK As Integer = 1 To aIds.Length
            Dim lId As String = aIds(lK - 1)
            Dim lFields() As String = lLines.Skip(2).Select(Function(aLine) aLine.Split(vbTab)).FirstOrDefault(Function(aFields) aFields(0).Trim = lId)
            If lFields Is Nothing Then Continue For
            Dim lUnits As Dictionary(Of String, Integer) = StartUnits()
            For Each lColumn As Integer In lUnitColumns
                lUnits(lHeader(lColumn).Substring(0, lHeader(lColumn).Length - 8)) = CInt(lFields(lColumn))
            Next
            lText.Append(String.Join(vbTab, {lId, lId, CStr(Costs(lUnits).Sum)}.Concat(pCards("815").Select(Function(aFactor) CStr(Percent(aFactor, lUnits)))).Concat(lUnitColumns.Select(Function(aColumn) lFields(aColumn)))) & vbCrLf)

            Dim lWriter As New atcTimeseriesSUSTAIN.atcTimeseriesSUSTAIN With {.WatershedNumber = pWatershed, .WatershedAcres = pAcres}
            Dim lDates As New atcTimeseries(Nothing) With {.Values = pDates}
            For lPollutant As Integer = 1 To pCards("705").Count
                Dim lTs As New atcTimeseries(Nothing) With {.Dates = lDates, .Values = {Double.NaN}.Concat(Load("1000", lUnits, lPollutant)).ToArray}
                lTs.Attributes.SetValue("Constituent", "Mass_out_" & lPollutant)
                lWriter.AddDataSet(lTs)
            Next
            lWriter.Save(IO.Path.Combine(pOutput, "BestPop" & lK & "_Junction_1000.out"))
        Next
        IO.File.WriteAllText(IO.Path.Combine(pOutput, "CECurve_Solutions.out"), lText.ToString)
    End Sub

    Private Sub WriteEval(ByVal aFileName As String, ByVal aUnits As Dictionary(Of String, Integer), ByVal aTitle As String)
        Dim lYears As Double = (pDates.Last - pDates(0)) / 365.25
        Dim lText As New Text.StringBuilder("Loads of " & IO.Path.GetFileName(pInp) & " " & aTitle & vbCrLf & "Assessment point results" & vbCrLf)
        For Each lFactor As String() In pCards("815").OrderBy(Function(aFactor) Num(aFactor(0)))
            Dim lColumn As Integer = Math.Max(0, CInt(Num(lFactor(1))))
            Dim lAnnual As Double = Load(lFactor(0), aUnits, lColumn).Sum / lYears * If(lColumn = 0, 43560 / 12, 1)
            lText.Append(String.Join(vbTab, lFactor(0), lFactor(8).Replace("_%", ""), Math.Round(lAnnual, 4), Costs(aUnits).Sum) & vbCrLf)
        Next
        IO.File.WriteAllText(IO.Path.Combine(pOutput, aFileName), lText.ToString)
    End Sub
End Module
