Imports BMPTool
Imports MapWinUtility
Imports System.Windows.Forms
Imports Xunit

Public Class BMPToolTests
    <Fact>
    Public Sub StartRestoresTheSpecificationAndEnablesItsButtons()
        ' The file is created empty, and its existing is enough to enable the buttons; the second
        ' form shows that a missing file leaves btnWriteInputs disabled.
        Dim lSpec As String = IO.Path.Combine(CopyToNewFolder, "sample.bmpspec.txt")
        IO.File.WriteAllText(lSpec, "")
        ' The current setting is read first and written back at the end.
        Dim lRemembered As String = GetSetting("JALRIBEXEnhancedBMPTool", "Defaults", "txtSpecFile", "")
        SaveSetting("JALRIBEXEnhancedBMPTool", "Defaults", "txtSpecFile", lSpec)
        Using lForm As frmMain = NewMainForm()
            Assert.Equal(lSpec, lForm.txtSpecFile.Text)
            Assert.True(lForm.btnEditSpecFile.Enabled)
            Assert.True(lForm.btnRun.Enabled)
        End Using
        ' The name with .gone appended is never created.
        SaveSetting("JALRIBEXEnhancedBMPTool", "Defaults", "txtSpecFile", lSpec & ".gone")
        Using lForm As frmMain = NewMainForm()
            Assert.False(lForm.btnWriteInputs.Enabled)
        End Using
        SaveSetting("JALRIBEXEnhancedBMPTool", "Defaults", "txtSpecFile", lRemembered)
    End Sub

    <Fact>
    Public Sub LP3WritesFrequencyTableOfAnnualMaxima()
        'five years of daily flow whose annual maxima are 10, 20, 40, 80 and 160: their logarithms are
        'evenly spread, so the skew is 0 and the 2-year value is their geometric mean, 40
        Dim lValues As New List(Of String)
        For lDay As Integer = 0 To 5 * 365 - 1
            ' Day 100 of each 365-day block holds 10 x 2^year: 10, 20, 40, 80 and 160 for years 0
            ' to 4; every other day holds 1, below each maximum.
            lValues.Add(If(lDay Mod 365 = 100, (10 * 2 ^ (lDay \ 365)).ToString, "1"))
        Next
        Dim lFile As String = IO.Path.Combine(CopyToNewFolder, "flow.wdm")
        ' Two daily datasets (step code 4, step 1) share location RCH12, but only dataset 1 has
        ' CONS=FLOW, so asking for FLOW must leave the SED series out.
        IO.File.WriteAllText(lFile, "DSN 1 2001/01/01 00:00 4 1" & vbLf & "LOC=RCH12" & vbLf & "CONS=FLOW" & vbLf & String.Join(" ", lValues) & vbLf & _
                                    "DSN 2 2001/01/01 00:00 4 1" & vbLf & "LOC=RCH12" & vbLf & "CONS=SED" & vbLf & "1 2 3" & vbLf)
        Using NewMainForm()
            GenLP3({"LP3", lFile, "FLOW"})
        End Using
        ' Results go to a file named after the .wdm with .LP3.txt appended.
        Dim lLines() As String = IO.File.ReadAllLines(lFile & ".LP3.txt")
        Assert.Equal(2, lLines.Length) 'heading and the FLOW series only
        Assert.Equal("2-year", lLines(0).Split(vbTab)(6))
        Dim lFields() As String = lLines(1).Split(vbTab)
        Assert.Equal({"RCH12", "FLOW", "5"}, lFields.Take(3).ToArray)
        ' Mean of the log maxima: (1 + 1.301 + 1.602 + 1.903 + 2.204) / 5 = 1.602, which is log10
        ' 40.
        Assert.Equal(Math.Log10(40), CDbl(lFields(3)), 3)
        Assert.Equal(0, CDbl(lFields(5)), 3)
        Assert.Equal(40, CDbl(lFields(6)), 1)
        ' The sample standard deviation of the logs is 0.30103 x sqrt(2.5) = 0.476, and 1.602 +
        ' 2.326 x 0.476 = 2.709; 10^2.709 is about 512.
        Assert.InRange(CDbl(lFields(11)), 511, 513) '100-year: 10 ^ (mean + 2.326 standard deviations)
    End Sub

    <Fact>
    Public Sub SpecifyGraphListsConstituentsOfSolutionFiles()
        Dim lFolder As String = CopyToNewFolder()
        Dim lOne As String = IO.Path.Combine(lFolder, "BestSolutions.out")
        IO.File.WriteAllText(lOne, "Solutions" & vbLf & "x" & vbTab & "Solution#" & vbTab & "Cost" & vbTab & "1000_SED_%_1" & vbTab & "1_NUMUNIT" & vbLf)
        Dim lTwo As String = IO.Path.Combine(lFolder, "CECurve_Solutions.out")
        IO.File.WriteAllText(lTwo, "Solutions" & vbLf & "x" & vbTab & "Solution#" & vbTab & "Cost" & vbTab & "SED_1" & vbTab & "NO3N_1" & vbTab & "1_NUMUNIT" & vbLf)
        Dim lConstituents As New List(Of String)
        Dim lX As Single = 0.45, lY As Single = 0.55
        Using lForm As New frmSpecifyGraph
            ' Accepting the dialog as soon as it shows makes AskUser return True with the
            ' selection it starts with.
            AddHandler lForm.Shown, Sub() lForm.AcceptButton.PerformClick()
            Assert.True(lForm.AskUser(New List(Of String) From {lOne, lTwo}, lConstituents, lX, lY))
        End Using
        ' SED comes from the first file's 1000_SED_%_1 column, and SED_1 and NO3N_1 come from the
        ' second; the Solution#, Cost and _NUMUNIT columns are not listed.
        Assert.Equal({"SED", "SED_1", "NO3N_1"}, lConstituents.ToArray)
        ' lX is checked after AskUser and must still be 0.45 when the dialog is accepted
        ' untouched.
        Assert.Equal(0.45F, lX)
    End Sub
    <Fact>
    Public Sub HelpShowsTheHelpFileTheUserLocates()
        Dim lHelpFile As String = IO.Path.Combine(CopyToNewFolder, "EnhancedBMPTool.chm")
        IO.File.WriteAllText(lHelpFile, "help")
        ' Clearing the flag means the final assert can only pass if this click opened the help.
        BMPTool.gHelpOpened = False
        Try 'forget where an earlier run located it
            DeleteSetting("atcUtility", "FindFile", "enhancedbmptool.chm")
        Catch
        End Try
        Using lForm As frmMain = NewMainForm()
            Logger.Answers.Enqueue("") 'not found where the program looks: cancelled
            Logger.Answers.Enqueue(lHelpFile) 'asked again: located
            ' btnHelp_Click is not public, so it is invoked by reflection with the form as sender,
            ' and it uses both queued answers.
            GetType(frmMain).GetMethod("btnHelp_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(lForm, {lForm, EventArgs.Empty})
        End Using
        ' Clearing the queue stops an unused answer from reaching a later test.
        Logger.Answers.Clear()
        Assert.True(BMPTool.gHelpOpened)
    End Sub
    <Fact>
    Public Sub DroppedSolutionFileIsGraphedForTheTickedConstituent()
        Dim lFolder As String = CopyToNewFolder()
        Dim lFile As String = IO.Path.Combine(lFolder, "CECurve_Solutions.all.out")
        IO.File.WriteAllLines(lFile, {"Solutions", "ID" & vbTab & "Solution#" & vbTab & "Cost" & vbTab & "SED_1" & vbTab & "NO3N_1" & vbTab & "1_NUMUNIT", _
                                      "1" & vbTab & "1" & vbTab & "100" & vbTab & "80" & vbTab & "90" & vbTab & "1", _
                                      "2" & vbTab & "2" & vbTab & "300" & vbTab & "40" & vbTab & "70" & vbTab & "3"})
        ' A Windows Forms timer ticks on the UI thread, so it can reach the graph dialog while the
        ' drop handler is still running.
        Using lForm As frmMain = NewMainForm(), lTimer As New Timer With {.Interval = 200}
            AddHandler lTimer.Tick, Sub() 'on the dialog the drop opens, tick only the first constituent and press Graph
                                        For Each lDialog As frmSpecifyGraph In Application.OpenForms.OfType(Of frmSpecifyGraph).ToList
                                            lDialog.lstConstituents.SetItemChecked(1, False)
                                            lDialog.AcceptButton.PerformClick()
                                        Next
                                    End Sub
            lTimer.Start()
            Logger.Answers.Enqueue("Yes") 'keep this version
            ' The drop carries one file path in the FileDrop format.
            Dim lDrop As New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {lFile}), 0, 0, 0, DragDropEffects.All, DragDropEffects.All)
            GetType(frmMain).GetMethod("btnGraph_DragDrop", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(lForm, {lForm, lDrop})
        End Using
        ' An empty queue shows the single Yes answer was used, and exactly one Graph*.png shows
        ' one graph was saved beside the solutions file.
        Assert.Empty(Logger.Answers)
        Assert.Single(IO.Directory.GetFiles(lFolder, "Graph*.png"))
    End Sub
    <Fact>
    Public Sub FileNameBoxesOfTheWizardAcceptDroppedFiles()
        Using lForm As New frmNewProject
            For Each lBox As TextBox In {lForm.txtBMPDatabase, lForm.txtUCI, lForm.txtSpecFile, lForm.txtCEVFile}
                ' The path is never created, so each box must accept the drop without the file
                ' existing; AllowedEffect is All and Effect starts as None.
                Dim lDrag As New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {"/data/cev.txt"}), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
                ' OnDragEnter is protected, so it is raised by reflection, and each box's handler
                ' must set Effect to All.
                GetType(Control).GetMethod("OnDragEnter", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(lBox, {lDrag})
                Assert.Equal(DragDropEffects.All, lDrag.Effect)
            Next
        End Using
    End Sub
End Class
