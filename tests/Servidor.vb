' Starts the SQL Server stand-in on src/Esquema.sql and tests/Datos.sql, at the port of the
' connection string "BD" in App.config, for the tests of a class.
Public Class Servidor
    Implements IDisposable
    Dim proceso As Process

    Public Sub New()
        Dim puerto = New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("BD").ConnectionString).DataSource.Split(","c)(1)
        proceso = Process.Start(New ProcessStartInfo("mono", "ServidorSql.exe " & puerto & " Esquema.sql Datos.sql") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardOutput = True})
        ' It prints its first line once it listens.
        proceso.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        proceso.Kill()
    End Sub
End Class
