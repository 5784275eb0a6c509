' Stand-in for atcData.atcDataGroup, an outside library that can't be had here.
' Written from this project's calls only: a list of series (Add, keyed Add, Count, For Each), as atcCollection keeps it.
Namespace atcData
    Public Class atcDataGroup
        Inherits atcUtility.atcCollection
    End Class
End Namespace
