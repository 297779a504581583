Option Explicit On

Imports System.Windows.Forms

Namespace FindReplace
    ''' <summary>
    ''' Routes messages of the window it wraps to FindReplaceDialog's handlers.
    ''' </summary>
    Friend Class OwnerWindow
        Inherits NativeWindow
        Private parent As FindReplaceDialog

        Friend Sub New(ByVal FindReplaceDialogIn As FindReplaceDialog)
            Try
                parent = FindReplaceDialogIn
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        '''<summary>
        '''Intercepts the Windows messages the FindReplaceDialog listens for, and calls the appropriate FindReplaceDialog
        '''methods to do the work. All other messages are passed to the original
        '''message handler.
        '''</summary>
        Protected Overloads Overrides Sub WndProc(ByRef interceptedMessage As Message)

            Try
                ' Only messages addressed to the wrapped window are checked against findMessage
                ' and helpMessage; all others get default processing.
                If interceptedMessage.HWnd.Equals(Me.Handle) Then
                    ' Me.Handle is the FindReplaceDialog's handle, so the message is being sent to the dialog.
                    If interceptedMessage.Msg = FindReplaceDialog.findMessage Then
                        parent.HandleFindMsgString(interceptedMessage)
                    ElseIf interceptedMessage.Msg = FindReplaceDialog.helpMessage Then
                        parent.HandleHlpMsg(interceptedMessage)
                    Else
                        ' Every unmatched message must still reach DefWndProc, or the window would
                        ' lose its normal handling.
                        Me.DefWndProc(interceptedMessage)
                    End If

                Else
                    ' The message is being sent to the parent of the dialog 
                    Me.DefWndProc(interceptedMessage)
                End If

            Catch ex As Exception
                Throw ex
            End Try

        End Sub

    End Class

End Namespace
