' Stand-in for atcData.atcDataManager, an outside library that can't be had here.
' Written from this project's calls only: the registered data plugins and the open data sources.
Namespace atcData
    Public Class atcDataManager
        ''' <summary>Sources opened through OpenDataSource and not removed.</summary>
        Public Shared ReadOnly Property DataSources As New List(Of atcTimeseriesSource)
        ''' <summary>One instance of each kind of source the program can open.</summary>
        Public Shared ReadOnly Property DataPlugins As New List(Of atcDataSource)

        Public Shared Sub Clear()
            DataSources.Clear()
            DataPlugins.Clear()
        End Sub

        ''' <summary>All series of all open sources.</summary>
        Public Shared ReadOnly Property DataSets As atcTimeseriesGroup
            Get
                Dim lAll As New atcTimeseriesGroup
                For Each lSource As atcTimeseriesSource In DataSources
                    lAll.AddRange(lSource.DataSets)
                Next
                Return lAll
            End Get
        End Property

        ''' <summary>The open source of the file aSpecification (full paths compared ignoring case), or Nothing.</summary>
        Public Shared Function DataSourceBySpecification(ByVal aSpecification As String) As atcTimeseriesSource
            Dim lFullPath As String = IO.Path.GetFullPath(aSpecification)
            For Each lSource As atcTimeseriesSource In DataSources
                If String.Equals(IO.Path.GetFullPath(lSource.Specification), lFullPath, StringComparison.OrdinalIgnoreCase) Then Return lSource
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Opens aDataSource on the file aSpecification and adds it to DataSources. With aDataSource
        ''' Nothing, a new source of the kind of the plugin registered for the file's extension is opened.
        ''' False when no plugin fits or the file can't be opened.
        ''' </summary>
        Public Shared Function OpenDataSource(ByVal aDataSource As atcTimeseriesSource, ByVal aSpecification As String, ByVal aAttributes As atcDataAttributes) As Boolean
            If aDataSource Is Nothing Then
                Dim lExtension As String = IO.Path.GetExtension(aSpecification)
                Dim lPlugin As atcTimeseriesSource = DataPlugins.OfType(Of atcTimeseriesSource).FirstOrDefault(Function(aPlugin) String.Equals(aPlugin.FileExtension, lExtension, StringComparison.OrdinalIgnoreCase))
                If lPlugin Is Nothing Then Return False
                aDataSource = CType(Activator.CreateInstance(lPlugin.GetType), atcTimeseriesSource)
            End If
            If Not aDataSource.Open(aSpecification, aAttributes) Then Return False
            DataSources.Add(aDataSource)
            Return True
        End Function

        Public Shared Sub RemoveDataSource(ByVal aDataSource As atcTimeseriesSource)
            DataSources.Remove(aDataSource)
        End Sub
    End Class
End Namespace
