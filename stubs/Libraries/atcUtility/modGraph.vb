' Stand-in for the graph-saving extension of this project's outside libraries, which can't be had here.
' ZedGraph 5.2.1 has no SaveIn; this adds it to ZedGraphControl. File format: PNG image of the whole graph.
Namespace atcUtility
    Public Module modGraph
        ''' <summary>Saves the graph, at the control's size and with its automatic scales worked out, as the PNG image aFileName.</summary>
        <Runtime.CompilerServices.Extension>
        Public Sub SaveIn(ByVal aGraph As ZedGraph.ZedGraphControl, ByVal aFileName As String)
            aGraph.AxisChange()
            Using lImage As Drawing.Image = aGraph.MasterPane.GetImage()
                lImage.Save(aFileName, Drawing.Imaging.ImageFormat.Png)
            End Using
        End Sub
    End Module
End Namespace
