' Stand-in for StatusMonitor.exe, the status window of the tool, an outside program that can't be had here.
' It speaks the protocol described at the top of stubs/Libraries/MapWinUtility/MonitorProgressStatus.vb:
' each line of its standard input is a status text or a command. "LABEL TITLE <text>" sets the window title,
' "PROGRESS <current> <last>" the progress bar; other LABEL and PROGRESS lines and "HIDE" are commands it
' does not carry out; any other line is shown as the latest status text. Its Cancel button writes "CANCEL"
' to its standard output. It ends when its input closes, that is when the program that started it ends.
' Its one argument, the id of that program's process, is not used.
Imports System.Windows.Forms

Module Program
    Private ReadOnly pForm As New Form With {.Text = "Status", .Width = 420, .Height = 130, .ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual}
    Private ReadOnly pStatus As New Label With {.Left = 10, .Top = 10, .Width = 390, .Height = 20, .AutoEllipsis = True}
    Private ReadOnly pProgress As New ProgressBar With {.Left = 10, .Top = 35, .Width = 300, .Height = 20}
    Private ReadOnly pCancel As New Button With {.Left = 320, .Top = 33, .Width = 80, .Text = "Cancel"}

    Sub Main()
        pForm.Controls.AddRange({pStatus, pProgress, pCancel})
        pForm.Location = New Drawing.Point(Screen.PrimaryScreen.WorkingArea.Right - pForm.Width, Screen.PrimaryScreen.WorkingArea.Top)
        AddHandler pCancel.Click, Sub()
                                      Console.Out.WriteLine("CANCEL")
                                      Console.Out.Flush()
                                  End Sub
        AddHandler pForm.Shown, Sub() Call New Threading.Thread(AddressOf ReadInput) With {.IsBackground = True}.Start()
        Application.Run(pForm)
    End Sub

    ''' <summary>Reads the input line by line and passes each line to the window; closes the window at its end.</summary>
    Private Sub ReadInput()
        Dim lLine As String = Console.In.ReadLine
        While lLine IsNot Nothing
            Dim lText As String = lLine
            pForm.BeginInvoke(Sub() Show(lText))
            lLine = Console.In.ReadLine
        End While
        pForm.BeginInvoke(Sub() pForm.Close())
    End Sub

    Private Sub Show(ByVal aLine As String)
        Dim lWords() As String = aLine.Split(" "c)
        Dim lCurrent, lLast As Integer
        If aLine.StartsWith("LABEL TITLE ") Then
            pForm.Text = aLine.Substring(12)
        ElseIf lWords(0) = "PROGRESS" AndAlso lWords.Length = 3 AndAlso Integer.TryParse(lWords(1), lCurrent) AndAlso Integer.TryParse(lWords(2), lLast) Then
            pProgress.Maximum = Math.Max(lLast, 1)
            pProgress.Value = Math.Max(0, Math.Min(lCurrent, pProgress.Maximum))
        ElseIf lWords(0) <> "LABEL" AndAlso lWords(0) <> "PROGRESS" AndAlso aLine <> "HIDE" Then
            pStatus.Text = aLine
        End If
    End Sub
End Module
