Imports System.Data.SqlClient

Public Module mdCommon
    Public Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef lpdwFlags As Long, ByVal dwReserved As Long) As Long

    Public Function IsNetConnectOnline() As Boolean
        Try
            Dim lngFlag As Long = 0
            Dim ret As Long = InternetGetConnectedState(lngFlag, 0)
            If ret = 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
