' Stand-in for atcUCI's operations, operation blocks, tables and met segments, an outside library that
' can't be had here. Written from this project's calls only; the .uci text is described in HspfUci.vb.
'
' Tables known by name: the row gives the operation range in columns 1-10, then these parameters from
' column 11 in this order, numbers in 10 characters (right-aligned), "NAME:w" = text of w characters
' (left-aligned). Text after them is kept. Other tables are kept as text; their parameters are not known.
' Parms(i) counts from 0 (GQ-FRAC: 2 = GQDFRC(*), 3 to 5 = GQSFRC(1) to GQSFRC(3)).
Imports System.Text

Namespace atcUCI
    Public Class HspfOpnBlk
        Friend Sec As Section
        Public ReadOnly Property Ids As New List(Of HspfOperation)

        Friend Sub New(ByVal aName As String)
            Sec = New Section(aName)
            Sec.Items.AddRange({aName, "END " & aName})
        End Sub

        Public Function Count() As Integer
            Return Ids.Count
        End Function

        Public Function OperFromID(ByVal aId As Integer) As HspfOperation
            Return Ids.Find(Function(o) o.Id = aId)
        End Function

        ''' <summary>Adds the table to each operation of type aOperationName in this block that lacks it.</summary>
        Public Sub AddTableForAll(ByVal aTableName As String, ByVal aOperationName As String)
            For Each lOpn As HspfOperation In Ids.Where(Function(o) o.Name = aOperationName)
                AddTable(lOpn, aTableName)
            Next
        End Sub

        ''' <summary>Adds "NAME:n" (and the first n-1 tables of that name the operation lacks) as the n-th table of that name in this block.</summary>
        Friend Sub AddTable(ByVal aOpn As HspfOperation, ByVal aTableName As String)
            Dim lName() As String = aTableName.ToUpper.Split(":"c)
            For lNth As Integer = 1 To If(lName.Length > 1, CInt(lName(1)), 1)
                If aOpn.TableExists(lName(0) & ":" & lNth) Then Continue For
                Dim lTab As Section = Sec.Items.OfType(Of Section).Where(Function(t) t.Name = lName(0)).ElementAtOrDefault(lNth - 1)
                If lTab Is Nothing Then
                    lTab = New Section(lName(0))
                    lTab.Items.AddRange({"  " & lName(0), HspfTable.Header(Sec.Name & " " & lName(0)), "  END " & lName(0)})
                    Sec.Items.Insert(Sec.Items.Count - 1, lTab)
                End If
                Dim lTable As New HspfTable(aOpn, lTab, "")
                lTab.Items.Insert(lTab.Items.Count - 1, New UciRow(Nothing, {lTable}))
                ' The operation's tables stay in file order.
                Dim lAt As Integer = Sec.Items.IndexOf(lTab)
                Dim lPos As Integer = aOpn.Tables.FindIndex(Function(t) Sec.Items.IndexOf(t.Group) > lAt)
                aOpn.Tables.Insert(If(lPos < 0, aOpn.Tables.Count, lPos), lTable)
            Next
        End Sub

        Friend Sub Read(ByVal aLines As List(Of String))
            Sec.Items.Clear()
            Dim lTab As Section = Nothing
            For lIndex As Integer = 0 To aLines.Count - 1
                Dim lLine As String = aLines(lIndex)
                Dim lTrim As String = lLine.Trim
                If lTab IsNot Nothing Then
                    lTab.Items.Add(If(IsComment(lLine) OrElse lTrim.StartsWith("END "), lLine, ReadRow(lTab, lLine)))
                    If lTrim = "END " & lTab.Name Then lTab = Nothing
                ElseIf lIndex = 0 OrElse lIndex = aLines.Count - 1 OrElse IsComment(lLine) Then
                    Sec.Items.Add(lLine)
                Else
                    lTab = New Section(lTrim)
                    lTab.Items.Add(lLine)
                    Sec.Items.Add(lTab)
                End If
            Next
        End Sub

        ''' <summary>A table row: one HspfTable for each operation in its range; other lines stay text.</summary>
        Private Function ReadRow(ByVal aTab As Section, ByVal aLine As String) As Object
            Dim lIds As String = aLine.PadRight(10).Substring(0, 10)
            Dim lFirst, lLast As Integer
            If Not Integer.TryParse(lIds.Substring(0, 5), lFirst) Then Return aLine
            If Not Integer.TryParse(lIds.Substring(5), lLast) Then lLast = lFirst
            Dim lTables As New List(Of HspfTable)
            For Each lOpn As HspfOperation In Ids.Where(Function(o) o.Id >= lFirst AndAlso o.Id <= lLast)
                If aTab.Name = "GEN-INFO" AndAlso Not lOpn.TableExists("GEN-INFO") Then lOpn.Description = Mid(aLine, 11, 20).Trim
                lTables.Add(New HspfTable(lOpn, aTab, aLine.PadRight(10).Substring(10)))
                lOpn.Tables.Add(lTables.Last)
            Next
            Return New UciRow(aLine, lTables)
        End Function
    End Class

    Public Class HspfOperation
        Public Property Name As String = ""
        Public Property Id As Integer
        Public Property Description As String = ""
        Public Property OpnBlk As HspfOpnBlk
        Public Property Uci As HspfUci
        ''' <summary>Connections ending at this operation (EXT SOURCES, NETWORK, SCHEMATIC).</summary>
        Public ReadOnly Property Sources As New List(Of HspfConnection)
        ''' <summary>Connections starting at this operation (NETWORK, SCHEMATIC, EXT TARGETS).</summary>
        Public ReadOnly Property Targets As New List(Of HspfConnection)
        Public ReadOnly Property Tables As New HspfTables

        Public Function TableExists(ByVal aTableName As String) As Boolean
            Return Tables(aTableName) IsNot Nothing
        End Function

        ''' <summary>Id of the first operation of type aOperationName this one flows to, 0 when none.</summary>
        Public Function DownOper(ByVal aOperationName As String) As Integer
            Dim lConnection As HspfConnection = Targets.Find(Function(c) c.Target.VolName = aOperationName)
            Return If(lConnection Is Nothing, 0, lConnection.Target.VolId)
        End Function

        ''' <summary>The met inputs: EXT SOURCES rows into this operation's EXTNL group.</summary>
        Public ReadOnly Property MetSeg As HspfMetSeg
            Get
                Return New HspfMetSeg(Sources)
            End Get
        End Property
    End Class

    ''' <summary>An operation's tables in file order; Item("NAME:n") is the n-th of that name, Nothing if absent.</summary>
    Public Class HspfTables
        Inherits List(Of HspfTable)

        Default Public Overloads ReadOnly Property Item(ByVal aTableName As String) As HspfTable
            Get
                Dim lName() As String = aTableName.ToUpper.Split(":"c)
                Return Me.Where(Function(t) t.Name = lName(0)).ElementAtOrDefault(If(lName.Length > 1, CInt(lName(1)), 1) - 1)
            End Get
        End Property
    End Class

    Public Class HspfTable
        Implements IUciRec
        Private Shared ReadOnly pDefText() As String = {
            "RCHRES ACTIVITY CONSFG SEDFG GQALFG OXFG NUTFG PLKFG PHFG",
            "RCHRES GQ-GENDATA NGQUAL",
            "RCHRES GQ-QALDATA GQID:20 QTYID:10",
            "RCHRES NCONS NCONS",
            "RCHRES CONS-DATA CONID:20 QTYID:10",
            "PERLND QUAL-PROPS QUALID:10",
            "IMPLND QUAL-PROPS QUALID:10",
            "BMPRAC GEN-INFO BMPID:20 NGQUAL NCONS",
            "BMPRAC PRINT-INFO",
            "BMPRAC FLOW-FRAC VOLFRC",
            "BMPRAC HEAT-FRAC HTFRC",
            "BMPRAC SED-FRAC SEDFRC(1) SEDFRC(2) SEDFRC(3)",
            "BMPRAC CONS-FRAC CONID:20 CQTYID:10 CONFRC",
            "BMPRAC GQ-FRAC GQID:20 GQTYID:10 GQDFRC(*) GQSFRC(1) GQSFRC(2) GQSFRC(3)",
            "BMPRAC OXY-FRAC OXYFRC(1) OXYFRC(2)",
            "BMPRAC DNUT-FRAC DNUFRC(1) DNUFRC(2) DNUFRC(3) DNUFRC(4)",
            "BMPRAC ADSNUT-FRAC SNUFRC(1) SNUFRC(2) SNUFRC(3) SNUFRC(4) SNUFRC(5) SNUFRC(6)",
            "BMPRAC PLANK-FRAC PLKFRC(1) PLKFRC(2) PLKFRC(3) PLKFRC(4) PLKFRC(5)",
            "BMPRAC PH-FRAC PHFRC(1) PHFRC(2)"}
        ' "<operation type> <table>" -> parameter words
        Private Shared ReadOnly pDefs As Dictionary(Of String, String()) = pDefText.ToDictionary(
            Function(s) String.Join(" ", s.Split(" "c).Take(2)), Function(s) s.Split(" "c).Skip(2).ToArray)
        Private pOpn As HspfOperation
        ' Row text after column 10 for a table without a definition, else the text after the parameters.
        Private pText As String
        Friend Group As Section

        Public ReadOnly Property Name As String
        Public ReadOnly Property Parms As New HspfParms

        ''' <summary>aText: the row after column 10 ("" for a new table: numbers 0, text blank).</summary>
        Friend Sub New(ByVal aOpn As HspfOperation, ByVal aGroup As Section, ByVal aText As String)
            pOpn = aOpn
            Group = aGroup
            Name = aGroup.Name
            pText = aText
            Dim lDef() As String = Nothing
            If pDefs.TryGetValue(aOpn.Name & " " & Name, lDef) Then
                Dim lPos As Integer = 1
                For Each lWord As String In lDef
                    Dim lWidth As Integer = Width(lWord)
                    Dim lValue As String = Mid(aText, lPos, Math.Abs(lWidth)).Trim
                    If aText = "" AndAlso lWidth > 0 Then lValue = "0"
                    Parms.Add(New HspfParm With {.Name = lWord.Split(":"c)(0), .Width = lWidth, .Value = lValue})
                    lPos += Math.Abs(lWidth)
                Next
                pText = Mid(aText, lPos)
            End If
        End Sub

        ''' <summary>Field width of a parameter word: 10 for a number, minus w for text "NAME:w".</summary>
        Private Shared Function Width(ByVal aWord As String) As Integer
            Return If(aWord.Contains(":"), -CInt(aWord.Split(":"c)(1)), 10)
        End Function

        ''' <summary>Comment line naming the columns of a new table.</summary>
        Friend Shared Function Header(ByVal aKey As String) As String
            Dim lSb As New StringBuilder("    # -  #")
            Dim lDef() As String = Nothing
            pDefs.TryGetValue(aKey, lDef)
            For Each lWord As String In If(lDef, New String() {})
                lSb.Append(Fit(lWord.Split(":"c)(0), Width(lWord)))
            Next
            Return lSb.Append(" ***").ToString
        End Function

        Public Function ParmValue(ByVal aParmName As String) As String
            Return Parms(aParmName).Value
        End Function

        Private Function Gen() As String Implements IUciRec.Gen
            Dim lSb As New StringBuilder(pOpn.Id.ToString.PadLeft(5) & Space(5))
            For Each lParm As HspfParm In Parms
                lSb.Append(Fit(lParm.Value, lParm.Width))
            Next
            Return lSb.Append(pText).ToString.TrimEnd
        End Function

        Private Function Live() As Boolean Implements IUciRec.Live
            Return True
        End Function
    End Class

    ''' <summary>A table's parameters: by name, or by position from 0.</summary>
    Public Class HspfParms
        Inherits List(Of HspfParm)

        Default Public Overloads ReadOnly Property Item(ByVal aParmName As String) As HspfParm
            Get
                Dim lParm As HspfParm = Find(Function(p) p.Name = aParmName.ToUpper)
                If lParm Is Nothing Then Throw New ApplicationException("No parameter " & aParmName & " in this table")
                Return lParm
            End Get
        End Property
    End Class

    Public Class HspfParm
        Friend Name As String
        Friend Width As Integer
        ''' <summary>The value as text; written back in the parameter's field on Save.</summary>
        Public Property Value As String
    End Class

    Public Class HspfMetSeg
        Public ReadOnly Property MetSegRecs As New List(Of HspfMetSegRecord)

        Friend Sub New(ByVal aSources As List(Of HspfConnection))
            For Each lConnection As HspfConnection In aSources.Where(Function(c) c.Typ = 1 AndAlso c.Target.Group = "EXTNL")
                MetSegRecs.Add(New HspfMetSegRecord(lConnection.Target.Member, lConnection.Source))
            Next
        End Sub
    End Class

    Public Class HspfMetSegRecord
        ''' <summary>The input fed, e.g. PREC.</summary>
        Public Property Name As String
        Public ReadOnly Property Source As HspfSrcTar

        Friend Sub New(ByVal aName As String, ByVal aSource As HspfSrcTar)
            Name = aName
            Source = aSource
        End Sub
    End Class
End Namespace
