' Stand-in for MapWinUtility.Logger and its helpers (ProgressLevel, ProgressCancelException), an outside
' library that can't be had here. Written from this project's calls only: a debug log written to a file,
' message boxes, status text and progress passed on to Logger.ProgressStatus.
' Test hook: Logger.Answers holds answers given beforehand. While it holds one, Msg, MsgCustom,
' MsgCustomOwned and atcUtility.FindFile take the next instead of showing a window (Msg: a MsgBoxResult
' name such as "Yes"; MsgCustom: a button caption; FindFile: a path, or "" for Cancel). Each question is logged.
Imports System.Windows.Forms

Namespace MapWinUtility
    ''' <summary>What Logger.ProgressStatus holds: something that shows status texts and progress.</summary>
    Public Interface IProgressStatus
        Sub Status(ByVal aMessage As String)
        Sub Progress(ByVal aCurrent As Integer, ByVal aLast As Integer)
    End Interface

    Public Class Logger
        Private Shared pLogFileName As String = ""
        Private Shared ReadOnly pLock As New Object
        Private Shared pLastStatus As String = ""
        ' Progress is tracked as the fraction done of the whole; a ProgressLevel narrows it to one step of its outer level.
        Friend Shared pLevelStart As Double = 0
        Friend Shared pLevelWidth As Double = 1
        Friend Shared pDone As Double = 0
        Friend Shared pStepWidth As Double = 1
        Friend Shared pSilent As Boolean = False

        ''' <summary>Test hook: answers given beforehand to the next questions (see the top of this file).</summary>
        Public Shared ReadOnly Answers As New Queue(Of String)

        ''' <summary>Where status texts and progress go besides the log; Nothing for nowhere.</summary>
        Public Shared Property ProgressStatus As IProgressStatus

        ''' <summary>Icon of the dialogs of MsgCustom.</summary>
        Public Shared Property Icon As Drawing.Icon

        ''' <summary>
        ''' Starts writing the debug log to aLogFileName (its folder is made when missing). Unless aAppend, a
        ''' log already there is renamed (aRenameExisting: x.log becomes x.1.log, x.2.log ...) or deleted.
        ''' </summary>
        Public Shared Sub StartToFile(ByVal aLogFileName As String, Optional ByVal aAppend As Boolean = False, Optional ByVal aRenameExisting As Boolean = True, Optional ByVal aForceNameChange As Boolean = False)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(aLogFileName)))
            If Not aAppend AndAlso IO.File.Exists(aLogFileName) Then
                If aRenameExisting Then
                    Dim lNumber As Integer = 1
                    While IO.File.Exists(IO.Path.ChangeExtension(aLogFileName, lNumber & IO.Path.GetExtension(aLogFileName)))
                        lNumber += 1
                    End While
                    IO.File.Move(aLogFileName, IO.Path.ChangeExtension(aLogFileName, lNumber & IO.Path.GetExtension(aLogFileName)))
                Else
                    IO.File.Delete(aLogFileName)
                End If
            End If
            pLogFileName = aLogFileName
        End Sub

        ''' <summary>Writes one time-stamped line to the log; extra texts follow the message.</summary>
        Public Shared Sub Dbg(ByVal aMessage As String, ByVal ParamArray aExtra() As String)
            Dim lLine As String = Now.ToString("HH:mm:ss.fff") & vbTab & aMessage
            If aExtra IsNot Nothing AndAlso aExtra.Length > 0 Then lLine &= vbTab & String.Join(vbTab, aExtra)
            SyncLock pLock
                If pLogFileName.Length > 0 Then IO.File.AppendAllText(pLogFileName, lLine & vbCrLf) Else Debug.WriteLine(lLine)
            End SyncLock
        End Sub

        ''' <summary>Shows a status text (logged; "" clears). The same text twice is passed on once unless aForce.</summary>
        Public Shared Sub Status(ByVal aMessage As String, Optional ByVal aForce As Boolean = False)
            If aMessage Is Nothing Then aMessage = ""
            If aMessage = pLastStatus AndAlso Not aForce Then Return
            pLastStatus = aMessage
            If aMessage.Length > 0 Then Dbg("Status: " & aMessage)
            If ProgressStatus IsNot Nothing Then ProgressStatus.Status(aMessage)
        End Sub

        ''' <summary>Step aCurrent of aLast done (aCurrent = aLast: finished), passed on as thousandths of the whole task.</summary>
        Public Shared Sub Progress(ByVal aCurrent As Integer, ByVal aLast As Integer)
            pStepWidth = pLevelWidth / Math.Max(aLast, 1)
            pDone = pLevelStart + pLevelWidth * If(aLast > 0, Math.Min(aCurrent / aLast, 1), 1)
            If Not pSilent AndAlso ProgressStatus IsNot Nothing Then ProgressStatus.Progress(CInt(pDone * 1000), 1000)
        End Sub

        Public Shared Sub Progress(ByVal aMessage As String, ByVal aCurrent As Integer, ByVal aLast As Integer)
            Status(aMessage)
            Progress(aCurrent, aLast)
        End Sub

        ''' <summary>Shows a message box and returns the button pressed.</summary>
        Public Shared Function Msg(ByVal aMessage As String, Optional ByVal aTitle As String = "") As MsgBoxResult
            Return Msg(aMessage, MsgBoxStyle.OkOnly, aTitle)
        End Function

        Public Shared Function Msg(ByVal aMessage As String, ByVal aStyle As MsgBoxStyle, Optional ByVal aTitle As String = "") As MsgBoxResult
            Dim lAnswer As String = TakeAnswer(aTitle & ": " & aMessage)
            Dim lResult As MsgBoxResult
            If lAnswer Is Nothing Then lResult = MsgBox(aMessage, aStyle, aTitle) Else lResult = [Enum].Parse(GetType(MsgBoxResult), lAnswer, True)
            Dbg("Answer: " & lResult.ToString)
            Return lResult
        End Function

        ''' <summary>Shows a dialog with one button per caption and returns the caption pressed ("" when closed without one).</summary>
        Public Shared Function MsgCustom(ByVal aMessage As String, ByVal aTitle As String, ByVal ParamArray aButtonLabels() As String) As String
            Return MsgCustomOwned(aMessage, aTitle, Nothing, aButtonLabels)
        End Function

        Public Shared Function MsgCustomOwned(ByVal aMessage As String, ByVal aTitle As String, ByVal aOwner As Form, ByVal ParamArray aButtonLabels() As String) As String
            Dim lAnswer As String = TakeAnswer(aTitle & ": " & aMessage)
            If lAnswer Is Nothing Then
                Using lForm As New Form With {.Text = aTitle, .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False,
                                              .StartPosition = If(aOwner Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)}
                    If Icon IsNot Nothing Then lForm.Icon = Icon
                    Dim lLayout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .Padding = New Padding(12)}
                    lLayout.Controls.Add(New Label With {.Text = aMessage, .AutoSize = True, .MaximumSize = New Drawing.Size(600, 0), .Margin = New Padding(3, 3, 3, 12)})
                    Dim lButtons As New FlowLayoutPanel With {.WrapContents = False, .AutoSize = True}
                    For Each lLabel As String In aButtonLabels
                        Dim lButton As New Button With {.Text = lLabel, .AutoSize = True, .MinimumSize = New Drawing.Size(80, 0)}
                        AddHandler lButton.Click, Sub(aSender As Object, aArgs As EventArgs)
                                                      lForm.Tag = CType(aSender, Button).Text
                                                      lForm.DialogResult = DialogResult.OK
                                                  End Sub
                        lButtons.Controls.Add(lButton)
                        If lForm.AcceptButton Is Nothing Then lForm.AcceptButton = lButton
                    Next
                    lLayout.Controls.Add(lButtons)
                    lForm.Controls.Add(lLayout)
                    lForm.ClientSize = lLayout.PreferredSize
                    lForm.ShowDialog(aOwner)
                    lAnswer = If(lForm.Tag, "")
                End Using
            End If
            Dbg("Answer: " & lAnswer)
            Return lAnswer
        End Function

        ''' <summary>Logs a question; returns the next answer given beforehand, or Nothing when there is none.</summary>
        Friend Shared Function TakeAnswer(ByVal aQuestion As String) As String
            Dbg("Question: " & aQuestion)
            If Answers.Count = 0 Then Return Nothing
            Return Answers.Dequeue
        End Function
    End Class

    ''' <summary>
    ''' Within a Using block, progress reports count as one step of the progress outside it (the step after the
    ''' last reported there); aSilent keeps them from being passed on. No caller shows what the first argument changes.
    ''' </summary>
    Public Class ProgressLevel
        Implements IDisposable
        Private ReadOnly pOuter() As Double
        Private ReadOnly pOuterSilent As Boolean
        Private pDisposed As Boolean

        Public Sub New(Optional ByVal aOption1 As Boolean = True, Optional ByVal aSilent As Boolean = False)
            pOuter = {Logger.pLevelStart, Logger.pLevelWidth, Logger.pStepWidth}
            pOuterSilent = Logger.pSilent
            Logger.pLevelStart = Logger.pDone
            Logger.pLevelWidth = Math.Min(Logger.pStepWidth, 1 - Logger.pDone)
            Logger.pSilent = Logger.pSilent OrElse aSilent
        End Sub

        ''' <summary>Ends the level: the outer progress stands at the end of its step.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If pDisposed Then Return
            pDisposed = True
            Logger.pDone = Logger.pLevelStart + Logger.pLevelWidth
            Logger.pLevelStart = pOuter(0)
            Logger.pLevelWidth = pOuter(1)
            Logger.pStepWidth = pOuter(2)
            Logger.pSilent = pOuterSilent
        End Sub
    End Class

    ''' <summary>Raised through Logger.Progress when the user asks to stop.</summary>
    Public Class ProgressCancelException
        Inherits Exception
        Public Sub New()
            MyBase.New("Cancelled by the user")
        End Sub
    End Class
End Namespace
