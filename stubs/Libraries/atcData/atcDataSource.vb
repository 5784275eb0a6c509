' Stand-in for atcData.atcDataSource, an outside library that can't be had here.
' Written from this project's calls only: the common base of the data plugins and sources.
Namespace atcData
    Public MustInherit Class atcDataSource
        ''' <summary>What AddDataSet does when the dataset's number is already taken.</summary>
        Public Enum EnumExistAction
            ''' <summary>The added dataset gets the next free number.</summary>
            ExistRenumber
        End Enum
    End Class
End Namespace
