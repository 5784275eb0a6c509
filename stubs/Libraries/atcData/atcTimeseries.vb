' Stand-in for atcData.atcTimeseries, an outside library that can't be had here.
' Written from this project's calls only. Values are indexed 1 to numValues; index 0 is the slot
' before the first value (NaN). Dates is a series of the same length holding OLE Automation dates:
' Dates.Value(0) is the start and Dates.Value(i) the end of the interval of value i.
Namespace atcData
    Public Class atcTimeseries
        Private pValues() As Double
        Private pDates As atcTimeseries
        Private pAttributes As New atcDataAttributes
        Private pNeedToRead As Boolean
        ''' <summary>The source that reads the values again when needed; Nothing for a detached series.</summary>
        Friend Source As atcTimeseriesSource

        Public Sub New(ByVal aDataSource As atcTimeseriesSource)
            Source = aDataSource
            pAttributes.Owner = Me
        End Sub

        Public ReadOnly Property Attributes As atcDataAttributes
            Get
                Return pAttributes
            End Get
        End Property

        ''' <summary>Values dropped by ValuesNeedToBeRead are read again from the source before use.</summary>
        Private Sub EnsureRead()
            If pNeedToRead Then
                pNeedToRead = False
                Source.ReadData(Me)
            End If
        End Sub

        Public Property Dates As atcTimeseries
            Get
                EnsureRead()
                Return pDates
            End Get
            Set(ByVal value As atcTimeseries)
                pDates = value
            End Set
        End Property

        ''' <summary>Number of values; setting it resizes the values (kept where they fit) and the Dates.</summary>
        Public Property numValues As Integer
            Get
                EnsureRead()
                If pValues Is Nothing Then Return 0
                Return pValues.Length - 1
            End Get
            Set(ByVal value As Integer)
                EnsureRead()
                ReDim Preserve pValues(value)
                If pDates IsNot Nothing AndAlso pDates.numValues <> value Then pDates.numValues = value
            End Set
        End Property

        Public Property Value(ByVal aIndex As Integer) As Double
            Get
                EnsureRead()
                Return pValues(aIndex)
            End Get
            Set(ByVal value As Double)
                EnsureRead()
                pValues(aIndex) = value
            End Set
        End Property

        ''' <summary>The array of values itself, index 0 included.</summary>
        Public Property Values As Double()
            Get
                EnsureRead()
                Return pValues
            End Get
            Set(ByVal value As Double())
                pValues = value
            End Set
        End Property

        ''' <summary>
        ''' Setting True drops the values and dates of a series that has a source; they are read from
        ''' it again on next use. A detached series keeps its values and stays False.
        ''' </summary>
        Public Property ValuesNeedToBeRead As Boolean
            Get
                Return pNeedToRead
            End Get
            Set(ByVal value As Boolean)
                pNeedToRead = value AndAlso Source IsNot Nothing
                If pNeedToRead Then
                    pValues = Nothing
                    pDates = Nothing
                End If
            End Set
        End Property

        ''' <summary>Lets go of the values and dates.</summary>
        Public Sub Clear()
            pValues = Nothing
            pDates = Nothing
            pNeedToRead = False
        End Sub

        ''' <summary>A detached copy of values, dates and attributes.</summary>
        Public Function Clone() As atcTimeseries
            Dim lClone As atcTimeseries = NewLike(Me)
            lClone.pValues = CopyOf(Values)
            Return lClone
        End Function

        ''' <summary>A detached series with copies of aTs's attributes and dates and no values yet.</summary>
        Friend Shared Function NewLike(ByVal aTs As atcTimeseries) As atcTimeseries
            Dim lNew As New atcTimeseries(Nothing)
            lNew.Attributes.CopyFrom(aTs.Attributes)
            If aTs.Dates IsNot Nothing Then
                lNew.pDates = New atcTimeseries(Nothing)
                lNew.pDates.pValues = CopyOf(aTs.Dates.Values)
            End If
            Return lNew
        End Function

        Private Shared Function CopyOf(ByVal aArray() As Double) As Double()
            If aArray Is Nothing Then Return Nothing
            Return CType(aArray.Clone, Double())
        End Function

        ''' <summary>A copy of aTs whose values (index 0 included) are aOperation of aTs's and aOther's values, or of aTs's values and aNumber when aOther is Nothing.</summary>
        Private Shared Function Combine(ByVal aTs As atcTimeseries, ByVal aOther As atcTimeseries, ByVal aNumber As Double, ByVal aOperation As Func(Of Double, Double, Double)) As atcTimeseries
            Dim lResult As atcTimeseries = NewLike(aTs)
            Dim lCount As Integer = aTs.numValues
            ReDim lResult.pValues(lCount)
            For lIndex As Integer = 0 To lCount
                lResult.pValues(lIndex) = aOperation(aTs.Value(lIndex), If(aOther Is Nothing, aNumber, aOther.Value(lIndex)))
            Next
            Return lResult
        End Function

        Public Shared Operator +(ByVal aTs1 As atcTimeseries, ByVal aTs2 As atcTimeseries) As atcTimeseries
            Return Combine(aTs1, aTs2, 0, Function(a, b) a + b)
        End Operator

        Public Shared Operator *(ByVal aTs1 As atcTimeseries, ByVal aTs2 As atcTimeseries) As atcTimeseries
            Return Combine(aTs1, aTs2, 0, Function(a, b) a * b)
        End Operator

        Public Shared Operator *(ByVal aTs As atcTimeseries, ByVal aNumber As Double) As atcTimeseries
            Return Combine(aTs, Nothing, aNumber, Function(a, b) a * b)
        End Operator

        Public Shared Operator /(ByVal aTs As atcTimeseries, ByVal aNumber As Double) As atcTimeseries
            Return Combine(aTs, Nothing, aNumber, Function(a, b) a / b)
        End Operator
    End Class
End Namespace
