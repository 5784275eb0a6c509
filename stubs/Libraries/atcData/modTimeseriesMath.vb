' Stand-in for atcData.modTimeseriesMath, an outside library that can't be had here.
' Written from this project's calls only: making, combining and aggregating series. Dates are OLE
' Automation dates; a value's date is the end of its interval; NaN values are left out of aggregates.
Imports System.Globalization
Imports atcUtility

Namespace atcData
    Public Module modTimeseriesMath
        ''' <summary>Dates closer than this (under a second, in days) are the same.</summary>
        Private Const pTolerance As Double = 0.00001

        ''' <summary>Length in days of aTimeStep steps of aTimeUnit.</summary>
        Friend Function StepDays(ByVal aTimeUnit As atcTimeUnit, ByVal aTimeStep As Integer) As Double
            Select Case aTimeUnit
                Case atcTimeUnit.TUHour : Return aTimeStep / 24
                Case atcTimeUnit.TUDay : Return aTimeStep
            End Select
            Throw New ArgumentException("Time unit not handled: " & aTimeUnit.ToString)
        End Function

        ''' <summary>Time unit and number of units of a step aStepDays long: days when whole days, else hours.</summary>
        Friend Sub TimeStepOf(ByVal aStepDays As Double, ByRef aTimeUnit As atcTimeUnit, ByRef aTimeStep As Integer)
            Dim lHours As Integer = CInt(Math.Round(aStepDays * 24))
            If lHours Mod 24 = 0 Then
                aTimeUnit = atcTimeUnit.TUDay
                aTimeStep = lHours \ 24
            Else
                aTimeUnit = atcTimeUnit.TUHour
                aTimeStep = lHours
            End If
        End Sub

        ''' <summary>A number as the stand-in files write it: 6 significant digits, "NaN" for no value.</summary>
        Friend Function FormatValue(ByVal aValue As Double) As String
            Return aValue.ToString("G6", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A detached series of aCount zero values, aStep days apart from aStart (value 0 is NaN).</summary>
        Friend Function RegularSeries(ByVal aStart As Double, ByVal aCount As Integer, ByVal aStep As Double) As atcTimeseries
            Dim lTs As New atcTimeseries(Nothing)
            lTs.Dates = New atcTimeseries(Nothing)
            lTs.numValues = aCount
            For lIndex As Integer = 0 To aCount
                lTs.Dates.Value(lIndex) = aStart + lIndex * aStep
            Next
            lTs.Value(0) = Double.NaN
            Return lTs
        End Function

        ''' <summary>A series of zeros from aStartDate to aEndDate with steps of aTimeStep aTimeUnit (attributes tu and ts set).</summary>
        Public Function NewTimeseries(ByVal aStartDate As Double, ByVal aEndDate As Double, ByVal aTimeUnit As atcTimeUnit, ByVal aTimeStep As Integer) As atcTimeseries
            Dim lStep As Double = StepDays(aTimeUnit, aTimeStep)
            Dim lTs As atcTimeseries = RegularSeries(aStartDate, CInt(Math.Round((aEndDate - aStartDate) / lStep)), lStep)
            lTs.Attributes.SetValue("tu", aTimeUnit)
            lTs.Attributes.SetValue("ts", aTimeStep)
            Return lTs
        End Function

        ''' <summary>aSoFar and aValue combined by aTran (sum, max or min); a NaN side gives the other.</summary>
        Private Function Combine(ByVal aSoFar As Double, ByVal aValue As Double, ByVal aTran As atcTran) As Double
            If Double.IsNaN(aSoFar) Then Return aValue
            If Double.IsNaN(aValue) Then Return aSoFar
            Select Case aTran
                Case atcTran.TranMax : Return Math.Max(aSoFar, aValue)
                Case atcTran.TranMin : Return Math.Min(aSoFar, aValue)
                Case Else : Return aSoFar + aValue
            End Select
        End Function

        ''' <summary>
        ''' aTimeseries on steps of aTimeStep aTimeUnit: each new value combines (sum, max or min by
        ''' aTran) the values whose intervals end within its interval. Only whole new intervals are
        ''' made, from the first boundary at or after the start to the last at or before the end; an
        ''' interval holding no value is NaN. Example: 48 hourly values from midnight give 2 daily values.
        ''' </summary>
        Public Function Aggregate(ByVal aTimeseries As atcTimeseries, ByVal aTimeUnit As atcTimeUnit, ByVal aTimeStep As Integer, ByVal aTran As atcTran) As atcTimeseries
            Dim lStep As Double = StepDays(aTimeUnit, aTimeStep)
            Dim lDates As atcTimeseries = aTimeseries.Dates
            Dim lCount As Integer = aTimeseries.numValues
            Dim lStart As Double = Math.Ceiling(lDates.Value(0) / lStep - pTolerance) * lStep
            Dim lNewCount As Integer = CInt(Math.Floor((lDates.Value(lCount) - lStart) / lStep + pTolerance))
            Dim lResult As atcTimeseries = RegularSeries(lStart, lNewCount, lStep)
            For lIndex As Integer = 1 To lNewCount
                lResult.Value(lIndex) = Double.NaN
            Next
            For lIndex As Integer = 1 To lCount
                Dim lNewIndex As Integer = CInt(Math.Ceiling((lDates.Value(lIndex) - lStart) / lStep - pTolerance))
                If lNewIndex >= 1 AndAlso lNewIndex <= lNewCount Then
                    lResult.Value(lNewIndex) = Combine(lResult.Value(lNewIndex), aTimeseries.Value(lIndex), aTran)
                End If
            Next
            lResult.Attributes.CopyFrom(aTimeseries.Attributes)
            lResult.Attributes.SetValue("tu", aTimeUnit)
            lResult.Attributes.SetValue("ts", aTimeStep)
            Return lResult
        End Function

        ''' <summary>
        ''' One series holding every date of the series of aGroup, in order; values at the same date are
        ''' combined by aTran (max, min or sum). The start is the earliest start, the attributes those of
        ''' the first series. aFlag (False at every call) changes nothing.
        ''' </summary>
        Public Function MergeTimeseries(ByVal aGroup As atcTimeseriesGroup, ByVal aFlag As Boolean, ByVal aTran As atcTran) As atcTimeseries
            Dim lByDate As New SortedDictionary(Of Double, Double)
            Dim lStart As Double = Double.MaxValue
            For Each lTs As atcTimeseries In aGroup
                lStart = Math.Min(lStart, lTs.Dates.Value(0))
                For lIndex As Integer = 1 To lTs.numValues
                    Dim lDate As Double = Math.Round(lTs.Dates.Value(lIndex) * 86400) / 86400
                    Dim lSoFar As Double
                    If lByDate.TryGetValue(lDate, lSoFar) Then
                        lByDate(lDate) = Combine(lSoFar, lTs.Value(lIndex), aTran)
                    Else
                        lByDate.Add(lDate, lTs.Value(lIndex))
                    End If
                Next
            Next
            Dim lResult As New atcTimeseries(Nothing)
            lResult.Dates = New atcTimeseries(Nothing)
            lResult.numValues = lByDate.Count
            lResult.Dates.Value(0) = lStart
            lResult.Value(0) = Double.NaN
            Dim lNewIndex As Integer = 0
            For Each lPair As KeyValuePair(Of Double, Double) In lByDate
                lNewIndex += 1
                lResult.Dates.Value(lNewIndex) = lPair.Key
                lResult.Value(lNewIndex) = lPair.Value
            Next
            If aGroup.Count > 0 Then lResult.Attributes.CopyFrom(aGroup(0).Attributes)
            Return lResult
        End Function

        ''' <summary>DoMath("Add", args): the value-by-value sum of the series in the argument "Timeseries" (an atcTimeseriesGroup).</summary>
        Public Function DoMath(ByVal aOperationName As String, ByVal aArgs As atcDataAttributes) As atcTimeseries
            If aOperationName <> "Add" Then Throw New ArgumentException("Operation not handled: " & aOperationName)
            Dim lSum As atcTimeseries = Nothing
            For Each lTs As atcTimeseries In CType(aArgs.GetValue("Timeseries"), atcTimeseriesGroup)
                If lSum Is Nothing Then lSum = lTs.Clone Else lSum += lTs
            Next
            Return lSum
        End Function

        ''' <summary>The values of aTimeseries whose intervals end after aStartDate and at or before aEndDate, as a new series of aDataSource.</summary>
        Public Function SubsetByDate(ByVal aTimeseries As atcTimeseries, ByVal aStartDate As Double, ByVal aEndDate As Double, ByVal aDataSource As atcTimeseriesSource) As atcTimeseries
            Dim lDates As atcTimeseries = aTimeseries.Dates
            Dim lFirst As Integer = 1
            Dim lLast As Integer = aTimeseries.numValues
            While lFirst <= lLast AndAlso lDates.Value(lFirst) <= aStartDate + pTolerance
                lFirst += 1
            End While
            While lLast >= lFirst AndAlso lDates.Value(lLast) > aEndDate + pTolerance
                lLast -= 1
            End While
            Dim lResult As New atcTimeseries(aDataSource)
            lResult.Attributes.CopyFrom(aTimeseries.Attributes)
            lResult.Dates = New atcTimeseries(Nothing)
            lResult.numValues = lLast - lFirst + 1
            For lIndex As Integer = 0 To lResult.numValues
                lResult.Dates.Value(lIndex) = lDates.Value(lFirst - 1 + lIndex)
                lResult.Value(lIndex) = aTimeseries.Value(lFirst - 1 + lIndex)
            Next
            lResult.Value(0) = Double.NaN
            Return lResult
        End Function
    End Module
End Namespace
