' Lets the user choose subbasins, write SUSTAINOPT input files for them, run SUSTAINOPT, and then
' run HSPF, all inside a run folder derived from the specification file name. The form's title
' picks which subbasins UpdateList shows: existing .inp files in the folder, or every subbasin
' read from the specification. Setting SpecificationFile fills txtFolder, and that change
' refreshes the list when the title is "Run SUSTAINOPT". The SUSTAINOPT run refuses to start while
' any chosen .inp file is older than the specification. The HSPF run restores the shared global
' UCI file name whether it succeeds or fails.
Imports atcUtility
Imports atcData
Imports belraRen
Imports MapWinUtility
Imports System.IO

Public Class frmRun
    Private pSpecFile As clsSpecificationFile
    ''' <summary>
    ''' Setting this also derives the run folder from the file name, e.g. "C:\a\site.bmpspec" gives
    ''' "C:\a\site_Run", while "C:\a\site.xml" becomes "C:\a\site.Run" and then "C:\a\site_Run"; the
    ''' txtFolder change then fires txtFolder_TextChanged.
    ''' </summary>
    Public Property SpecificationFile() As clsSpecificationFile
        Get
            Return pSpecFile
        End Get
        Set(ByVal value As clsSpecificationFile)
            pSpecFile = value
            lblSpecification.Text = pSpecFile.Filename()
            Dim lIndex As Integer = lblSpecification.Text.ToLower.IndexOf(".bmpspec")
            ' IndexOf finds the first ".bmpspec" anywhere in the lowercased name; a match at
            ' position 0 falls to the Else branch.
            If lIndex > 0 Then
                txtFolder.Text = lblSpecification.Text.Substring(0, lIndex) & "_Run"
            Else
                txtFolder.Text = System.IO.Path.ChangeExtension(lblSpecification.Text, "Run").Replace(".Run", "_Run")
            End If
        End Set
    End Property

    Private Sub btnSelectAllSubbasins_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAllSubbasins.Click
        CheckAll(Me.lstSubbasins, True)
    End Sub

    Private Sub btnSelectNoneSubbasins_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectNoneSubbasins.Click
        CheckAll(Me.lstSubbasins, False)
    End Sub

    ''' <summary>
    ''' Returns the checked entries as strings in list order, so every button handler works on
    ''' exactly what is ticked when it is clicked.
    ''' </summary>
    Public Function SelectedSubbasins() As atcCollection
        Dim lSelectedSubbasins As New atcCollection
        For Each lSubbasin As Object In lstSubbasins.CheckedItems
            lSelectedSubbasins.Add(lSubbasin.ToString)
        Next
        Return lSelectedSubbasins
    End Function

    Private Sub btnRunSustainopt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunSustainopt.Click
        Try
            ' The selection is captured before the subbasin group is hidden.
            Dim lCurSubbasins As atcCollection = SelectedSubbasins()
            btnRunSustainopt.Visible = False
            btnRunHSPF.Visible = False
            grpSubbasins.Visible = False
            txtReport.Text = "Locating SUSTAINOPT"
            txtReport.Visible = True
            ' Refresh repaints the hidden controls and status text before the search for the
            ' executable blocks the form.
            Refresh()

            Dim lPathSO As String = FindSustainOpt()
            ' When no file exists at the returned path, the controls are shown again and the form
            ' stays open for another try.
            If Not IO.File.Exists(lPathSO) Then 'we didn't find a working sustainopt; the buttons and list come back
                btnRunSustainopt.Visible = True
                btnRunHSPF.Visible = True
                grpSubbasins.Visible = True
                txtReport.Visible = False
                Exit Sub
            End If

            Dim lPath As String = txtFolder.Text
            Dim lNewerSpecSubbasins As String = ""
            Dim lNewerSpecCount As Integer = 0
            ' A missing .inp file has a very early last-write time, so it also counts as older
            ' than the specification.
            For Each lSubbasin As Object In lCurSubbasins
                Dim lSubbasinDir As String = System.IO.Path.Combine(lPath, lSubbasin)
                Dim lInpFile As String = System.IO.Path.Combine(lSubbasinDir, lSubbasin & ".inp")
                If IO.File.GetLastWriteTime(lInpFile) < SpecificationFile.LastModified Then
                    lNewerSpecSubbasins &= System.IO.Path.GetFileNameWithoutExtension(lInpFile) & " "
                    lNewerSpecCount += 1
                End If
            Next
            ' With every chosen subbasin stale, the message omits the names; otherwise it lists
            ' them. In both cases nothing runs and the form closes with Cancel.
            If lNewerSpecCount > 0 Then
                If lNewerSpecCount = lCurSubbasins.Count Then
                    Logger.Msg("Specification file has been changed more recently than SUSTAINOPT input" & vbCrLf & _
                               "'Write SUSTAINOPT Inputs' should be chosen before running.", vbOKOnly, "Run SUSTAINOPT")
                Else
                    Logger.Msg("Specification file has been changed more recently than SUSTAINOPT input" & vbCrLf & _
                               "for subbasin " & lNewerSpecSubbasins & vbCrLf & _
                               "'Write SUSTAINOPT Inputs' should be chosen before running.", vbOKOnly, "Run SUSTAINOPT")
                End If
                DialogResult = Windows.Forms.DialogResult.Cancel
                Close()
                Exit Sub
            End If

            Dim lRunSus As New clsRun
            txtReport.Text = ""
            lRunSus.txtReport = txtReport
            Dim lSustainoptReport As String = System.IO.Path.Combine(lPath, "SustainOpt_Report.txt")
            Dim lSolutionsPerExceedance As Integer = 20
            ' TryParse leaves 0 on failure, so the fallback is set again, e.g. "abc" gives 20,
            ' while "0" parses and stays 0.
            If Not Integer.TryParse(txtSolutionsPerExceedance.Text, lSolutionsPerExceedance) Then lSolutionsPerExceedance = 20
            Dim lSoRunCount As Integer = lRunSus.RunSustainOpt(lPath, lSustainoptReport, lCurSubbasins, lPathSO, SpecificationFile, lSolutionsPerExceedance)
            lRunSus = Nothing
            ' Every loaded timeseries source is cleared and the manager's list emptied, so data
            ' opened by the run does not stay loaded.
            For Each lTSS As atcTimeseriesSource In atcDataManager.DataSources
                lTSS.Clear()
            Next
            atcDataManager.DataSources.Clear()

            ' Suffixes are empty only for exactly one, e.g. 0 runs gives "times" and 1 subbasin
            ' gives "subbasin".
            Dim lSubMult As String = ""
            If lCurSubbasins.Count <> 1 Then lSubMult = "s"
            Dim lRunMult As String = ""
            If lSoRunCount <> 1 Then lRunMult = "s"

            If lSoRunCount > 0 Then
                Logger.MsgCustomOwned("Ran SUSTAINOPT " & lSoRunCount & " time" & lRunMult & " for " & _
                                      SelectedSubbasins.Count & " subbasin" & lSubMult & " requested.", _
                                      "Finished running SUSTAINOPT", Me, New String() {"Ok"})
                ' Only a run count above zero brings back the HSPF button; the SUSTAINOPT button
                ' and the list stay hidden.
                btnRunHSPF.Visible = True
            Else
                Logger.MsgCustomOwned("SUSTAINOPT did not run for " & SelectedSubbasins.Count & " subbasin" & lSubMult & ".", _
                                      "Finished running SUSTAINOPT", Me, New String() {"Ok"})
            End If

        Catch ex As Exception
            Logger.Msg(ex.ToString, vbCritical, "SUSTAINOPT run unsuccessful")
        End Try
        ' Clears the status line after both the normal path and the error path.
        Logger.Status("")
    End Sub

    Private Sub btnWriteInp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteInp.Click
        Logger.Dbg("Write " & SelectedSubbasins.Count & " .inp files")
        Try
            ' The sediment question is asked once; the answer and the asked flag are kept on
            ' InputFile, so later clicks skip the prompt. Cancel leaves before anything is
            ' written, with the form still open.
            If Not InputFile.AskedToEnableSustainoptSediment Then
                Select Case Logger.Msg("Conduct sediment association SUSTAINOPT run?" & vbCrLf & _
                        "Select No to treat sediment as a general constituent not associated with other constituents.", MsgBoxStyle.YesNoCancel, "Sediment")
                    Case MsgBoxResult.Yes
                        InputFile.EnableSustainoptSediment = True
                        InputFile.AskedToEnableSustainoptSediment = True
                    Case MsgBoxResult.No
                        InputFile.EnableSustainoptSediment = False
                        InputFile.AskedToEnableSustainoptSediment = True
                    Case MsgBoxResult.Cancel
                        Exit Sub
                End Select
            End If

            ' The form is hidden while inputs are written, and these two settings are placed on
            ' the specification before WriteInputTextFiles reads it.
            Hide()
            SpecificationFile.CompileResults = 0
            SpecificationFile.OptimizationMode = 2
            Dim lInputWritten As Boolean = SpecificationFile.WriteInputTextFiles(SelectedSubbasins, chkRewriteTimeseries.Checked, txtFolder.Text)
            Logger.Status("HIDE")

            If lInputWritten Then
                Dim lSubMult As String = ""
                ' Here the suffix needs more than one subbasin, so a count of zero reads "input".
                If SelectedSubbasins.Count > 1 Then lSubMult = "s"
                If Logger.MsgCustomOwned("Wrote " & SelectedSubbasins.Count & " SUSTAINOPT input" & lSubMult, _
                                         "Enhanced BMP Tool", Me, New String() {"Ok", "Open Folder"}) = "Open Folder" Then
                    OpenFile(txtFolder.Text, False)
                End If
                DialogResult = Windows.Forms.DialogResult.OK
            Else
                DialogResult = Windows.Forms.DialogResult.Cancel
            End If
        Catch ex As Exception
            Logger.MsgCustomOwned("Error while writing inputs: " & vbCrLf & ex.ToString, "Enhanced BMP Tool", Me, New String() {"Ok"})
            DialogResult = Windows.Forms.DialogResult.Cancel
        End Try
        ' The form closes on every path except the sediment Cancel, with DialogResult OK only when
        ' inputs were written.
        Close()
    End Sub

    Private Sub btnRunHSPF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunHSPF.Click
        ' The global UCI file name is saved here and restored in Finally, and the model the run
        ' edited is renamed there so the next UCIFile() reads it afresh: what the run leaves does
        ' not outlast this click.
        Dim lOriginalUCIFilename As String = belraRen.modUCI.UCIFilename
        Try
            Dim lPathHspf As String = txtFolder.Text

            btnRunSustainopt.Visible = False
            btnRunHSPF.Visible = False
            grpSubbasins.Visible = False
            txtReport.Text = ""
            txtReport.Visible = True
            Refresh()

            Dim lRun As New clsRun
            lRun.txtReport = txtReport
            Dim lSubbasins As atcCollection = SelectedSubbasins()
            ' The run writes its progress into txtReport and returns whether it completed; the
            ' last argument is passed as Nothing.
            Dim lHspfRunCompleted As Boolean = lRun.RunHSPF(lPathHspf, lSubbasins, SpecificationFile, Nothing)
            ' Failures in post-processing or in saving the report are shown here. A
            ' post-processing failure also skips saving the report.
            Try 'to save hspf report
                ' Post-processing needs a completed run, but the report is saved even when the run
                ' did not complete.
                If lHspfRunCompleted Then 'postaggregate
                    lRun.PostProcessHSPF(lPathHspf, lSubbasins, SpecificationFile)
                End If

                Dim lHspfReport As String = System.IO.Path.Combine(lPathHspf, "HSPF_Report.txt")
                ' The saved report is whatever text the run left in txtReport, and it overwrites
                ' any earlier HSPF_Report.txt in the folder.
                IO.File.WriteAllText(lHspfReport, txtReport.Text)
                If Logger.MsgCustomOwned("HSPF report saved to: " & vbCrLf & lHspfReport, _
                                         "Enhanced BMP Tool", Me, New String() {"Ok", "Open File"}) = "Open File" Then
                    OpenFile(lHspfReport, False)
                End If
            Catch ex As Exception
                Logger.Msg(ex.Message, MsgBoxStyle.Exclamation, "HSPF report not saved")
            End Try
        Catch ex As Exception
            Logger.Msg(ex.ToString, vbCritical, "HSPF run unsuccessful")
        Finally
            belraRen.modUCI.UCIFilename = lOriginalUCIFilename
            belraRen.modUCI.UCIFile.Name = ""
        End Try
        Logger.Status("")
    End Sub

    Private Sub txtFolder_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFolder.TextChanged
        ' Only the run title lists folder contents, so a folder change in write mode leaves the
        ' specification-based list alone.
        If Text = "Run SUSTAINOPT" Then
            UpdateList()
        End If
    End Sub

    ''' <summary>
    ''' Clears and refills the list by exact, case-sensitive title; any other title leaves it empty.
    ''' </summary>
    Public Sub UpdateList()
        Me.lstSubbasins.Items.Clear()
        Select Case Me.Text
            Case "Run SUSTAINOPT"
                Dim lInpFiles As List(Of String) = clsSpecificationFile.ExistingInpFiles(txtFolder.Text)
                If lInpFiles.Count > 0 Then
                    For Each lInpFile As String In lInpFiles
                        ' Each found input is listed by its name without extension and
                        ' pre-checked, matching the subfolder and .inp names the SUSTAINOPT run
                        ' rebuilds.
                        Me.lstSubbasins.Items.Add(IO.Path.GetFileNameWithoutExtension(lInpFile), True)
                    Next
                Else
                    ' The placeholder is added unchecked, so it is not returned by
                    ' SelectedSubbasins unless the user ticks it.
                    Me.lstSubbasins.Items.Add("No input files found in " & txtFolder.Text)
                End If
            Case "Write SUSTAINOPT inputs"
                ' Every subbasin in the specification is listed and pre-checked.
                For Each lSubbasin As Object In SpecificationFile.ReadSubbasins()
                    Me.lstSubbasins.Items.Add(lSubbasin, True)
                Next
        End Select
    End Sub
End Class
