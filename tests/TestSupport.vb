''' <summary>
''' Helpers shared by the tests: settings files written as the library reads them, temporary
''' folders, and the newest entry of the event log that Mono keeps under MONO_EVENTLOG_TYPE.
''' </summary>
Public Module TestSupport

    Public Function NewTempFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "enterprise-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    ''' <summary>
    ''' Writes the lines, CRLF-separated, XOR-encrypted with the given seed and key.
    ''' </summary>
    Public Function WriteEncryptedFile(ByVal strFile As String, ByVal strSeed As String, ByVal strKey As String, ParamArray strLines() As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllText(strFile, EncryptDecryptString(String.Join(vbCrLf, strLines), strSeed, strKey))
        Return strFile
    End Function

    ''' <summary>
    ''' A Settings.ini for the shared library (003's key and seed) in a new folder.
    ''' </summary>
    Public Function WriteSettings(ParamArray strLines() As String) As String
        Return WriteEncryptedFile(Path.Combine(NewTempFolder(), "Settings.ini"), lngCryptographySeed, strCryptographyKey, strLines)
    End Function

    Public Function LastEventLogMessage() As String
        Using oLog As New EventLog("Application")
            If oLog.Entries.Count = 0 Then Return ""
            Return oLog.Entries(oLog.Entries.Count - 1).Message
        End Using
    End Function

    Public Function FreePort() As Integer
        Dim oSocket As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oSocket.Start()
        Dim intPort As Integer = CType(oSocket.LocalEndpoint, Net.IPEndPoint).Port
        oSocket.Stop()
        Return intPort
    End Function

End Module
