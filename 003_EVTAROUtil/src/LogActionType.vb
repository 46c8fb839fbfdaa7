''' <summary>
''' Maps eight action kinds to fixed Integer codes numbered 1 through 8.
''' </summary>
Public Enum LogActionType As Integer
    Dangnhap = 1
    Dangxuat = 2
    ThemTKN = 3
    SuaTKN = 4
    XoaTKN = 5
    ThemTKX = 6
    SuaTKX = 7
    XoaTKX = 8
End Enum
