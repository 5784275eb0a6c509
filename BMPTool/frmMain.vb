' The main window of the tool. At startup it finds the program folder, starts a log file and, when
' possible, an external status monitor, registers the timeseries data plugins, and restores the
' last specification-file path. Buttons create, compile, open and edit a specification file, then
' hand a lazily built clsSpecificationFile to frmRun dialogs that write inputs or run. pSpecFile
' is a cache that is cleared whenever the path changes, and pSpecFileEdited records whether
' written inputs may be stale. Graphs are built from solution output files that are either picked
' one by one or dropped. When command-line arguments are given, Load does the requested work and
' then closes the form.
Imports atcData
Imports atcWDM
Imports belraRen
Imports MapWinUtility
Imports atcHspfBinOut
Imports atcTimeseriesStatistics
Imports atcUtility
Imports atcTimeseriesScript

Public Class frmMain

    ''' <summary>
    ''' Cached specification object, created on demand by SpecFile() from txtSpecFile.Text. It is
    ''' set to Nothing whenever the path changes, so the next SpecFile() call opens the new file.
    ''' </summary>
    Private pSpecFile As clsSpecificationFile
    ''' <summary>
    ''' Timestamp taken when editing starts. btnFinishedEditing_Click compares it with the file's
    ''' new timestamp to decide whether anything changed.
    ''' </summary>
    Private pSpecFileLastModified As Date
    ''' <summary>
    ''' True while the specification may differ from the last written inputs. Editing sets it, and a
    ''' Write Inputs dialog closed with OK clears it. btnRun_Click asks for confirmation while it is
    ''' True.
    ''' </summary>
    Private pSpecFileEdited As Boolean = False
    ''' <summary>
    ''' Holds a value only while an external monitor started successfully in New; otherwise it stays
    ''' Nothing.
    ''' </summary>
    Private pStatusMonitor As MonitorProgressStatus
    ''' <summary>
    ''' Text boxes whose contents are restored from and saved to user settings, keyed by control
    ''' name.
    ''' </summary>
    Private pAllTextBoxes As TextBox()

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' The form itself refuses drops, so only controls that set their own effect accept dropped
    ''' files.
    ''' </summary>
    Private Sub Form_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        e.Effect = DragDropEffects.None

    End Sub

    Private Sub txtFilename_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

        If e.Data.GetDataPresent(DataFormats.FileDrop) Then

            e.Effect = DragDropEffects.All

        End If

    End Sub

    ''' <summary>
    ''' Only the first dropped path is kept; it replaces the text of whichever control raised the
    ''' event, and any other dropped files are ignored.
    ''' </summary>
    Private Sub txt_FilenameDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim MyFiles() As String
            ' Assign the files to an array.
            MyFiles = e.Data.GetData(DataFormats.FileDrop)
            ' An empty drop list leaves the text unchanged.
            If MyFiles.Length > 0 Then
                sender.Text = MyFiles(0)
            End If
        End If
    End Sub

#End Region

    Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'Read program directory
        g_ProgramDir = System.Reflection.Assembly.GetEntryAssembly.Location
        ' Removes the executable's file name, leaving the folder that contains it.
        g_ProgramDir = PathNameOnly(g_ProgramDir)

        'add program directory to the path
        Try
            ' Putting the executable's folder first on this process's PATH lets libraries beside
            ' it be found. If PATH cannot be read or set, startup continues.
            Environment.SetEnvironmentVariable("PATH", g_ProgramDir & ";" & Environment.GetEnvironmentVariable("PATH"))
        Catch ex As Exception
            'Can't access PATH; hope for the best to find DLLs
        End Try

        ' A folder name ending in bin is replaced by its parent. This happens after PATH was set,
        ' so PATH still holds the bin folder itself.
        If g_ProgramDir.EndsWith("bin") Then g_ProgramDir = PathNameOnly(g_ProgramDir)
        ' The trailing separator lets later code append names directly, as in the cache folder
        ' below.
        g_ProgramDir &= g_PathChar

        ' Logs go under cache\log beside the program when a cache folder exists, and otherwise
        ' under a log folder in My Documents.
        Dim lLogFolder As String = g_ProgramDir & "cache"
        If IO.Directory.Exists(lLogFolder) Then 'Put log here
            lLogFolder &= g_PathChar & "log" & g_PathChar
        Else
            lLogFolder = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "log") & g_PathChar
        End If

        ' The log name is the date, then "at", then the hour and minute, so two runs started in
        ' the same minute produce the same name.
        Logger.StartToFile(lLogFolder _
                         & Format(Now, "yyyy-MM-dd") & "at" & Format(Now(), "HH-mm") _
                         & "-JALRIBEXEnhancedBMPTool.log", False, True, False)
        Logger.Icon = Me.Icon
        'start up the Status Monitor
        If Logger.ProgressStatus Is Nothing OrElse Not TypeOf Logger.ProgressStatus Is MapWinUtility.MonitorProgressStatus Then
            pStatusMonitor = New MonitorProgressStatus 'turns off the screen progress meter
            ' The monitor receives this process's id. If it fails to start, it is stopped and
            ' discarded, and Logger keeps its original progress target.
            If pStatusMonitor.StartMonitor(FindFile("Find Status Monitor", "StatusMonitor.exe", "", "", False, False, 1), g_ProgramDir, CStr(System.Diagnostics.Process.GetCurrentProcess.Id)) Then
                ' The previous progress handler is wrapped, so status still reaches it through the
                ' monitor.
                pStatusMonitor.InnerProgressStatus = Logger.ProgressStatus
                Logger.ProgressStatus = pStatusMonitor
                ' These Status strings are commands for the monitor (title label and elapsed-time
                ' display), not messages.
                Logger.Status("LABEL TITLE JALRIBEX Enhanced BMP Tool Status")
                Logger.Status("PROGRESS TIME ON")
                Logger.Status("") 'if this isn't here then the first logger status displays an extra a colon and Elapsed text ": Elapsed"
            Else
                pStatusMonitor.StopMonitor()
                pStatusMonitor = Nothing
            End If
        End If

        'Populate data manager
        atcDataManager.Clear()
        ' The data manager is cleared first, so each plugin is registered once even if the form is
        ' constructed again.
        With atcDataManager.DataPlugins
            .Add(New atcHspfBinOut.atcTimeseriesFileHspfBinOut)
            .Add(New atcDataSourceWDM)
            .Add(New atcTimeseriesScriptPlugin)
        End With
        atcTimeseriesStatistics.atcTimeseriesStatistics.InitializeShared()

        pAllTextBoxes = New TextBox() {txtSpecFile}
        For Each TextBox As System.Windows.Forms.TextBox In pAllTextBoxes
            ' The current text is the fallback when no setting has been stored yet.
            TextBox.Text = GetSetting("JALRIBEXEnhancedBMPTool", "Defaults", TextBox.Name, TextBox.Text)
        Next TextBox

        ' Button states must match the restored path before the form is shown.
        SetButtonsEnabledFromSpecFilename()
    End Sub

    Private Sub SaveDefaults()
        For Each TextBox As System.Windows.Forms.TextBox In pAllTextBoxes
            SaveSetting("JALRIBEXEnhancedBMPTool", "Defaults", TextBox.Name, TextBox.Text)
        Next TextBox
    End Sub

    ''' <summary>
    ''' CreateNewSpecFile returns an empty string on cancel. A non-empty result that is not an
    ''' existing file is treated as error text and shown to the user.
    ''' </summary>
    Private Sub btnCreateNewSpecFile_Click(sender As System.Object, e As System.EventArgs) Handles btnCreateNewSpecFile.Click
        Dim lSpecFilename As String

        SaveDefaults()

        lSpecFilename = frmNewProject.CreateNewSpecFile(Me)
        If Not String.IsNullOrEmpty(lSpecFilename) Then
            If IO.File.Exists(lSpecFilename) Then
                Me.txtSpecFile.Text = lSpecFilename
                ' Drops the cache so the new file is read on the next SpecFile() call.
                pSpecFile = Nothing
                ' The "Wrote" message appears only when the file exists, which is the value
                ' SetButtonsEnabledFromSpecFilename returns.
                If SetButtonsEnabledFromSpecFilename() Then
                    Dim msg As String = "Wrote " & IO.Path.GetFileName(txtSpecFile.Text) & vbCrLf & _
                        "in " & IO.Path.GetDirectoryName(txtSpecFile.Text)

                    Logger.MsgCustom(msg, "Wrote Specification File", New String() {"Ok"})

                End If
                SaveDefaults()
            Else
                Logger.Msg(lSpecFilename) ' include Error info
            End If
        End If
    End Sub

    Private Sub btnCompile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCompile.Click
        SaveDefaults()

        ' Unlike creation, a returned string that is not an existing file is ignored without a
        ' message.
        Dim lSpecFilename As String = frmNewProject.Compile(Me)
        If Not String.IsNullOrEmpty(lSpecFilename) AndAlso IO.File.Exists(lSpecFilename) Then
            Me.txtSpecFile.Text = lSpecFilename
            pSpecFile = Nothing
            If SetButtonsEnabledFromSpecFilename() Then
                Dim msg As String = "Wrote " & IO.Path.GetFileName(txtSpecFile.Text) & vbCrLf & _
                    "in " & IO.Path.GetDirectoryName(txtSpecFile.Text)

                Logger.MsgCustom(msg, "Wrote Specification File", New String() {"Ok"})

            End If
            SaveDefaults()
        End If
    End Sub

    Private Sub btnOpenSpecFile_Click(sender As System.Object, e As System.EventArgs) Handles btnOpenSpecFile.Click
        ' BrowseOpen writes the chosen path into txtSpecFile; CleanFileName is then applied to
        ' that text before anything else uses it.
        BrowseOpen("Locate Specification File To Open", _
                    "Specification Files|*.bmpspec.xls;*.bmpspec.xlsx;*.bmpspec.txt", _
                    ".bmpspec" & atcWorkbook.ExcelDefaultExtension, txtSpecFile, Me)
        txtSpecFile.Text = clsSpecificationFile.CleanFileName(txtSpecFile.Text)
        pSpecFile = Nothing
        SetButtonsEnabledFromSpecFilename()
        SaveDefaults()
    End Sub

    ''' <summary>
    ''' Builds the specification object on first use and reuses it until pSpecFile is cleared.
    ''' </summary>
    Private Function SpecFile() As clsSpecificationFile
        If pSpecFile Is Nothing Then
            pSpecFile = New clsSpecificationFile(txtSpecFile.Text)
        End If
        Return pSpecFile
    End Function

    Private Sub btnEditSpecFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditSpecFile.Click
        ' The edit panel covers the whole form until btnFinishedEditing_Click hides it.
        panelEdit.Dock = DockStyle.Fill
        panelEdit.Visible = True
        panelEdit.BringToFront()
        ' The file is assumed edited until Finished Editing compares timestamps.
        pSpecFileEdited = True
        pSpecFileLastModified = SpecFile.LastModified
        ' The specification object is closed before the file is handed to OpenFile and is reopened
        ' in btnFinishedEditing_Click.
        SpecFile.Close()
        ' Refresh and DoEvents repaint the edit panel before OpenFile runs.
        Me.Refresh()
        Application.DoEvents()
        OpenFile(txtSpecFile.Text, False)
    End Sub

    Private Sub btnFinishedEditing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFinishedEditing.Click
        panelEdit.Visible = False
        SpecFile.Open(txtSpecFile.Text)
        ' The file counts as edited only if its timestamp moved forward, for example when it was
        ' saved while the panel was shown.
        pSpecFileEdited = (SpecFile.LastModified > pSpecFileLastModified)
        pSpecFileLastModified = SpecFile.LastModified
    End Sub

    ''' <summary>
    ''' Edit, Write Inputs and Run all depend only on whether the path names an existing file. The
    ''' result is returned so callers can act on the same test.
    ''' </summary>
    Private Function SetButtonsEnabledFromSpecFilename() As Boolean
        Dim lSpecAvailable As Boolean = IO.File.Exists(txtSpecFile.Text)
        btnEditSpecFile.Enabled = lSpecAvailable
        btnWriteInputs.Enabled = lSpecAvailable
        btnRun.Enabled = lSpecAvailable
        Return lSpecAvailable
    End Function

    Private Sub btnWriteInputs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteInputs.Click
        ' One frmRun serves both writing and running. This setup shows only the write button and
        ' the subbasin list.
        With New frmRun
            .SpecificationFile = SpecFile()
            .Text = "Write SUSTAINOPT inputs"
            .grpSubbasins.Text = "Select Subbasins to write SUSTAINOPT inputs for"
            .lblSubbasins.Text = "A separate set of inputs will be written for each subbasin."
            .btnRunSustainopt.Visible = False
            .btnRunHSPF.Visible = False
            .btnWriteInp.Visible = True
            .grpSubbasins.Visible = True
            .txtReport.Visible = False
            .UpdateList()
            ' Only an OK result counts as inputs written; it clears the stale flag and enables
            ' Run.
            If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                pSpecFileEdited = False
                btnRun.Enabled = True
            End If
        End With
    End Sub

    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        ' Answering No cancels the run, so the user can write inputs first.
        If pSpecFileEdited Then
            If Logger.Msg("Specification file has been edited." & vbCrLf & "'Write SUSTAINOPT Inputs' should be chosen before running." _
                          & vbCrLf & "Proceed without re-writing inputs?", _
                           MsgBoxStyle.YesNo, "Run SUSTAINOPT") = MsgBoxResult.No Then Exit Sub
        End If
        With New frmRun
            .Text = "Run SUSTAINOPT"
            .SpecificationFile = SpecFile()
            .grpSubbasins.Text = "Select Subbasins to Run"
            .btnRunSustainopt.Visible = True
            .btnRunHSPF.Visible = True
            .btnWriteInp.Visible = False
            ' Timeseries rewriting is an input-writing option, so it is hidden for runs.
            .chkRewriteTimeseries.Visible = False
            .grpSubbasins.Visible = True
            .txtReport.Visible = False

            'see if the duration is short and we should show the solutions per exceedance
            Dim lStart As Date
            Dim lEnd As Date
            ' pSpecFile is read directly here; the SpecFile() call just above guarantees it is not
            ' Nothing. Each row of the Optimize section is checked, and the first row spanning
            ' under three days reveals the solutions-per-exceedance fields. For example, a start
            ' and end two days apart gives 2, which is below 3.
            For Each lData As List(Of String) In pSpecFile.ReadSection("Optimize", Nothing)
                InputFile.GetStartEndDates(lStart, lEnd, lData)
                If lEnd.Subtract(lStart).TotalDays < 3 Then
                    .lblSolutionsPerExceedance.Visible = True
                    .txtSolutionsPerExceedance.Visible = True
                    Exit For
                End If
            Next
            .ShowDialog(Me)
        End With
    End Sub

    Private Sub frmMain_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        'close any open specification files
        If pSpecFile IsNot Nothing Then
            ' Closing on exit releases the specification object; the shared BMPSpreadsheet is
            ' disposed as well.
            pSpecFile.Close()
            pSpecFile = Nothing
        End If
        If BMPSpreadsheet IsNot Nothing Then
            BMPSpreadsheet.Dispose()
            BMPSpreadsheet = Nothing
        End If
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.EventArgs) Handles btnHelp.Click
        ' gHelpOpened remembers that a help file was found, so the search runs only until one
        ' succeeds.
        If Not gHelpOpened Then 'check if sources are opened
            Dim helpfile As String = FindFile("Please locate help file", "EnhancedBMPTool.chm", "", "", False, False, 1)
            ' A second lookup, with a different fifth argument, is tried when the first result is
            ' not an existing .chm file.
            If Not helpfile.ToLower.EndsWith(".chm") OrElse Not IO.File.Exists(helpfile) Then
                helpfile = FindFile("Please locate help file", "EnhancedBMPTool.chm", "", "", True, False, 1)
            End If
            If helpfile.ToLower.EndsWith(".chm") AndAlso IO.File.Exists(helpfile) Then
                ShowHelp(helpfile)
                gHelpOpened = True
            End If
        End If
        ' Nothing is shown when no help file was found.
        If gHelpOpened Then ShowHelp("Main Form") 'show the help
    End Sub

    Private Sub btnGraph_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGraph.Click
        Dim lAttributes As New atcDataAttributes
        Dim lPathSource As String = ""
        ' A counter that numbers the attribute keys BestSolutionsObject1, BestSolutionsObject2 and
        ' so on, in the order files are chosen.
        Dim lGraphSolutions As Integer = 0
        Dim lConstituentName As String = ""
        lAttributes.Add("AllSolutionsFile", "")
        Dim lContinue As Boolean = True
        While lContinue
            ' The loop keeps asking for files until FindFile returns something that is not an
            ' existing file, such as after a cancel.
            Dim lSolutionsFile As String = FindFile("Locate BestSolutions.out or CECurve_Solutions.out to graph or cancel to stop adding", "BestSolutions.out", "", "", True, True, 1)
            If FileExists(lSolutionsFile, False, True) Then
                lPathSource = IO.Path.GetDirectoryName(lSolutionsFile)
                ' Only files other than BestSolutions files prompt for a constituent. The previous
                ' answer is the default, and the last answer is the name passed to the graph.
                If Not lSolutionsFile.Contains("BestSolutions") Then
                    lConstituentName = InputBox("Constituent for " & lSolutionsFile, "Graph Constituent", lConstituentName)
                End If
                lGraphSolutions += 1
                lAttributes.Add("BestSolutionsObject" & lGraphSolutions, New clsSolutions(lSolutionsFile, lConstituentName))
            Else
                lContinue = False
            End If
        End While
        lAttributes.Add("Subbasin", "Custom")
        lAttributes.Add("Filename", "CECurve")

        ' The legend position is fixed at 0.45, 0.55 here. If no file was chosen, lPathSource
        ' stays empty.
        OpenFile(clsCECurve.GenerateCEGraph(lPathSource, lConstituentName, lAttributes, 0.45, 0.55), False)
    End Sub

    ''' <summary>
    ''' Recurses through folders and appends matching files to aSolutionOutFiles. Names are compared
    ''' in lower case, so "CECurve_Solutions_TP.out" matches the last pattern.
    ''' </summary>
    Private Sub ScanForSolutions(aFilesOrFolders As IEnumerable(Of String), ByRef aSolutionOutFiles As List(Of String))
        For Each lFileOrFolder As String In aFilesOrFolders
            If IO.Directory.Exists(lFileOrFolder) Then
                ScanForSolutions(IO.Directory.EnumerateFileSystemEntries(lFileOrFolder), aSolutionOutFiles)
            Else
                Dim lSolutionOutFile As String = IO.Path.GetFileName(lFileOrFolder).ToLowerInvariant
                If lSolutionOutFile.StartsWith("bestsolutions.out") _
                OrElse lSolutionOutFile.StartsWith("allsolutions.out") _
                OrElse (lSolutionOutFile.StartsWith("cecurve_solutions") AndAlso lSolutionOutFile.EndsWith(".out")) Then
                    aSolutionOutFiles.Add(lFileOrFolder)
                End If
            End If
        Next
    End Sub

    Private Sub btnGraph_DragDrop(sender As System.Object, e As System.Windows.Forms.DragEventArgs) Handles btnGraph.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim lPathSource As String = ""
            Dim lDroppedFiles As IEnumerable(Of String) = e.Data.GetData(DataFormats.FileDrop)
            ' With exactly one dropped item, that path is the output folder, or its parent folder
            ' when it is a file. With several items, the folder of the first usable solutions file
            ' is used instead.
            If lDroppedFiles.Count = 1 Then
                lPathSource = lDroppedFiles(0)
                If FileExists(lPathSource, False, True) Then
                    lPathSource = IO.Path.GetDirectoryName(lPathSource)
                End If
            End If
            Dim lSolutionsOutFiles As New List(Of String)
            ScanForSolutions(lDroppedFiles, lSolutionsOutFiles)
            If lSolutionsOutFiles.Count > 0 Then
                Dim lX As Single = 0.45
                ' The legend position comes from user settings, with 0.45 and 0.55 as defaults.
                Single.TryParse(GetSetting("BMP_SUSTAIN", "Graph", "LegendX", "0.45"), lX)
                Dim lY As Single = 0.55
                Single.TryParse(GetSetting("BMP_SUSTAIN", "Graph", "LegendY", "0.55"), lY)

                Dim lAttributes As New atcDataAttributes
                Dim lConstituentName As String = "*"
                lAttributes.Add("AllSolutionsFile", "")
                Dim lConstituents As New List(Of String)
                Dim lSpecifyGraph As New frmSpecifyGraph()
                lSpecifyGraph.Icon = Me.Icon
                ' AskUser fills lConstituents and may change lX and lY. Nothing is graphed or
                ' saved unless it returns True.
                If lSpecifyGraph.AskUser(lSolutionsOutFiles, lConstituents, lX, lY) Then
                    SaveSetting("BMP_SUSTAIN", "Graph", "LegendX", lX)
                    SaveSetting("BMP_SUSTAIN", "Graph", "LegendY", lY)
                    For Each lSolutionsOutFile As String In lSolutionsOutFiles
                        If FileExists(lSolutionsOutFile, False, True) Then
                            If lPathSource.Length = 0 Then lPathSource = IO.Path.GetDirectoryName(lSolutionsOutFile)
                            Dim lAllSolutions As New clsSolutions(lSolutionsOutFile, lConstituentName)
                            If lAllSolutions.NumConstituents = 1 Then
                                ' The header is stripped down to a bare constituent name. For
                                ' example, "1000_TP_%_1" loses "1000_" to give "TP_%_1", then
                                ' loses "_%_1" to give "TP".
                                lConstituentName = lAllSolutions.Headers(lAllSolutions.FirstPercentRemainingField).Replace("1000_", "").Replace("_%_1", "").Replace("_1", "").Replace("_AAL", "")
                                If lConstituents.Contains(lConstituentName) Then
                                    ' The key number is the attribute count, which already
                                    ' includes AllSolutionsFile, so the first key added here is
                                    ' BestSolutionsObject1.
                                    lAttributes.Add("BestSolutionsObject" & lAttributes.Count, lAllSolutions)
                                End If
                            Else
                                ' With several constituents the graph name is left empty. Raw
                                ' headers are compared with the chosen list without stripping, and
                                ' each match gets its own clsSolutions.
                                lConstituentName = ""
                                ' Index n reads header FirstPercentRemainingField + n - 1.
                                For lConstituentIndex As Integer = 1 To lAllSolutions.NumConstituents
                                    Dim lConstituent As String = lAllSolutions.Headers(lAllSolutions.FirstPercentRemainingField + lConstituentIndex - 1)
                                    If lConstituents.Contains(lConstituent) Then
                                        Dim lLoadSolutions As New clsSolutions(lSolutionsOutFile, lConstituent)
                                        lAttributes.Add("BestSolutionsObject" & lAttributes.Count, lLoadSolutions)
                                    End If
                                Next
                            End If
                        End If
                    Next

                    lAttributes.Add("Filename", "Graph")

                    Dim lPngFilename As String
                    ' The graph is regenerated until the user keeps it. Each rejected image is
                    ' deleted before the next attempt.
                    Do
                        lPngFilename = belraRen.clsCECurve.GenerateCEGraph(lPathSource, lConstituentName, lAttributes, lX, lY)
                        OpenFile(lPngFilename, False)
                        If Logger.Msg("Graph saved as " & lPngFilename & vbCrLf & "Keep this version?" & vbCrLf & "Answer No to make a new version with different colors.", _
                                      MsgBoxStyle.YesNo, "JALRIBEX Enhanced BMP Tool") <> MsgBoxResult.No Then Exit Do
                        'delete the rejected version
                        TryDelete(lPngFilename)
                    Loop
                End If
            End If
        End If

    End Sub

    Private Sub btnGraph_DragEnter(sender As System.Object, e As System.Windows.Forms.DragEventArgs) Handles btnGraph.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyValue = Keys.F1 Then ShowHelp("Main Form")
    End Sub

    ''' <summary>
    ''' With arguments present, the form works in batch mode: the command line is split on tabs, the
    ''' first field picks the action, and the form closes without waiting for user input.
    ''' </summary>
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If My.Application.CommandLineArgs.Count > 0 Then
            Dim lCmdArgs As String() = Command().Split(vbTab)
            Select Case lCmdArgs(0).ToUpperInvariant
                Case "REPORTHSPF"
                Case "RUNHSPF"
                Case "LP3" : GenLP3(lCmdArgs)
                ' Any first field other than the listed keywords is passed, with the whole
                ' argument list and pSpecFile, to RunBatchMode.
                Case Else : RunBatchMode(lCmdArgs, pSpecFile)
            End Select
            Logger.Status("") 'clear before quitting so status monitor ends
            Me.Close()
        End If
    End Sub
End Class
