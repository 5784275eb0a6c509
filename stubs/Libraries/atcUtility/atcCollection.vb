' Stand-in for atcUtility.atcCollection, an outside library that can't be had here.
' Written from this project's calls only: an ordered list of values with a parallel list of keys.
Namespace atcUtility
    Public Class atcCollection
        Implements IEnumerable

        Private pKeys As New List(Of Object)
        Private pValues As New List(Of Object)

        ''' <summary>Adds a value without a key of its own: the value stands as its key.</summary>
        Public Function Add(ByVal aValue As Object) As Integer
            pKeys.Add(aValue)
            pValues.Add(aValue)
            Return pValues.Count - 1
        End Function

        ''' <summary>Adds a keyed value; a key already present raises an exception.</summary>
        Public Function Add(ByVal aKey As Object, ByVal aValue As Object) As Integer
            If pKeys.Contains(aKey) Then Throw New ArgumentException("Key already in collection: " & CStr(aKey))
            pKeys.Add(aKey)
            pValues.Add(aValue)
            Return pValues.Count - 1
        End Function

        Public Sub Insert(ByVal aIndex As Integer, ByVal aKey As Object, ByVal aValue As Object)
            If pKeys.Contains(aKey) Then Throw New ArgumentException("Key already in collection: " & CStr(aKey))
            pKeys.Insert(aIndex, aKey)
            pValues.Insert(aIndex, aValue)
        End Sub

        Public Sub Clear()
            pKeys.Clear()
            pValues.Clear()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return pValues.Count
            End Get
        End Property

        Default Public Property Item(ByVal aIndex As Integer) As Object
            Get
                Return pValues(aIndex)
            End Get
            Set(ByVal value As Object)
                pValues(aIndex) = value
            End Set
        End Property

        Public ReadOnly Property Keys() As List(Of Object)
            Get
                Return pKeys
            End Get
        End Property

        ''' <summary>The value stored under the key; Nothing when the key is absent. Setting an absent key adds it.</summary>
        Public Property ItemByKey(ByVal aKey As Object) As Object
            Get
                Dim lIndex As Integer = IndexFromKey(aKey)
                If lIndex < 0 Then Return Nothing
                Return pValues(lIndex)
            End Get
            Set(ByVal value As Object)
                Dim lIndex As Integer = IndexFromKey(aKey)
                If lIndex < 0 Then Add(aKey, value) Else pValues(lIndex) = value
            End Set
        End Property

        Public Function ItemByIndex(ByVal aIndex As Integer) As Object
            Return pValues(aIndex)
        End Function

        Public Function IndexFromKey(ByVal aKey As Object) As Integer
            Return pKeys.IndexOf(aKey)
        End Function

        Public Function IndexOf(ByVal aValue As Object) As Integer
            Return pValues.IndexOf(aValue)
        End Function

        Public Function Contains(ByVal aValue As Object) As Boolean
            Return pValues.Contains(aValue)
        End Function

        Public Sub Remove(ByVal aValue As Object)
            Dim lIndex As Integer = pValues.IndexOf(aValue)
            If lIndex >= 0 Then RemoveAt(lIndex)
        End Sub

        Public Sub RemoveByKey(ByVal aKey As Object)
            Dim lIndex As Integer = pKeys.IndexOf(aKey)
            If lIndex >= 0 Then RemoveAt(lIndex)
        End Sub

        Private Sub RemoveAt(ByVal aIndex As Integer)
            pKeys.RemoveAt(aIndex)
            pValues.RemoveAt(aIndex)
        End Sub

        ''' <summary>Adds aIncrement to the number under aKey, starting from 0 when the key is absent.</summary>
        Public Sub Increment(ByVal aKey As Object, Optional ByVal aIncrement As Double = 1)
            Dim lIndex As Integer = IndexFromKey(aKey)
            If lIndex < 0 Then Add(aKey, aIncrement) Else pValues(lIndex) = CDbl(pValues(lIndex)) + aIncrement
        End Sub

        ''' <summary>Sorts by key, keeping each value with its key.</summary>
        Public Sub Sort()
            SortBy(pKeys)
        End Sub

        ''' <summary>Sorts by value, keeping each key with its value.</summary>
        Public Sub SortByValue()
            SortBy(pValues)
        End Sub

        Private Sub SortBy(ByVal aSortOn As List(Of Object))
            Dim lOrder As New List(Of Integer)
            For lIndex As Integer = 0 To aSortOn.Count - 1
                lOrder.Add(lIndex)
            Next
            Dim lSorted As List(Of Integer) = lOrder.OrderBy(Function(i) aSortOn(i), New MixedComparer).ThenBy(Function(i) i).ToList
            Dim lKeys As New List(Of Object)
            Dim lValues As New List(Of Object)
            For Each lIndex As Integer In lSorted
                lKeys.Add(pKeys(lIndex))
                lValues.Add(pValues(lIndex))
            Next
            pKeys = lKeys
            pValues = lValues
        End Sub

        ''' <summary>Compares numbers as numbers, other values with their own comparison or as text.</summary>
        Private Class MixedComparer
            Implements IComparer(Of Object)
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer(Of Object).Compare
                If IsNumeric(x) AndAlso IsNumeric(y) Then Return CDbl(x).CompareTo(CDbl(y))
                If IsNumeric(x) Then Return -1
                If IsNumeric(y) Then Return 1
                If TypeOf x Is IComparable AndAlso x.GetType Is y.GetType Then Return CType(x, IComparable).CompareTo(y)
                Return String.Compare(CStr(x), CStr(y), StringComparison.Ordinal)
            End Function
        End Class

        Public Function Clone() As atcCollection
            Dim lClone As New atcCollection
            lClone.pKeys.AddRange(pKeys)
            lClone.pValues.AddRange(pValues)
            Return lClone
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pValues.GetEnumerator
        End Function
    End Class
End Namespace
