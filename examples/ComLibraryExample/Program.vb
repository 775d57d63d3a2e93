''' <summary>
''' A COM client of SylaLin: it creates the class by its ProgId, late-bound, checks that the
''' service runs, and prints a query's rows as a DataTable and as ADO rowset XML.
''' </summary>
Module Program

    Sub Main()
        Dim oLibrary As Object = CreateObject("SylaLin.ComClassDataAccessLibrary")
        Console.WriteLine("IsOperational: " & oLibrary.IsOperational())
        Dim strQuery As String = "SELECT 1 AS Id, 'Ann' AS Name UNION ALL SELECT 2, 'Bob'"
        Dim oTable As Object = oLibrary.GetDataAsDataTable("STAGING", strQuery, "Contacts")
        For Each oRow As Object In oTable.Rows
            Console.WriteLine(oRow("Id") & ", " & oRow("Name"))
        Next
        Console.WriteLine(oLibrary.GetDataAsXML("STAGING", strQuery, "Contacts"))
    End Sub

End Module
