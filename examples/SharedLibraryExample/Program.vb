''' <summary>
''' A calling program of the shared data-access library: it loads Settings.ini from beside the
''' library, creates and fills a table on the staging database, and prints it as CSV.
''' </summary>
Module Program

    Sub Main()
        GetSettings()
        If Not CreateSQLConnection() Then
            Console.Error.WriteLine("Could not connect to " & strStagingDatabaseServer)
            Environment.Exit(1)
        End If
        Console.WriteLine(ExecSQLCommand("CREATE TABLE Contacts (Id INT, Name NVARCHAR(50), City NVARCHAR(50))"))
        Console.WriteLine(ExecSQLCommand("INSERT INTO `cla-staging`.Contacts (Id, Name, City) VALUES (1, 'Ann', 'Oslo'), (2, 'Bob', 'Bergen')"))
        Dim dsContacts As DataSet = GetDataSet("SELECT Id, Name, City FROM `cla-staging`.Contacts ORDER BY Id", "Contacts")
        Console.WriteLine(GenerateCSVFromDataSet("Contacts", dsContacts))
        CloseSQLConnection()
    End Sub

End Module
