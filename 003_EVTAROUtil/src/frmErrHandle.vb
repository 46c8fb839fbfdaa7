''' <summary>
''' Shows an exception's details in a text box when the form loads, and lets the user close the form
''' or pass that text to a send-error dialog first. Callers set ex, and optionally title and
''' msgError, before the form loads.
''' </summary>
Public Class frmErrHandle
    Public ex As Exception
    Public msgError As String
    Public title As String
    Private Sub C1Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clearing msgError means a later load of the same instance shows no stale custom message.
    ''' </summary>
    Private Sub frmErrHandle_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        msgError = ""
    End Sub

    Private Sub frmErrHandle_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' With ex Nothing, the text box keeps whatever it already held.
        If ex IsNot Nothing Then
            txtErrorDescription.Text = ""
            txtErrorDescription.Text = title & vbCrLf & "===================================================" & vbCrLf
            If msgError <> "" Then
                ' A non-empty msgError overwrites the title header rather than following it.
                txtErrorDescription.Text = msgError & vbCrLf & "===================================================" & vbCrLf
            End If
            txtErrorDescription.Text = txtErrorDescription.Text & ex.Message
            txtErrorDescription.Text = txtErrorDescription.Text & vbCrLf & "===================================================" & vbCrLf
            txtErrorDescription.Text = txtErrorDescription.Text & ex.StackTrace
            ' Puts the caret at the start with nothing selected.
            txtErrorDescription.Select(0, 0)
        End If
    End Sub

    Private Sub cmdDong_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDong.Click
        Me.Close()
    End Sub

    Private Sub cmdGuiLoi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGuiLoi.Click
        Dim objApp As New clsMyApp
        Dim obj As New frmSendError
        obj.objForm = Me
        obj.Key_ErrorDescription = txtErrorDescription.Text
        objApp.CheckFont()
        objApp.SetFontTitleForm(obj, False)
        ' Modal, so this form closes only after the dialog is dismissed.
        obj.ShowDialog()
        obj.Dispose()
        Me.Close()
    End Sub
End Class
