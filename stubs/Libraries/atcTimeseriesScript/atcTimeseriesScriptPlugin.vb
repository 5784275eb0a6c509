' Stand-in for atcTimeseriesScript.atcTimeseriesScriptPlugin, an outside library that can't be had here.
' The project only registers it among atcDataManager.DataPlugins (frmMain); it opens none of the
' project's files, so it holds nothing of its own.
Namespace atcTimeseriesScript
    Public Class atcTimeseriesScriptPlugin
        Inherits atcData.atcDataSource
    End Class
End Namespace
