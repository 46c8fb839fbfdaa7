Imports System.IO

Public Module mdErrorLog

    ''' <summary>
    ''' Read once, when the module is first used, so every log file below lands in the executable's
    ''' folder rather than the current working directory.
    ''' </summary>
    Dim glbAppStartupPath As String = Application.StartupPath

    ''' <summary>
    ''' Appends one five-line entry to ERRORLOG.txt: title, message, stack trace, local timestamp
    ''' and a separator line. Any I/O failure is rethrown to the caller, so a caller logging inside
    ''' its own Catch can still throw from there.
    ''' </summary>
    Public Sub WriteToErrorLog(ByVal strMSG As String, ByVal strTrace As String, ByVal strTitleFunction As String)
        Dim f As FileInfo
        Dim fs As FileStream
        Try
            f = New FileInfo(glbAppStartupPath & "\ERRORLOG.txt")
            If (f.Exists) Then
                ' Size cap: once the file passes 10,000,000 bytes the whole file is deleted rather
                ' than trimmed. Older entries are lost and the next entry starts a fresh file.
                If (f.Length > 10000000) Then ' 10MB
                    f.Delete()
                End If
            End If
            ' Creates the file if it is missing and closes it at once. The write below reopens it
            ' in Append mode, so new text always goes after existing entries.
            fs = New FileStream(glbAppStartupPath & "\ERRORLOG.txt", FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim s As New StreamWriter(fs)
            s.Close()
            fs.Close()

            fs = New FileStream(glbAppStartupPath & "\ERRORLOG.txt", FileMode.Append, FileAccess.Write)
            Dim stwOUT As StreamWriter
            stwOUT = New StreamWriter(fs)
            stwOUT.Write("#Title: " & strTitleFunction & vbCrLf)
            stwOUT.Write("#Message: " & strMSG & vbCrLf)
            stwOUT.Write("#StackTrace: " & strTrace & vbCrLf)
            stwOUT.Write("#Date/Time: " & DateTime.Now.ToString() & vbCrLf)
            stwOUT.Write("================================================" & vbCrLf)
            stwOUT.Close()
            fs.Close()
        Catch ex As System.Exception
            Throw ex
        Finally
            ' Runs on both success and failure. Closing a FileStream that is already closed has no
            ' further effect, so the repeat Close after the normal path changes nothing.
            If fs IsNot Nothing Then fs.Close()
            fs = Nothing
            f = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Same size reset and entry layout as WriteToErrorLog, but written to ERROR_EXCEL.txt, which
    ''' keeps these entries out of the main error log. Failures are likewise rethrown.
    ''' </summary>
    Public Sub WriteToErrorLogGrab(ByVal strMSG As String, ByVal strTrace As String, ByVal strTitleFunction As String)
        Dim f As FileInfo
        Dim fs As FileStream
        Try
            f = New FileInfo(glbAppStartupPath & "\ERROR_EXCEL.txt")
            If (f.Exists) Then
                If (f.Length > 10000000) Then ' 10MB
                    f.Delete()
                End If
            End If
            fs = New FileStream(glbAppStartupPath & "\ERROR_EXCEL.txt", FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim s As New StreamWriter(fs)
            s.Close()
            fs.Close()

            fs = New FileStream(glbAppStartupPath & "\ERROR_EXCEL.txt", FileMode.Append, FileAccess.Write)
            Dim stwOUT As StreamWriter
            stwOUT = New StreamWriter(fs)
            stwOUT.Write("#Title: " & strTitleFunction & vbCrLf)
            stwOUT.Write("#Message: " & strMSG & vbCrLf)
            stwOUT.Write("#StackTrace: " & strTrace & vbCrLf)
            stwOUT.Write("#Date/Time: " & DateTime.Now.ToString() & vbCrLf)
            stwOUT.Write("================================================" & vbCrLf)
            stwOUT.Close()
            fs.Close()
        Catch ex As System.Exception
            Throw ex
        Finally
            If fs IsNot Nothing Then fs.Close()
            fs = Nothing
            f = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes strMSG plus a line break to a caller-named file under the startup folder, with the
    ''' same 10,000,000-byte reset. Unlike the two error writers, the empty Catch swallows every
    ''' failure, so a bad name or a locked file is skipped silently.
    ''' </summary>
    Public Sub WriteToLog(ByVal strMSG As String, ByVal FileName As String)
        Dim f As FileInfo
        Dim fs As FileStream
        Try
            f = New FileInfo(glbAppStartupPath & "\" & FileName)
            If (f.Exists) Then
                If (f.Length > 10000000) Then ' 10MB
                    f.Delete()
                End If
            End If
            fs = New FileStream(glbAppStartupPath & "\" & FileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim s As New StreamWriter(fs)
            s.Close()
            fs.Close()

            fs = New FileStream(glbAppStartupPath & "\" & FileName, FileMode.Append, FileAccess.Write)
            Dim stwOUT As StreamWriter
            stwOUT = New StreamWriter(fs)
            stwOUT.Write(strMSG & vbCrLf)
            stwOUT.Close()
            fs.Close()
        Catch ex As System.Exception

        Finally
            If fs IsNot Nothing Then fs.Close()
            fs = Nothing
            f = Nothing
        End Try
    End Sub

End Module
