''' <summary>
''' A custom message box. The caller sets Message, StyleMessage (a MsgBoxStyle value: OkOnly, YesNo
''' or YesNoCancel) and DefaultCommand, shows the form, and reads ResultMessage after it closes. On
''' Load the form hides all four buttons and both icons. It then sizes itself from the longest line
''' and the line count of the message, shows only the buttons and icon that fit the style, and
''' centres itself on the screen. Once shown, the form picks the accept button and focus from
''' DefaultCommand.
''' </summary>
Public Class frmMsgBoxPOS
    Public Message As String = ""
    Public ResultMessage As Long
    Public StyleMessage As Long
    Public DefaultCommand As Long

    ''' <summary>
    ''' Number of message lines the designed height holds. Each line beyond this adds 13 pixels of
    ''' height.
    ''' </summary>
    Public maxLine As Integer = 4

    Private Sub frmMsgBox_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

    End Sub

    Private Sub frmMsgBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim wOffset As Long
        Dim i, max As Long
        Me.lblMsg.Text = Me.Message
        Me.cmdOK.Visible = False
        Me.cmdYes.Visible = False
        Me.cmdNo.Visible = False
        Me.cmdCancel.Visible = False
        Me.Pic_info.Visible = False
        Me.Pic_Question.Visible = False
        'Căn lề cho nội dung thông báo
        Dim msgLines As String()
        ' The split is on CR only, so for CRLF text every line after the first keeps a leading LF,
        ' which counts toward its length.
        msgLines = Me.Message.Split(vbCr)
        max = 0
        For i = 0 To msgLines.Length - 1
            If max < msgLines(i).Length Then max = msgLines(i).Length
        Next
        ' Short messages halve the label, form and panel widths. Styles 4 (YesNo) and 3
        ' (YesNoCancel) then get minimum widths of 220 and 320 so their buttons fit.
        If max <= 15 Then
            Me.lblMsg.Width = Me.lblMsg.Width - Me.lblMsg.Width / 2
            Me.Width = Me.Width - Me.Width / 2
            Me.Panel1.Width = Me.Panel1.Width - Me.Panel1.Width / 2
            If Me.StyleMessage = 4 Then
                If Me.Width < 220 Then
                    Me.Width = 220
                    Me.Panel1.Width = 220
                End If
            End If
            If Me.StyleMessage = 3 Then
                If Me.Width < 320 Then
                    Me.Width = 320
                    Me.Panel1.Width = 320
                End If
            End If
        Else
            ' Seven pixels per character past 15. For example, a longest line of 25 characters
            ' gives wOffset 70, so each width becomes half its designed value plus 70.
            wOffset = (max - 15) * 7
            Me.lblMsg.Width = Me.lblMsg.Width - Me.lblMsg.Width / 2 + wOffset
            Me.Width = Me.Width - Me.Width / 2 + wOffset
            Me.Panel1.Width = Me.Width
        End If
        ' For example, 6 lines with maxLine 4 gives DeltaH 26. The form and label grow by 26, the
        ' icons move down 13 to stay centred, and the button panel moves down 26.
        If msgLines.Length > Me.maxLine Then
            Dim DeltaH As Integer = (msgLines.Length - Me.maxLine) * 13
            Me.Height = Me.Height + DeltaH
            Me.lblMsg.Height += DeltaH
            Me.Pic_info.Location = New System.Drawing.Point(Me.Pic_info.Location.X, Me.Pic_info.Location.Y + Math.Round(DeltaH / 2))
            Me.Pic_Question.Location = New System.Drawing.Point(Me.Pic_Question.Location.X, Me.Pic_Question.Location.Y + Math.Round(DeltaH / 2))
            Me.Panel1.Location = New System.Drawing.Point(Me.Panel1.Location.X, Me.Panel1.Location.Y + DeltaH)
        End If

        Select Case Me.StyleMessage
            Case MsgBoxStyle.OkOnly
                Me.Pic_info.Visible = True
                Me.cmdOK.Visible = True
                Me.cmdOK.Left = (Me.Panel1.Width - Me.cmdOK.Width) / 2
            Case MsgBoxStyle.YesNo
                ' wOffset is still 0 here for short messages, because it is only set in the
                ' long-message branch.
                If Me.Width < 340 Then
                    Me.Width = 340 + wOffset
                    Me.Panel1.Width = 340 + wOffset
                End If
                Me.Pic_Question.Visible = True
                Me.cmdYes.Visible = True
                Me.cmdNo.Visible = True
                ' Centres the button pair in the panel, shifted 8 pixels left. The next button
                ' sits 7 pixels after the previous one.
                Me.cmdYes.Left = (Me.Panel1.Width - Me.cmdYes.Width * 2) / 2 - 8
                Me.cmdNo.Left = Me.cmdYes.Left + Me.cmdYes.Width + 7
            Case MsgBoxStyle.YesNoCancel
                If Me.Width < 380 Then
                    Me.Width = 380
                    Me.Panel1.Width = 380
                End If
                Me.Pic_Question.Visible = True
                Me.cmdYes.Visible = True
                Me.cmdNo.Visible = True
                Me.cmdCancel.Visible = True
                Me.cmdYes.Left = (Me.Panel1.Width - Me.cmdYes.Width * 3) / 2 - 8
                Me.cmdNo.Left = Me.cmdYes.Left + Me.cmdYes.Width + 7
                Me.cmdCancel.Left = Me.cmdNo.Left + Me.cmdNo.Width + 7
                If msgLines.Length = 4 Then
                    Me.lblMsg.Height = Me.lblMsg.Height + 15
                End If
        End Select

        ' Centring runs last because every width and height change above alters the form's size.
        Me.Left = (My.Computer.Screen.Bounds.Width - Me.Width) / 2
        Me.Top = (My.Computer.Screen.Bounds.Height - Me.Height) / 2

    End Sub

    ''' <summary>
    ''' ResultMessage is set before Close so the caller can read it once the form has closed.
    ''' </summary>
    Private Sub cmdYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdYes.Click
        Me.ResultMessage = MsgBoxResult.Yes
        Me.Close()
    End Sub

    Private Sub cmdNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNo.Click
        Me.ResultMessage = MsgBoxResult.No
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.ResultMessage = MsgBoxResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.ResultMessage = MsgBoxResult.Ok
        Me.Close()
    End Sub
    ''' <summary>
    ''' DefaultButton1, 2 and 3 map to Yes, No and Cancel. Any other value falls back to Yes, and
    ''' OkOnly ignores DefaultCommand. For YesNo, DefaultButton3 also falls back to Yes.
    ''' </summary>
    Private Sub SetDefaultCommand()
        Select Case Me.StyleMessage
            Case MsgBoxStyle.OkOnly
                Me.AcceptButton = Me.cmdOK
                Me.cmdOK.Focus()
            Case MsgBoxStyle.YesNo
                If Me.DefaultCommand = MsgBoxStyle.DefaultButton1 Then
                    Me.AcceptButton = Me.cmdYes
                    Me.cmdYes.Focus()
                ElseIf Me.DefaultCommand = MsgBoxStyle.DefaultButton2 Then
                    Me.AcceptButton = Me.cmdNo
                    Me.cmdNo.Focus()
                Else
                    Me.AcceptButton = Me.cmdYes
                    Me.cmdYes.Focus()
                End If
            Case MsgBoxStyle.YesNoCancel
                If Me.DefaultCommand = MsgBoxStyle.DefaultButton1 Then
                    Me.AcceptButton = Me.cmdYes
                    Me.cmdYes.Focus()
                ElseIf Me.DefaultCommand = MsgBoxStyle.DefaultButton2 Then
                    Me.AcceptButton = Me.cmdNo
                    Me.cmdNo.Focus()
                ElseIf Me.DefaultCommand = MsgBoxStyle.DefaultButton3 Then
                    Me.AcceptButton = Me.cmdCancel
                    Me.cmdCancel.Focus()
                Else
                    Me.AcceptButton = Me.cmdYes
                    Me.cmdYes.Focus()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' This runs after the form is visible, so Focus can move to the chosen button.
    ''' </summary>
    Private Sub frmMsgBox_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Me.SetDefaultCommand()
    End Sub
End Class
