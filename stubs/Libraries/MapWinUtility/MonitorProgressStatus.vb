' Stand-in for MapWinUtility.MonitorProgressStatus, an outside library that can't be had here.
' Written from this project's calls only: passes status and progress to a separate status window program.
' Protocol (spoken by the stand-in monitor of stubs/StatusMonitor): the monitor is started in the program
' folder with the calling process id as its argument. Each status text is written as one line to its standard input
' (texts such as "LABEL TITLE x", "PROGRESS TIME ON" or "HIDE" are commands to it), progress as the line
' "PROGRESS <current> <last>". A line "CANCEL" from its standard output asks to stop: the next progress
' report then raises ProgressCancelException. Everything is also passed on to InnerProgressStatus.
Namespace MapWinUtility
    Public Class MonitorProgressStatus
        Implements IProgressStatus
        Private pProcess As Process
        Private pCancelled As Boolean

        ''' <summary>The progress display that was in use before; it gets everything too.</summary>
        Public Property InnerProgressStatus As IProgressStatus

        ''' <summary>Starts the monitor program aMonitorExe; False when there is no such file or it does not start.</summary>
        Public Function StartMonitor(ByVal aMonitorExe As String, ByVal aProgramDir As String, ByVal aProcessID As String) As Boolean
            If String.IsNullOrEmpty(aMonitorExe) OrElse Not IO.File.Exists(aMonitorExe) Then
                Logger.Dbg("No status monitor at '" & aMonitorExe & "'")
                Return False
            End If
            Try
                Dim lStart As ProcessStartInfo = StartInfo(aMonitorExe, aProcessID, aProgramDir)
                lStart.RedirectStandardInput = True
                lStart.RedirectStandardOutput = True
                pProcess = Process.Start(lStart)
                AddHandler pProcess.OutputDataReceived, Sub(aSender As Object, aArgs As DataReceivedEventArgs)
                                                            If aArgs.Data = "CANCEL" Then pCancelled = True
                                                        End Sub
                pProcess.BeginOutputReadLine()
                Return True
            Catch ex As Exception
                Logger.Dbg("Could not start status monitor " & aMonitorExe & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Closes the monitor's input and ends it if it does not end by itself within two seconds.</summary>
        Public Sub StopMonitor()
            If pProcess Is Nothing Then Return
            If Not pProcess.HasExited Then
                pProcess.StandardInput.Close()
                If Not pProcess.WaitForExit(2000) Then pProcess.Kill()
            End If
            pProcess.Dispose()
            pProcess = Nothing
        End Sub

        Public Sub Status(ByVal aMessage As String) Implements IProgressStatus.Status
            Send(aMessage)
            If InnerProgressStatus IsNot Nothing Then InnerProgressStatus.Status(aMessage)
        End Sub

        Public Sub Progress(ByVal aCurrent As Integer, ByVal aLast As Integer) Implements IProgressStatus.Progress
            If pCancelled Then
                pCancelled = False
                Throw New ProgressCancelException
            End If
            Send("PROGRESS " & aCurrent & " " & aLast)
            If InnerProgressStatus IsNot Nothing Then InnerProgressStatus.Progress(aCurrent, aLast)
        End Sub

        Private Sub Send(ByVal aLine As String)
            If pProcess IsNot Nothing AndAlso Not pProcess.HasExited Then pProcess.StandardInput.WriteLine(aLine)
        End Sub
    End Class
End Namespace
