' Stand-in for atcWDM.atcDataSourceWDM, an outside library that can't be had here.
' The real .wdm is a binary file of an outside program. This stand-in keeps its datasets in plain
' text (the .hbn stand-in reads the same layout), one block per dataset:
'   # comment (lines starting with # and blank lines are skipped)
'   DSN 101 2000/01/01 00:00 3 1    dataset number, start (beginning of the first interval, 24-hour
'                                   clock), time unit (3 = hour, 4 = day), units per time step
'   LOC=RCH12                       attributes, one name=value a line; a whole number becomes an
'   CONS=FLOW                       Integer, another number a Double, anything else text
'   0.5 0.52 0.61 NaN 1.2           values separated by blanks, any number of lines (dot decimals)
' Value i ends at start + i steps. The number is the attribute ID, the unit and step tu and ts.
' Open reads the attributes; values are read from the file when first used, so values another
' program wrote meanwhile are seen. AddDataSet appends the dataset to the file at once.
Imports System.Globalization
Imports atcData
Imports atcUtility

Namespace atcWDM
    Public Class atcDataSourceWDM
        Inherits atcTimeseriesSource

        Friend Overrides ReadOnly Property FileExtension As String
            Get
                Return ".wdm"
            End Get
        End Property

        Public Overrides Function Open(ByVal aSpecification As String, Optional ByVal aAttributes As atcDataAttributes = Nothing) As Boolean
            Return OpenFile(Me, aSpecification)
        End Function

        Friend Overrides Sub ReadData(ByVal aTs As atcTimeseries)
            ReadValues(Me, aTs)
        End Sub

        ''' <summary>
        ''' Writes aDataSet to the end of the file and adds it to DataSets. It keeps its ID unless the
        ''' file already has that number (or it has none); then it gets the highest number plus 1.
        ''' Afterwards its attributes ID and "Data Source" (this file) are set.
        ''' </summary>
        Public Overrides Function AddDataSet(ByVal aDataSet As atcTimeseries, Optional ByVal aExistAction As EnumExistAction = EnumExistAction.ExistRenumber) As Boolean
            Dim lIds As List(Of Integer) = ReadFile(Specification, Nothing).Select(Function(aTs) CInt(aTs.Attributes.GetValue("ID"))).ToList
            Dim lId As Integer = aDataSet.Attributes.GetValue("ID", 0)
            If lId < 1 OrElse lIds.Contains(lId) Then lId = If(lIds.Count = 0, 1, lIds.Max + 1)
            aDataSet.Attributes.SetValue("ID", lId)
            aDataSet.Attributes.SetValue("Data Source", Specification)
            IO.File.AppendAllText(Specification, DatasetText(aDataSet))
            aDataSet.Source = Me
            Return MyBase.AddDataSet(aDataSet, aExistAction)
        End Function

        ''' <summary>Opens aSource on the text file aFileName: its datasets, values left to be read on use.</summary>
        Friend Shared Function OpenFile(ByVal aSource As atcTimeseriesSource, ByVal aFileName As String) As Boolean
            If Not IO.File.Exists(aFileName) Then Return False
            aSource.Specification = aFileName
            For Each lTs As atcTimeseries In ReadFile(aFileName, aSource)
                lTs.ValuesNeedToBeRead = True
                aSource.DataSets.Add(lTs)
            Next
            Return True
        End Function

        ''' <summary>Gives aTs the dates and values of the dataset with its ID in aSource's file.</summary>
        Friend Shared Sub ReadValues(ByVal aSource As atcTimeseriesSource, ByVal aTs As atcTimeseries)
            Dim lId As Integer = aTs.Attributes.GetValue("ID", 0)
            For Each lTs As atcTimeseries In ReadFile(aSource.Specification, Nothing)
                If CInt(lTs.Attributes.GetValue("ID")) = lId Then
                    aTs.Dates = lTs.Dates
                    aTs.Values = lTs.Values
                End If
            Next
        End Sub

        ''' <summary>Every dataset of the text file aFileName, with its values, as series of aSource.</summary>
        Friend Shared Function ReadFile(ByVal aFileName As String, ByVal aSource As atcTimeseriesSource) As List(Of atcTimeseries)
            Dim lAll As New List(Of atcTimeseries)
            Dim lTs As atcTimeseries = Nothing
            Dim lValues As New List(Of Double)
            Dim lStart As Double
            Dim lStep As Double
            ' The last line "DSN" only ends the last dataset.
            For Each lLine As String In IO.File.ReadAllLines(aFileName).Concat({"DSN"})
                Dim lFields() As String = lLine.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                If lFields.Length = 0 OrElse lFields(0).StartsWith("#") Then Continue For
                If lFields(0) = "DSN" Then
                    If lTs IsNot Nothing Then
                        lTs.Dates = RegularSeries(lStart, lValues.Count, lStep).Dates
                        lValues.Insert(0, Double.NaN)
                        lTs.Values = lValues.ToArray
                        lAll.Add(lTs)
                    End If
                    If lFields.Length < 6 Then Continue For
                    lTs = New atcTimeseries(aSource)
                    lValues = New List(Of Double)
                    Dim lDay() As String = lFields(2).Split("/"c)
                    Dim lTime() As String = lFields(3).Split(":"c)
                    lStart = New Date(CInt(lDay(0)), CInt(lDay(1)), CInt(lDay(2))).AddHours(CInt(lTime(0))).AddMinutes(CInt(lTime(1))).ToOADate
                    Dim lTimeUnit As atcTimeUnit = CType(CInt(lFields(4)), atcTimeUnit)
                    lStep = StepDays(lTimeUnit, CInt(lFields(5)))
                    lTs.Attributes.SetValue("ID", CInt(lFields(1)))
                    lTs.Attributes.SetValue("tu", lTimeUnit)
                    lTs.Attributes.SetValue("ts", CInt(lFields(5)))
                ElseIf lLine.Contains("=") Then
                    Dim lAt As Integer = lLine.IndexOf("="c)
                    Dim lText As String = lLine.Substring(lAt + 1).Trim
                    Dim lInteger As Integer
                    Dim lDouble As Double
                    Dim lValue As Object = lText
                    If Integer.TryParse(lText, NumberStyles.Integer, CultureInfo.InvariantCulture, lInteger) Then
                        lValue = lInteger
                    ElseIf Double.TryParse(lText, NumberStyles.Float, CultureInfo.InvariantCulture, lDouble) Then
                        lValue = lDouble
                    End If
                    lTs.Attributes.SetValue(lLine.Substring(0, lAt).Trim, lValue)
                Else
                    For Each lField As String In lFields
                        lValues.Add(Double.Parse(lField, CultureInfo.InvariantCulture))
                    Next
                End If
            Next
            Return lAll
        End Function

        ''' <summary>The text block of aTs after a blank line: its DSN line (step from its first interval), its text and number attributes, its values 24 to a line.</summary>
        Private Shared Function DatasetText(ByVal aTs As atcTimeseries) As String
            Dim lDates As atcTimeseries = aTs.Dates
            Dim lTimeUnit As atcTimeUnit
            Dim lTimeStep As Integer
            TimeStepOf(lDates.Value(1) - lDates.Value(0), lTimeUnit, lTimeStep)
            Dim lText As New Text.StringBuilder(String.Format(CultureInfo.InvariantCulture, vbLf & "DSN {0} {1:yyyy/MM/dd HH:mm} {2} {3}" & vbLf,
                                                              aTs.Attributes.GetValue("ID"), Date.FromOADate(lDates.Value(0)), CInt(lTimeUnit), lTimeStep))
            For Each lDV As atcDefinedValue In aTs.Attributes
                Select Case lDV.Definition.Name.ToUpperInvariant
                    Case "ID", "TU", "TS", "DATA SOURCE" ' in the DSN line or the file itself
                    Case Else
                        If TypeOf lDV.Value Is String OrElse (lDV.Value IsNot Nothing AndAlso lDV.Value.GetType.IsPrimitive) Then
                            lText.Append(lDV.Definition.Name & "=" & Convert.ToString(lDV.Value, CultureInfo.InvariantCulture) & vbLf)
                        End If
                End Select
            Next
            For lIndex As Integer = 1 To aTs.numValues
                lText.Append(FormatValue(aTs.Value(lIndex)) & If(lIndex Mod 24 = 0 OrElse lIndex = aTs.numValues, vbLf, " "))
            Next
            Return lText.ToString
        End Function
    End Class
End Namespace
