''' <summary>
''' One SQL Server stand-in for the database tests of a class; each test makes its own database
''' from db/local.sql and its own config folder, whose Login and Login_CRM nodes point at it.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public ReadOnly Sql As TestSupport.SqlStandIn = TestSupport.SqlStandIn.Start()

    ''' <summary>Makes a database and a clsMyApp whose config file points at it, through LoadApp.</summary>
    Public Function LoadedApp(ByRef connectionString As String) As clsMyApp
        Dim name As String = "LOCAL" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
        connectionString = Sql.CreateDatabase(name, "local")
        Dim dir As String = Path.Combine(Sql.DataFolder, name & "-app")
        Directory.CreateDirectory(dir)
        Dim app As New clsMyApp With {.AppStartupPath = dir}
        app.Key_MADN = "0101234567"
        app.SaveThongTinDN()
        For Each node As String In {app.CONFIG_NODE_Login, app.CONFIG_NODE_Login_CRM}
            app.writeNodeFileConfig(node & "DBServerName", "127.0.0.1," & Sql.Port)
            app.writeNodeFileConfig(node & "DataBaseName", name)
            app.writeNodeFileConfig(node & "txtDatabasePassword", "standin")
        Next
        app.LoadApp()
        Return app
    End Function

    ''' <summary>As LoadedApp, and opens the main connection.</summary>
    Public Function ConnectedApp(ByRef connectionString As String) As clsMyApp
        Dim app As clsMyApp = LoadedApp(connectionString)
        Assert.True(app.SQLOpenConn())
        Return app
    End Function

    Public Shared Sub Execute(connectionString As String, sql As String, ParamArray values As Object())
        Using connection As New SqlConnection(connectionString), command As New SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Query(connectionString As String, sql As String) As DataTable
        Dim table As New DataTable
        Using adapter As New SqlDataAdapter(sql, connectionString)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Dispose()
    End Sub
End Class
