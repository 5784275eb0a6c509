' Stand-in for atcUtility.atcTableDelimited, an outside library that can't be had here.
' Written from this project's calls only: a table of text fields with named columns and a record cursor.
' File format (WriteFile): first line the field names, then one line per record; fields separated by
' Delimiter (a tab unless set), lines ended by CR LF, no quoting. Field and record numbers start at 1.
Namespace atcUtility
    Public Class atcTableDelimited
        Private pFieldNames As New List(Of String)
        Private pRecords As New List(Of List(Of String))
        Private pCurrentRecord As Integer = 0

        Public Property Delimiter As String = vbTab

        ''' <summary>Number of fields; setting it adds empty fields or drops the last ones.</summary>
        Public Property NumFields As Integer
            Get
                Return pFieldNames.Count
            End Get
            Set(ByVal value As Integer)
                Resize(pFieldNames, value)
            End Set
        End Property

        ''' <summary>Number of records; setting it adds empty records or drops the last ones.</summary>
        Public Property NumRecords As Integer
            Get
                Return pRecords.Count
            End Get
            Set(ByVal value As Integer)
                If value < pRecords.Count Then pRecords.RemoveRange(value, pRecords.Count - value)
                While pRecords.Count < value
                    pRecords.Add(New List(Of String))
                End While
            End Set
        End Property

        ''' <summary>The record Value reads and writes. It may be moved past the end: writing a value there adds records up to it.</summary>
        Public Property CurrentRecord As Integer
            Get
                Return pCurrentRecord
            End Get
            Set(ByVal value As Integer)
                pCurrentRecord = value
            End Set
        End Property

        Public Property FieldName(ByVal aFieldNumber As Integer) As String
            Get
                Return pFieldNames(aFieldNumber - 1)
            End Get
            Set(ByVal value As String)
                pFieldNames(aFieldNumber - 1) = value
            End Set
        End Property

        ''' <summary>The number of the field with this name, 0 when there is none.</summary>
        Public Function FieldNumber(ByVal aFieldName As String) As Integer
            Return pFieldNames.IndexOf(aFieldName) + 1
        End Function

        ''' <summary>A field of the current record; "" where nothing was written.</summary>
        Public Property Value(ByVal aFieldNumber As Integer) As String
            Get
                If pCurrentRecord < 1 OrElse pCurrentRecord > pRecords.Count Then Return ""
                Dim lRecord As List(Of String) = pRecords(pCurrentRecord - 1)
                If aFieldNumber > lRecord.Count Then Return ""
                Return lRecord(aFieldNumber - 1)
            End Get
            Set(ByVal value As String)
                If pCurrentRecord < 1 Then Throw New InvalidOperationException("No current record (" & pCurrentRecord & ")")
                If pCurrentRecord > pRecords.Count Then NumRecords = pCurrentRecord
                Dim lRecord As List(Of String) = pRecords(pCurrentRecord - 1)
                If aFieldNumber > lRecord.Count Then Resize(lRecord, aFieldNumber)
                lRecord(aFieldNumber - 1) = value
            End Set
        End Property

        ''' <summary>
        ''' Looks from record aStartRecord to aEndRecord (-1: the last) for the first record whose fields
        ''' compare with the values by the operations ("=", "&lt;&gt;", "&lt;", "&gt;", "&lt;=", "&gt;="; numbers
        ''' as numbers, other text as text): all of them, or any one with aMatchAny. Moves there and returns True.
        ''' </summary>
        Public Function FindMatch(ByVal aFieldNumbers() As Integer, ByVal aOperations() As String, ByVal aValues() As Object, Optional ByVal aMatchAny As Boolean = False, Optional ByVal aStartRecord As Integer = 1, Optional ByVal aEndRecord As Integer = -1) As Boolean
            If aEndRecord < 0 OrElse aEndRecord > pRecords.Count Then aEndRecord = pRecords.Count
            Dim lSaveRecord As Integer = pCurrentRecord
            For lRecord As Integer = Math.Max(aStartRecord, 1) To aEndRecord
                pCurrentRecord = lRecord
                Dim lMatches As Integer = 0
                For lIndex As Integer = 0 To aFieldNumbers.Length - 1
                    If Compares(Value(aFieldNumbers(lIndex)), aOperations(lIndex), aValues(lIndex)) Then lMatches += 1
                Next
                If (aMatchAny AndAlso lMatches > 0) OrElse lMatches = aFieldNumbers.Length Then Return True
            Next
            pCurrentRecord = lSaveRecord
            Return False
        End Function

        Private Shared Function Compares(ByVal aField As String, ByVal aOperation As String, ByVal aValue As Object) As Boolean
            Dim lText As String = CStr(aValue)
            Dim lOrder As Integer
            If IsNumeric(aField) AndAlso IsNumeric(lText) Then lOrder = CDbl(aField).CompareTo(CDbl(lText)) Else lOrder = String.CompareOrdinal(aField, lText)
            Select Case aOperation
                Case "=" : Return lOrder = 0
                Case "<>" : Return lOrder <> 0
                Case "<" : Return lOrder < 0
                Case ">" : Return lOrder > 0
                Case "<=" : Return lOrder <= 0
                Case ">=" : Return lOrder >= 0
            End Select
            Throw New ArgumentException("Unknown operation '" & aOperation & "'")
        End Function

        ''' <summary>Writes the field names and all records to aFileName; False (and a log line) when it cannot.</summary>
        Public Function WriteFile(ByVal aFileName As String) As Boolean
            Try
                Using lWriter As New IO.StreamWriter(aFileName, False)
                    lWriter.Write(String.Join(Delimiter, pFieldNames) & vbCrLf)
                    For Each lRecord As List(Of String) In pRecords
                        If lRecord.Count < NumFields Then Resize(lRecord, NumFields)
                        lWriter.Write(String.Join(Delimiter, lRecord) & vbCrLf)
                    Next
                End Using
                Return True
            Catch ex As Exception
                MapWinUtility.Logger.Dbg("Could not write table " & aFileName & ": " & ex.Message)
                Return False
            End Try
        End Function

        Private Shared Sub Resize(ByVal aList As List(Of String), ByVal aCount As Integer)
            If aCount < aList.Count Then aList.RemoveRange(aCount, aList.Count - aCount)
            While aList.Count < aCount
                aList.Add("")
            End While
        End Sub
    End Class
End Namespace
