''' <summary>
''' Starts the stand-ins once for the tests that need them, on free ports and a temporary folder:
''' the SQL Server stand-in, and the JalnoRex stand-in twice, once with the shared library's key
''' and seed and once with SylaLin's.
''' </summary>
Public Class StandInsFixture
    Implements IDisposable

    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly WebServicePort As Integer = FreePort()
    Public ReadOnly ComWebServicePort As Integer = FreePort()
    Private ReadOnly oProcesses As New List(Of Process)()

    Public Sub New()
        Start("SqlServer.exe", Port, NewTempFolder(), "sa", "secret")
        For Each oService In {(WebServicePort, strCryptographyKey, lngCryptographySeed), (ComWebServicePort, "YOUR_CRYPTOGRAPHY_KEY", "YOUR_CRYPTOGRAPHY_SEED")}
            Start("JalnoRex.exe", oService.Item1, oService.Item2, oService.Item3, Server, "sa", "secret", "StageDb", "LiveDb", "RemDb")
        Next
    End Sub

    Private Sub Start(ByVal strProgram As String, ParamArray oArguments() As Object)
        Dim strArguments As String = String.Join(" ", oArguments.Select(Function(a) """" & CStr(a) & """"))
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strProgram) & """ " & strArguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim oProcess As Process = Process.Start(oInfo)
        oProcesses.Add(oProcess)
        Assert.Contains("stand-in listening", oProcess.StandardOutput.ReadLine())
    End Sub

    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1," & Port
        End Get
    End Property

    Public Function WebServiceUrl(ByVal intPort As Integer) As String
        Return "http://127.0.0.1:" & intPort & "/WebSVC.asmx"
    End Function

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
        For Each oProcess As Process In oProcesses
            oProcess.Kill()
        Next
    End Sub

End Class

<CollectionDefinition("Stand-ins")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandInsFixture)
End Class
