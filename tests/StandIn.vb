''' <summary>
''' Starts the SQL Server stand-in on the port of the "BD" connection string, with the schema and
''' the tests' data, and ends it after the tests.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Private ReadOnly server As Process

    Public Sub New()
        Dim root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim port As String = New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("BD").ConnectionString).DataSource.Split(","c)(1)
        Dim info As New ProcessStartInfo("python3", "stubs/sqlserver.py " & port & " sql/schema.sql tests/data.sql")
        info.WorkingDirectory = root
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        server = Process.Start(info)
        server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class
