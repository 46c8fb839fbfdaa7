''' <summary>
''' The box styles and default buttons that frmMsgBox reads from StyleMessage and DefaultCommand,
''' with the values that frmMsgBoxPOS and frmMsgBoxTooltip use for the same choices.
''' </summary>
Public Enum ComfirmStyle As Integer
    OKOnly = 0
    YesNoCancel = 3
    YesNo = 4
End Enum

Public Enum ComfirmButtonDefault As Integer
    btnYes = 0
    btnNo = 256
    btnCancel = 512
End Enum
