' Stand-in for atcData.atcDataAttributes, atcDataAttribute, atcDefinedValue and the attribute
' definition, an outside library that can't be had here. Written from this project's calls only:
' an ordered bag of named values (names compared ignoring case). A series' bag also answers the
' statistics registered by atcTimeseriesStatistics.InitializeShared, computed from its values.
Imports System.Globalization

Namespace atcData
    ''' <summary>Name of an attribute and the type name of its value ("String", "Integer", "Double", "atcTimeUnit" ...).</summary>
    Public Class atcAttributeDefinition
        Public ReadOnly Property Name As String
        Public ReadOnly Property TypeString As String

        Friend Sub New(ByVal aName As String, ByVal aTypeString As String)
            Name = aName
            TypeString = aTypeString
        End Sub
    End Class

    Public Class atcDataAttribute
        Public ReadOnly Property Definition As atcAttributeDefinition
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal aDefinition As atcAttributeDefinition, ByVal aValue As Object)
            Definition = aDefinition
            Value = aValue
        End Sub
    End Class

    Public Class atcDefinedValue
        Inherits atcDataAttribute
        Public ReadOnly Property Arguments As atcDataAttributes

        Friend Sub New(ByVal aDefinition As atcAttributeDefinition, ByVal aValue As Object, ByVal aArguments As atcDataAttributes)
            MyBase.New(aDefinition, aValue)
            Arguments = aArguments
        End Sub
    End Class

    Public Class atcDataAttributes
        Implements IEnumerable(Of atcDefinedValue)

        Private pList As New List(Of atcDefinedValue)
        ''' <summary>The series these are the attributes of, or Nothing.</summary>
        Friend Owner As atcTimeseries
        ''' <summary>Statistics computed from a series' values, by name (see atcTimeseriesStatistics).</summary>
        Friend Shared Calculators As New Dictionary(Of String, Func(Of atcTimeseries, Object))(StringComparer.OrdinalIgnoreCase)

        Private Function IndexOf(ByVal aName As String) As Integer
            Return pList.FindIndex(Function(aDV) String.Equals(aDV.Definition.Name, aName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Same as SetValue(aName, aValue).</summary>
        Public Sub Add(ByVal aName As String, ByVal aValue As Object)
            SetValue(aName, aValue)
        End Sub

        ''' <summary>Sets (or adds) the attribute named by aNameOrDefinition, a name or an atcAttributeDefinition.</summary>
        Public Sub SetValue(ByVal aNameOrDefinition As Object, ByVal aValue As Object, Optional ByVal aArguments As atcDataAttributes = Nothing)
            Dim lDefinition As atcAttributeDefinition = TryCast(aNameOrDefinition, atcAttributeDefinition)
            If lDefinition Is Nothing Then lDefinition = New atcAttributeDefinition(CStr(aNameOrDefinition), TypeName(aValue))
            Dim lIndex As Integer = IndexOf(lDefinition.Name)
            Dim lNew As New atcDefinedValue(lDefinition, aValue, aArguments)
            If lIndex < 0 Then pList.Add(lNew) Else pList(lIndex) = lNew
        End Sub

        ''' <summary>The stored value, else the statistic computed from the owner series, else aDefault.</summary>
        Public Function GetValue(ByVal aName As String, Optional ByVal aDefault As Object = Nothing) As Object
            Dim lIndex As Integer = IndexOf(aName)
            If lIndex >= 0 Then Return pList(lIndex).Value
            Dim lCalculator As Func(Of atcTimeseries, Object) = Nothing
            If Owner IsNot Nothing AndAlso Calculators.TryGetValue(aName, lCalculator) Then Return lCalculator(Owner)
            Return aDefault
        End Function

        ''' <summary>GetValue as text: numbers with 6 significant digits ("NaN" when not a number), "" when absent.</summary>
        Public Function GetFormattedValue(ByVal aName As String) As String
            Dim lValue As Object = GetValue(aName)
            If TypeOf lValue Is Double Then Return CDbl(lValue).ToString("G6", CultureInfo.InvariantCulture)
            If lValue Is Nothing Then Return ""
            Return lValue.ToString
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pList.Count
            End Get
        End Property

        Public Function ItemByIndex(ByVal aIndex As Integer) As atcDataAttribute
            Return pList(aIndex)
        End Function

        Public Sub Clear()
            pList.Clear()
        End Sub

        ''' <summary>Copies every attribute of aAttributes into this bag.</summary>
        Friend Sub CopyFrom(ByVal aAttributes As atcDataAttributes)
            For Each lDV As atcDefinedValue In aAttributes
                SetValue(lDV.Definition, lDV.Value, lDV.Arguments)
            Next
        End Sub

        ''' <summary>The attributes as "name=value" separated by commas.</summary>
        Public Overrides Function ToString() As String
            Return String.Join(", ", pList.Select(Function(aDV) aDV.Definition.Name & "=" & Convert.ToString(aDV.Value, CultureInfo.InvariantCulture)))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of atcDefinedValue) Implements IEnumerable(Of atcDefinedValue).GetEnumerator
            Return pList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pList.GetEnumerator
        End Function
    End Class
End Namespace
