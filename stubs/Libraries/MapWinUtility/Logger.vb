' Stand-in for MapWinUtility.Logger, an outside library that can't be had here.
' Written from this project's calls only: a debug log written to a file.
Namespace MapWinUtility
    Public Class Logger
        Private Shared pLogFileName As String = ""

        ''' <summary>Starts writing the debug log to aLogFileName (its folder is made when missing).</summary>
        Public Shared Sub StartToFile(ByVal aLogFileName As String, Optional ByVal aAppend As Boolean = False, Optional ByVal aRenameExisting As Boolean = True, Optional ByVal aForceNameChange As Boolean = False)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(aLogFileName)))
            If Not aAppend AndAlso IO.File.Exists(aLogFileName) Then IO.File.Delete(aLogFileName)
            pLogFileName = aLogFileName
        End Sub

        ''' <summary>Writes one time-stamped line to the log; extra texts follow the message.</summary>
        Public Shared Sub Dbg(ByVal aMessage As String, ByVal ParamArray aExtra() As String)
            Dim lLine As String = Now.ToString("HH:mm:ss.fff") & vbTab & aMessage
            If aExtra IsNot Nothing AndAlso aExtra.Length > 0 Then lLine &= vbTab & String.Join(vbTab, aExtra)
            If pLogFileName.Length > 0 Then
                SyncLock pLogFileName
                    IO.File.AppendAllText(pLogFileName, lLine & vbCrLf)
                End SyncLock
            Else
                Debug.WriteLine(lLine)
            End If
        End Sub
    End Class
End Namespace
