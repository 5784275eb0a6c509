Imports MapWinUtility

''' <summary>
''' Item in list of solutions from SUSTAINOPT
''' </summary>
''' <remarks></remarks>
Public Class clsSolution
    Implements IComparable

    Public Parent As clsSolutions
    Public Fields() As String
    ''' <summary>
    ''' Sum of the amounts by which this row exceeds each limit, set only by
    ''' SolutionsMeetingTheMostCriteria and zero until then.
    ''' </summary>
    Public PercentDeficit As Double = 0

    Sub New(ByVal aParent As clsSolutions, ByVal aFields() As String)
        Me.Parent = aParent
        Me.Fields = aFields
    End Sub

    ''' <summary>
    ''' Interface required for atcData.Collection.Sort(IComparer s)
    ''' </summary>
    ''' <param name="obj">Other clsSolution to compare</param>
    ''' <returns>0 if the same, 1 if greater, -1 if less-than</returns>
    ''' <remarks></remarks>
    Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Orders rows by their total-cost column parsed as a number, using this row's parent
        ' column index for both rows, so both must come from the same file layout; non-numeric
        ' text makes Double.Parse throw.
        Return Double.Parse(Me.Fields(Me.Parent.TotalCostField)).CompareTo(Double.Parse(obj.Fields(Me.Parent.TotalCostField)))
    End Function

    Public Overrides Function ToString() As String
        If Me.Fields Is Nothing OrElse Me.Fields.Length = 0 Then
            Return "Empty"
        Else
            Return String.Join(" ", Me.Fields)
        End If
    End Function
End Class

''' <summary>
''' Collection of solutions computed by SUSTAINOPT
''' </summary>
''' <remarks></remarks>
Public Class clsSolutions

    Public FileName As String = ""
    ''' <summary>
    ''' Keys start as 0, -1, -2 … so each is unique on load; SortByCost later replaces them with
    ''' percent-remaining values.
    ''' </summary>
    Public Solutions As New atcUtility.atcCollection 'of clsSolution sorted by cost
    Public Headers() As String = Nothing

    Public SolutionIdField As Integer = 0
    Public TotalCostField As Integer = 1
    Public TotalSurfaceAreaField As Integer = 2
    Public TotalExcavationField As Integer = 3
    Public TotalSoilStorVolField As Integer = 4
    Public FirstPercentRemainingField As Integer = 7
    Public OptimizeConstituentPercentColumn As Integer
    Public FirstCostField As Integer = -1
    Public FirstNumUnitsField As Integer = -1

    Public NumConstituents As Integer = 0
    Public NumBMPCategories As Integer = 0
    Public NumBMPs As Integer = 0

    Private pSorted As Boolean = False

    Sub New(ByVal aSolutionFileName As String, ByVal aOptimizeConstituent As String)
        Dim lineNumber As Integer = 1
        Try
            FileName = aSolutionFileName
            For Each lLine As String In atcUtility.modFile.LinesInFile(aSolutionFileName)
                Select Case lineNumber
                    Case 1
                        Dim lNumbers() As String = lLine.Split(vbTab)
                        If lNumbers.Length > 1 Then
                            ' Uses And, not AndAlso, so both TryParse calls run; for a line
                            ' "3<tab>5", FirstCostField is 10 and FirstNumUnitsField is 15.
                            If Integer.TryParse(lNumbers(0), NumConstituents) And Integer.TryParse(lNumbers(1), NumBMPCategories) Then
                                FirstCostField = 7 + NumConstituents
                                FirstNumUnitsField = 7 + NumConstituents + NumBMPCategories
                            End If
                        End If
                    Case 2 'Optional header line
                        Headers = lLine.Split(vbTab)
                        If Headers(1) = "Solution#" Then
                            'New solution file has a header line
                            SolutionIdField = 1
                            TotalCostField = 2
                            TotalSurfaceAreaField = -1
                            TotalExcavationField = -1
                            TotalSoilStorVolField = -1
                            FirstPercentRemainingField = 3
                            OptimizeConstituentPercentColumn = FirstPercentRemainingField
                            Dim column As Integer = FirstPercentRemainingField
                            NumConstituents = 0 'counted from the headers, not added to the count of line 1
                            ' Every column ending in "_1" counts as a constituent, and the last
                            ' one whose name contains the optimize constituent wins; if none
                            ' matches, the column stays at 3. Example headers x, Solution#, Cost,
                            ' TSS_1, TP_1, BR_NUMUNIT with "TP" give NumConstituents 2, column 4,
                            ' NumBMPs 1 and FirstNumUnitsField 5.
                            Do While column < Headers.Length
                                If Headers(column).EndsWith("_1") Then
                                    NumConstituents += 1
                                    If Headers(column).Contains(aOptimizeConstituent) Then
                                        OptimizeConstituentPercentColumn = column
                                    End If 'lOptimizeConstituentPercentColumn not found
                                ElseIf Headers(column).EndsWith("_NUMUNIT") Then
                                    NumBMPs += 1
                                End If
                                column += 1
                            Loop
                            FirstNumUnitsField = NumConstituents + 3
                        Else
                            'Old solution file was missing the solution# header(field 0) and included a true first field that was always 0
                            OptimizeConstituentPercentColumn = FirstPercentRemainingField
                            For Each lItem As String In Headers
                                If lItem.EndsWith("_NUMUNIT") Then
                                    NumBMPs += 1
                                End If
                            Next
                        End If
                    Case Else
                        Dim lSolution As New clsSolution(Me, lLine.Split(vbTab))
                        ' Rows too short to reach the optimize column, or with a non-numeric cost,
                        ' are dropped, so the first accepted row gets key 0, the next -1, and so
                        ' on.
                        If lSolution.Fields.Length > OptimizeConstituentPercentColumn Then
                            If IsNumeric(lSolution.Fields(TotalCostField)) Then
                                Solutions.Add(-Solutions.Count, lSolution)
                            End If
                        End If
                End Select
                lineNumber += 1
            Next
        Catch lExc As Exception
            ' Any exception ends reading, but the solutions added so far are kept.
            Logger.Msg("Stopped reading '" & aSolutionFileName & "' at line " & lineNumber & ": " & lExc.Message)
        End Try
    End Sub

    Private Sub SortByCost()
        'Add a fraction to duplicate percent remaining so Collection will sort without rejecting duplicate keys
        Dim lPercentOld As Single
        Dim lSolutionTmp As clsSolution
        ' Each parsed percent is nudged upward until it collides with no current key. Those keys
        ' include the unprocessed negative load keys and key 0 of the first row, so a 0 percent
        ' may become 0.0001. Two rows at 12.5 end up as 12.5 for the higher index and 12.5001 for
        ' the other. Rows whose percent does not parse keep their negative load key.
        For lSolutionNum As Integer = Solutions.Count - 1 To 0 Step -1
            lSolutionTmp = Solutions.ItemByIndex(lSolutionNum)
            If Single.TryParse(lSolutionTmp.Fields(OptimizeConstituentPercentColumn), lPercentOld) Then
                While Solutions.Keys.Contains(lPercentOld)
                    lPercentOld += 0.0001
                End While
                Solutions.Keys(lSolutionNum) = lPercentOld
            End If
        Next
        ' Values are ordered through CompareTo, so from cheapest to most expensive;
        ' MinCostUnderPercent depends on each key staying paired with its solution.
        Solutions.SortByValue()
        pSorted = True
    End Sub

    ''' <summary>
    ''' Because the collection is in cost order, the first key within [min, max] is the cheapest
    ''' acceptable row. Otherwise it returns the row with the lowest key above the range, starting
    ''' from the cheapest row. With keys 40, 30, 20 in cost order and a max of 10, it returns the
    ''' row with 20.
    ''' </summary>
    Public Function MinCostUnderPercent(ByVal aMaxPercentRemaining As Single, _
                                        Optional ByVal aMinPercentRemaining As Single = 0) As clsSolution
        If Solutions Is Nothing OrElse Solutions.Count = 0 Then
            Throw New ApplicationException("No solutions found in SUSTAINOPT output. (MinCostUnderPercent)")
        Else
            ' Keys are rewritten only on the first call.
            If Not pSorted Then SortByCost()
            Dim lMsg As String = "Solutions.Count = " & Solutions.Count
            Dim lBestPercent As Single = Solutions.Keys(0)
            Dim lBestSolution As clsSolution = Solutions.Item(0)
            Try
                For lSolutionNum As Integer = 0 To Solutions.Count - 1
                    If Solutions.Keys(lSolutionNum) >= aMinPercentRemaining Then
                        If Solutions.Keys(lSolutionNum) <= aMaxPercentRemaining Then
                            'This solution is within the acceptable range
                            Return Solutions.Item(lSolutionNum)
                        Else
                            If Solutions.Keys(lSolutionNum) < lBestPercent Then
                                'This solution is closer to meeting our goal than previous
                                lBestPercent = Solutions.Keys(lSolutionNum)
                                lBestSolution = Solutions.Item(lSolutionNum)
                            End If
                        End If
                    End If
                Next
                'Could not find a solution within Min and Max range, so return closest one
                Return lBestSolution
            Catch ex As Exception
                Logger.Msg(lMsg & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error finding minumum cost solution")
                Return Nothing
            End Try
        End If
    End Function

    Public Function PickSolutionsEvenlySpacedByPercent(ByVal aNumDesired As Integer, _
                                              ByVal aFromPercent As Double, _
                                              ByVal aToPercent As Double) As Generic.List(Of clsSolution)
        'Pick up to NumDesired solutions between FromPercent and ToPercent
        'spaced by useful percent reduction 
        'example pick_pctrem_solutions(solutions, 4, 1, 40)
        'returns solutions 70, 50, 40, and 1

        Dim lUniqueSolutions As New System.Collections.Generic.List(Of clsSolution)
        ' Returns every row in the collection's current order without applying the percent range.
        If aNumDesired >= Solutions.Count Then
            'Requesting all or more solutions than total found
            For Each lSolution As clsSolution In Solutions
                lUniqueSolutions.Add(lSolution)
            Next
        Else
            Select Case aNumDesired
                Case Is < 1
                    'We don't want any solutions
                Case 1
                    ' A single request uses only the upper percent, with the lower bound left at
                    ' its default of 0.
                    lUniqueSolutions.Add(MinCostUnderPercent(aToPercent))
                Case Else
                    ' For 4 solutions from 1 to 40 the increment is 13, so targets are 1, 14, 27
                    ' and 40, each searched in the window [target - 13, target]. The fallback in
                    ' MinCostUnderPercent can return the same row for several targets; Contains
                    ' uses reference equality and keeps only one copy.
                    Dim lIncrement As Double = (aToPercent - aFromPercent) / (aNumDesired - 1)
                    For SolutionNum As Integer = 0 To aNumDesired - 1
                        Dim lDesiredPercent As Double = aFromPercent + SolutionNum * lIncrement
                        Dim lSolution As clsSolution = MinCostUnderPercent(lDesiredPercent, lDesiredPercent - lIncrement)
                        Logger.Dbg("Seeking " & lDesiredPercent & "% Found solution #" & lSolution.Fields(0) & " " & lSolution.Fields(OptimizeConstituentPercentColumn) & "%")
                        If Not lUniqueSolutions.Contains(lSolution) Then lUniqueSolutions.Add(lSolution)
                    Next
            End Select
        End If
        Return lUniqueSolutions
    End Function

    Public Function SolutionsMeetingTheMostCriteria(ByVal aMaxPercentsRemaining As Generic.List(Of Double)) As Generic.List(Of clsSolution)
        Dim lSolutionsMeetingMost As New Generic.List(Of clsSolution)
        Dim lMaxNumMet As Integer = 0
        ' Orders by cost without re-keying, so rows are visited cheapest first and the result list
        ' stays in ascending cost order.
        Solutions.SortByValue()
        For Each lSolution As clsSolution In Solutions
            lSolution.PercentDeficit = 0
            Dim lNumMet As Integer = 0
            For lItemNum As Integer = 0 To aMaxPercentsRemaining.Count - 1
                Dim lSolutionPercent As Single
                ' Limit i is compared with percent column FirstPercentRemainingField + i, so the
                ' limits must follow the file's constituent column order; a cell that does not
                ' parse counts neither as met nor as deficit.
                If Single.TryParse(lSolution.Fields(FirstPercentRemainingField + lItemNum), lSolutionPercent) Then
                    ' A row at 30 against a limit of 25 adds 5 to its deficit; a row at 20 counts
                    ' as met.
                    Dim lPercentDeficit As Double = lSolutionPercent - aMaxPercentsRemaining(lItemNum)
                    If lPercentDeficit > 0 Then
                        lSolution.PercentDeficit += lPercentDeficit
                    Else
                        lNumMet += 1
                    End If
                End If
            Next
            ' A row meeting more limits than any earlier row discards the earlier candidates; ties
            ' are appended.
            If lNumMet > lMaxNumMet Then
                lSolutionsMeetingMost.Clear()
                lMaxNumMet = lNumMet
            End If
            If lNumMet = lMaxNumMet Then
                lSolutionsMeetingMost.Add(lSolution)
            End If
        Next
        Logger.Dbg("Found " & lSolutionsMeetingMost.Count & " of " _
                   & Solutions.Count & " solutions meeting " & lMaxNumMet _
                   & " of " & aMaxPercentsRemaining.Count & " criteria.")
        Return lSolutionsMeetingMost
    End Function
End Class
