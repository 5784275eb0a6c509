' Stand-in for atcTimeseriesSUSTAIN.atcTimeseriesSUSTAIN, an outside library that can't be had here.
' Reads and writes the series files exchanged with the optimizer (Timeseries_*.txt, CLIMATE.txt,
' BestPop*_Junction_1000.out): tab-separated text (on reading, blanks separate too), e.g.
'   Watershed<TAB>12
'   Acres<TAB>1
'   Year<TAB>Month<TAB>Day<TAB>Hour<TAB>Minute<TAB>PERO<TAB>AGWI<TAB>SOSED
'   2000<TAB>1<TAB>1<TAB>1<TAB>0<TAB>0.012<TAB>0<TAB>0.0004
' then one row per step, stamped with the end of its interval, midnight written as hour 24 of the day
' before. Without Hour and Minute (IncludeTimeWhenSaving False, for daily series) a row is stamped
' with the day it covers. Columns are named by each series' Constituent attribute, in AddDataSet
' order. On reading, each column becomes a series with Constituent = its name, tu and ts from the
' spacing of the rows, and the start one step before the first row.
Imports System.Globalization
Imports atcData
Imports atcUtility

Namespace atcTimeseriesSUSTAIN
    Public Class atcTimeseriesSUSTAIN
        Inherits atcTimeseriesSource

        Public Property IncludeTimeWhenSaving As Boolean = True
        Public Property WatershedNumber As Integer
        Public Property WatershedAcres As Double

        ''' <summary>Writes the added series, all as long as the first, to aFileName.</summary>
        Public Function Save(ByVal aFileName As String) As Boolean
            Dim lText As New Text.StringBuilder("Watershed" & vbTab & WatershedNumber & vbLf & "Acres" & vbTab & FormatValue(WatershedAcres) & vbLf & "Year" & vbTab & "Month" & vbTab & "Day")
            If IncludeTimeWhenSaving Then lText.Append(vbTab & "Hour" & vbTab & "Minute")
            For Each lTs As atcTimeseries In DataSets
                lText.Append(vbTab & CStr(lTs.Attributes.GetValue("Constituent", "")))
            Next
            lText.Append(vbLf)
            Dim lDates As atcTimeseries = DataSets(0).Dates
            For lIndex As Integer = 1 To DataSets(0).numValues
                Dim lEnd As Date = Date.FromOADate(lDates.Value(lIndex))
                Dim lDay As Date = lEnd.AddMinutes(-1).Date
                lText.Append(lDay.Year & vbTab & lDay.Month & vbTab & lDay.Day)
                If IncludeTimeWhenSaving Then lText.Append(vbTab & CInt((lEnd - lDay).TotalMinutes) \ 60 & vbTab & lEnd.Minute)
                For Each lTs As atcTimeseries In DataSets
                    lText.Append(vbTab & FormatValue(lTs.Value(lIndex)))
                Next
                lText.Append(vbLf)
            Next
            IO.File.WriteAllText(aFileName, lText.ToString)
            Return True
        End Function

        Public Overrides Function Open(ByVal aSpecification As String, Optional ByVal aAttributes As atcDataAttributes = Nothing) As Boolean
            If Not IO.File.Exists(aSpecification) Then Return False
            Specification = aSpecification
            For Each lTs As atcTimeseries In ReadColumns()
                DataSets.Add(lTs)
            Next
            Return True
        End Function

        Friend Overrides Sub ReadData(ByVal aTs As atcTimeseries)
            For Each lTs As atcTimeseries In ReadColumns()
                If CStr(lTs.Attributes.GetValue("Constituent")) = CStr(aTs.Attributes.GetValue("Constituent")) Then
                    aTs.Dates = lTs.Dates
                    aTs.Values = lTs.Values
                End If
            Next
        End Sub

        ''' <summary>Every column of the file Specification as a series of this source (also sets WatershedNumber and WatershedAcres).</summary>
        Private Function ReadColumns() As List(Of atcTimeseries)
            Dim lColumns As New List(Of atcTimeseries)
            Dim lValues As New List(Of List(Of Double))
            Dim lDates As New List(Of Double)
            Dim lFirstValueField As Integer = 0 ' 5 with Hour and Minute, 3 without; 0 before the column line
            For Each lLine As String In IO.File.ReadAllLines(Specification)
                Dim lFields() As String = lLine.Split({vbTab(0), " "c}, StringSplitOptions.RemoveEmptyEntries)
                If lFields.Length < 2 Then Continue For
                Select Case lFields(0)
                    Case "Watershed" : WatershedNumber = CInt(lFields(1))
                    Case "Acres" : WatershedAcres = Double.Parse(lFields(1), CultureInfo.InvariantCulture)
                    Case "Year"
                        lFirstValueField = If(lFields.Length > 3 AndAlso lFields(3) = "Hour", 5, 3)
                        For lField As Integer = lFirstValueField To lFields.Length - 1
                            Dim lTs As New atcTimeseries(Me)
                            lTs.Attributes.SetValue("Constituent", lFields(lField))
                            lColumns.Add(lTs)
                            lValues.Add(New List(Of Double))
                        Next
                    Case Else
                        If lFirstValueField > 0 Then
                            Dim lDate As Date = New Date(CInt(lFields(0)), CInt(lFields(1)), CInt(lFields(2)))
                            If lFirstValueField = 5 Then lDate = lDate.AddHours(CInt(lFields(3))).AddMinutes(CInt(lFields(4))) Else lDate = lDate.AddDays(1)
                            lDates.Add(lDate.ToOADate)
                            For lColumn As Integer = 0 To lColumns.Count - 1
                                lValues(lColumn).Add(Double.Parse(lFields(lFirstValueField + lColumn), CultureInfo.InvariantCulture))
                            Next
                        End If
                End Select
            Next
            Dim lStep As Double = If(lDates.Count > 1, lDates(1) - lDates(0), If(lFirstValueField = 5, 1 / 24, 1))
            Dim lTimeUnit As atcTimeUnit
            Dim lTimeStep As Integer
            TimeStepOf(lStep, lTimeUnit, lTimeStep)
            For lColumn As Integer = 0 To lColumns.Count - 1
                With lColumns(lColumn)
                    .Dates = New atcTimeseries(Nothing)
                    .numValues = lDates.Count
                    .Value(0) = Double.NaN
                    .Dates.Value(0) = If(lDates.Count > 0, lDates(0) - lStep, 0)
                    For lIndex As Integer = 1 To lDates.Count
                        .Dates.Value(lIndex) = lDates(lIndex - 1)
                        .Value(lIndex) = lValues(lColumn)(lIndex - 1)
                    Next
                    .Attributes.SetValue("tu", lTimeUnit)
                    .Attributes.SetValue("ts", lTimeStep)
                End With
            Next
            Return lColumns
        End Function
    End Class
End Namespace
