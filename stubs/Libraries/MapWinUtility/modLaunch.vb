' Stand-in for MapWinUtility.modLaunch, an outside library that can't be had here.
' Written from this project's calls only: runs another program. Outside Windows a .exe is taken to be a
' .NET program and is run by "mono".
Namespace MapWinUtility
    Public Module modLaunch
        ''' <summary>
        ''' Runs aExePath with aArguments in the folder aWorkingDir. With aWait, waits for it and returns its
        ''' exit code; otherwise returns 0 once it started. -1 when it could not be started. aProcessName names
        ''' the program in the log. The 5th and 6th arguments are accepted for the callers' forms; no caller
        ''' shows what they change.
        ''' </summary>
        Public Function LaunchProgram(ByVal aExePath As String, ByVal aWorkingDir As String, Optional ByVal aArguments As String = "", Optional ByVal aWait As Boolean = True, Optional ByVal aOption5 As Boolean = False, Optional ByVal aOption6 As Boolean = False, Optional ByVal aProcessName As String = Nothing) As Integer
            Dim lName As String = If(String.IsNullOrEmpty(aProcessName), IO.Path.GetFileName(aExePath), aProcessName)
            Logger.Dbg("Launching " & lName & ": """ & aExePath & """ " & aArguments & " in " & aWorkingDir)
            Try
                Using lProcess As Process = Process.Start(StartInfo(aExePath, aArguments, aWorkingDir))
                    If Not aWait Then Return 0
                    lProcess.WaitForExit()
                    Logger.Dbg(lName & " exited with code " & lProcess.ExitCode)
                    Return lProcess.ExitCode
                End Using
            Catch ex As Exception
                Logger.Dbg("Could not run " & aExePath & ": " & ex.Message)
                Return -1
            End Try
        End Function

        ''' <summary>How to start aExePath directly (no shell), through mono for a .exe outside Windows.</summary>
        Friend Function StartInfo(ByVal aExePath As String, ByVal aArguments As String, ByVal aWorkingDir As String) As ProcessStartInfo
            Dim lStart As New ProcessStartInfo(aExePath, aArguments) With {.UseShellExecute = False, .WorkingDirectory = aWorkingDir}
            If Environment.OSVersion.Platform <> PlatformID.Win32NT AndAlso aExePath.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
                lStart.FileName = "mono"
                lStart.Arguments = """" & aExePath & """ " & aArguments
            End If
            Return lStart
        End Function
    End Module
End Namespace
