' Stand-in for atcData.atcTimeseriesSource, an outside library that can't be had here.
' Written from this project's calls only: a source of timeseries read from (or written to) one file.
Namespace atcData
    Public MustInherit Class atcTimeseriesSource
        Inherits atcDataSource

        Private pDataSets As New atcTimeseriesGroup

        ''' <summary>The file the source was opened from.</summary>
        Public Property Specification As String = ""

        Public ReadOnly Property DataSets As atcTimeseriesGroup
            Get
                Return pDataSets
            End Get
        End Property

        ''' <summary>Extension (with the dot) of the files this kind of source opens when it is a registered plugin; "" for none.</summary>
        Friend Overridable ReadOnly Property FileExtension As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>Reads the file aSpecification; False when it can't be opened.</summary>
        Public MustOverride Function Open(ByVal aSpecification As String, Optional ByVal aAttributes As atcDataAttributes = Nothing) As Boolean

        ''' <summary>Reads again from the file the dates and values of aTs, one of this source's series.</summary>
        Friend MustOverride Sub ReadData(ByVal aTs As atcTimeseries)

        ''' <summary>Adds aDataSet to DataSets.</summary>
        Public Overridable Function AddDataSet(ByVal aDataSet As atcTimeseries, Optional ByVal aExistAction As EnumExistAction = EnumExistAction.ExistRenumber) As Boolean
            pDataSets.Add(aDataSet)
            Return True
        End Function

        ''' <summary>Lets go of the source's series.</summary>
        Public Sub Clear()
            pDataSets.Clear()
        End Sub
    End Class
End Namespace
