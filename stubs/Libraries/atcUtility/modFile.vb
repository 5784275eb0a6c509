' Stand-in for atcUtility.modFile, an outside library that can't be had here.
' Written from this project's calls only: file names, text files, finding and opening files.
' FindFile remembers the last path found for each file name with SaveSetting("atcUtility", "FindFile", name).
Imports MapWinUtility

Namespace atcUtility
    Public Module modFile
        ''' <summary>The folder separator of this system.</summary>
        Public g_PathChar As Char = IO.Path.DirectorySeparatorChar

        Private pHelpFile As String = ""

        ''' <summary>The lines of a text file, read as they are enumerated.</summary>
        Public Function LinesInFile(ByVal aFileName As String) As IEnumerable(Of String)
            Return IO.File.ReadLines(aFileName)
        End Function

        ''' <summary>Writes aContents as the whole file, making its folder when missing.</summary>
        Public Sub SaveFileString(ByVal aFileName As String, ByVal aContents As String)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(aFileName)))
            IO.File.WriteAllText(aFileName, aContents)
        End Sub

        ''' <summary>aBaseName &amp; aExtension, or when that exists the first free aBaseName_1, _2 ... with aExtension.</summary>
        Public Function GetTemporaryFileName(ByVal aBaseName As String, ByVal aExtension As String) As String
            Dim lName As String = aBaseName & aExtension
            Dim lNumber As Integer = 0
            While IO.File.Exists(lName) OrElse IO.Directory.Exists(lName)
                lNumber += 1
                lName = aBaseName & "_" & lNumber & aExtension
            End While
            Return lName
        End Function

        ''' <summary>Full path of aFileName, which may be relative to the folder aStartPath.</summary>
        Public Function AbsolutePath(ByVal aFileName As String, ByVal aStartPath As String) As String
            Return IO.Path.GetFullPath(IO.Path.Combine(aStartPath, aFileName))
        End Function

        ''' <summary>aFileName relative to the folder aStartPath (with ".." parts); the full path when they share no root.</summary>
        Public Function RelativeFilename(ByVal aFileName As String, ByVal aStartPath As String) As String
            Dim lSeparator As Char = IO.Path.DirectorySeparatorChar
            Dim lFile() As String = IO.Path.GetFullPath(aFileName).Split(lSeparator)
            Dim lStart() As String = IO.Path.GetFullPath(aStartPath).TrimEnd(lSeparator).Split(lSeparator)
            Dim lComparison As StringComparison = If(lSeparator = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim lCommon As Integer = 0
            While lCommon < lStart.Length AndAlso lCommon < lFile.Length - 1 AndAlso String.Equals(lStart(lCommon), lFile(lCommon), lComparison)
                lCommon += 1
            End While
            If lCommon = 0 Then Return IO.Path.GetFullPath(aFileName)
            Dim lParts As New List(Of String)
            For lIndex As Integer = lCommon To lStart.Length - 1
                lParts.Add("..")
            Next
            For lIndex As Integer = lCommon To lFile.Length - 1
                lParts.Add(lFile(lIndex))
            Next
            Return String.Join(lSeparator, lParts)
        End Function

        ''' <summary>The name after the last \ or /.</summary>
        Public Function FilenameNoPath(ByVal aFileName As String) As String
            Return aFileName.Substring(aFileName.LastIndexOfAny({"\"c, "/"c}) + 1)
        End Function

        ''' <summary>The folder part before the last \ or /, without the separator; "" when there is none.</summary>
        Public Function PathNameOnly(ByVal aPath As String) As String
            Return aPath.Substring(0, Math.Max(aPath.LastIndexOfAny({"\"c, "/"c}), 0))
        End Function

        ''' <summary>
        ''' Finds the file named aDefaultFileName: the path last found for that name, then the folder of the
        ''' program (entry assembly and application base), the working folder and the PATH folders (names
        ''' compared ignoring case). When none has it, or when aUserVerify, asks with an open-file dialog
        ''' (or takes the next of Logger.Answers). Returns "" when cancelled. aChangeIntoDir makes the chosen
        ''' file's folder the working folder.
        ''' </summary>
        Public Function FindFile(ByVal aTitle As String, ByVal aDefaultFileName As String, Optional ByVal aDefaultExt As String = "", Optional ByVal aFileFilter As String = "", Optional ByVal aUserVerify As Boolean = False, Optional ByVal aChangeIntoDir As Boolean = False, Optional ByVal aFilterIndex As Integer = 1) As String
            Dim lName As String = FilenameNoPath(aDefaultFileName)
            Dim lFound As String = GetSetting("atcUtility", "FindFile", lName.ToLowerInvariant, "")
            If Not IO.File.Exists(lFound) Then
                Dim lFolders As New List(Of String) From {AppDomain.CurrentDomain.BaseDirectory, CurDir()}
                If Reflection.Assembly.GetEntryAssembly IsNot Nothing Then lFolders.Insert(0, PathNameOnly(Reflection.Assembly.GetEntryAssembly.Location))
                lFolders.AddRange(Environment.GetEnvironmentVariable("PATH").Split(IO.Path.PathSeparator))
                If IO.File.Exists(aDefaultFileName) Then lFolders.Insert(0, IO.Path.GetDirectoryName(IO.Path.GetFullPath(aDefaultFileName)))
                lFound = ""
                For Each lFolder As String In lFolders
                    If lFolder.Length > 0 AndAlso IO.Directory.Exists(lFolder) Then
                        lFound = IO.Directory.GetFiles(lFolder).FirstOrDefault(Function(aFile) String.Equals(FilenameNoPath(aFile), lName, StringComparison.OrdinalIgnoreCase))
                        If lFound IsNot Nothing Then Exit For
                        lFound = ""
                    End If
                Next
            End If
            If lFound.Length = 0 OrElse aUserVerify Then
                Dim lAnswer As String = Logger.TakeAnswer(aTitle & " (" & aDefaultFileName & ")")
                If lAnswer Is Nothing Then
                    Using lDialog As New Windows.Forms.OpenFileDialog
                        lDialog.Title = aTitle
                        lDialog.FileName = If(lFound.Length > 0, FilenameNoPath(lFound), lName)
                        If lFound.Length > 0 Then lDialog.InitialDirectory = PathNameOnly(lFound)
                        lDialog.DefaultExt = aDefaultExt
                        lDialog.Filter = If(String.IsNullOrEmpty(aFileFilter), "All files (*.*)|*.*", aFileFilter)
                        lDialog.FilterIndex = aFilterIndex
                        lDialog.RestoreDirectory = True
                        lAnswer = If(lDialog.ShowDialog = Windows.Forms.DialogResult.OK, lDialog.FileName, "")
                    End Using
                End If
                lFound = lAnswer
                If lFound.Length > 0 AndAlso aChangeIntoDir Then ChDir(PathNameOnly(lFound))
            End If
            If lFound.Length > 0 Then SaveSetting("atcUtility", "FindFile", lName.ToLowerInvariant, lFound)
            Logger.Dbg("FindFile " & aDefaultFileName & ": '" & lFound & "'")
            Return lFound
        End Function

        ''' <summary>Opens a file or folder with the desktop's default program (xdg-open outside Windows); failures are logged.</summary>
        Public Sub OpenFile(ByVal aFileOrFolder As String, Optional ByVal aWait As Boolean = False)
            Logger.Dbg("OpenFile " & aFileOrFolder)
            Dim lStart As Diagnostics.ProcessStartInfo
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                lStart = New Diagnostics.ProcessStartInfo(aFileOrFolder) With {.UseShellExecute = True}
            Else
                lStart = New Diagnostics.ProcessStartInfo("xdg-open", """" & aFileOrFolder & """") With {.UseShellExecute = False}
            End If
            Try
                Using lProcess As Diagnostics.Process = Diagnostics.Process.Start(lStart)
                    If aWait AndAlso lProcess IsNot Nothing Then lProcess.WaitForExit()
                End Using
            Catch ex As Exception
                Logger.Dbg("Could not open " & aFileOrFolder & ": " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Given an existing file: remembers it as the help file. Given a topic: opens the help file
        ''' given before; with none known yet, only logs.
        ''' </summary>
        Public Sub ShowHelp(ByVal aFileOrTopic As String)
            If IO.File.Exists(aFileOrTopic) Then
                pHelpFile = aFileOrTopic
            ElseIf pHelpFile.Length = 0 Then
                Logger.Dbg("No help file known to show help topic '" & aFileOrTopic & "'")
            Else
                Logger.Dbg("Help topic '" & aFileOrTopic & "' in " & pHelpFile)
                OpenFile(pHelpFile)
            End If
        End Sub
    End Module
End Namespace
