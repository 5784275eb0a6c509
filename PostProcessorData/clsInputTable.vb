Option Explicit On

Imports MapWinUtility

''' <summary>
''' A tab-separated table file whose first line holds the column headings. Rows are appended to the
''' file at once; Open reads the file back into records with a 1-based cursor.
''' </summary>
Public Class clsInputTable
    Private pBaseFileName As String
    Private pHeaders() As String
    Private pNumericFields() As Integer
    Private pRecords As New List(Of String())

    Public FullPath As String = ""
    Public CurrentRecord As Integer = 1

    Public Sub New(ByVal aBaseFileName As String, ByVal aHeaders() As String, ByVal aNumericFields() As Integer)
        pBaseFileName = aBaseFileName
        pHeaders = aHeaders
        pNumericFields = aNumericFields
    End Sub

    Public Function BaseFileName() As String
        Return pBaseFileName
    End Function

    ''' <summary>
    ''' Writes one row to FullPath, its values separated by tabs. A new file gets the heading line
    ''' first; an existing file is appended to.
    ''' </summary>
    Public Sub AppendLine(ByVal ParamArray aValues() As Object)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullPath))
        If Not IO.File.Exists(FullPath) Then IO.File.WriteAllText(FullPath, String.Join(vbTab, pHeaders) & vbCrLf)
        Dim lFields As New List(Of String)
        For Each lValue As Object In aValues
            lFields.Add(CStr(lValue))
        Next
        IO.File.AppendAllText(FullPath, String.Join(vbTab, lFields) & vbCrLf)
    End Sub

    ''' <summary>
    ''' Reads the table from a file, or from BaseFileName in a folder. A missing file gives an
    ''' empty table.
    ''' </summary>
    Public Sub Open(ByVal aFolderOrFile As String)
        If IO.Directory.Exists(aFolderOrFile) Then aFolderOrFile = IO.Path.Combine(aFolderOrFile, pBaseFileName)
        FullPath = aFolderOrFile
        pRecords.Clear()
        CurrentRecord = 1
        If IO.File.Exists(FullPath) Then
            Dim lLines() As String = IO.File.ReadAllLines(FullPath)
            For lLine As Integer = 1 To lLines.Length - 1
                If lLines(lLine).Length > 0 Then pRecords.Add(lLines(lLine).Split(vbTab))
            Next
        Else
            Logger.Dbg("Table not found: " & FullPath)
        End If
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            Return CurrentRecord > pRecords.Count
        End Get
    End Property

    Public Sub MoveNext()
        CurrentRecord += 1
    End Sub

    ''' <summary>Text of a field (1-based) of the current record, "" when there is none.</summary>
    Public Function Value(ByVal aField As Integer) As String
        If CurrentRecord < 1 OrElse CurrentRecord > pRecords.Count Then Return ""
        Dim lRecord() As String = pRecords(CurrentRecord - 1)
        If aField < 1 OrElse aField > lRecord.Length Then Return ""
        Return lRecord(aField - 1)
    End Function

    Public Function FindFirst(ByVal aField As Integer, ByVal aFindValue As String, _
                     Optional ByVal aStartRecord As Integer = 1, Optional ByVal aEndRecord As Integer = -1) As Boolean
        Return FindMatch(New Integer() {aField}, New String() {"="}, New String() {aFindValue}, False, aStartRecord, aEndRecord)
    End Function

    ''' <summary>
    ''' Moves to the first record from aStartRecord to aEndRecord (-1 = the last) whose fields
    ''' compare with the values by the operators (=, &lt;&gt;, &lt;, &gt;, &lt;=, &gt;=), all of
    ''' them or, with aMatchAny, any one. Numeric columns compare as numbers.
    ''' </summary>
    Public Function FindMatch(ByVal aFieldNumbers() As Integer, ByVal aOperations() As String, ByVal aValues() As String, _
                     Optional ByVal aMatchAny As Boolean = False, _
                     Optional ByVal aStartRecord As Integer = 1, Optional ByVal aEndRecord As Integer = -1) As Boolean
        If aEndRecord < 0 OrElse aEndRecord > pRecords.Count Then aEndRecord = pRecords.Count
        For lRecord As Integer = Math.Max(1, aStartRecord) To aEndRecord
            CurrentRecord = lRecord
            Dim lMatches As Integer = 0
            For lIndex As Integer = 0 To aFieldNumbers.Length - 1
                If Compares(aFieldNumbers(lIndex), aOperations(lIndex), aValues(lIndex)) Then lMatches += 1
            Next
            If (aMatchAny AndAlso lMatches > 0) OrElse lMatches = aFieldNumbers.Length Then Return True
        Next
        CurrentRecord = aEndRecord + 1
        Return False
    End Function

    Private Function Compares(ByVal aField As Integer, ByVal aOperation As String, ByVal aValue As String) As Boolean
        Dim lOrder As Integer
        Dim lThis As Double, lThat As Double
        If Array.IndexOf(pNumericFields, aField) >= 0 AndAlso Double.TryParse(Value(aField), lThis) AndAlso Double.TryParse(aValue, lThat) Then
            lOrder = lThis.CompareTo(lThat)
        Else
            lOrder = String.CompareOrdinal(Value(aField), aValue)
        End If
        Select Case aOperation
            Case "=" : Return lOrder = 0
            Case "<>" : Return lOrder <> 0
            Case "<" : Return lOrder < 0
            Case ">" : Return lOrder > 0
            Case "<=" : Return lOrder <= 0
            Case ">=" : Return lOrder >= 0
        End Select
        Return False
    End Function
End Class
