' Stand-in for WinHSPFlt.exe, the HSPF simulator, an outside program that can't be had here.
' Called as "WinHSPFlt <model>.uci"; files named in the .uci are taken relative to its folder. It does
' not simulate: it reads the model through the atcUCI stand-in and routes the land output already in the
' FILES BINO .hbn files (looked for beside the .uci, then in each folder above) to the EXT TARGETS:
' * inflow of an operation = sum of its SCHEMATIC sources (source output x area x MASS-LINK factor),
'   NETWORK sources (source output x factor) and EXT SOURCES (.wdm dataset x factor, DIV spreads a
'   coarser series over the steps); land output = the .hbn series Location "P:<id>"/"I:<id>", CONS =
'   mass-link source member (PQUAL/IQUAL: member-QUALID of QUAL-PROPS); a BMPRAC passes its inflow
'   times (1 - FRAC) of its *-FRAC table (FLOW-FRAC VOLFRC, SED-FRAC SEDFRC(n), DNUT-FRAC DNUFRC(n) ...);
'   a RCHRES passes its inflow unchanged (no storage, no losses).
' * A member stands for a quantity: IVOL/ROVOL/RO = volume, ISED/ROSED/SSED = sediment, IDNUT/NUIF1/
'   RODNUT/DNUST = dissolved nutrient ... (I- or RO- in front dropped), with subscripts (blank = 1);
'   sediment subscript 4 = the sum of 1 to 3.
' * Units per step: volume ac-ft (land in./ac x area / 12 by the mass link), sediment tons, others lb.
'   Targets: RO in cfs (ac-ft per step x 43560 / step seconds); members starting RO (ROVOL, ROSED ...)
'   as loads per step; any other member of a RCHRES/BMPRAC is a concentration in mg/L = load / volume
'   (tons/ac-ft x 735.48, lb/ac-ft x 0.36774; 0 when no volume); all times the EXT TARGETS factor.
' Steps: the GLOBAL period at the OPN SEQUENCE INDELT (hours or days); inputs at that step or coarser.
' Writes: each EXT TARGETS dataset of a .wdm file is rewritten in place in the text layout of
' atcWDM/atcDataSourceWDM.vb (same DSN line number and attribute lines, new start, step and values,
' 24 a line); the echo file (FILES MESSU) lists what was written and ends with "END OF JOB".
' Returns 0, or 1 with "ERROR: ..." in the echo file and no END OF JOB.
Imports System.Globalization
Imports System.IO
Imports atcData
Imports atcUCI

Module Program
    Private ReadOnly pInv As CultureInfo = CultureInfo.InvariantCulture
    ' Member -> quantity where dropping I/RO is not enough.
    Private ReadOnly pAlias As New Dictionary(Of String, String) From {
        {"RO", "VOL"}, {"SSED", "SED"}, {"NUIF1", "DNUT"}, {"DNUST", "DNUT"}, {"NUIF2", "SNUT"}, {"OXIF", "OX"}, {"PKIF", "PLK"}, {"PHIF", "PH"}}
    ' Quantity -> BMPRAC table and parameter of its removal fraction ({0}, {1} = subscripts).
    Private ReadOnly pFrac As New Dictionary(Of String, String) From {
        {"VOL", "FLOW-FRAC VOLFRC"}, {"HEAT", "HEAT-FRAC HTFRC"}, {"SED", "SED-FRAC SEDFRC({0})"}, {"DNUT", "DNUT-FRAC DNUFRC({0})"},
        {"OX", "OXY-FRAC OXYFRC({0})"}, {"PLK", "PLANK-FRAC PLKFRC({0})"}, {"PH", "PH-FRAC PHFRC({0})"},
        {"CON", "CONS-FRAC:{0} CONFRC"}, {"DQAL", "GQ-FRAC:{0} GQDFRC(*)"}, {"SQAL", "GQ-FRAC:{1} GQSFRC({0})"}}
    Private pUci As HspfUci
    Private pFolder As String
    Private pStart, pStep As Double
    Private pSteps As Integer
    Private pHbn As New List(Of atcTimeseries)
    Private pWdms As New Dictionary(Of String, atcWDM.atcDataSourceWDM)

    Function Main(ByVal aArgs() As String) As Integer
        Dim lEcho As New List(Of String) From {"HSPF stand-in run of " & String.Join(" ", aArgs)}
        Dim lEchoName As String = ""
        Try
            Dim lUciName As String = Path.GetFullPath(String.Join(" ", aArgs))
            pFolder = Path.GetDirectoryName(lUciName)
            pUci = New HspfUci
            pUci.FastReadUciForStarter(Nothing, lUciName)
            If pUci.EchoFileName <> "" Then lEchoName = Path.Combine(pFolder, pUci.EchoFileName)
            pStart = pUci.GlobalBlock.SDateJ
            pStep = pUci.OpnSeqBlock.Delt / 1440
            pSteps = CInt(Math.Round((pUci.GlobalBlock.EDateJ - pStart) / pStep))
            lEcho.Add(pSteps & " steps of " & pUci.OpnSeqBlock.Delt & " minutes from " & Date.FromOADate(pStart).ToString("yyyy/MM/dd HH:mm", pInv))
            For Each lFile As HspfFile In Enumerable.Range(1, pUci.FilesBlock.Count).Select(Function(i) pUci.FilesBlock.Value(i)).Where(Function(f) f.Typ = "BINO")
                Dim lHbn As New atcHspfBinOut.atcTimeseriesFileHspfBinOut
                Dim lFolder As String = pFolder
                Do Until lHbn.Open(Path.Combine(lFolder, lFile.Name))
                    lFolder = Path.GetDirectoryName(lFolder)
                    If lFolder Is Nothing Then Throw New FileNotFoundException("Land output not found: " & lFile.Name)
                Loop
                pHbn.AddRange(lHbn.DataSets)
            Next
            ' All targets are computed before any file is rewritten: EXT SOURCES may come from the same .wdm.
            Dim lTargets = pUci.Connections.Where(Function(c) c.Typ = 4 AndAlso c.Target.VolName.StartsWith("WDM")).Select(Function(c) Tuple.Create(c, Target(c))).ToList
            For Each lWdm In lTargets.GroupBy(Function(t) t.Item1.Target.VolName)
                Dim lName As String = WdmFile(lWdm.Key)
                RewriteWdm(lName, lWdm.ToDictionary(Function(t) t.Item1.Target.VolId, Function(t) t.Item2))
                For Each lT In lWdm
                    With lT.Item1
                        lEcho.Add(String.Format(pInv, "{0} {1} {2} {3} {4} -> {5} {6} {7}: mean {8:G6}", .Source.VolName, .Source.VolId, .Source.Group, .Source.Member, .Source.MemSub1, Path.GetFileName(lName), .Target.VolId, .Target.Member, lT.Item2.Average))
                    End With
                Next
            Next
            lEcho.Add("END OF JOB")
            Return 0
        Catch ex As Exception
            lEcho.Add("ERROR: " & ex.Message)
            Return 1
        Finally
            If lEchoName <> "" Then File.WriteAllLines(lEchoName, lEcho) Else lEcho.ForEach(AddressOf Console.WriteLine)
        End Try
    End Function

    ''' <summary>Quantity of a member and its subscripts, e.g. "SED 1 1" for ISED 1 or ROSED 1.</summary>
    Private Function Key(ByVal aMember As String, ByVal aSub1 As Integer, ByVal aSub2 As Integer) As String
        Dim lKind As String = aMember
        If Not pAlias.TryGetValue(aMember, lKind) Then lKind = If(aMember.StartsWith("RO"), aMember.Substring(2), If(aMember.StartsWith("I"), aMember.Substring(1), aMember))
        Return lKind & " " & Math.Max(1, aSub1) & " " & Math.Max(1, aSub2)
    End Function

    ''' <summary>Values of one EXT TARGETS row at the model steps, in the target's units.</summary>
    Private Function Target(ByVal aC As HspfConnection) As Double()
        Dim lOpn As HspfOperation = aC.Source.Opn
        Dim lKey As String = Key(aC.Source.Member, aC.Source.MemSub1, aC.Source.MemSub2)
        Dim lLoad() As Double = Outflow(lOpn, aC.Source, lKey)
        Dim lFactor As Double = aC.MFact
        If aC.Source.Member = "RO" Then
            lFactor *= 43560 / (pStep * 86400)
        ElseIf Not aC.Source.Member.StartsWith("RO") AndAlso (lOpn.Name = "RCHRES" OrElse lOpn.Name = "BMPRAC") Then
            Dim lVol() As Double = Outflow(lOpn, Nothing, "VOL 1 1")
            Dim lConc As Double = If(lKey.StartsWith("SED "), 907184740.0, 453592.37) / 1233481.84
            Return lLoad.Select(Function(v, i) If(lVol(i) > 0, v / lVol(i) * lConc * aC.MFact, 0)).ToArray
        End If
        Return lLoad.Select(Function(v) v * lFactor).ToArray
    End Function

    ''' <summary>Output per step of aOpn: land from the .hbn (aMember), else the quantity aKey it passes on.</summary>
    Private Function Outflow(ByVal aOpn As HspfOperation, ByVal aMember As HspfSrcTar, ByVal aKey As String) As Double()
        If aOpn.Name = "PERLND" OrElse aOpn.Name = "IMPLND" Then
            Dim lCons As String = aMember.Member
            Dim lTable As String = "QUAL-PROPS" & If(aMember.MemSub1 > 1, ":" & aMember.MemSub1, "")
            If (aMember.Group = "PQUAL" OrElse aMember.Group = "IQUAL") AndAlso aOpn.TableExists(lTable) Then lCons &= "-" & aOpn.Tables(lTable).ParmValue("QUALID").Trim
            Dim lLoc As String = aOpn.Name.Substring(0, 1) & ":" & aOpn.Id
            Dim lTs As atcTimeseries = pHbn.FirstOrDefault(Function(t) CStr(t.Attributes.GetValue("Location", "")) = lLoc AndAlso CStr(t.Attributes.GetValue("CONS", "")) = lCons)
            If lTs Is Nothing Then Throw New ApplicationException("No land output " & lCons & " for " & lLoc)
            Return AtSteps(lTs, "")
        End If
        Dim lParts() As String = aKey.Split(" "c)
        If lParts(0) = "SED" AndAlso lParts(1) = "4" Then ' total of sand, silt and clay
            Return Enumerable.Range(1, 3).Select(Function(n) Outflow(aOpn, aMember, "SED " & n & " " & lParts(2))).Aggregate(AddressOf Plus)
        End If
        Dim lFrac As Double = 0
        Dim lDef As String = Nothing
        If aOpn.Name = "BMPRAC" AndAlso pFrac.TryGetValue(lParts(0), lDef) Then
            Dim lTable() As String = String.Format(lDef, lParts(1), lParts(2)).Split(" "c)
            If aOpn.TableExists(lTable(0)) Then lFrac = Double.Parse(aOpn.Tables(lTable(0)).ParmValue(lTable(1)), pInv)
        End If
        Return Inflow(aOpn, aKey).Select(Function(v) v * (1 - lFrac)).ToArray
    End Function

    ''' <summary>Inflow per step of the quantity aKey into aOpn.</summary>
    Private Function Inflow(ByVal aOpn As HspfOperation, ByVal aKey As String) As Double()
        Dim lSum(pSteps - 1) As Double
        For Each lC As HspfConnection In aOpn.Sources
            Select Case lC.Typ
                Case 1
                    If Key(lC.Target.Member, lC.Target.MemSub1, lC.Target.MemSub2) = aKey Then
                        Dim lTs As atcTimeseries = Wdm(WdmFile(lC.Source.VolName)).DataSets.FindData("ID", lC.Source.VolId)(0)
                        lSum = Plus(lSum, AtSteps(lTs, lC.Tran).Select(Function(v) v * lC.MFact).ToArray)
                    End If
                Case 2
                    If Key(lC.Target.Member, lC.Target.MemSub1, lC.Target.MemSub2) = aKey Then
                        Dim lOut() As Double = Outflow(lC.Source.Opn, lC.Source, Key(lC.Source.Member, lC.Source.MemSub1, lC.Source.MemSub2))
                        lSum = Plus(lSum, lOut.Select(Function(v) v * lC.MFact).ToArray)
                    End If
                Case 3
                    For Each lM As HspfMassLink In pUci.MassLinks.Where(Function(m) m.MassLinkId = lC.MassLink AndAlso Key(m.Target.Member, m.Target.MemSub1, m.Target.MemSub2) = aKey)
                        Dim lOut() As Double = Outflow(lC.Source.Opn, lM.Source, Key(lM.Source.Member, lM.Source.MemSub1, lM.Source.MemSub2))
                        lSum = Plus(lSum, lOut.Select(Function(v) v * lC.MFact * lM.MFact).ToArray)
                    Next
            End Select
        Next
        Return lSum
    End Function

    Private Function Plus(ByVal a() As Double, ByVal b() As Double) As Double()
        Return a.Select(Function(v, i) v + b(i)).ToArray
    End Function

    ''' <summary>aTs at the model steps: the value whose interval holds each step's end (0 outside), DIV spreading it.</summary>
    Private Function AtSteps(ByVal aTs As atcTimeseries, ByVal aTran As String) As Double()
        Dim lDates As atcTimeseries = aTs.Dates
        Dim lStep As Double = lDates.Value(1) - lDates.Value(0)
        Dim lOut(pSteps - 1) As Double
        For lIndex As Integer = 0 To pSteps - 1
            Dim lAt As Integer = CInt(Math.Ceiling((pStart + (lIndex + 1) * pStep - lDates.Value(0)) / lStep - 0.0001))
            If lAt >= 1 AndAlso lAt <= aTs.numValues Then lOut(lIndex) = aTs.Value(lAt) * If(aTran = "DIV", pStep / lStep, 1)
        Next
        Return lOut
    End Function

    ''' <summary>Full path of the file of FILES type aVolume (WDM1 ...).</summary>
    Private Function WdmFile(ByVal aVolume As String) As String
        For lIndex As Integer = 1 To pUci.FilesBlock.Count
            If pUci.FilesBlock.Value(lIndex).Typ = aVolume Then Return Path.Combine(pFolder, pUci.FilesBlock.Value(lIndex).Name)
        Next
        Throw New ApplicationException("No file for " & aVolume)
    End Function

    Private Function Wdm(ByVal aFileName As String) As atcWDM.atcDataSourceWDM
        If Not pWdms.ContainsKey(aFileName) Then
            pWdms.Add(aFileName, New atcWDM.atcDataSourceWDM)
            If Not pWdms(aFileName).Open(aFileName) Then Throw New FileNotFoundException("Can't open " & aFileName)
        End If
        Return pWdms(aFileName)
    End Function

    ''' <summary>Replaces, in the text .wdm aFileName, the DSN line and values of each dataset in aValues; other lines are kept.</summary>
    Private Sub RewriteWdm(ByVal aFileName As String, ByVal aValues As Dictionary(Of Integer, Double()))
        Dim lText As String = File.ReadAllText(aFileName)
        Dim lNewLine As String = If(lText.Contains(vbCrLf), vbCrLf, vbLf)
        Dim lOut As New List(Of String)
        Dim lPending() As Double = Nothing ' values of the current dataset, until written
        Dim lInTarget As Boolean = False
        Dim lDays As Boolean = pUci.OpnSeqBlock.Delt Mod 1440 = 0
        For Each lLine As String In lText.Replace(vbCr, "").Split(vbLf(0)).Concat({"DSN"})
            Dim lFields() As String = lLine.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            Dim lIsValues As Boolean = lFields.Length > 0 AndAlso Not lFields(0).StartsWith("#") AndAlso lFields(0) <> "DSN" AndAlso Not lLine.Contains("=")
            If lPending IsNot Nothing AndAlso (lIsValues OrElse (lFields.Length > 0 AndAlso lFields(0) = "DSN")) Then
                lOut.AddRange(Enumerable.Range(0, (lPending.Length + 23) \ 24).Select(Function(r) String.Join(" ", lPending.Skip(r * 24).Take(24).Select(Function(v) v.ToString("G6", pInv)))))
                lPending = Nothing
            End If
            If lFields.Length > 1 AndAlso lFields(0) = "DSN" Then
                lInTarget = aValues.TryGetValue(CInt(lFields(1)), lPending)
                If lInTarget Then
                    aValues.Remove(CInt(lFields(1)))
                    lLine = String.Format(pInv, "DSN {0} {1:yyyy/MM/dd HH:mm} {2} {3}", lFields(1), Date.FromOADate(pStart), If(lDays, 4, 3), pUci.OpnSeqBlock.Delt \ If(lDays, 1440, 60))
                End If
            ElseIf lIsValues AndAlso lInTarget Then
                Continue For
            End If
            lOut.Add(lLine)
        Next
        If aValues.Count > 0 Then Throw New ApplicationException("Dataset " & aValues.Keys.First & " not in " & aFileName)
        lOut.RemoveAt(lOut.Count - 1)
        File.WriteAllText(aFileName, String.Join(lNewLine, lOut))
    End Sub
End Module
