Imports System.Data.SqlClient

Public Module mdCommon
    ''' <summary>
    ''' Win32 import from wininet. A nonzero return means Windows reports some connection. The
    ''' connection-type bits written to lpdwFlags are ignored by callers here, and dwReserved must
    ''' be 0.
    ''' </summary>
    Public Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef lpdwFlags As Integer, ByVal dwReserved As Integer) As Integer

    Public Function IsNetConnectOnline() As Boolean
        Try
            Dim iFlag As Integer = 0
            Dim ret As Integer = InternetGetConnectedState(iFlag, 0)
            If ret = 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
