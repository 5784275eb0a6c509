' Stand-in for atcData.atcTimeseriesGroup, an outside library that can't be had here.
' Written from this project's calls only: an ordered list of timeseries, indexed from 0.
Namespace atcData
    Public Class atcTimeseriesGroup
        Implements IEnumerable(Of atcTimeseries)

        Private pList As New List(Of atcTimeseries)

        Public Sub Add(ByVal aTimeseries As atcTimeseries)
            pList.Add(aTimeseries)
        End Sub

        Public Sub AddRange(ByVal aGroup As atcTimeseriesGroup)
            pList.AddRange(aGroup.pList)
        End Sub

        Public Sub Clear()
            pList.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal aIndex As Integer) As atcTimeseries
            Get
                Return pList(aIndex)
            End Get
        End Property

        ''' <summary>
        ''' The series whose attribute aAttributeName equals aValue (numbers compared as numbers, other
        ''' values as text), in order; at most aLimit of them when aLimit is above 0.
        ''' </summary>
        Public Function FindData(ByVal aAttributeName As String, ByVal aValue As Object, Optional ByVal aLimit As Integer = 0) As atcTimeseriesGroup
            Dim lFound As New atcTimeseriesGroup
            For Each lTs As atcTimeseries In pList
                Dim lValue As Object = lTs.Attributes.GetValue(aAttributeName)
                If lValue IsNot Nothing AndAlso aValue IsNot Nothing AndAlso
                   If(IsNumeric(lValue) AndAlso IsNumeric(aValue), CDbl(lValue) = CDbl(aValue), lValue.ToString = aValue.ToString) Then
                    lFound.Add(lTs)
                    If lFound.Count = aLimit Then Exit For
                End If
            Next
            Return lFound
        End Function

        Public Function GetEnumerator() As IEnumerator(Of atcTimeseries) Implements IEnumerable(Of atcTimeseries).GetEnumerator
            Return pList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pList.GetEnumerator
        End Function
    End Class
End Namespace
