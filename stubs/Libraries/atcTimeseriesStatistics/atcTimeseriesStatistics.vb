' Stand-in for atcTimeseriesStatistics.atcTimeseriesStatistics, an outside library that can't be had here.
' Written from this project's calls only. After InitializeShared, a series' Attributes answer the
' statistics the project asks for, computed from values 1 to numValues with NaN values left out:
' Count, Sum, Mean, Min, Max, GeoMean (of the values above 0) and SumAnnual (Sum per 365.25 days of
' the series' span). Min, Max, Mean and GeoMean are NaN when no value counts.
Imports atcData

Namespace atcTimeseriesStatistics
    Public Class atcTimeseriesStatistics
        Public Shared Sub InitializeShared()
            With atcDataAttributes.Calculators
                .Item("Count") = Function(aTs As atcTimeseries) ValuesOf(aTs).Count
                .Item("Sum") = Function(aTs As atcTimeseries) ValuesOf(aTs).Sum
                .Item("Mean") = Function(aTs As atcTimeseries) Mean(ValuesOf(aTs))
                .Item("Min") = Function(aTs As atcTimeseries) If(ValuesOf(aTs).Count = 0, Double.NaN, ValuesOf(aTs).Min)
                .Item("Max") = Function(aTs As atcTimeseries) If(ValuesOf(aTs).Count = 0, Double.NaN, ValuesOf(aTs).Max)
                .Item("GeoMean") = Function(aTs As atcTimeseries) 10 ^ Mean(ValuesOf(aTs).Where(Function(aValue) aValue > 0).Select(Function(aValue) Math.Log10(aValue)))
                .Item("SumAnnual") = Function(aTs As atcTimeseries) If(aTs.numValues = 0, Double.NaN, ValuesOf(aTs).Sum * 365.25 / (aTs.Dates.Value(aTs.numValues) - aTs.Dates.Value(0)))
            End With
        End Sub

        ''' <summary>The values of aTs that are not NaN.</summary>
        Private Shared Function ValuesOf(ByVal aTs As atcTimeseries) As List(Of Double)
            Dim lValues As New List(Of Double)
            For lIndex As Integer = 1 To aTs.numValues
                If Not Double.IsNaN(aTs.Value(lIndex)) Then lValues.Add(aTs.Value(lIndex))
            Next
            Return lValues
        End Function

        Private Shared Function Mean(ByVal aValues As IEnumerable(Of Double)) As Double
            If aValues.Any Then Return aValues.Average
            Return Double.NaN
        End Function
    End Class
End Namespace
