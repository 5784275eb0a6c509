' Stand-in for MapWinUtility.modFile, an outside library that can't be had here.
' Written from this project's calls only: file tests and file operations that answer False instead of failing.
Namespace MapWinUtility
    Public Module modFile
        ''' <summary>True when aPath is an existing file (if aAcceptFile) or an existing folder (if aAcceptFolder).</summary>
        Public Function FileExists(ByVal aPath As String, Optional ByVal aAcceptFolder As Boolean = False, Optional ByVal aAcceptFile As Boolean = True) As Boolean
            Return (aAcceptFile AndAlso IO.File.Exists(aPath)) OrElse (aAcceptFolder AndAlso IO.Directory.Exists(aPath))
        End Function

        ''' <summary>Deletes a file, or a folder (with all it holds when aRecursive). True when it is gone or never was.</summary>
        Public Function TryDelete(ByVal aPath As String, Optional ByVal aRecursive As Boolean = False) As Boolean
            Try
                If IO.File.Exists(aPath) Then
                    IO.File.Delete(aPath)
                ElseIf IO.Directory.Exists(aPath) Then
                    IO.Directory.Delete(aPath, aRecursive)
                End If
                Return True
            Catch ex As Exception
                Logger.Dbg("Could not delete " & aPath & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Copies a file, replacing aToPath; False when it cannot.</summary>
        Public Function TryCopy(ByVal aFromPath As String, ByVal aToPath As String) As Boolean
            Try
                IO.File.Copy(aFromPath, aToPath, True)
                Return True
            Catch ex As Exception
                Logger.Dbg("Could not copy " & aFromPath & " to " & aToPath & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Moves (renames) a file, replacing aToPath; False when it cannot.</summary>
        Public Function TryMove(ByVal aFromPath As String, ByVal aToPath As String) As Boolean
            Try
                If IO.File.Exists(aFromPath) AndAlso IO.File.Exists(aToPath) Then IO.File.Delete(aToPath)
                IO.File.Move(aFromPath, aToPath)
                Return True
            Catch ex As Exception
                Logger.Dbg("Could not move " & aFromPath & " to " & aToPath & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Makes a folder and any missing folders above it.</summary>
        Public Sub MkDirPath(ByVal aPath As String)
            IO.Directory.CreateDirectory(aPath)
        End Sub

        ''' <summary>The file name without its folder and without its last extension.</summary>
        Public Function FilenameNoExt(ByVal aFileName As String) As String
            Return IO.Path.GetFileNameWithoutExtension(aFileName)
        End Function
    End Module
End Namespace
