' Stand-in for atcUCI (HspfUci, HspfMsg and the blocks of a model input), an outside library that can't
' be had here. Written from this project's calls only: it reads an HSPF model input (.uci), lets the
' callers edit it and writes it back.
'
' The .uci text read and written (columns are 1-based; numbers right-aligned, text left-aligned):
' * Blocks start with a line holding just their name and end with "END <name>"; RUN ... END RUN wraps
'   them. Blank lines and lines containing "***" are comments. Blocks read: GLOBAL, FILES, OPN SEQUENCE,
'   the operation blocks (PERLND, IMPLND, RCHRES, BMPRAC and any type named in OPN SEQUENCE),
'   EXT SOURCES, NETWORK, SCHEMATIC, EXT TARGETS and MASS-LINK. Other blocks are kept as they are.
' * GLOBAL: the line "START yyyy/mm/dd hh:mm  END yyyy/mm/dd hh:mm" (no time: start 00:00, end 24:00).
' * FILES: "<type> <unit> <file name>" (type in 1-6, unit in 7-11, name from 17); MESSU = echo file.
' * OPN SEQUENCE: "INDELT hh:mm" is the time step; each "<type> <id>" line is an operation.
' * Operation blocks hold tables "  <TABLE>" ... "  END <TABLE>". A table row has the operation range
'   x - y in 1-10 (x in 1-5, y in 6-10, blank y = x) and the parameters from column 11, each number in
'   10 characters, each text in its own width (see HspfOperation.vb for the tables known by name).
'   The second, third ... table of one name of an operation is "<TABLE>:2", "<TABLE>:3".
'   An operation's Description is columns 11-30 of its GEN-INFO row.
' * Connections, Typ 1 EXT SOURCES, 2 NETWORK, 3 SCHEMATIC, 4 EXT TARGETS (columns in HspfConnection.vb).
' * MASS-LINK holds "  MASS-LINK n" ... "  END MASS-LINK n" groups of mass-link rows.
' End of job: ReachedEndOfJob is True when the echo file (FILES MESSU, relative to the .uci's folder)
' has a line reading END OF JOB (blanks around it and letter case ignored).
' Save: comments, unread blocks and unchanged rows are written as read; changed rows are written anew
' from the layouts; new rows go at the end of their block (a new MASS-LINK n group when n is new) and
' new blocks before END RUN. OPN SEQUENCE operation lines are rewritten when the sequence changed.
Imports System.IO
Imports System.Text

Namespace atcUCI
    ''' <summary>The HSPF message file; only its name is kept, nothing is read from it.</summary>
    Public Class HspfMsg
        Private pFileName As String

        Public Sub New(ByVal aMsgFileName As String)
            pFileName = aMsgFileName
        End Sub
    End Class

    Public Class HspfUci
        Friend Shared ReadOnly ConnBlocks() As String = {"EXT SOURCES", "NETWORK", "SCHEMATIC", "EXT TARGETS"}
        ' File lines (String) and blocks (Section, HspfOpnSeqBlk) in file order.
        Private pParts As New List(Of Object)
        Private pOpnBlks As New Dictionary(Of String, HspfOpnBlk)
        Private pPlaced As HashSet(Of IUciRec)
        Private pNewLine As String = vbCrLf
        Private pMsg As HspfMsg

        Public Property Name As String
        Public ReadOnly Property Connections As New List(Of HspfConnection)
        Public ReadOnly Property MassLinks As New List(Of HspfMassLink)
        Public ReadOnly Property FilesBlock As New HspfFilesBlk
        Public ReadOnly Property GlobalBlock As New HspfGlobalBlk
        Public ReadOnly Property OpnSeqBlock As New HspfOpnSeqBlk

        Public ReadOnly Property Msg As HspfMsg
            Get
                Return pMsg
            End Get
        End Property

        ''' <summary>The block of one operation type; an empty one is made for a type not in the file.</summary>
        Public ReadOnly Property OpnBlks(ByVal aName As String) As HspfOpnBlk
            Get
                If Not pOpnBlks.ContainsKey(aName) Then pOpnBlks.Add(aName, New HspfOpnBlk(aName))
                Return pOpnBlks(aName)
            End Get
        End Property

        ''' <summary>Name of the echo file: the FILES entry of type MESSU, "" when there is none.</summary>
        Public ReadOnly Property EchoFileName As String
            Get
                For lIndex As Integer = 1 To FilesBlock.Count
                    If FilesBlock.Value(lIndex).Typ = "MESSU" Then Return FilesBlock.Value(lIndex).Name
                Next
                Return ""
            End Get
        End Property

        Public Sub FastReadUciForStarter(ByVal aMsg As HspfMsg, ByVal aFileName As String)
            pMsg = aMsg
            Name = aFileName
            Dim lText As String = File.ReadAllText(aFileName)
            If Not lText.Contains(vbCrLf) Then pNewLine = vbLf
            Dim lLines As List(Of String) = lText.Replace(vbCr, "").Split(vbLf).ToList
            If lLines.Count > 0 AndAlso lLines.Last = "" Then lLines.RemoveAt(lLines.Count - 1)
            ' The operations come from OPN SEQUENCE, so it is read before the other blocks.
            Dim lAt As Integer = lLines.FindIndex(Function(s) s.Trim = "OPN SEQUENCE")
            Dim lEnd As Integer = If(lAt < 0, -1, lLines.FindIndex(lAt, Function(s) s.Trim = "END OPN SEQUENCE"))
            If lEnd > 0 Then OpnSeqBlock.Read(Me, lLines.GetRange(lAt, lEnd - lAt + 1))
            Dim lNames As New List(Of String)({"GLOBAL", "FILES", "OPN SEQUENCE", "MASS-LINK", "PERLND", "IMPLND", "RCHRES", "BMPRAC"})
            lNames.AddRange(ConnBlocks)
            lNames.AddRange(pOpnBlks.Keys)
            Dim lIndex As Integer = 0
            Do While lIndex < lLines.Count
                Dim lName As String = lLines(lIndex).Trim
                lEnd = If(lNames.Contains(lName), lLines.FindIndex(lIndex, Function(s) s.Trim = "END " & lName), -1)
                If lEnd < 0 Then
                    pParts.Add(lLines(lIndex))
                    lIndex += 1
                    Continue Do
                End If
                Dim lBlock As List(Of String) = lLines.GetRange(lIndex, lEnd - lIndex + 1)
                Select Case lName
                    Case "OPN SEQUENCE" : pParts.Add(OpnSeqBlock)
                    Case "GLOBAL"
                        GlobalBlock.Read(lBlock)
                        pParts.AddRange(lBlock)
                    Case "FILES"
                        FilesBlock.Read(lBlock)
                        pParts.Add(FilesBlock.Sec)
                    Case "MASS-LINK" : pParts.Add(ReadRows(lBlock))
                    Case Else
                        If ConnBlocks.Contains(lName) Then
                            pParts.Add(ReadRows(lBlock))
                        Else
                            OpnBlks(lName).Read(lBlock)
                            pParts.Add(OpnBlks(lName).Sec)
                        End If
                End Select
                lIndex = lEnd + 1
            Loop
        End Sub

        ''' <summary>Reads a connection block or the MASS-LINK block.</summary>
        Private Function ReadRows(ByVal aLines As List(Of String)) As Section
            Dim lSec As New Section(aLines(0).Trim)
            Dim lTyp As Integer = Array.IndexOf(ConnBlocks, lSec.Name) + 1
            Dim lId As Integer = 0
            For lIndex As Integer = 0 To aLines.Count - 1
                Dim lTrim As String = aLines(lIndex).Trim
                If lTrim.StartsWith("MASS-LINK") Then lId = ToInt(lTrim.Substring(9))
                If lIndex = 0 OrElse lIndex = aLines.Count - 1 OrElse IsComment(aLines(lIndex)) OrElse lTrim.StartsWith("MASS-LINK") OrElse lTrim.StartsWith("END ") Then
                    lSec.Items.Add(aLines(lIndex))
                ElseIf lTyp > 0 Then
                    lSec.Items.Add(New UciRow(aLines(lIndex), HspfConnection.Read(Me, lTyp, aLines(lIndex))))
                Else
                    Dim lMassLink As New HspfMassLink With {.Uci = Me, .MassLinkId = lId}
                    lMassLink.Read(aLines(lIndex))
                    MassLinks.Add(lMassLink)
                    lSec.Items.Add(New UciRow(aLines(lIndex), {lMassLink}))
                End If
            Next
            Return lSec
        End Function

        ''' <summary>The operation of that type and id, Nothing for other volumes (WDM1 ...) or unknown ids.</summary>
        Friend Function FindOpn(ByVal aName As String, ByVal aId As Integer) As HspfOperation
            If pOpnBlks.ContainsKey(aName) Then Return pOpnBlks(aName).OperFromID(aId)
            Return Nothing
        End Function

        ''' <summary>Adds an operation to the block of its type (not to OPN SEQUENCE); an existing id is kept.</summary>
        Public Sub AddOperation(ByVal aOperationName As String, ByVal aId As Integer)
            Dim lBlk As HspfOpnBlk = OpnBlks(aOperationName)
            If lBlk.OperFromID(aId) Is Nothing Then
                Dim lOpn As New HspfOperation With {.Name = aOperationName, .Id = aId, .Uci = Me, .OpnBlk = lBlk}
                Dim lAt As Integer = lBlk.Ids.FindIndex(Function(o) o.Id > aId)
                lBlk.Ids.Insert(If(lAt < 0, lBlk.Ids.Count, lAt), lOpn)
            End If
        End Sub

        ''' <summary>Adds table "NAME" or "NAME:n" to an operation, numbers 0 and text blank.</summary>
        Public Sub AddTable(ByVal aOperationName As String, ByVal aId As Integer, ByVal aTableName As String)
            OpnBlks(aOperationName).AddTable(OpnBlks(aOperationName).OperFromID(aId), aTableName)
        End Sub

        Public Function ReachedEndOfJob() As Boolean
            Dim lEcho As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(Name)), EchoFileName)
            Return EchoFileName <> "" AndAlso File.Exists(lEcho) AndAlso File.ReadLines(lEcho).Any(Function(s) s.Trim.ToUpper = "END OF JOB")
        End Function

        ''' <summary>Writes the model to the file in Name.</summary>
        Public Sub Save()
            pPlaced = New HashSet(Of IUciRec)
            pParts.ForEach(AddressOf Collect)
            Dim lSb As New StringBuilder
            Dim lNewDone As Boolean = False
            For Each lPart As Object In pParts
                If Not lNewDone AndAlso TypeOf lPart Is String AndAlso CStr(lPart).Trim = "END RUN" Then
                    WriteNewBlocks(lSb)
                    lNewDone = True
                End If
                Write(lSb, lPart)
            Next
            If Not lNewDone Then WriteNewBlocks(lSb)
            File.WriteAllText(Name, lSb.ToString)
        End Sub

        Private Sub Collect(ByVal aPart As Object)
            If TypeOf aPart Is UciRow Then pPlaced.UnionWith(CType(aPart, UciRow).Recs)
            If TypeOf aPart Is Section Then CType(aPart, Section).Items.ForEach(AddressOf Collect)
        End Sub

        Private Sub Write(ByVal aSb As StringBuilder, ByVal aPart As Object)
            If TypeOf aPart Is String Then
                aSb.Append(aPart).Append(pNewLine)
            ElseIf TypeOf aPart Is UciRow Then
                WriteLines(aSb, CType(aPart, UciRow).Lines)
            ElseIf TypeOf aPart Is HspfOpnSeqBlk Then
                WriteLines(aSb, OpnSeqBlock.Lines)
            Else
                Dim lSec As Section = aPart
                For lIndex As Integer = 0 To lSec.Items.Count - 1
                    Dim lTrim As String = TryCast(lSec.Items(lIndex), String)?.Trim
                    If lIndex = lSec.Items.Count - 1 Then
                        WriteLines(aSb, NewLines(lSec.Name, -1))
                    ElseIf lSec.Name = "MASS-LINK" AndAlso lTrim IsNot Nothing AndAlso lTrim.StartsWith("END MASS-LINK") Then
                        WriteLines(aSb, NewLines(lSec.Name, ToInt(lTrim.Substring(13))))
                    End If
                    Write(aSb, lSec.Items(lIndex))
                Next
            End If
        End Sub

        Private Sub WriteLines(ByVal aSb As StringBuilder, ByVal aLines As IEnumerable(Of String))
            For Each lLine As String In aLines
                Write(aSb, lLine)
            Next
        End Sub

        ''' <summary>Blocks the file did not have: added operation blocks, connections and mass links.</summary>
        Private Sub WriteNewBlocks(ByVal aSb As StringBuilder)
            For Each lBlk As HspfOpnBlk In pOpnBlks.Values
                If Not pParts.Contains(lBlk.Sec) AndAlso lBlk.Sec.Items.Count > 2 Then
                    Write(aSb, lBlk.Sec)
                    Write(aSb, "")
                End If
            Next
            For Each lName As String In ConnBlocks.Concat({"MASS-LINK"})
                Dim lLines As List(Of String) = NewLines(lName, -1)
                If lLines.Count > 0 Then WriteLines(aSb, {lName}.Concat(lLines).Concat({"END " & lName, ""}))
            Next
        End Sub

        ''' <summary>
        ''' Rows of connections (of the block's Typ) or mass links (of id aId, or all with -1, then in
        ''' "MASS-LINK n" groups) not yet written; they are marked written.
        ''' </summary>
        Private Function NewLines(ByVal aName As String, ByVal aId As Integer) As List(Of String)
            Dim lLines As New List(Of String)
            Dim lTyp As Integer = Array.IndexOf(ConnBlocks, aName) + 1
            Dim lRecs As IEnumerable(Of IUciRec) = Connections.Where(Function(c) c.Typ = lTyp)
            If aName = "MASS-LINK" Then
                lRecs = MassLinks.Where(Function(m) aId < 0 OrElse m.MassLinkId = aId).OrderBy(Function(m) m.MassLinkId)
            ElseIf lTyp = 0 Then
                Return lLines
            End If
            Dim lOpen As Integer = -1
            For Each lRec As IUciRec In lRecs.ToList
                If pPlaced.Add(lRec) Then
                    Dim lMassLink As HspfMassLink = TryCast(lRec, HspfMassLink)
                    If lMassLink Is Nothing Then
                        If CType(lRec, HspfConnection).Comment <> "" Then lLines.Add("*** " & CType(lRec, HspfConnection).Comment)
                    ElseIf aId < 0 AndAlso lMassLink.MassLinkId <> lOpen Then
                        If lOpen >= 0 Then lLines.Add("  END MASS-LINK" & lOpen.ToString.PadLeft(5))
                        lOpen = lMassLink.MassLinkId
                        lLines.Add("  MASS-LINK" & lOpen.ToString.PadLeft(9))
                    End If
                    lLines.Add(lRec.Gen)
                End If
            Next
            If lOpen >= 0 Then lLines.Add("  END MASS-LINK" & lOpen.ToString.PadLeft(5))
            Return lLines
        End Function
    End Class

    Public Class HspfGlobalBlk
        Private pS() As Integer = {0, 0, 0, 0, 0, 0}
        Private pE() As Integer = {0, 0, 0, 0, 0, 0}

        ''' <summary>Start year, month, day, hour, minute, second (index 0 to 5), as written.</summary>
        Public ReadOnly Property SDate(ByVal aIndex As Integer) As Integer
            Get
                Return pS(aIndex)
            End Get
        End Property

        ''' <summary>End year, month, day, hour (24 = end of the day), minute, second.</summary>
        Public ReadOnly Property EDate(ByVal aIndex As Integer) As Integer
            Get
                Return pE(aIndex)
            End Get
        End Property

        Public ReadOnly Property SDateJ As Double
            Get
                Return Julian(pS)
            End Get
        End Property

        ''' <summary>End as Julian date: hour 24 is the next day's 00:00.</summary>
        Public ReadOnly Property EDateJ As Double
            Get
                Return Julian(pE)
            End Get
        End Property

        Private Shared Function Julian(ByVal aDate() As Integer) As Double
            Return New Date(aDate(0), aDate(1), aDate(2)).AddHours(aDate(3)).AddMinutes(aDate(4)).AddSeconds(aDate(5)).ToOADate
        End Function

        Friend Sub Read(ByVal aLines As List(Of String))
            For Each lLine As String In aLines
                Dim lUpper As String = lLine.ToUpper
                Dim lStart As Integer = lUpper.IndexOf("START")
                Dim lEnd As Integer = If(lStart < 0, -1, lUpper.IndexOf("END", lStart))
                If lEnd > 0 Then
                    pS = Parts(lLine.Substring(lStart + 5, lEnd - lStart - 5), False)
                    pE = Parts(lLine.Substring(lEnd + 3), True)
                    Exit For
                End If
            Next
        End Sub

        Private Shared Function Parts(ByVal aText As String, ByVal aEnd As Boolean) As Integer()
            Dim lN() As Integer = aText.Split({" "c, "/"c, ":"c, "-"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CInt(s)).ToArray
            Dim lDate() As Integer = {lN(0), If(aEnd, 12, 1), 1, If(aEnd, 24, 0), 0, 0}
            For lIndex As Integer = 1 To Math.Min(lN.Length, 5) - 1
                lDate(lIndex) = lN(lIndex)
            Next
            If aEnd AndAlso lN.Length < 3 Then lDate(2) = Date.DaysInMonth(lDate(0), lDate(1))
            Return lDate
        End Function
    End Class

    Public Class HspfFile
        Implements IUciRec
        Friend Unit As String = ""
        Public Property Name As String = ""
        Public Property Typ As String = ""

        Private Function Gen() As String Implements IUciRec.Gen
            Return Typ.PadRight(6) & Unit.PadLeft(5) & Space(5) & Name
        End Function

        Private Function Live() As Boolean Implements IUciRec.Live
            Return True
        End Function
    End Class

    Public Class HspfFilesBlk
        Private pFiles As New List(Of HspfFile)
        Friend Sec As New Section("FILES")

        Public ReadOnly Property Count As Integer
            Get
                Return pFiles.Count
            End Get
        End Property

        ''' <summary>The entry at aIndex, counted from 1.</summary>
        Public ReadOnly Property Value(ByVal aIndex As Integer) As HspfFile
            Get
                Return pFiles(aIndex - 1)
            End Get
        End Property

        Friend Sub Read(ByVal aLines As List(Of String))
            For Each lLine As String In aLines
                Dim lWords() As String = lLine.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If IsComment(lLine) OrElse lWords.Length < 3 OrElse Not IsNumeric(lWords(1)) Then
                    Sec.Items.Add(lLine)
                Else
                    Dim lAt As Integer = lLine.IndexOf(lWords(1), lLine.IndexOf(lWords(0)) + lWords(0).Length) + lWords(1).Length
                    Dim lFile As New HspfFile With {.Typ = lWords(0), .Unit = lWords(1), .Name = lLine.Substring(lAt).Trim}
                    pFiles.Add(lFile)
                    Sec.Items.Add(New UciRow(lLine, {lFile}))
                End If
            Next
        End Sub
    End Class

    Public Class HspfOpnSeqBlk
        Private pLines As New List(Of String)
        Private pRead As New List(Of HspfOperation)
        Private pFirst As Integer = -1
        Private pLast As Integer = -1

        ''' <summary>Time step in minutes (INDELT).</summary>
        Public ReadOnly Property Delt As Integer
        Public ReadOnly Property Opns As New List(Of HspfOperation)

        Public ReadOnly Property Opn(ByVal aIndex As Integer) As HspfOperation
            Get
                Return Opns(aIndex)
            End Get
        End Property

        ''' <summary>Puts aOperation at position aIndex of the sequence (Opns.Count appends).</summary>
        Public Sub AddBefore(ByVal aOperation As HspfOperation, ByVal aIndex As Integer)
            Opns.Insert(aIndex, aOperation)
        End Sub

        Friend Sub Read(ByVal aUci As HspfUci, ByVal aLines As List(Of String))
            pLines = aLines
            For lIndex As Integer = 0 To aLines.Count - 1
                Dim lWords() As String = aLines(lIndex).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim lAt As Integer = Array.IndexOf(lWords, "INDELT")
                If IsComment(aLines(lIndex)) Then Continue For
                If lAt >= 0 AndAlso lAt < lWords.Length - 1 Then
                    Dim lTime() As String = lWords(lAt + 1).Split(":"c)
                    _Delt = If(lTime.Length > 1, CInt(lTime(0)) * 60 + CInt(lTime(1)), CInt(lTime(0)))
                ElseIf lWords.Length = 2 AndAlso IsNumeric(lWords(1)) Then
                    aUci.AddOperation(lWords(0), CInt(lWords(1)))
                    Opns.Add(aUci.OpnBlks(lWords(0)).OperFromID(CInt(lWords(1))))
                    If pFirst < 0 Then pFirst = lIndex
                    pLast = lIndex
                End If
            Next
            If pFirst < 0 Then
                pFirst = aLines.FindIndex(Function(s) s.Trim = "END INGRP")
                If pFirst < 0 Then pFirst = aLines.Count - 1
                pLast = pFirst - 1
            End If
            pRead.AddRange(Opns)
        End Sub

        Friend Function Lines() As List(Of String)
            If Opns.SequenceEqual(pRead) Then Return pLines
            Dim lLines As List(Of String) = pLines.Take(pFirst).ToList
            lLines.AddRange(Opns.Select(Function(o) "      " & o.Name.PadRight(6) & o.Id.ToString.PadLeft(8)))
            lLines.AddRange(pLines.Skip(pLast + 1))
            Return lLines
        End Function
    End Class

    ''' <summary>A row of the file standing for one or more model records.</summary>
    Friend Interface IUciRec
        ''' <summary>The row text the record's current values give.</summary>
        Function Gen() As String
        ''' <summary>False once the record was taken out of the model.</summary>
        Function Live() As Boolean
    End Interface

    ''' <summary>A block or table: its lines (String), rows (UciRow) and tables (Section) in order.</summary>
    Friend Class Section
        Friend Name As String
        Friend Items As New List(Of Object)

        Friend Sub New(ByVal aName As String)
            Name = aName
        End Sub
    End Class

    ''' <summary>One row as read (Nothing for a new one) and the records read from it.</summary>
    Friend Class UciRow
        Private pLine As String
        Private pOrig As List(Of String)
        Friend Recs As List(Of IUciRec)

        Friend Sub New(ByVal aLine As String, ByVal aRecs As IEnumerable(Of IUciRec))
            pLine = aLine
            Recs = aRecs.ToList
            pOrig = Recs.Select(Function(r) r.Gen).ToList
        End Sub

        ''' <summary>The row as read while its records are unchanged, else one new row per record.</summary>
        Friend Function Lines() As IEnumerable(Of String)
            Dim lLive As List(Of IUciRec) = Recs.Where(Function(r) r.Live).ToList
            If pLine IsNot Nothing AndAlso lLive.Count = Recs.Count AndAlso Recs.Select(Function(r) r.Gen).SequenceEqual(pOrig) Then Return {pLine}
            Return lLive.Select(Function(r) r.Gen)
        End Function
    End Class

    Friend Module UciText
        Private ReadOnly pInv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        Friend Function IsComment(ByVal aLine As String) As Boolean
            Return aLine.Trim = "" OrElse aLine.Contains("***")
        End Function

        Friend Function ToInt(ByVal aText As String) As Integer
            Dim lValue As Integer
            Integer.TryParse(aText, lValue)
            Return lValue
        End Function

        Friend Function ToDbl(ByVal aText As String) As Double
            Dim lValue As Double
            Double.TryParse(aText, Globalization.NumberStyles.Float, pInv, lValue)
            Return lValue
        End Function

        Friend Function IntText(ByVal aValue As Integer) As String
            Return If(aValue = 0, "", aValue.ToString)
        End Function

        ''' <summary>A number in at most aWidth characters.</summary>
        Friend Function Num(ByVal aValue As Double, ByVal aWidth As Integer) As String
            For lDigits As Integer = aWidth To 1 Step -1
                Dim lText As String = aValue.ToString("G" & lDigits, pInv)
                If lText.Length <= aWidth Then Return lText
            Next
            Return aValue.ToString(pInv)
        End Function

        ''' <summary>aText in a field of aWidth: right-aligned number, or left-aligned text for a negative width.</summary>
        Friend Function Fit(ByVal aText As String, ByVal aWidth As Integer) As String
            aText = If(aText, "").Trim
            Dim lValue As Double
            If aWidth > 0 AndAlso aText.Length > aWidth AndAlso Double.TryParse(aText, Globalization.NumberStyles.Float, pInv, lValue) Then aText = Num(lValue, aWidth)
            Return If(aWidth < 0, aText.PadRight(-aWidth), aText.PadLeft(aWidth)).Substring(0, Math.Abs(aWidth))
        End Function

        ''' <summary>Fields of a row by the layout "ID<start>.<length> ..."; "XX" is the text after them.</summary>
        Friend Function ReadFields(ByVal aLine As String, ByVal aLayout As String) As Dictionary(Of String, String)
            Dim lFields As New Dictionary(Of String, String)
            For Each lId As String In "SV SN SG SM S1 S2 MF TR TV TN TL TG TM T1 T2 SS GP ML".Split(" "c)
                lFields(lId) = ""
            Next
            Dim lNext As Integer = 1
            For Each lWord As String In aLayout.Split(" "c)
                Dim lPos() As String = lWord.Substring(2).Split("."c)
                lFields(lWord.Substring(0, 2)) = Mid(aLine, CInt(lPos(0)), CInt(lPos(1))).Trim
                lNext = CInt(lPos(0)) + CInt(lPos(1))
            Next
            lFields("XX") = Mid(aLine, lNext)
            Return lFields
        End Function

        Friend Function WriteFields(ByVal aLayout As String, ByVal aFields As Dictionary(Of String, String)) As String
            Dim lLine As New StringBuilder(Space(80))
            Dim lEnd As Integer = 0
            For Each lWord As String In aLayout.Split(" "c)
                Dim lPos() As String = lWord.Substring(2).Split("."c)
                Dim lLength As Integer = CInt(lPos(1))
                Dim lText As String = ""
                aFields.TryGetValue(lWord.Substring(0, 2), lText)
                If Not " SN S1 S2 MF TN TL T1 T2 ML ".Contains(" " & lWord.Substring(0, 2) & " ") Then lLength = -lLength
                lEnd = CInt(lPos(0)) - 1
                lLine.Remove(lEnd, Math.Abs(lLength)).Insert(lEnd, Fit(lText, lLength))
                lEnd += Math.Abs(lLength)
            Next
            Dim lTail As String = ""
            aFields.TryGetValue("XX", lTail)
            Return (lLine.ToString(0, lEnd) & lTail).TrimEnd
        End Function
    End Module
End Namespace
