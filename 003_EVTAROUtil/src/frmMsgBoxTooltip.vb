Imports System.Threading.Thread
Imports System.Threading
Imports System.Runtime.Remoting.Messaging

Public Class frmMsgBoxTooltip
    '    vbOKOnly =0 hiển thị nút OK
    '    vbOKCancel=1 hiển thị nút OK và Cancel
    'vbAbortRetryIgnore = 2 nút abort,retry và ignore
    'vbYesNoCancel=3 nút Yes,nNo và Cancel
    'vbYesNo =4 hiển thị nút Yes và No
    'vbRetryCancel =5 hiển thị nút Retry và Cancel
    'vbCritical =16 hiển thi cảnh báo
    'vbQuestion =32 hiển thị câu hỏi
    'vbExclamation = 48 hiển thị exclamation 
    'vbInformation =64 hiển thị thông tin
    'vbDefaultButton1 =0 , giá trị mặc định là nút đầu tiên(mặc định là nút OK)
    ' vbDefaultButton2=256 , chọn (mặc định là nút thứ 2 trong thông bảo(nút Cancel)
    'vbDefaultButton3=512, chọn nút thứ 3 của thông báo(vd:vbYesNoCancel thì nút No)

    Public Message As String = ""
    Public MessageNextStep As String = ""
    Public ResultMessage As Long
    ''' <summary>
    ''' Only styles 0, 3 and 4 get buttons; any other value shows none.
    ''' </summary>
    Public StyleMessage As Long
    Public IsSuccessOrWarning As Boolean
    Public DefaultCommand As Long
    Public maxLine As Integer = 4
    Public timeSleep As Integer = 0
    Public AutoClose As Boolean = False

    Private Sub frmMsgBoxTooltip_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If AutoClose AndAlso Not Timer1.Enabled Then
            Timer1.Start()
        End If
    End Sub

    Private Sub frmMsgBoxTooltip_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim i As Integer, sNum As Long
        lblMsg.Text = Message
        cmdOK.Visible = False
        cmdYes.Visible = False
        cmdNo.Visible = False
        cmdCancel.Visible = False
        Pic_info.Visible = False
        Pic_Question.Visible = False
        If MessageNextStep = "" Then
            lblNextStep.Visible = False
        End If
        'auto ajust
        Dim arr() As String = MessageNextStep.Split(" "c)
        Dim sDisplayMessageNextStep As String = ""
        Dim t As Integer = 0
        Dim iLine As Integer = 1
        For i = 0 To arr.Length - 1
            t = t + 1
            sDisplayMessageNextStep = sDisplayMessageNextStep & " " & arr(i)
            If t = 12 Then
                t = 0
                sDisplayMessageNextStep = sDisplayMessageNextStep & vbCrLf
                iLine = iLine + 1
            End If
        Next
        lblNextStep.Text = sDisplayMessageNextStep
        lblNextStep.Height = iLine * 16

        ' The form height follows the hint lines only; the length of Message is never measured.
        ' For 3 lines this is 148.
        Dim iFormHeight As Integer = iLine * 16 + 100

        ' Pieces break at each CR LF pair. Lengths are measured without the leading space.
        Dim arr1() As String = sDisplayMessageNextStep.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim sLenght As Long = 0
        Dim k As Long
        For k = 0 To arr1.Length - 1
            If sLenght < arr1(k).Trim().Length Then
                sLenght = arr1(k).Trim().Length
            End If
        Next
        If sLenght <= 15 Then
            lblMsg.Width = lblMsg.Width - lblMsg.Width / 2
            Me.Width = Me.Width - Me.Width / 2
            Panel1.Width = Panel1.Width - Panel1.Width / 2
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
            ' Each character past 15 in the longest hint line widens the form by 5 px. A
            ' 40-character line adds 125.
            sNum = (sLenght - 15) * 5
            lblMsg.Width = lblMsg.Width - lblMsg.Width / 2 + sNum
            Me.Width = Me.Width - Me.Width / 2 + sNum
            Panel1.Width = Panel1.Width - Panel1.Width / 2 + sNum
        End If
        ' The 300 px floor applies after both branches and overrides the Yes/No minimum of 220.
        If Me.Width < 300 Then
            Me.Width = 300
            Panel1.Width = 300
            lblMsg.Width = 200
            lblMsg.TextAlign = ContentAlignment.MiddleCenter
        End If

        ' With maxLine 4, six pieces add 26 px, and the icons move down by half of that.
        If arr1.Length > maxLine Then
            Dim heightFixAdd As Integer = (arr1.Length - maxLine) * 13
            iFormHeight = iFormHeight + heightFixAdd
            lblMsg.Height = lblMsg.Height + heightFixAdd
            Pic_info.Location = New System.Drawing.Point(Pic_info.Location.X, Pic_info.Location.Y + Math.Round(heightFixAdd / 2))
            Pic_Question.Location = New System.Drawing.Point(Pic_Question.Location.X, Pic_Question.Location.Y + Math.Round(heightFixAdd / 2))
            Panel1.Location = New System.Drawing.Point(Panel1.Location.X, Panel1.Location.Y + heightFixAdd)
        End If

        If StyleMessage = 0 Then  'Xác nhận OK
            If IsSuccessOrWarning Then
                Pic_info.Visible = True
            Else
                pic_Warning.Visible = True
            End If
            cmdOK.Visible = True
            cmdOK.Left = ((Panel1.Width - cmdOK.Width)) / 2
        ElseIf StyleMessage = 4 Then
            Pic_Question.Visible = True
            cmdYes.Visible = True
            cmdNo.Visible = True
            cmdYes.Left = (Panel1.Width - (cmdYes.Width * 2)) / 2
            cmdNo.Left = cmdYes.Left + cmdYes.Width + 7
        ElseIf StyleMessage = 3 Then
            Pic_Question.Visible = True
            cmdYes.Visible = True
            cmdNo.Visible = True
            cmdCancel.Visible = True
            cmdYes.Left = (Panel1.Width - (cmdYes.Width * 3)) / 2
            cmdNo.Left = cmdYes.Left + cmdYes.Width + 7
            cmdCancel.Left = cmdNo.Left + cmdNo.Width + 7
        End If
        Me.Size = New System.Drawing.Size(Me.Width, iFormHeight)
    End Sub

    ' Xảy ra khi copy user click yes on message box
    Private Sub cmdYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdYes.Click

        ResultMessage = vbYes
        Me.Close()
    End Sub

    ' Xảy ra khi copy user click No on message box
    Private Sub cmdNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNo.Click

        ResultMessage = vbNo
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        ResultMessage = vbCancel
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ResultMessage = vbOK
        Me.Close()
    End Sub

    ''' <summary>
    ''' DefaultCommand uses the vbDefaultButton values 0, 256 and 512. Any other value falls back to
    ''' Yes, and OK style ignores it.
    ''' </summary>
    Private Sub SetDefaultCommand()
        If StyleMessage = 0 Then     'OK
            AcceptButton = cmdOK
            cmdOK.Focus()
        ElseIf StyleMessage = 4 Then    'Yes No
            If DefaultCommand = 0 Then
                AcceptButton = cmdYes
                cmdYes.Focus()
            ElseIf DefaultCommand = 256 Then
                AcceptButton = cmdNo
                cmdNo.Focus()
            Else
                AcceptButton = cmdYes
                cmdYes.Focus()
            End If
        ElseIf StyleMessage = 3 Then    'Yes No Cancel
            If DefaultCommand = 0 Then
                AcceptButton = cmdYes
                cmdYes.Focus()
            ElseIf DefaultCommand = 256 Then
                AcceptButton = cmdNo
                cmdNo.Focus()
            ElseIf DefaultCommand = 512 Then
                AcceptButton = cmdCancel
                cmdCancel.Focus()
            Else
                AcceptButton = cmdYes
                cmdYes.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Focus is set in Shown because the buttons are not yet visible during Load.
    ''' </summary>
    Private Sub frmMsgBox_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        SetDefaultCommand()
        If AutoClose Then
            Timer1.Interval = Timer1.Interval + timeSleep
            Timer1.Start()
        End If
    End Sub

    ''' <summary>
    ''' The designer sets no Interval, so Shown adds timeSleep to the default 100 ms and the timer
    ''' fires once after both. Auto-close always reports vbOK, whatever buttons
    ''' are shown.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        ResultMessage = vbOK
        Me.Close()
    End Sub
End Class
