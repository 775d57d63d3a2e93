''' <summary>
''' ModADO in WEBSERVICE mode and SylaLin's COM class against the JalnoRex stand-in, which hands
''' the SQL to the SQL Server stand-in.
''' </summary>
<Collection("Stand-ins")>
Public Class WebServiceTests

    Private ReadOnly oStandIns As StandInsFixture
    Private ReadOnly strTable As String = "W" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New(ByVal oFixture As StandInsFixture)
        oStandIns = oFixture
        ' The settings switch ModADO to WEBSERVICE mode at the fixture's service port. The close
        ' that follows makes each test start with no open connection, whatever an earlier test
        ' left behind.
        GetSettings(WriteSettings("DATABASE_TYPE>WEBSERVICE", "WEBSERVICE_URL>" & oFixture.WebServiceUrl(oFixture.WebServicePort)))
        CloseSQLConnection()
    End Sub

    <Fact>
    Public Sub CreateSQLConnection_DiscoversTheServiceAndCloseDropsIt()
        ' After a successful create, oConnectToLive is set. Closing clears both the service object
        ' and the flag. A second close has nothing to drop, so it returns False.
        Assert.True(CreateSQLConnection(True))
        Assert.True(oConnectToLive)
        Assert.True(CloseSQLConnection())
        Assert.Null(oWebSVCDataAccess)
        Assert.False(oConnectToLive)
        Assert.False(CloseSQLConnection())
        ' The later asserts expect a URL on a port from FreePort to be unreachable.
        Dim strDeadUrl As String = oStandIns.WebServiceUrl(FreePort())
        ' CheckSQLConnection is called in both forms: the long form takes the URL in seventh
        ' place, and the short form takes only the URL and the type.
        Assert.True(CheckSQLConnection("", "", "", "", "", "", strWebServiceURL, "WEBSERVICE"))
        Assert.False(CheckSQLConnection(strDeadUrl, "WEBSERVICE"))
        ' CreateSQLConnection reads the global strWebServiceURL, so pointing that at the dead URL
        ' is enough to make it fail.
        strWebServiceURL = strDeadUrl
        Assert.False(CreateSQLConnection())
    End Sub

    <Fact>
    Public Sub Statements_ExecuteQueryAppendAndFindObjects()
        Assert.True(CreateSQLConnection())
        ' ExecSQLCommand reports results as text. DDL gives "-1 rows affected.", a two-row insert
        ' gives 2, and a failure returns a message beginning "An Error occurred - " instead of
        ' throwing.
        Assert.Equal("-1 rows affected.", ExecSQLCommand("CREATE TABLE " & strTable & " (Id INT, Name NVARCHAR(20))"))
        Assert.Equal("2 rows affected.", ExecSQLCommand("INSERT INTO `cla-staging`." & strTable & " (Id, Name) VALUES (1, 'Ann'), (2, 'Bob')"))
        Assert.StartsWith("An Error occurred - ", ExecSQLCommand("INSERT INTO Missing" & strTable & " (Id) VALUES (1)"))
        Dim ds As DataSet = GetDataSet("SELECT Name FROM " & strTable & " ORDER BY Id", "People")
        ' Rows are ordered by Id, so row index 1 is Id 2, Bob.
        Assert.Equal("Bob", getField(ds, "People", 1, "Name"))
        ' AppendDataSet adds a "Count" table to the same DataSet. getField returns the count as
        ' the string "2".
        Assert.True(AppendDataSet(ds, "SELECT COUNT(*) AS Total FROM " & strTable, "Count"))
        Assert.Equal("2", getField(ds, "Count", 0, "Total"))
        Assert.True(ObjectExists(dbObjectType.USER_TABLE, strTable))
        Assert.False(ObjectExists(dbObjectType.USER_TABLE, "Missing" & strTable))
    End Sub

    <Fact>
    Public Sub LiveFlag_ReachesTheLiveDatabase()
        Assert.True(CreateSQLConnection())
        ExecSQLCommand("CREATE TABLE " & strTable & " (Id INT)", True, True)
        ' A table created with the two True flags is found only when ObjectExists is asked about
        ' the live database, so live and staging are kept apart.
        Assert.True(ObjectExists(dbObjectType.USER_TABLE, strTable, True))
        Assert.False(ObjectExists(dbObjectType.USER_TABLE, strTable, False))
    End Sub

    <Fact>
    Public Sub WriteBLOB_SkipsAnEmptyFileAndRoundTripsWithReadBLOB()
        Assert.True(CreateSQLConnection())
        ExecSQLCommand("CREATE TABLE " & strTable & " (Id INT, Data VARBINARY(MAX)); INSERT INTO " & strTable & " (Id) VALUES (1)")
        Dim strFolder As String = NewTempFolder()
        File.WriteAllBytes(Path.Combine(strFolder, "empty.bin"), New Byte() {})
        ' The file is empty, so the update leaves Data NULL, and the count of NULL rows stays 1.
        WriteBLOB("UPDATE " & strTable & " SET Data = ?Data WHERE Id = 1", "?Data", Path.Combine(strFolder, "empty.bin"))
        Assert.Equal("1", getField(GetDataSet("SELECT COUNT(*) AS N FROM " & strTable & " WHERE Data IS NULL", "N"), "N"))
        ' The bytes include the table name, so data written by another test cannot pass the
        ' comparison.
        Dim bContent As Byte() = Encoding.UTF8.GetBytes("blob " & strTable)
        File.WriteAllBytes(Path.Combine(strFolder, "in.bin"), bContent)
        WriteBLOB("UPDATE `cla-staging`." & strTable & " SET Data = ?Data WHERE Id = 1", "?Data", Path.Combine(strFolder, "in.bin"))
        Assert.True(ReadBLOB("SELECT Data FROM " & strTable & " WHERE Id = 1", Path.Combine(strFolder, "out.bin")))
        Assert.Equal(bContent, File.ReadAllBytes(Path.Combine(strFolder, "out.bin")))
    End Sub

    ''' <summary>
    ''' SylaLin's class as a COM client creates it: its Settings.ini under ALLUSERSPROFILE.
    ''' </summary>
    Private Function NewLibrary(ByVal intPort As Integer, Optional ByVal strQuery As String = "") As ComClassDataAccessLibrary
        ' Each library gets its own temporary ProgramData folder. ALLUSERSPROFILE is process-wide
        ' and must be set before the constructor runs, because that is where the class looks for
        ' its settings.
        Dim strProgramData As String = Path.Combine(NewTempFolder(), "ProgramData")
        WriteEncryptedFile(Path.Combine(strProgramData, "RalviDor", "Settings.ini"), "YOUR_CRYPTOGRAPHY_SEED", "YOUR_CRYPTOGRAPHY_KEY",
                           "WEBSERVICE_URL=" & oStandIns.WebServiceUrl(intPort) & strQuery)
        Environment.SetEnvironmentVariable("ALLUSERSPROFILE", strProgramData)
        Return New ComClassDataAccessLibrary()
    End Function

    <Fact>
    Public Sub ComClass_GetsDataAsDataSetTableAndRowsetXml()
        Dim oLibrary As ComClassDataAccessLibrary = NewLibrary(oStandIns.ComWebServicePort)
        Assert.True(oLibrary.IsOperational())
        oLibrary.SetData("STAGING", "CREATE TABLE " & strTable & " (Id INT, Name NVARCHAR(20)); INSERT INTO " & strTable & " (Id, Name) VALUES (1, 'Ann'), (2, 'Bob')")
        ' The encrypted and plain paths must return identical results.
        For Each blnEncrypted As Boolean In {True, False}
            Dim strQuery As String = "SELECT Id, Name FROM `cla-staging`." & strTable & " ORDER BY Id"
            Dim ds As DataSet = oLibrary.GetDataAsDataSet("STAGING", strQuery, "People", blnEncrypted)
            Assert.Equal("Bob", getField(ds, "People", 1, "Name"))
            Dim dt As DataTable = oLibrary.GetDataAsDataTable("STAGING", strQuery, "People", blnEncrypted)
            Assert.Equal(2, dt.Rows.Count)
            Dim oXml As XDocument = XDocument.Parse(oLibrary.GetDataAsXML("STAGING", strQuery, "People", blnEncrypted))
            ' The XML is an ADO rowset: each row is a "row" element whose attributes hold the
            ' column values.
            Dim oRows = oXml.Descendants(XName.Get("row", "#RowsetSchema")).ToList()
            Assert.Equal({"1|Ann", "2|Bob"}, oRows.Select(Function(r) r.@Id & "|" & r.@Name).ToArray())
            ' Column types come from the schema's datatype elements: int for Id and string for the
            ' NVARCHAR Name.
            Assert.Equal({"int", "string"}, oXml.Descendants(XName.Get("datatype", "uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882")).
                         Select(Function(d) d.Attribute(XName.Get("type", "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882")).Value).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub ComClass_SetsDataAndMovesBlobsThroughFiles()
        Dim oLibrary As ComClassDataAccessLibrary = NewLibrary(oStandIns.ComWebServicePort)
        Dim strFolder As String = NewTempFolder()
        For Each blnEncrypted As Boolean In {True, False}
            ' A "True" or "False" suffix gives each pass its own table. The failure checks below
            ' reuse the "True" table.
            Dim strName As String = strTable & blnEncrypted.ToString()
            Assert.True(oLibrary.SetData("LIVE", "CREATE TABLE " & strName & " (Id INT, Data VARBINARY(MAX))", blnEncrypted))
            Assert.True(oLibrary.SetData("LIVE", "INSERT INTO " & strName & " (Id) VALUES (1)", blnEncrypted))
            File.WriteAllText(Path.Combine(strFolder, "in.txt"), "content " & strName)
            Assert.True(oLibrary.SetBlob("LIVE", "UPDATE " & strName & " SET Data = ?Data WHERE Id = 1", "?Data", Path.Combine(strFolder, "in.txt"), blnEncrypted))
            ' The `cla-server` prefix addresses the live database, where the plain-named table was
            ' created.
            Assert.True(oLibrary.GetBlob("LIVE", "SELECT Data FROM `cla-server`." & strName & " WHERE Id = 1", Path.Combine(strFolder, strName), "Blob", blnEncrypted))
            Assert.Equal("content " & strName, File.ReadAllText(Path.Combine(strFolder, strName)))
        Next
        ' Each failure returns False: a missing table, a missing source file, and a query that
        ' matches no row.
        Assert.False(oLibrary.SetData("LIVE", "INSERT INTO Missing" & strTable & " (Id) VALUES (1)"))
        Assert.False(oLibrary.SetBlob("LIVE", "UPDATE " & strTable & "True SET Data = ?Data", "?Data", Path.Combine(strFolder, "missing.txt")))
        Assert.False(oLibrary.GetBlob("LIVE", "SELECT Data FROM " & strTable & "True WHERE Id = 2", Path.Combine(strFolder, "none.bin"), "Blob"))

        ' A library whose settings point at an unused port reports not operational, and it writes
        ' no output file.
        Dim oDown As ComClassDataAccessLibrary = NewLibrary(FreePort())
        Assert.False(oDown.IsOperational())
        Assert.False(oDown.SetData("LIVE", "INSERT INTO " & strTable & "True (Id) VALUES (2)"))
        Assert.False(oDown.GetBlob("LIVE", "SELECT Data FROM " & strTable & "True", Path.Combine(strFolder, "down.bin"), "Blob"))
        Assert.False(File.Exists(Path.Combine(strFolder, "down.bin")))
        ' The working library still sees exactly one row, so none of the failed calls changed the
        ' table.
        Assert.Equal(1, oLibrary.GetDataAsDataTable("LIVE", "SELECT Id FROM " & strTable & "True", "Rows").Rows.Count)
        ' A settings value may hold "=", as this address's query string does.
        Assert.True(NewLibrary(oStandIns.ComWebServicePort, "?client=tests").IsOperational())
    End Sub

End Class
