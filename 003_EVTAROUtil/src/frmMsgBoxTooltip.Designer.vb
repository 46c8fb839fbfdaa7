<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMsgBoxTooltip
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMsgBoxTooltip))
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmdYes = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdNo = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pic_Warning = New System.Windows.Forms.PictureBox()
        Me.Pic_info = New System.Windows.Forms.PictureBox()
        Me.Pic_Question = New System.Windows.Forms.PictureBox()
        Me.lblNextStep = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        CType(Me.pic_Warning, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Pic_info, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Pic_Question, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblMsg
        '
        Me.lblMsg.Font = New System.Drawing.Font("Tahoma", 9.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMsg.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblMsg.Location = New System.Drawing.Point(50, 8)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(304, 17)
        Me.lblMsg.TabIndex = 7
        Me.lblMsg.Text = "Phần mềm E-Invoice"
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.Panel1.Controls.Add(Me.cmdYes)
        Me.Panel1.Controls.Add(Me.cmdOK)
        Me.Panel1.Controls.Add(Me.cmdCancel)
        Me.Panel1.Controls.Add(Me.cmdNo)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 60)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(370, 37)
        Me.Panel1.TabIndex = 15
        '
        'cmdYes
        '
        Me.cmdYes.Image = Global.EVTARO.Util.My.Resources.Resources.Yes
        Me.cmdYes.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdYes.Location = New System.Drawing.Point(279, 5)
        Me.cmdYes.Name = "cmdYes"
        Me.cmdYes.Size = New System.Drawing.Size(88, 26)
        Me.cmdYes.TabIndex = 6
        Me.cmdYes.Text = "&Yes"
        Me.cmdYes.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdYes.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Image = CType(resources.GetObject("cmdOK.Image"), System.Drawing.Image)
        Me.cmdOK.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdOK.Location = New System.Drawing.Point(6, 5)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(88, 26)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Image = CType(resources.GetObject("cmdCancel.Image"), System.Drawing.Image)
        Me.cmdCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdCancel.Location = New System.Drawing.Point(97, 5)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(88, 26)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdNo
        '
        Me.cmdNo.Image = CType(resources.GetObject("cmdNo.Image"), System.Drawing.Image)
        Me.cmdNo.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdNo.Location = New System.Drawing.Point(188, 5)
        Me.cmdNo.Name = "cmdNo"
        Me.cmdNo.Size = New System.Drawing.Size(88, 26)
        Me.cmdNo.TabIndex = 5
        Me.cmdNo.Text = "&No"
        Me.cmdNo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdNo.UseVisualStyleBackColor = True
        '
        'pic_Warning
        '
        Me.pic_Warning.Image = Global.EVTARO.Util.My.Resources.Resources.Warning
        Me.pic_Warning.Location = New System.Drawing.Point(9, 8)
        Me.pic_Warning.Name = "pic_Warning"
        Me.pic_Warning.Size = New System.Drawing.Size(36, 36)
        Me.pic_Warning.TabIndex = 16
        Me.pic_Warning.TabStop = False
        Me.pic_Warning.Visible = False
        '
        'Pic_info
        '
        Me.Pic_info.Image = CType(resources.GetObject("Pic_info.Image"), System.Drawing.Image)
        Me.Pic_info.Location = New System.Drawing.Point(8, 7)
        Me.Pic_info.Name = "Pic_info"
        Me.Pic_info.Size = New System.Drawing.Size(39, 36)
        Me.Pic_info.TabIndex = 10
        Me.Pic_info.TabStop = False
        '
        'Pic_Question
        '
        Me.Pic_Question.Image = CType(resources.GetObject("Pic_Question.Image"), System.Drawing.Image)
        Me.Pic_Question.Location = New System.Drawing.Point(7, 8)
        Me.Pic_Question.Name = "Pic_Question"
        Me.Pic_Question.Size = New System.Drawing.Size(37, 36)
        Me.Pic_Question.TabIndex = 8
        Me.Pic_Question.TabStop = False
        '
        'lblNextStep
        '
        Me.lblNextStep.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNextStep.ForeColor = System.Drawing.Color.Black
        Me.lblNextStep.Location = New System.Drawing.Point(50, 27)
        Me.lblNextStep.Name = "lblNextStep"
        Me.lblNextStep.Size = New System.Drawing.Size(304, 37)
        Me.lblNextStep.TabIndex = 17
        Me.lblNextStep.Text = "Phần mềm E-Invoice"
        Me.lblNextStep.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmMsgBoxTooltip
        '
        Me.AcceptButton = Me.cmdYes
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(370, 97)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Pic_info)
        Me.Controls.Add(Me.Pic_Question)
        Me.Controls.Add(Me.lblMsg)
        Me.Controls.Add(Me.pic_Warning)
        Me.Controls.Add(Me.lblNextStep)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMsgBoxTooltip"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " Thông báo"
        Me.Panel1.ResumeLayout(False)
        CType(Me.pic_Warning, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Pic_info, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Pic_Question, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdNo As System.Windows.Forms.Button
    Friend WithEvents cmdYes As System.Windows.Forms.Button
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents Pic_Question As System.Windows.Forms.PictureBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Pic_info As System.Windows.Forms.PictureBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents pic_Warning As System.Windows.Forms.PictureBox
    Friend WithEvents lblNextStep As System.Windows.Forms.Label
End Class
