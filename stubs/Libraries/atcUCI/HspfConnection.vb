' Stand-in for atcUCI's connections and mass links, an outside library that can't be had here.
' Written from this project's calls only; the .uci text is described in HspfUci.vb.
'
' Row columns (1-based, "first-last"; numbers right-aligned, text left-aligned; blank numbers read as 0,
' a blank factor as 1; text after the last column is kept):
'   EXT SOURCES (Typ 1): source volume 1-6, number 7-10, member 12-17, sub 18-19, unit system 21-24,
'     gap 25-28, factor 29-38, tran 39-42, target volume 44-49, first number 50-53, last 54-57,
'     group 59-64, member 66-71, subs 72-73 and 74-75.
'   NETWORK (Typ 2): as EXT SOURCES but source group 12-17, member 19-24, subs 25-26 and 27-28.
'   SCHEMATIC (Typ 3): source 1-6, 7-10, area factor 29-38, target 44-49, 50-53, mass link 57-60,
'     target subs 61-62 and 63-64.
'   EXT TARGETS (Typ 4): source 1-6, 7-10, group 12-17, member 19-24, subs 25-26 and 27-28, factor
'     29-38, tran 39-42, target volume 44-49, number 50-53, member 55-60, sub 61-62, unit system 64-67.
'   MASS-LINK rows: source 1-6, group 12-17, member 19-24, subs 25-26 and 27-28, factor 29-38,
'     tran 39-42, target 44-49, group 59-64, member 66-71, subs 72-73 and 74-75.
' A target range (first-last) gives one connection for each operation in it.
Namespace atcUCI
    ''' <summary>One end of a connection or mass link.</summary>
    Public Class HspfSrcTar
        Public Property Opn As HspfOperation
        Public Property VolName As String = ""
        Public Property VolId As Integer
        Public Property Group As String = ""
        Public Property Member As String = ""
        Public Property MemSub1 As Integer
        Public Property MemSub2 As Integer
    End Class

    Public Class HspfConnection
        Implements IUciRec
        ' Field ids: S/T = source/target, V volume name, N number, L last number, G group, M member,
        ' 1/2 subs; MF factor, TR tran, SS unit system, GP gap, ML mass link.
        Private Shared ReadOnly pLayouts() As String = {
            "SV1.6 SN7.4 SM12.6 S118.2 SS21.4 GP25.4 MF29.10 TR39.4 TV44.6 TN50.4 TL54.4 TG59.6 TM66.6 T172.2 T274.2",
            "SV1.6 SN7.4 SG12.6 SM19.6 S125.2 S227.2 MF29.10 TR39.4 TV44.6 TN50.4 TL54.4 TG59.6 TM66.6 T172.2 T274.2",
            "SV1.6 SN7.4 MF29.10 TV44.6 TN50.4 ML57.4 T161.2 T263.2",
            "SV1.6 SN7.4 SG12.6 SM19.6 S125.2 S227.2 MF29.10 TR39.4 TV44.6 TN50.4 TM55.6 T161.2 SS64.4"}
        Friend Const MassLinkLayout As String = "SV1.6 SG12.6 SM19.6 S125.2 S227.2 MF29.10 TR39.4 TV44.6 TG59.6 TM66.6 T172.2 T274.2"
        Private pTail As String = ""

        ''' <summary>1 EXT SOURCES, 2 NETWORK, 3 SCHEMATIC, 4 EXT TARGETS.</summary>
        Public Property Typ As Integer
        Public ReadOnly Property Source As New HspfSrcTar
        Public ReadOnly Property Target As New HspfSrcTar
        Public Property MFact As Double = 1
        Public Property MassLink As Integer
        Public Property Uci As HspfUci
        Public Property Tran As String = ""
        Public Property Ssystem As String = ""
        Public Property Sgapstrg As String = ""
        ''' <summary>Written as a "***" line before a new row.</summary>
        Public Property Comment As String = ""

        ''' <summary>Reads a row of block type aTyp, adds its connections to the model and the operations.</summary>
        Friend Shared Function Read(ByVal aUci As HspfUci, ByVal aTyp As Integer, ByVal aLine As String) As List(Of HspfConnection)
            Dim lF As Dictionary(Of String, String) = ReadFields(aLine, pLayouts(aTyp - 1))
            Dim lFirst As Integer = ToInt(lF("TN"))
            Dim lIds As List(Of Integer) = Enumerable.Range(lFirst, Math.Max(1, ToInt(lF("TL")) - lFirst + 1)).Where(Function(i) aUci.FindOpn(lF("TV"), i) IsNot Nothing).ToList
            If lIds.Count = 0 Then lIds.Add(lFirst)
            Dim lList As New List(Of HspfConnection)
            For Each lId As Integer In lIds
                Dim lC As New HspfConnection With {.Typ = aTyp, .Uci = aUci, .MassLink = ToInt(lF("ML")), .Tran = lF("TR"), .Ssystem = lF("SS"), .Sgapstrg = lF("GP"), .pTail = lF("XX")}
                lC.MFact = SetEnds(lF, lC.Source, lC.Target)
                lC.Target.VolId = lId
                lC.Source.Opn = aUci.FindOpn(lC.Source.VolName, lC.Source.VolId)
                lC.Target.Opn = aUci.FindOpn(lC.Target.VolName, lId)
                lC.Source.Opn?.Targets.Add(lC)
                lC.Target.Opn?.Sources.Add(lC)
                aUci.Connections.Add(lC)
                lList.Add(lC)
            Next
            Return lList
        End Function

        Private Function Gen() As String Implements IUciRec.Gen
            Dim lF As Dictionary(Of String, String) = EndFields(Source, Target, MFact, Tran)
            lF("SS") = Ssystem
            lF("GP") = Sgapstrg
            lF("ML") = IntText(MassLink)
            lF("XX") = pTail
            Return WriteFields(pLayouts(Typ - 1), lF)
        End Function

        Private Function Live() As Boolean Implements IUciRec.Live
            Return Uci IsNot Nothing AndAlso Uci.Connections.Contains(Me)
        End Function

        Friend Shared Function EndFields(ByVal aSrc As HspfSrcTar, ByVal aTar As HspfSrcTar, ByVal aMFact As Double, ByVal aTran As String) As Dictionary(Of String, String)
            Return New Dictionary(Of String, String) From {
                {"SV", aSrc.VolName}, {"SN", IntText(aSrc.VolId)}, {"SG", aSrc.Group}, {"SM", aSrc.Member}, {"S1", IntText(aSrc.MemSub1)}, {"S2", IntText(aSrc.MemSub2)},
                {"MF", Num(aMFact, 10)}, {"TR", aTran},
                {"TV", aTar.VolName}, {"TN", IntText(aTar.VolId)}, {"TG", aTar.Group}, {"TM", aTar.Member}, {"T1", IntText(aTar.MemSub1)}, {"T2", IntText(aTar.MemSub2)}}
        End Function

        ''' <summary>Fills both ends from read fields; returns the factor.</summary>
        Friend Shared Function SetEnds(ByVal aF As Dictionary(Of String, String), ByVal aSrc As HspfSrcTar, ByVal aTar As HspfSrcTar) As Double
            aSrc.VolName = aF("SV") : aSrc.VolId = ToInt(aF("SN")) : aSrc.Group = aF("SG") : aSrc.Member = aF("SM")
            aSrc.MemSub1 = ToInt(aF("S1")) : aSrc.MemSub2 = ToInt(aF("S2"))
            aTar.VolName = aF("TV") : aTar.VolId = ToInt(aF("TN")) : aTar.Group = aF("TG") : aTar.Member = aF("TM")
            aTar.MemSub1 = ToInt(aF("T1")) : aTar.MemSub2 = ToInt(aF("T2"))
            Return If(aF("MF") = "", 1, ToDbl(aF("MF")))
        End Function
    End Class

    Public Class HspfMassLink
        Implements IUciRec
        Private pTail As String = ""

        Public Property MassLinkId As Integer
        Public ReadOnly Property Source As New HspfSrcTar
        Public ReadOnly Property Target As New HspfSrcTar
        Public Property MFact As Double = 1
        Public Property Tran As String = ""
        Public Property Uci As HspfUci

        Friend Sub Read(ByVal aLine As String)
            Dim lF As Dictionary(Of String, String) = ReadFields(aLine, HspfConnection.MassLinkLayout)
            MFact = HspfConnection.SetEnds(lF, Source, Target)
            Tran = lF("TR")
            pTail = lF("XX")
        End Sub

        Private Function Gen() As String Implements IUciRec.Gen
            Dim lF As Dictionary(Of String, String) = HspfConnection.EndFields(Source, Target, MFact, Tran)
            lF("XX") = pTail
            Return WriteFields(HspfConnection.MassLinkLayout, lF)
        End Function

        Private Function Live() As Boolean Implements IUciRec.Live
            Return Uci IsNot Nothing AndAlso Uci.MassLinks.Contains(Me)
        End Function
    End Class
End Namespace
