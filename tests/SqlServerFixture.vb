''' <summary>
''' Starts the SQL Server stand-in once for the tests that need it, on a free port and a
''' temporary folder, and loads the shared library's settings to point at it.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly Port As Integer = SettingsTests.FreePort()
    Public ReadOnly DataFolder As String = NewTempFolder()
    Private ReadOnly oServer As Process

    Public Sub New()
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe") & """ " & Port & " """ & DataFolder & """ sa secret") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        oServer = Process.Start(oInfo)
        Assert.StartsWith("SQL Server stand-in listening", oServer.StandardOutput.ReadLine())
    End Sub

    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1," & Port
        End Get
    End Property

    ''' <summary>
    ''' GetSettings from a Settings.ini for SQL Server mode: staging StageDb, live LiveDb,
    ''' reminders RemDb, all on the stand-in.
    ''' </summary>
    Public Sub LoadSqlServerSettings()
        GetSettings(WriteSettings("DATABASE_TYPE>SQLSERVER",
                                  "SERVER_LIVE>" & Server, "DATABASE_LIVE>LiveDb", "UID_LIVE>sa", "PWD_LIVE>secret",
                                  "SERVER_STAGING>" & Server, "DATABASE_STAGING>StageDb", "UID_STAGING>sa", "PWD_STAGING>secret",
                                  "SERVER_REMINDERS>" & Server, "DATABASE_REMINDERS>RemDb", "UID_REMINDERS>sa", "PWD_REMINDERS>secret"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oServer.Kill()
    End Sub

End Class

<CollectionDefinition("SQL Server stand-in")>
Public Class SqlServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
