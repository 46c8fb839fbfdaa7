''' <summary>
''' Shows a message dialog whose icon, buttons and size come from public fields set before it loads.
''' Load sizes the form from the longest carriage-return-separated line and the line count, then
''' shows the icon and buttons for StyleMessage and centres the form on the screen. Shown picks the
''' Enter-key button and focus from DefaultCommand and, when AutoClose is set, starts Timer1. Each
''' button, the timer and Escape store a MsgBoxResult in ResultMessage and close the form, so
''' ResultMessage holds the outcome once the form has closed.
''' </summary>
Public Class frmMsgBox

    Public Message As String = ""
    Public ResultMessage As Long
    Public StyleMessage As Long
    Public DefaultCommand As Long

    ''' <summary>
    ''' Number of message lines the designed height holds; each line beyond it adds 13 pixels of
    ''' height.
    ''' </summary>
    Public maxLine As Integer = 4
    ''' <summary>
    ''' Milliseconds added to Timer1's interval in Shown when AutoClose is set.
    ''' </summary>
    Public timeSleep As Integer = 0
    Public AutoClose As Boolean = False


    Private Sub frmMsgBox_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Activated can fire on every reactivation, so the Enabled check skips Start while the
        ' timer already runs.
        If AutoClose AndAlso Not Timer1.Enabled Then
            Timer1.Start()
        End If
    End Sub

    Private Sub frmMsgBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblMsg.Text = Message
        cmdOK.Visible = False
        cmdYes.Visible = False
        cmdNo.Visible = False
        cmdCancel.Visible = False
        Pic_info.Visible = False
        Pic_Question.Visible = False
        Dim dLong As Long
        Dim Muoi As Long

        ' Lines split on carriage return only, so in a CR LF message every later line starts with
        ' a line feed that counts toward its length.
        Dim Mang() As String = Message.Split(Chr(13))
        Dim max As Long = 0

        For d As Long = 0 To Mang.Length - 1
            If max < Mang(d).Length Then
                max = Mang(d).Length
            End If
        Next
        ' A longest line of 15 characters or fewer halves the designed widths, and StyleMessage
        ' values 4 and 3 then get floors of 220 and 320 pixels.
        If max <= 15 Then

            lblMsg.Width = lblMsg.Width - (lblMsg.Width / 2)
            Me.Width = Me.Width - (Me.Width / 2)
            Panel1.Width = Panel1.Width - (Panel1.Width / 2)

            If StyleMessage = 4 Then
                If Me.Width < 220 Then
                    Me.Width = 220
                    Panel1.Width = 220
                End If
            End If
            If StyleMessage = 3 Then
                If Me.Width < 320 Then
                    Me.Width = 320
                    Panel1.Width = 320
                End If
            End If
        Else
            ' Width grows six pixels per character, less 60. A 40-character line gives a 180-pixel
            ' label and a 280-pixel form.
            Muoi = max * 3
            dLong = (Muoi * 2) - 60
            lblMsg.Width = dLong
            Me.Width = dLong + 100
            Panel1.Width = dLong + 100
        End If


        ' Widths are snapped here. Under 320 becomes 320 with a centred 220 label, and under 460
        ' becomes 440 with a 340 label. The 280 example above becomes 320, while a 70-character
        ' line gives 460 and keeps its computed size.
        If Me.Width < 320 Then
            Me.Width = 320
            Panel1.Width = 320
            lblMsg.Width = 220
            lblMsg.TextAlign = ContentAlignment.MiddleCenter

        ElseIf Me.Width < 460 Then
            Me.Width = 440
            Panel1.Width = 440
            lblMsg.Width = 340
        Else

        End If

        ' Six lines with maxLine 4 give h = 26. The form and label grow by 26, the icons move down
        ' 13 and the button panel moves down 26.
        If Mang.Length > maxLine Then
            Dim h As Integer = (Mang.Length - maxLine) * 13
            Me.Height = Me.Height + h
            lblMsg.Height += h
            Pic_info.Location = New Point(Pic_info.Location.X, Pic_info.Location.Y + CInt(h / 2))
            Pic_Question.Location = New Point(Pic_Question.Location.X, Pic_Question.Location.Y + CInt(h / 2))
            Panel1.Location = New Point(Panel1.Location.X, Panel1.Location.Y + h)
        End If

        If StyleMessage = ComfirmStyle.OKOnly Then
            Pic_info.Visible = True
            cmdOK.Visible = True
            cmdOK.Left = (Panel1.Width - cmdOK.Width) / 2
        ElseIf StyleMessage = ComfirmStyle.YesNo Then
            Pic_Question.Visible = True
            cmdYes.Visible = True
            cmdNo.Visible = True
            ' A 320-pixel panel with 75-pixel buttons puts Yes at 85 and No at 167.
            cmdYes.Left = (Panel1.Width - (cmdYes.Width * 2)) / 2
            cmdNo.Left = cmdYes.Left + cmdYes.Width + 7
        ElseIf StyleMessage = ComfirmStyle.YesNoCancel Then
            Pic_Question.Visible = True
            cmdYes.Visible = True
            cmdNo.Visible = True
            cmdCancel.Visible = True
            cmdYes.Left = (Panel1.Width - (cmdYes.Width * 3)) / 2
            cmdNo.Left = cmdYes.Left + cmdYes.Width + 7
            cmdCancel.Left = cmdNo.Left + cmdNo.Width + 7
        End If
        ' Centres the form on the primary screen's full bounds.
        Me.Left = (My.Computer.Screen.Bounds.Width - Me.Width) / 2
        Me.Top = (My.Computer.Screen.Bounds.Height - Me.Height) / 2
    End Sub

    Private Sub cmdYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdYes.Click
        ResultMessage = MsgBoxResult.Yes
        Me.Close()
    End Sub

    Private Sub cmdNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNo.Click
        ResultMessage = MsgBoxResult.No
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ResultMessage = MsgBoxResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ResultMessage = MsgBoxResult.Ok
        Me.Close()
    End Sub
    ''' <summary>
    ''' AcceptButton lets Enter click the chosen button. Any DefaultCommand that matches no shown
    ''' button falls back to Yes, and OKOnly ignores DefaultCommand.
    ''' </summary>
    Private Sub SetDefaultCommand()
        If StyleMessage = ComfirmStyle.OKOnly Then
            Me.AcceptButton = cmdOK
            cmdOK.Focus()
        ElseIf StyleMessage = ComfirmStyle.YesNo Then
            If DefaultCommand = ComfirmButtonDefault.btnYes Then
                Me.AcceptButton = cmdYes
                cmdYes.Focus()
            ElseIf DefaultCommand = ComfirmButtonDefault.btnNo Then
                Me.AcceptButton = cmdNo
                cmdNo.Focus()
            Else
                Me.AcceptButton = cmdYes
                cmdYes.Focus()
            End If
        ElseIf StyleMessage = ComfirmStyle.YesNoCancel Then
            If DefaultCommand = ComfirmButtonDefault.btnYes Then
                Me.AcceptButton = cmdYes
                cmdYes.Focus()
            ElseIf DefaultCommand = ComfirmButtonDefault.btnNo Then
                Me.AcceptButton = cmdNo
                cmdNo.Focus()
            ElseIf DefaultCommand = ComfirmButtonDefault.btnCancel Then
                Me.AcceptButton = cmdCancel
                cmdCancel.Focus()
            Else
                Me.AcceptButton = cmdYes
                cmdYes.Focus()
            End If
        End If
    End Sub

    Private Sub frmMsgBox_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Called here rather than in Load because Focus only takes effect once the controls are
        ' visible.
        SetDefaultCommand()
        If AutoClose Then
            Timer1.Interval = Timer1.Interval + timeSleep
            Timer1.Start()
        End If
    End Sub

    ''' <summary>
    ''' Shown adds timeSleep to Timer1's default 100 ms interval, so the form closes about 100 ms
    ''' plus timeSleep ms after Shown. The result is always Ok whatever the style.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first keeps another tick from firing while the form closes.
        Timer1.Stop()
        ResultMessage = MsgBoxResult.Ok
        Me.Close()
    End Sub


    Private Sub frmMsgBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ResultMessage = MsgBoxResult.Cancel
        ' Escape closes the dialog with Cancel as the result. ResultMessage is set to Cancel on
        ' every key, before this check.
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub
End Class
