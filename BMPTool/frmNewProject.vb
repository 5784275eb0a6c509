' Runs a multi-step wizard dialog that either creates a new BMP specification workbook or compiles
' SUSTAINOPT optimization results, depending on which public entry point opens it. SetStep checks
' the step being left, shows the requested group box, and fills that step's controls when it is
' shown, using the UCI file and the BMP spreadsheet. Paths and selections are saved to the
' BMP_SUSTAIN settings so the next session preselects them. CreateNewSpecFile writes one
' specification after dropping constituents mapped to the exclude marker. btnCompile_Click instead
' writes one specification per subbasin and BMP, runs SUSTAINOPT on each, and has
' CompileUnitRemovals turn its output into effectiveness and cost lines. AllConstituents,
' AssociateLabels and AssociateCombos are matched by index, and the filtering code depends on
' that.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports MapWinUtility
Imports atcData
Imports belraRen
Imports atcUtility
Imports atcHspfBinOut
Imports PostProcessorData

Public Class frmNewProject
    ''' <summary>
    ''' Constituent names from GetConstituents, reloaded each time the subbasin step is shown. Entry
    ''' i belongs to the row in AssociateLabels(i) and AssociateCombos(i). CreateNewSpecFile removes
    ''' excluded entries from this list in place.
    ''' </summary>
    Private AllConstituents As List(Of String)

    ''' <summary>
    ''' Index into Steps of the step now shown. SetStep compares the requested index with it to tell
    ''' forward from backward moves and to decide which step to validate.
    ''' </summary>
    Private pStepIndex As Integer = 0

    ''' <summary>
    ''' The order of this array is the wizard order: paths, subbasins, constituent names,
    ''' constituent to optimize, BMP list.
    ''' </summary>
    Private Steps() As GroupBox

    ''' <summary>
    ''' Matched by index with AssociateCombos. The first two entries are the designer controls and
    ''' the rest are created at run time by PopulateConstituentsAssociate.
    ''' </summary>
    Private AssociateLabels As New List(Of Label)
    Private AssociateCombos As New List(Of ComboBox)

    ''' <summary>
    ''' BMP site keys that already have a line in the specs table during the current compile.
    ''' btnCompile_Click clears it before each compile.
    ''' </summary>
    Private pCostKeysWritten As New atcCollection
    ''' <summary>
    ''' Set by Compile or CreateNewSpecFile. When True, SetStep skips grpConstituentOptimize and the
    ''' last step shows Compile instead of Save.
    ''' </summary>
    Private CompileMode As Boolean = False
    ''' <summary>
    ''' The model and database the subbasin list was last filled for.
    ''' </summary>
    Private pSubbasinsListedFor As String = ""
    ''' <summary>
    ''' Added as the last choice in every association combo. Constituents mapped to it are removed
    ''' before any specification is written.
    ''' </summary>
    Private Const pSkipConstituent As String = "[Exclude]"

    ''' <summary>
    ''' This array is parallel to pConstituentsInitEval: entry i here is the database name for entry
    ''' i there. Both arrays must keep the same length and order.
    ''' </summary>
    Private pConstituentsBMP() As String = {"SED", "TSS", "BACT", "CBOD", "ORGN", "NH3N", "NO3N", "ORGP", "ORTHOP", "TN", "TP", "PB", "ZN"}
    ''' <summary>
    ''' Holds the constituent names used in the second column of Init_Eval.out. For example,
    ''' "dissolved_nitrate_AAL" at index 6 converts to "NO3N".
    ''' </summary>
    Private pConstituentsInitEval() As String = {"sediment_AAL", "TSS", "F.COLIFORM_AAL", "biochemical_oxygen_demand_AAL", "ORGN_AAL", _
                                                 "total_ammonia_AAL", "dissolved_nitrate_AAL", "ORGP_AAL", "dissolved_orthophosphate_AAL", _
                                                 "TN", "TP", "Pb_AAL", "Zn_AAL"}

    ''' <summary>
    ''' Restores the last-used paths and the window size from the BMP_SUSTAIN settings. The designer
    ''' defaults remain for anything that cannot be restored.
    ''' </summary>
    Public Sub New()
        'This constructor is used both for creating new specifications and for
        'compiling results

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Steps = New GroupBox() {grpPaths, grpSubbasins, grpConstituentNames, grpConstituentOptimize, grpBMPlist}

        ' All the reads share one Try, so an exception stops the rest of the restore without any
        ' message. A non-numeric saved size, for example, makes CInt throw.
        Try
            txtBMPDatabase.Text = GetSetting("BMP_SUSTAIN", "Filenames", "BMPSpreadsheet", "")
            txtUCI.Text = GetSetting("BMP_SUSTAIN", "Filenames", "UCI", "")
            ' When no specification path was saved, it is derived from the UCI path. For example,
            ' model.uci becomes model.bmpspec plus the default Excel extension, which is then
            ' passed through CleanFileName.
            txtSpecFile.Text = clsSpecificationFile.CleanFileName(GetSetting("BMP_SUSTAIN", "Filenames", "Specifications", _
                System.IO.Path.ChangeExtension(txtUCI.Text, ".bmpspec" & belraRen.atcWorkbook.ExcelDefaultExtension)))
            ' The check ignores case. A saved "run1.bmpspec" gets the default extension appended,
            ' while "run1.XLS" is left as it is.
            If Not String.IsNullOrEmpty(txtSpecFile.Text) AndAlso _
               Not txtSpecFile.Text.ToLower.EndsWith(".xls") AndAlso _
               Not txtSpecFile.Text.ToLower.EndsWith(".xlsx") Then
                txtSpecFile.Text &= belraRen.atcWorkbook.ExcelDefaultExtension
            End If

            txtCEVFile.Text = GetSetting("BMP_SUSTAIN", "Filenames", "CEV", "")

            Me.Height = CInt(GetSetting("BMP_SUSTAIN", "Window", "NewProjectHeight", CStr(Me.Height)))
            Me.Width = CInt(GetSetting("BMP_SUSTAIN", "Window", "NewProjectWidth", CStr(Me.Width)))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows the dialog modally in compile mode. All compiling happens in btnCompile_Click while
    ''' the dialog is open. The spec path box text is returned however the dialog was closed.
    ''' </summary>
    Public Function Compile(ByVal aParentForm As System.Windows.Forms.Form) As String
        CompileMode = True
        Me.Text = "Compile Inputs for BMP Processor"
        ' The first group is shown and the buttons are set up before the dialog appears. Index 0
        ' skips the validation in SetStep.
        SetStep(0)
        If aParentForm Is Nothing Then
            Me.ShowDialog()
        Else
            Me.Icon = aParentForm.Icon
            Me.ShowDialog(aParentForm)
        End If

        Return txtSpecFile.Text
    End Function

    ''' <summary>
    ''' Returns the path of the written specification, or String.Empty when the dialog closes
    ''' without btnSave having set OK.
    ''' </summary>
    Public Function CreateNewSpecFile(ByVal aParentForm As System.Windows.Forms.Form) As String
        'This is assumed to be a new spec file (not a results compile)

        CompileMode = False
        Me.Text = "Create New Enhanced BMP Tool Specifications"

        SetStep(0)
        ' Starting from None means only an OK set by btnSave counts as acceptance when the result
        ' is checked below.
        Me.DialogResult = DialogResult.None
        If aParentForm Is Nothing Then
            Me.ShowDialog()
        Else
            Me.Icon = aParentForm.Icon
            Me.ShowDialog(aParentForm)
        End If
        If Me.DialogResult = DialogResult.OK Then
            'Write selections to new spec file

            Dim lRunsPerBmpLandUse As Integer = 20
            ' The value in the runs box is what gets passed in the runs-per-BMP-and-land-use argument.
            Call Integer.TryParse(txtRuns.Text, lRunsPerBmpLandUse)

            'remove Constituents with no BMPs selected
            Dim lConstitBMPsNames As List(Of String) = ConstituentBmpNames()
            ' The loop runs backward so RemoveAt does not shift entries not yet visited. Removing
            ' the same i from both lists keeps them matched. Example: names {SED, [Exclude], TN}
            ' lose index 1, and AllConstituents loses its second entry. The indexes match because
            ' SetStep will not leave the names step until every combo is assigned.
            For i As Integer = lConstitBMPsNames.Count - 1 To 0 Step -1
                If lConstitBMPsNames(i) = pSkipConstituent Then
                    AllConstituents.RemoveAt(i)
                    lConstitBMPsNames.RemoveAt(i)
                End If
            Next

            ' WriteNew receives the checked subbasins, the CEV rows or single "all" row from
            ' SelectedConstituents, the filtered constituent and name lists, the checked BMPs, the
            ' run count and the CEV-optimization flag. Its return value replaces the path box
            ' text. SelectedSubbasins and SelectedBMPs also save the selections as they are read.
            txtSpecFile.Text = clsSpecificationFile.WriteNew(txtSpecFile.Text, _
                                        SelectedSubbasins(), _
                                        SelectedConstituents(), _
                                        AllConstituents, _
                                        lConstitBMPsNames, _
                                        SelectedBMPs(), _
                                        lRunsPerBmpLandUse, _
                                        radioOptimizeCEV.Checked, _
                                        Nothing)
            Return txtSpecFile.Text
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary> Set current visible step (from 0 to n) </summary>
    Public Sub SetStep(ByVal aStepIndex As Integer)
        'check step permissions

        If aStepIndex > 0 Then
            ' This check runs on any move to an index above 0, forward or back.
            ' ConstituentBmpNames counts only combos that have a selection, so with 13 rows and 11
            ' chosen the message reads "Only 11 of 13" and the step stays.
            If Steps(pStepIndex).Equals(grpConstituentNames) Then
                Dim lAssignedCount As Integer = ConstituentBmpNames().Count
                If lAssignedCount < AssociateCombos.Count Then
                    Logger.MsgCustomOwned( _
                        "Only " & lAssignedCount & _
                        " of " & AssociateCombos.Count & _
                        " constituents are assigned.", "All constituents must be assigned.", Me, _
                        New String() {"Ok"})
                    Exit Sub
                End If

            ElseIf Steps(pStepIndex).Equals(grpConstituentOptimize) Then
                ' An exception from SelectedConstituents and an empty result both lead to the same
                ' message. pStepIndex is left unchanged.
                Try
                    If SelectedConstituents().Count < 1 Then
                        Throw New ApplicationException
                    End If
                Catch ex As Exception
                    Logger.MsgCustomOwned("Please review constituent selection.", "No constituent to optimize was found", Me, _
                                          New String() {"Ok"})
                    Return
                End Try

            End If

        End If

        'draw current step
        Dim i As Integer = 0
        ' Every group after the first is moved to the first group's Top so all steps occupy the
        ' same spot. Only the target is shown, and its height fills the form less four button
        ' heights. Example: form 600, Top 12, button 23 gives 496.
        For Each s As GroupBox In Steps
            If i > 0 Then s.Top = Steps(0).Top
            If i = aStepIndex Then
                s.Visible = True
                s.Height = Me.Height - s.Top - btnNext.Height * 4
                s.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

                'special best-time-to-populate items
                s.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                ' The subbasin step is where the UCI and spreadsheet are loaded. AllConstituents
                ' is reloaded every time this step is shown.
                If s.Equals(grpSubbasins) Then

                    ' loadUCI is True when the UCI path box differs from UCIFilename, which is
                    ' then updated to match.
                    Dim loadUCI As Boolean = (UCIFilename <> txtUCI.Text)
                    UCIFilename = txtUCI.Text
                    AllConstituents = GetConstituents()

                    ' A spreadsheet is opened only when none is loaded or the path differs. The
                    ' box then takes the Filename the loaded spreadsheet reports.
                    If ModuleUtility.BMPSpreadsheet Is Nothing OrElse _
                       ModuleUtility.BMPSpreadsheet.Filename <> txtBMPDatabase.Text Then
                        loadUCI = True
                        ModuleUtility.BMPSpreadsheet = New clsBMPSpreadsheet(txtBMPDatabase.Text)
                        txtBMPDatabase.Text = ModuleUtility.BMPSpreadsheet.Filename
                    End If
                    SaveSetting("BMP_SUSTAIN", "Filenames", "BMPSpreadsheet", txtBMPDatabase.Text)
                    SaveSetting("BMP_SUSTAIN", "Filenames", "UCI", txtUCI.Text)
                    SaveSetting("BMP_SUSTAIN", "Filenames", "Specifications", txtSpecFile.Text)

                    ' The key joins the UCI and spreadsheet paths with a tab. The list is refilled
                    ' only when either one changes, so the user's checks survive moving Back and
                    ' Next.
                    If loadUCI OrElse pSubbasinsListedFor <> UCIFilename & vbTab & txtBMPDatabase.Text Then
                        PopulateSubbasinsList()
                        pSubbasinsListedFor = UCIFilename & vbTab & txtBMPDatabase.Text
                    End If
                ElseIf s.Equals(grpConstituentOptimize) Then
                    ' pStepIndex still holds the old index here, so the recursive call continues
                    ' in the direction of travel. From names (2), Next goes to 3 and then to 4.
                    ' From 4, Back goes to 3, which sends it on to 2. Exit Sub leaves the rest of
                    ' the drawing and button setup to the recursive call.
                    If CompileMode Then
                        'cannot modify settings in this step
                        If aStepIndex > pStepIndex Then
                            SetStep(aStepIndex + 1)
                        Else
                            SetStep(aStepIndex - 1)
                        End If
                        Exit Sub
                    Else
                        'this is a new project, so the user is allowed to modify settings in this step
                        PopulateConstituentsList()
                    End If
                ElseIf s.Equals(grpConstituentNames) Then
                    ' The association rows are rebuilt every time this step is shown. Saved
                    ' associations preselect each combo.
                    PopulateConstituentsAssociate()
                ElseIf s.Equals(grpBMPlist) Then
                    PopulateBMPList()
                End If
            Else
                s.Visible = False
            End If
            i += 1
        Next

        'configure next\back\save buttons
        pStepIndex = aStepIndex
        btnBack.Visible = (pStepIndex > 0)
        ' The last step replaces Next with Save or Compile, depending on the mode.
        If pStepIndex = Steps.GetUpperBound(0) Then
            btnNext.Visible = False
            If CompileMode Then
                btnCompile.Visible = True
            Else
                btnSave.Visible = True
            End If
        Else
            btnNext.Visible = True
            btnSave.Visible = False
            btnCompile.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The saved "Last" value is a colon-delimited list such as ":12:15:", or ":All:" when nothing
    ''' was saved. An item is checked when the value is ":All:" or contains its text wrapped in
    ''' colons. So ":12:15:" checks "12" and "15" but not "1".
    ''' </summary>
    Private Sub PopulateList(ByVal aListBox As CheckedListBox, ByVal aListOfItems As System.Collections.IEnumerable, ByVal aSaveInRegistrySection As String)
        aListBox.Items.Clear()
        Dim selectedStr As String = GetSetting("BMP_SUSTAIN", aSaveInRegistrySection, "Last", ":All:")
        Dim selectAll As Boolean = selectedStr.Equals(":All:")
        For Each lItem In aListOfItems
            Dim s As String = lItem.ToString
            aListBox.Items.Add(s, selectAll OrElse selectedStr.Contains(":" & s & ":"))
        Next
    End Sub

    ''' <summary>
    ''' Uses the same saved format as PopulateList. The last matching item ends up selected. With
    ''' the default ":All:", nothing is selected unless an item is named All.
    ''' </summary>
    Private Sub PopulateComboBox(ByVal aComboBox As ComboBox, ByVal aListOfItems As System.Collections.IEnumerable, ByVal aSaveInRegistrySection As String)
        aComboBox.Items.Clear()
        Dim selectedStr As String = GetSetting("BMP_SUSTAIN", aSaveInRegistrySection, "Last", ":All:")
        For Each lItem In aListOfItems
            Dim s As String = lItem.ToString
            aComboBox.Items.Add(s)
            If selectedStr.Contains(":" & s & ":") Then aComboBox.SelectedIndex = aComboBox.Items.Count - 1
        Next
    End Sub

    ''' <summary>
    ''' The list is filled from AllRchresInUCI, with the saved subbasin checks restored.
    ''' </summary>
    Private Sub PopulateSubbasinsList()
        Logger.Status("MSG1 " & "Listing Subbasins", True)

        PopulateList(lstSubbasins, AllRchresInUCI, "SelectedSubbasins")

        Logger.Status("")

        If lstSubbasins.Items.Count = 0 Then
            Logger.Msg("No subbasins found with BMPs in UCI file: " & vbCrLf & UCIFilename, "Populate Subbasins List")
        End If
    End Sub

    ''' <summary>
    ''' Counts how often each constituent occurs across the selected subbasins. A constituent is
    ''' kept only when its count equals the number of selected subbasins. With three subbasins, TN
    ''' counted 3 is kept. When no subbasin is checked, nothing is counted and the list is empty.
    ''' </summary>
    Private Sub PopulateConstituentsList()
        'add up effectiveness for all selected BMPs in each selected subbasin
        Dim lConstituentCounts As New atcUtility.atcCollection
        Dim lSubbasinsSelected As atcCollection = SelectedSubbasins()
        For Each lSubbasin As Object In lSubbasinsSelected
            Dim lUnitNames As New SortedSet(Of String)
            lUnitNames.Add(lSubbasin)
            For Each lConstituent As String In GetConstituents()
                lConstituentCounts.Increment(lConstituent) 'increase count for each Constituent occurence
            Next
        Next

        'include only those Constituents selected for all subbasins
        Dim lConstituentBmpNames As List(Of String) = ConstituentBmpNames()
        Dim lCommonConstituents As New List(Of String)
        For lIndex As Integer = 0 To lConstituentCounts.Count - 1
            If lConstituentCounts(lIndex) = lSubbasinsSelected.Count Then
                ' The position in AllConstituents picks the associated database name, which
                ' depends on ConstituentBmpNames having one entry per row. The names step comes
                ' earlier in Steps and blocks unassigned rows. A constituent mapped to the exclude
                ' marker shows up here as that marker.
                Dim lConstituentIndex As Integer = AllConstituents.IndexOf(lConstituentCounts.Keys(lIndex))
                lCommonConstituents.Add(lConstituentBmpNames.Item(lConstituentIndex))
            End If
        Next

        PopulateComboBox(cboConstituent, lCommonConstituents, "SelectedConstituent")

        ' With no common constituent, the only option left is the CEV file, so that mode is
        ' forced, the explanatory label is shown, and single selection is disabled.
        If cboConstituent.Items.Count = 0 Then
            radioConstituentsFromFile.Checked = True

            lblCantSelectConstituent.Visible = True

            radioConstituentSelected.Enabled = False
            cboConstituent.Visible = False
        Else
            lblCantSelectConstituent.Visible = False

            radioConstituentSelected.Enabled = True
            cboConstituent.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Reads radioConstituentsFromFile rather than the sender. Setting the optimize radios below
    ''' raises radioOptimizeEntireSpan_CheckedChanged, which may change txtRuns.
    ''' </summary>
    Private Sub radioConstituentSelected_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radioConstituentSelected.CheckedChanged
        Dim lAreFromCEVfile As Boolean = radioConstituentsFromFile.Checked

        lblPercentExceedance.Enabled = lAreFromCEVfile
        txtExceedances.Enabled = lAreFromCEVfile
        If Not lAreFromCEVfile Then
            radioOptimizeEntireSpan.Checked = True
        End If

        grpInterval.Enabled = lAreFromCEVfile
        radioOptimizeEntireSpan.Enabled = lAreFromCEVfile
        radioOptimizeCEV.Enabled = lAreFromCEVfile

        If lAreFromCEVfile Then radioOptimizeCEV.Checked = True
    End Sub

    ''' <summary>
    ''' Needs ModuleUtility.BMPSpreadsheet, which is loaded at the subbasin step earlier in Steps.
    ''' Saved BMP checks are restored.
    ''' </summary>
    Private Sub PopulateBMPList()
        PopulateList(lstSelectBMPs, ModuleUtility.BMPSpreadsheet.GetBMPNames(), "SelectedBMPs")
        If lstSelectBMPs.Items.Count = 0 Then
            Logger.Msg("No BMPs found in spreadsheet: " & vbCrLf & ModuleUtility.BMPSpreadsheet.Filename, "Populate BMP List")
        End If

    End Sub

    ''' <summary>
    ''' aListOfSelected is late bound, so Add and Count work on both atcCollection and List. Checked
    ''' 12 and 15 of three items saves ":12:15:". All checked saves ":All:" so that items added
    ''' later are also checked next time. An empty list with nothing checked also saves ":All:".
    ''' </summary>
    Private Function GetSelectedFromList(ByVal aListBox As CheckedListBox, ByVal aListOfSelected As Object, ByVal aSaveInRegistrySection As String) As Object
        Dim vals As String = ":"
        For Each item As Object In aListBox.CheckedItems
            Dim s As String = item.ToString
            aListOfSelected.Add(s)
            vals &= s & ":"
        Next
        If Not String.IsNullOrEmpty(aSaveInRegistrySection) Then
            If aListOfSelected.Count = aListBox.Items.Count Then vals = ":All:"
            SaveSetting("BMP_SUSTAIN", aSaveInRegistrySection, "Last", vals)
        End If
        Return aListOfSelected
    End Function

    ''' <summary>Fetch list of selected subbasinIDs</summary>
    Private Function SelectedSubbasins() As atcCollection
        ' Saves the current checks on every call, and converts the Object result to atcCollection.
        Return GetSelectedFromList(lstSubbasins, New atcCollection, "SelectedSubbasins")
    End Function

    ''' <summary> Returns a list of selected "Constituents" (array: Constituent name, Constituent column, source CEV) </summary>
    Private Function SelectedConstituents() As List(Of String())
        ' In file mode, each tab-split CEV line with more than two fields, whose first two fields
        ' are numeric, is kept when its second field is one of the space-separated exceedance
        ' values. In single mode, one row {"all","all",name} is returned.
        Dim retv As New List(Of String())

        If radioConstituentsFromFile.Checked Then
            'first column (2nd index) must be RCHRES id (or number)
            'second column (1st index) must be Constituent name
            Dim exceedanceValues As String() = txtExceedances.Text.Split(" "c)

            For Each line As String In atcUtility.modFile.LinesInFile(txtCEVFile.Text)
                Dim lArray As String() = line.Split(vbTab)
                If lArray.Count > 2 Then
                    'skip lines that do not start with integer '     real '
                    If IsNumeric(lArray(0)) AndAlso IsNumeric(lArray(1)) Then
                        ' The comparison is exact text. With exceedances "10 50", a line whose
                        ' second field is "50" is kept, but "50.0" is not.
                        If exceedanceValues.Contains(lArray(1)) Then
                            retv.Add(lArray)
                        End If
                    Else
                        'skip incompatible files with an earlier file format (such as the DIV pool CEV file)
                    End If
                End If
            Next
        Else
            'Constituent single
            If cboConstituent.SelectedIndex < 0 Then Throw New ApplicationException("No constituent was selected")
            Dim lSelConstituents As String = cboConstituent.SelectedItem.ToString
            Dim lArray As String() = {"all", "all", lSelConstituents}
            retv.Add(lArray)

            'constituent selection
            SaveSetting("BMP_SUSTAIN", "SelectedConstituent", "Last", ":" & lSelConstituents & ":")
        End If
        Return retv
    End Function

    ''' <summary>Fetch list of selected BMPNames from spreadsheet</summary>
    Private Function SelectedBMPs() As List(Of String)
        Return GetSelectedFromList(lstSelectBMPs, New List(Of String), "SelectedBMPs")
    End Function

    ''' <summary>
    ''' Returns one entry per combo with a selection, in row order. Unselected rows are skipped, so
    ''' a shorter list means unassigned rows, which SetStep tests. Each choice is saved under the
    ''' row's label text, which PopulateConstituentsAssociate reads as the default.
    ''' </summary>
    Private Function ConstituentBmpNames() As List(Of String)
        Dim ConstitBMPsNames As New List(Of String) 'Names per Database
        Dim i As Integer
        For i = 0 To AssociateCombos.Count - 1
            Dim lCombobox As ComboBox = AssociateCombos.Item(i)
            If lCombobox.SelectedIndex < 0 Then
                'None selected for this one. See ya.
                Logger.Dbg("Missing selection for constituent BMP name for " & AssociateLabels.Item(i).Text)
            Else
                ConstitBMPsNames.Add(lCombobox.SelectedItem.ToString)
                SaveSetting("BMP_SUSTAIN", "ConstituentAssociations", AssociateLabels(i).Text, lCombobox.SelectedItem.ToString)
            End If
        Next
        Return ConstitBMPsNames
    End Function

    ''' <summary>
    ''' The first two rows reuse designer controls. Each later row is placed one designer gap lower.
    ''' With lblConstituent1.Top 20 and lblConstituent2.Top 47, the third label lands at 74.
    ''' </summary>
    Private Sub PopulateConstituentsAssociate()
        Dim lNewLabel As Label
        Dim lNewCombobox As ComboBox

        Dim i As Integer = 0
        For Each lCombobox As ComboBox In AssociateCombos
            lNewLabel = AssociateLabels(i)
            ' The designer pair is only hidden, not removed, so the first two rows of the rebuild
            ' can reuse it.
            If lCombobox.Equals(cboConstituentBmpName1) Or lCombobox.Equals(cboConstituentBmpName2) Then
                lNewLabel.Visible = False
                lCombobox.Visible = False
            Else
                grpConstituentNames.Controls.Remove(lNewLabel)
                grpConstituentNames.Controls.Remove(lCombobox)
            End If
            i += 1
        Next
        AssociateLabels.Clear()
        AssociateCombos.Clear()

        Dim ConstitBMPsNames As List(Of String) = ModuleUtility.BMPSpreadsheet.GetConstituentNames()
        ' The exclude marker is appended after the spreadsheet's constituent names, making it the
        ' last choice in every combo.
        ConstitBMPsNames.Add(pSkipConstituent)

        Dim lLabelTop As Integer = lblConstituent1.Top
        Dim lComboTop As Integer = cboConstituentBmpName1.Top
        For Each lConstituent As String In AllConstituents
            Select Case AssociateCombos.Count
                Case 0
                    lNewLabel = lblConstituent1
                    lNewCombobox = cboConstituentBmpName1
                Case 1
                    lNewLabel = lblConstituent2
                    lNewCombobox = cboConstituentBmpName2
                Case Else
                    lNewLabel = New Label
                    grpConstituentNames.Controls.Add(lNewLabel)
                    lNewLabel.Top = lLabelTop
                    lNewLabel.Left = lblConstituent1.Left
                    lNewCombobox = New ComboBox
                    grpConstituentNames.Controls.Add(lNewCombobox)
                    lNewCombobox.Top = lComboTop
                    lNewCombobox.Left = cboConstituentBmpName1.Left
                    lNewCombobox.Width = cboConstituentBmpName1.Width
            End Select
            lNewLabel.AutoSize = True
            lNewLabel.Text = lConstituent
            lNewLabel.Visible = True
            lLabelTop += lblConstituent2.Top - lblConstituent1.Top
            lComboTop += cboConstituentBmpName2.Top - cboConstituentBmpName1.Top

            lNewCombobox.DropDownStyle = ComboBoxStyle.DropDownList
            'Try to set default constituent associations to BMP database names
            lNewCombobox.Items.Clear()
            lNewCombobox.Visible = True
            ' The default is the saved association for this constituent, or the constituent's own
            ' name, compared without case. TN with nothing saved selects "tn" or "TN" if listed.
            ' Otherwise nothing is selected, and SetStep blocks Next.
            Dim defaultAssoc As String = GetSetting("BMP_SUSTAIN", "ConstituentAssociations", lConstituent, lConstituent).ToLower
            For Each BMPConstituent As String In ConstitBMPsNames
                lNewCombobox.Items.Add(BMPConstituent)
                If BMPConstituent.ToLower.Equals(defaultAssoc) Then
                    lNewCombobox.SelectedIndex = lNewCombobox.Items.Count - 1
                End If
            Next
            ' Prevents adding a reused designer control twice. Controls created under Case Else
            ' are already in the group.
            If Not grpConstituentNames.Controls.Contains(lNewLabel) Then
                grpConstituentNames.Controls.Add(lNewLabel)
            End If
            If Not grpConstituentNames.Controls.Contains(lNewCombobox) Then
                grpConstituentNames.Controls.Add(lNewCombobox)
            End If

            AssociateLabels.Add(lNewLabel)
            AssociateCombos.Add(lNewCombobox)
        Next
    End Sub

    'Drag-drop

    Private Sub Form_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter
        ' The form itself refuses drops. Only the four path boxes accept dropped files.
        e.Effect = DragDropEffects.None 'Just to be sure the declared drop events below are working.
    End Sub

    Private Sub txtFilename_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtBMPDatabase.DragEnter, txtUCI.DragEnter, txtSpecFile.DragEnter, txtCEVFile.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.All
    End Sub

    ''' <summary>
    ''' Only the first dropped file is used, and it is assigned through late-bound Text on the
    ''' sender.
    ''' </summary>
    Private Sub txt_FilenameDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtBMPDatabase.DragDrop, txtUCI.DragDrop, txtSpecFile.DragDrop, txtCEVFile.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim mDropFiles As String() = e.Data.GetData(DataFormats.FileDrop)
            If mDropFiles.Length > 0 Then
                sender.Text = mDropFiles(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' SetStep may reject the move or skip a step, so pStepIndex is not changed here.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        SetStep(pStepIndex - 1)
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        SetStep(pStepIndex + 1)
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the modal dialog, which lets CreateNewSpecFile write the
    ''' specification.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveSetting("BMP_SUSTAIN", "Window", "NewProjectHeight", CStr(Me.Height))
        SaveSetting("BMP_SUSTAIN", "Window", "NewProjectWidth", CStr(Me.Width))
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnSelectAllSubbasins_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAllSubbasins.Click
        CheckAll(lstSubbasins, True)
    End Sub

    Private Sub btnSelectNoneSubbasins_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectNoneSubbasins.Click
        CheckAll(lstSubbasins, False)
    End Sub

    Private Sub btnSelectAllBMPs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAllBMPs.Click
        CheckAll(lstSelectBMPs, True)
    End Sub

    Private Sub btnSelectNoneBMPs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectNoneBMPs.Click
        CheckAll(lstSelectBMPs, False)
    End Sub

    Private Sub btnBrowseBMPSpreadsheet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseBMPDatabase.Click
        BrowseOpen("Locate BMP Spreadsheet template", "Excel Spreadsheets|*.xls;*.xlsx", ".xlsx", txtBMPDatabase, Me)
    End Sub

    ''' <summary>
    ''' When the picked UCI exists, the specification path is reset to match its name, replacing any
    ''' earlier choice.
    ''' </summary>
    Private Sub btnBrowseUCIFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseUCIFile.Click
        BrowseOpen("Locate UCI file containing BMPs", "UCI Files|*.uci", ".uci", txtUCI, Me)
        If File.Exists(txtUCI.Text) Then
            txtSpecFile.Text = clsSpecificationFile.CleanFileName(System.IO.Path.ChangeExtension(txtUCI.Text, ".bmpspec" & belraRen.atcWorkbook.ExcelDefaultExtension))
        End If
    End Sub

    Private Sub btnBrowseSpecFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseSpecFile.Click
        BrowseSave("Save JALRIBEX Enhanced BMP Tool Specification File As...", "Specification Files|*.bmpspec.xls;*.bmpspec.xlsx", ".bmpspec" & belraRen.atcWorkbook.ExcelDefaultExtension, txtSpecFile, Me)
        txtSpecFile.Text = belraRen.clsSpecificationFile.CleanFileName(txtSpecFile.Text)
    End Sub

    ''' <summary>
    ''' The CEV path is saved at once. If the box text now names an existing file,
    ''' txtCEVFile_TextChanged switches to file mode.
    ''' </summary>
    Private Sub btnBrowseCEVFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseCEVFile.Click
        BrowseOpen("Locate file containing CEV results", "CEV Report Files|*.rpt|Text Files|*.txt|All Files|*.*", ".rpt", txtCEVFile, Me)
        SaveSetting("BMP_SUSTAIN", "Filenames", "CEV", txtCEVFile.Text)
    End Sub

    Private Sub btnCompile_Click(sender As System.Object, e As System.EventArgs) Handles btnCompile.Click
        'Run SustainOpt and compile results
        'For each chosen reach
        '   For each chosen BMP
        '       Run SustainOpt using generated spec file
        '       Collect resulting loadings
        '       Append one line to bmptracking file with reduction (future/existing/existing-future)
        'Write metadata file listing constituent and date of BMP optimization runs

        Dim lExecutablePath As String = FindSustainOpt()
        ' Returns without a message when FindSustainOpt gives no existing file.
        If Not System.IO.File.Exists(lExecutablePath) Then Exit Sub

        ' The output folder is the spec folder plus the spec name with ".bmpspec" removed. If
        ' FilenameNoExt gives model.bmpspec, the folder is <spec folder>\model.
        Dim lOutFolder As String = IO.Path.GetDirectoryName(txtSpecFile.Text)
        lOutFolder = IO.Path.Combine(lOutFolder, MapWinUtility.modFile.FilenameNoExt(txtSpecFile.Text).Replace(".bmpspec", ""))
        ' Yes deletes the folder and tests again, so a failed delete asks again. No keeps the
        ' existing folder and continues. Cancel aborts the compile.
        Do While IO.Directory.Exists(lOutFolder)
            Select Case Logger.Msg("Replace directory" & vbCrLf & lOutFolder, MsgBoxStyle.YesNoCancel, "Folder Exists")
                Case MsgBoxResult.Cancel : Exit Sub
                Case MsgBoxResult.No : Exit Do
                Case Else : MapWinUtility.modFile.TryDelete(lOutFolder, True)
            End Select
        Loop
        ' The form is hidden while the runs take place.
        Visible = False
        Refresh()

        ' Compiled tables go into a "Compiled" subfolder. The per-BMP specifications and runs go
        ' in the parent folder.
        lOutFolder = IO.Path.Combine(lOutFolder, "Compiled")
        ' Clearing the set lets this compile write its own cost lines.
        pCostKeysWritten.Clear()


        atcUtility.modFile.SaveFileString(IO.Path.Combine(lOutFolder, "Metadata.txt"), "CompileDate" & vbTab & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & _
                       vbCrLf & "BMPDatabase" & vbTab & txtBMPDatabase.Text & _
                       vbCrLf & "UCI" & vbTab & txtUCI.Text & _
                       vbCrLf & "SUSTAINOPT" & vbTab & lExecutablePath)

        ' Both selections are read, and saved, once before the loops.
        Dim selectedSubs As atcCollection = SelectedSubbasins()
        Dim lSelectedBMPs As List(Of String) = SelectedBMPs()

        Logger.Status("Writing Landuse Areas")
        ModuleUtility.WriteLandUseAreas(selectedSubs, lOutFolder)

        Dim subIndex As Integer = 0
        For Each lSubbasin In selectedSubs
            'For each chosen BMP
            '   Run SustainOpt using generated spec file
            '   Collect resulting loadings
            '       Append one line to bmptracking file with reduction (future/existing/existing-future)
            'Write metadata file listing constituent and date of BMP optimization runs
            Logger.Progress("Compiling for subbasin " & lSubbasin, subIndex, selectedSubs.Count)

            Dim lSubIDs As New atcCollection
            lSubIDs.Add(lSubbasin)

            Dim lBmpracId As Integer = -1
            Dim lReachNumber As Integer = -1
            ' A numeric subbasin ID is taken as the reach number; other IDs are split by
            ' GetBmpracRchIds. A BMPRAC ID above 0 takes precedence in file names.
            If Not Integer.TryParse(lSubbasin, lReachNumber) Then
                clsSpecificationFile.GetBmpracRchIds(lSubbasin, " ", lBmpracId, lReachNumber)
            End If

            Dim bmpIndex As Integer = 0
            For Each lBMPname As String In lSelectedBMPs
                Using New ProgressLevel(False, (SelectedBMPs().Count = 0)) '= True to not report progress (starting a level with a different progress message now)
                    Logger.Progress("Compiling results for " & lBMPname, bmpIndex, lSelectedBMPs.Count)

                    Dim lBMPs As New List(Of String)
                    lBMPs.Add(lBMPname)

                    Dim lSpecFilePath As String = IO.Path.GetDirectoryName(txtSpecFile.Text)
                    ' Example: BMPRAC 3 with BMP "Pond" names the file 3.Pond.bmpspec.txt.
                    ' Subbasin "12" gives 12.Pond.bmpspec.txt.
                    If lBmpracId > 0 Then
                        lSpecFilePath = IO.Path.Combine(lSpecFilePath, MapWinUtility.modFile.FilenameNoExt(txtSpecFile.Text).Replace(".bmpspec", ""), lBmpracId & "." & lBMPname & ".bmpspec.txt")
                    Else
                        lSpecFilePath = IO.Path.Combine(lSpecFilePath, MapWinUtility.modFile.FilenameNoExt(txtSpecFile.Text).Replace(".bmpspec", ""), lReachNumber & "." & lBMPname & ".bmpspec.txt")
                    End If
                    MapWinUtility.modFile.MkDirPath(IO.Path.GetDirectoryName(lSpecFilePath))

                    Dim lRunsPerBmpLandUse As Integer = 20
                    Call Integer.TryParse(txtRuns.Text, lRunsPerBmpLandUse)

                    'remove Constituents with no BMPs selected
                    Dim lConstitBMPsNames As List(Of String) = ConstituentBmpNames()
                    ' Builds filtered copies rather than removing in place, so AllConstituents
                    ' stays whole for every BMP. Example: {SED,[Exclude],TN} keeps the first and
                    ' third entries.
                    Dim lAllConstituents As New List(Of String)
                    Dim lNewConstitBMPsNames As New List(Of String)
                    For i As Integer = 0 To lConstitBMPsNames.Count - 1
                        If lConstitBMPsNames(i) <> pSkipConstituent Then
                            lAllConstituents.Add(AllConstituents(i))
                            lNewConstitBMPsNames.Add(lConstitBMPsNames(i))
                        End If
                    Next

                    ' Each specification covers one subbasin and one BMP, with no constituent rows
                    ' and CEV optimization off.
                    lSpecFilePath = clsSpecificationFile.WriteNew(lSpecFilePath, _
                                                lSubIDs, _
                                                Nothing, _
                                                lAllConstituents, _
                                                lNewConstitBMPsNames, _
                                                lBMPs, _
                                                lRunsPerBmpLandUse, _
                                                False, _
                                                Nothing)

                    If System.IO.File.Exists(lSpecFilePath) Then
                        Dim lSpecFile As New clsSpecificationFile(lSpecFilePath)
                        ' The run folder is the spec path cut at ".bmpspec" plus "_Run". For
                        ' example, ...\12.Pond.bmpspec.txt gives ...\12.Pond_Run. If ".bmpspec" is
                        ' not found, the run folder stays "".
                        Dim lRunIndex As Integer = lSpecFilePath.ToLower.IndexOf(".bmpspec")
                        Dim lRunFolder As String = ""
                        If lRunIndex > 0 Then lRunFolder = lSpecFilePath.Substring(0, lRunIndex) & "_Run"

                        lSpecFile.CompileResults = clsSpecificationFile.eCompileResults.CompileDataOnly
                        lSpecFile.OptimizationMode = clsSpecificationFile.eOptimizationMode.CompileBMPtracking
                        lSpecFile.WriteInputTextFiles(selectedSubs, True, lRunFolder)

                        ' Spaces become underscores in the folder and file names. Subbasin "3 12"
                        ' expects <run folder>\3_12\3_12.inp.
                        Dim filePrefix As String = lSubbasin.Replace(" ", "_")

                        Dim lSustainDir As String = IO.Path.Combine(lRunFolder, filePrefix)


                        Dim lInpFname As String = IO.Path.Combine(lSustainDir, filePrefix & ".inp")
                        If System.IO.File.Exists(lInpFname) Then
                            Logger.Status("Running SUSTAINOPT for subbasin " & lSubbasin & " using " & lInpFname)
                            ' Runs in the subbasin folder with the arguments 2 and the quoted inp
                            ' path. The return code is only logged. A missing output file makes
                            ' CompileUnitRemovals throw, the catch shows the message, and the loop
                            ' moves on.
                            Dim runReturnCode As Integer = LaunchProgram(lExecutablePath, lSustainDir, "2 """ & lInpFname & """", True, False, True, Nothing)
                            Logger.Dbg("SUSTAINOPT returned " & runReturnCode)

                            'SUSTAINOPT puts results in a subfolder of the folder containing the inp file
                            Dim lSustainOutDir As String = IO.Path.Combine(lSustainDir, "Output")
                            Dim lBMPIDs As atcCollection = lSpecFile.ReadBMPIDs(lSubbasin)
                            Try 'a failed run is shown, and the spec is still closed below
                                If lBmpracId > 0 Then
                                    CompileUnitRemovals(lSustainOutDir, lBmpracId, lBMPname, lBMPIDs)
                                Else
                                    CompileUnitRemovals(lSustainOutDir, lReachNumber, lBMPname, lBMPIDs)
                                End If
                            Catch ex As Exception
                                Logger.Msg(ex.Message, MsgBoxStyle.Exclamation, "Compile " & lBMPname & " for subbasin " & lSubbasin)
                            End Try
                        End If

                        ' Reached whether or not compiling threw, because the exception is caught
                        ' above.
                        lSpecFile.Close()
                    End If
                End Using
                bmpIndex += 1
            Next
            subIndex += 1
        Next
        ' Completes the progress display. Setting OK then closes the dialog.
        Logger.Progress(SelectedBMPs().Count, SelectedBMPs().Count)
        Logger.MsgCustom("Compiling of Results Complete - see directory" & vbCrLf & lOutFolder, "Results Compilation Complete", New String() {"Ok"})
        Me.DialogResult = DialogResult.OK
    End Sub


    ''' <summary>
    ''' Runs two passes over SUSTAINOPT output. The first stores PostDev_Eval.out loads under a
    ''' "&lt;BMP index&gt;-&lt;constituent&gt;" key. The second compares each Init_Eval.out row with
    ''' it and appends an effectiveness line for every differing load. It then writes at most one
    ''' cost line per BMP site.
    ''' </summary>
    Private Sub CompileUnitRemovals(ByVal aOutputFolder As String, _
                                    ByVal aSubbasin As Integer, _
                                    ByVal aBMP As String, _
                                    ByVal aBMPIDs As atcCollection)
        Dim lPostDevLoadFilename As String = IO.Path.Combine(aOutputFolder, "PostDev_Eval.out")
        Dim lInitEvalLoadFilename As String = IO.Path.Combine(aOutputFolder, "Init_Eval.out")
        If Not File.Exists(lPostDevLoadFilename) Then Throw New ApplicationException("Sustainopt output not found: " & lPostDevLoadFilename)
        If Not File.Exists(lInitEvalLoadFilename) Then Throw New ApplicationException("Sustainopt output not found: " & lInitEvalLoadFilename)

        Dim lPostDevLoads As New atcCollection
        ' Three folders up from the output folder is the compile root. For
        ' ...\model\12.Pond_Run\12\Output that gives ...\model\Compiled.
        ModuleUtility.PPScenario.BMPEffectivenessTable.FullPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(aOutputFolder))), "Compiled", ModuleUtility.PPScenario.BMPEffectivenessTable.BaseFileName)
        Dim lInsideTable As Boolean = False
        Dim lParse() As String = Nothing 'to avoid compiler warning about using potentially uninitialized variable
        ' Table rows are all lines after the first line starting with "Assessment". Each row is
        ' split on tabs, and its first three fields are used as BMP index, constituent and load.
        For Each lLine As String In atcUtility.modFile.LinesInFile(lPostDevLoadFilename)
            If lInsideTable Then
                lParse = lLine.Split(vbTab)
                lPostDevLoads.Add(lParse(0) & "-" & lParse(1), lParse(2))
            ElseIf lLine.StartsWith("Assessment") Then
                lInsideTable = True
            End If
        Next

        lInsideTable = False

        Dim lPostDevLoad As Double, lInitLoad As Double
        Dim lNumReductions As Integer = 0
        Dim lLastBMPIndex As String = "" 'Used to count reductions restricted by unit
        For Each lLine As String In atcUtility.modFile.LinesInFile(lInitEvalLoadFilename)
            If lInsideTable Then
                lParse = lLine.Split(vbTab)
                lPostDevLoad = lPostDevLoads.ItemByKey(lParse(0) & "-" & lParse(1))
                lInitLoad = lParse(2)
                If lPostDevLoad <> lInitLoad Then
                    'we have a reduction
                    Dim lBMPID As String = aBMPIDs(CInt(lParse(0)) - 1)
                    Dim lLandUseCode As String = lBMPID.Substring(lBMPID.IndexOf("_") + 1)
                    Dim lConstituentName As String = ConvertInitEvalConstituentNameToBMPDatabaseName(lParse(1))

                    ' Sediment loads are divided by 2000 before the difference is taken, so 4000
                    ' becomes 2.
                    If lConstituentName.ToUpper.StartsWith("SED") Then
                        lPostDevLoad = lPostDevLoad / 2000
                        lInitLoad = lInitLoad / 2000
                    End If

                    ' Names with an underscore after the first character are cut at it, so an
                    ' unmapped "xyz_AAL" becomes "xyz".
                    Dim lUnderscoreIndex As Integer = lConstituentName.IndexOf("_")
                    If lUnderscoreIndex > 0 Then
                        'Drop AAL from constituent name
                        lConstituentName = lConstituentName.Substring(0, lUnderscoreIndex)
                    End If
                    ' The written value is the post-development load minus the initial load. Post
                    ' 10 and initial 7 write 3.
                    ModuleUtility.PPScenario.BMPEffectivenessTable.AppendLine( _
                        aSubbasin, _
                        lLandUseCode, _
                        aBMP, _
                        lConstituentName, _
                        DoubleToString(lPostDevLoad - lInitLoad, 10, Nothing, Nothing, "#", 5))


                    ' Counts changes of BMP index between consecutive reductions. Reductions at
                    ' indexes 1, 1, 2 count as 2.
                    If lParse(0) <> lLastBMPIndex Then
                        lNumReductions += 1
                        lLastBMPIndex = lParse(0)
                    End If
                End If
            ElseIf lLine.StartsWith("Assessment") Then
                lInsideTable = True
            End If
        Next

        ' The cost uses lParse from the last Init_Eval line read, meaning its BMP ID and its
        ' fourth field. The site is the ID text before the first underscore, so "SITE3_LU12" gives
        ' "SITE3".
        If lNumReductions > 0 Then
            'find BMP cost
            Dim lBMPID As String = aBMPIDs(CInt(lParse(0)) - 1)
            Dim lBMPSite As String = lBMPID.Substring(0, lBMPID.IndexOf("_"))

            ' pCostKeysWritten limits each cost key to one specs-table line per compile, across all
            ' subbasins and BMPs compiled.
            If Not pCostKeysWritten.Contains(lBMPSite) Then
                ModuleUtility.PPScenario.BMPSpecsTable.FullPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(aOutputFolder))), "Compiled", ModuleUtility.PPScenario.BMPSpecsTable.BaseFileName)

                Dim lDDAREA As Double = ModuleUtility.BMPSpreadsheet.GetColumnValue(clsBMPSpreadsheet.eColumn.DDAreaImpervious, "cBMPSITE", lBMPSite, "DDAREA")
                ' The average is the fourth field divided by the reduction count, for example 1200
                ' / 2 = 600. With a constant cost of 100, the line gets 500 and 100.
                Dim lAveCost As Double = (CDbl(lParse(3)) / lNumReductions)
                Dim lConstantCost As Double = ModuleUtility.BMPSpreadsheet.GetColumnValue(clsBMPSpreadsheet.eColumn.ConstantCost, "cBMPSITE", lBMPSite, "ConstantCost")
                ' The name from the spreadsheet row falls back to the site key when empty. That
                ' name selects the footprint.
                Dim lBMPNAME As String = ModuleUtility.BMPSpreadsheet.GetColumnValue(clsBMPSpreadsheet.eColumn.DDAreaImpervious, "cBMPSITE", lBMPSite, "BMPNAME")
                If String.IsNullOrEmpty(lBMPNAME) Then lBMPNAME = lBMPSite
                Dim lBMPFootprint As Double = ModuleUtility.BMPSpreadsheet.GetBMPFootprint(lBMPNAME)


                ModuleUtility.PPScenario.BMPSpecsTable.AppendLine( _
                    lBMPNAME, _
                    lDDAREA, _
                    lBMPFootprint, _
                    DoubleToString(lAveCost - lConstantCost, 10, Nothing, Nothing, "#", 5), _
                    DoubleToString(lConstantCost, 10, Nothing, Nothing, "#", 5))
                pCostKeysWritten.Add(lBMPSite)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a copy to aFileName &amp; ".new" and leaves the source file as it is. Each line has
    ''' every Init_Eval name replaced by its database name as plain substrings, in array order, so
    ''' output from an earlier replacement is still seen by later ones.
    ''' </summary>
    Private Sub ConvertInitEvalConstituentNameToBMPDatabaseNameInFile(ByVal aFileName As String)
        Dim lSw As New System.IO.StreamWriter(aFileName & ".new")
        Dim lOutLine As String
        For Each lLine As String In atcUtility.modFile.LinesInFile(aFileName)
            lOutLine = lLine
            For lConst As Integer = 0 To pConstituentsInitEval.GetUpperBound(0)
                lOutLine = lOutLine.Replace(pConstituentsInitEval(lConst), pConstituentsBMP(lConst))
            Next
            lSw.WriteLine(lOutLine)
        Next
        lSw.Close()
    End Sub

    ''' <summary>Convert constituent name in Init_eval.out to that used in BMP database</summary>
    ''' <param name="aInitEvalConstituent">constituent name in UCI file, e.g., TSS, sediment_AAL or biochemical_oxygen_demand_AAL</param>
    ''' <returns>constituent name as used in the BMP database, e.g., SED, TSS, CBOD</returns>
    Private Function ConvertInitEvalConstituentNameToBMPDatabaseName(ByVal aInitEvalConstituent As Object) As String
        ' Matches exact text, so "dissolved_orthophosphate_AAL" at index 8 returns "ORTHOP". Names
        ' not in the array come back unchanged.
        Dim lConstituentIndex As Integer = Array.IndexOf(pConstituentsInitEval, aInitEvalConstituent)
        If lConstituentIndex > -1 Then
            Return pConstituentsBMP(lConstituentIndex)
        Else
            Return aInitEvalConstituent
        End If
    End Function

    ''' <summary>
    ''' Clicking the combo switches to single-constituent mode.
    ''' </summary>
    Private Sub cboConstituent_Click(sender As System.Object, e As System.EventArgs) Handles cboConstituent.Click
        radioConstituentSelected.Checked = True
    End Sub

    ''' <summary>
    ''' Typing, dropping or browsing to an existing file switches to CEV-file mode.
    ''' </summary>
    Private Sub txtCEVFile_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtCEVFile.TextChanged
        If IO.File.Exists(txtCEVFile.Text) Then radioConstituentsFromFile.Checked = True
    End Sub

    ''' <summary>
    ''' Swaps the run count between 20 for the entire span and 2000 for CEV, but only when the box
    ''' still holds the other default, so a custom "500" is kept. Both radios raise this handler,
    ''' and the second call finds the value already swapped.
    ''' </summary>
    Private Sub radioOptimizeEntireSpan_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles radioOptimizeCEV.CheckedChanged, radioOptimizeEntireSpan.CheckedChanged
        If radioOptimizeEntireSpan.Checked Then
            If txtRuns.Text = "2000" Then txtRuns.Text = "20"
        Else
            If txtRuns.Text = "20" Then txtRuns.Text = "2000"
        End If
    End Sub
End Class
