' Shared helpers for the BMP tool's forms: they check or uncheck every item in a checked list,
' browse for a file to open or save and put the chosen path in a text box, and locate
' SUSTAINOPT.EXE. The text box changes only when the dialog returns OK.
Option Strict Off
Option Explicit On

Imports atcUtility
Imports MapWinUtility
Imports atcData

Module modBMP

    Public gHelpOpened As Boolean = False

    Public Const gAppName As String = "BMP_SUSTAIN"
    Friend Const g_AppNameShort As String = "JALRIBEXEnhancedBMPTool"
    Friend Const g_AppNameLong As String = "JALRIBEX Enhanced BMP Tool"
    Friend g_ProgramDir As String = ""

    Friend Sub CheckAll(ByVal aList As CheckedListBox, ByVal aCheck As Boolean)
        ' Gives each item the same check state; an empty list does nothing.
        For lIndex As Integer = aList.Items.Count - 1 To 0 Step -1
            aList.SetItemChecked(lIndex, aCheck)
        Next
    End Sub

    Friend Sub BrowseOpen(ByVal aTitle As String, _
                          ByVal aFilter As String, _
                          ByVal aExtension As String, _
                          ByVal aTextbox As TextBox, _
                          ByVal aParentForm As Form)

        With New OpenFileDialog
            .Title = aTitle
            ' Prefills the dialog only with an existing file, unlike BrowseSave, which always
            ' copies the text.
            If IO.File.Exists(aTextbox.Text) Then .FileName = aTextbox.Text
            .Filter = aFilter
            .FilterIndex = 0
            .DefaultExt = aExtension
            ' With both checks off, the chosen path may not exist, so callers must verify it.
            .CheckFileExists = False
            .CheckPathExists = False
            If .ShowDialog(aParentForm) = Windows.Forms.DialogResult.OK Then aTextbox.Text = .FileName
        End With
    End Sub

    Friend Sub BrowseSave(ByVal aTitle As String, _
                          ByVal aFilter As String, _
                          ByVal aExtension As String, _
                          ByVal aTextbox As TextBox, _
                          ByVal aParentForm As Form)
        With New SaveFileDialog
            .Title = aTitle
            .FileName = aTextbox.Text
            .Filter = aFilter
            .FilterIndex = 0
            .DefaultExt = aExtension
            .CheckFileExists = False
            .CheckPathExists = False
            If .ShowDialog(aParentForm) = Windows.Forms.DialogResult.OK Then aTextbox.Text = .FileName
        End With
    End Sub

    Friend Function FindSustainOpt() As String
        Dim lSustainOpt As String
        lSustainOpt = FindFile("Please locate SUSTAINOPT.EXE", "SUSTAINOPT.EXE", "", "", False, False, 1)
        ' Accepts the result only if the file exists and its name ends with SUSTAINOPT.EXE in any
        ' case; otherwise FindFile is called again with its fifth argument True.
        If Not IO.File.Exists(lSustainOpt) OrElse Not lSustainOpt.ToUpper.EndsWith("SUSTAINOPT.EXE") Then
            lSustainOpt = FindFile("Please locate SUSTAINOPT.EXE", "SUSTAINOPT.EXE", "", "", True, False, 1)
            If Not IO.File.Exists(lSustainOpt) OrElse Not lSustainOpt.ToUpper.EndsWith("SUSTAINOPT.EXE") Then
                ' Nothing means neither attempt gave a usable path.
                Return Nothing
            End If
        End If
        Return lSustainOpt
    End Function

End Module
