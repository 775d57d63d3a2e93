' Provides the application's shared data access in two modes, chosen by strDatabaseType. In
' "SQLSERVER" mode, queries run over one module-wide SqlConnection. In "WEBSERVICE" mode, the same
' queries are passed through oCryptography.EncryptData, tagged LIVE or STAGING, and sent to a
' JalnoRex.WebSVC proxy. Callers open a connection with CreateSQLConnection or one of its
' variants, then call ExecSQLCommand, GetDataSet or AppendDataSet, then CloseSQLConnection; those
' query methods use whatever connection is current and never open one. In SQL mode each query
' method first rewrites backtick-quoted database prefixes to bracketed names. A separate OleDb
' path keeps its own connection, and helper methods read typed values from DataSets and DataRows,
' export to XML or CSV, import CSV through ODBC and move file bytes in and out of binary columns.
Imports System
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.File
Imports System.IO.FileStream
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.XmlDocument

Public Module ModADO

    ''' <summary>
    ''' Set only by the web branch of CreateSQLConnection and cleared by CloseSQLConnection. Each
    ''' web call ORs it with its own blnConnectToLive, so either flag being True sends "LIVE"
    ''' instead of "STAGING".
    ''' </summary>
    Public oConnectToLive As Boolean = False

    ''' <summary>
    ''' Proxy shared by every web-mode call. CreateSQLConnection builds it once and reuses it until
    ''' CloseSQLConnection sets it to Nothing. GetDataSet and AppendDataSet call it without a
    ''' Nothing check, so a prior CreateSQLConnection is required.
    ''' </summary>
    Public oWebSVCDataAccess As JalnoRex.WebSVC

    ''' <summary>
    ''' Declared WithEvents, so cn_InfoMessage stays attached each time a Create method assigns a
    ''' new connection here. ExecSQLCommand, GetDataSet, AppendDataSet and GetToolkittDataSet all
    ''' run on this one connection.
    ''' </summary>
    Public WithEvents oSQLConnection As SqlConnection
    ''' <summary>
    ''' Each SQL-mode query call replaces and then disposes this command and the adapter below, so
    ''' they hold only the most recent call's objects.
    ''' </summary>
    Public oSQLCommand As SqlCommand
    Public oSQLDataAdapter As SqlDataAdapter

    ''' <summary>
    ''' Separate from oSQLConnection. CreateOleDbConnection opens it and the OleDb functions run on
    ''' it, whatever strDatabaseType says.
    ''' </summary>
    Public WithEvents oOleDbConnection As OleDbConnection
    Public oOleDbCommand As OleDbCommand
    Public oOleDbDataAdapter As OleDbDataAdapter

    ''' <summary>
    ''' Server info-message text collected by cn_InfoMessage. GetDataSet and GetToolkittDataSet
    ''' overwrite it with the exception message when a query fails.
    ''' </summary>
    Public sSQLMessages As String

#Region "Constants"

    ''' <summary>
    ''' Shared strings whose values equal type_desc names in SQL Server's sys.objects, so they can
    ''' be passed as strObjectType to ObjectExists.
    ''' </summary>
    Structure dbObjectType
        Public Shared DEFAULT_CONSTRAINT As String = "DEFAULT_CONSTRAINT"
        Public Shared INTERNAL_TABLE As String = "INTERNAL_TABLE"
        Public Shared PRIMARY_KEY_CONSTRAINT As String = "PRIMARY_KEY_CONSTRAINT"
        Public Shared SERVICE_QUEUE As String = "SERVICE_QUEUE"
        Public Shared SQL_STORED_PROCEDURE As String = "SQL_STORED_PROCEDURE"
        Public Shared SYSTEM_TABLE As String = "SYSTEM_TABLE"
        Public Shared USER_TABLE As String = "USER_TABLE"
        Public Shared VIEW As String = "VIEW"

        ''' <summary>
        ''' This is the only instance member, and Visual Basic requires a structure to declare at
        ''' least one.
        ''' </summary>
        Public DBNULL As String
    End Structure

#End Region

#Region "SQL Server Events"

    ''' <summary>
    ''' Runs for each info message on the current oSQLConnection and appends each SqlError's text
    ''' plus a newline to sSQLMessages, whatever its State. Nothing here clears the field, so text
    ''' piles up across commands. Exceptions are swallowed, so a failure in this handler does not
    ''' reach the command that raised the message.
    ''' </summary>
    Public Sub cn_InfoMessage(ByVal sender As Object, ByVal e As SqlInfoMessageEventArgs) Handles oSQLConnection.InfoMessage
        Try
            For Each anError As SqlError In e.Errors
                ' Collect the messages sent by the server
                If (anError.State = 1) Then
                    sSQLMessages = sSQLMessages & anError.Message() & Environment.NewLine
                Else
                    sSQLMessages = sSQLMessages & anError.Message() & Environment.NewLine
                End If

            Next
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Apps DSN-less Functions"

    ''' <summary>
    ''' Prepares the data path named by strDatabaseType and returns whether it is usable. Web mode
    ''' keeps an existing proxy, so Url and Discover apply only the first time after
    ''' CloseSQLConnection, and success means the proxy reports IsOperational. SQL mode always
    ''' replaces the shared connection with a new one built from the live or staging string and logs
    ''' any failure. Any other strDatabaseType returns False.
    ''' </summary>
    Public Function CreateSQLConnection(Optional blnConnectToLive As Boolean = False) As Boolean
        Dim blnReturnvalue As Boolean = False

        If strDatabaseType = "WEBSERVICE" Then
            Try
                ' Remembered for later web calls, which OR it with their own flag to choose LIVE.
                oConnectToLive = blnConnectToLive

                If IsNothing(oWebSVCDataAccess) Then
                    oWebSVCDataAccess = New JalnoRex.WebSVC()
                    oWebSVCDataAccess.Url = strWebServiceURL
                    oWebSVCDataAccess.Discover()
                End If

                If Not IsNothing(oWebSVCDataAccess) Then
                    If oWebSVCDataAccess.IsOperational Then
                        blnReturnvalue = True
                    Else
                        blnReturnvalue = False
                    End If
                Else
                    blnReturnvalue = False
                End If
            Catch ex As Exception
                blnReturnvalue = False
            End Try

        ElseIf strDatabaseType = "SQLSERVER" Then
            ' Any open shared connection is closed before the field is replaced, so it is not left
            ' open without a reference.
            If Not IsNothing(oSQLConnection) Then
                If oSQLConnection.State = ConnectionState.Open Then
                    oSQLConnection.Close()
                End If
            End If

            Try
                If blnConnectToLive Then
                    oSQLConnection = New SqlConnection(strLiveConnectionString)
                Else
                    oSQLConnection = New SqlConnection(strStagingConnectionString)
                End If
                ' If Open fails, oSQLConnection still holds the new, unopened connection, so later
                ' queries fail instead of reusing the previous one.
                oSQLConnection.Open()
                blnReturnvalue = True
            Catch ex As Exception
                WriteToEventLog("Connection Error:" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")
                blnReturnvalue = False
            End Try
        End If

        Return blnReturnvalue
    End Function

    ''' <summary>
    ''' Works like the SQL branch of CreateSQLConnection but takes the connection string from the
    ''' caller and ignores strDatabaseType. The shared query methods then run against that server.
    ''' </summary>
    Public Function CreateSQLConnectionSQLManagement(ByVal strConstring As String) As Boolean
        Dim blnReturnvalue As Boolean = False

        If Not IsNothing(oSQLConnection) Then
            If oSQLConnection.State = ConnectionState.Open Then
                oSQLConnection.Close()
            End If
        End If

        Try
            oSQLConnection = New SqlConnection(strConstring)
            oSQLConnection.Open()
            blnReturnvalue = True
        Catch ex As Exception
            WriteToEventLog("Connection Error:" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")
            blnReturnvalue = False
        End Try

        Return blnReturnvalue
    End Function

    ''' <summary>
    ''' Replaces the shared OleDb connection by closing any open one and opening a new one from
    ''' strConnectionString. Errors are logged and return False, and on failure oOleDbConnection
    ''' keeps the unopened object.
    ''' </summary>
    Public Function CreateOleDbConnection(ByVal strConnectionString As String) As Boolean
        Dim blnReturnvalue As Boolean = False

        If Not IsNothing(oOleDbConnection) Then
            If oOleDbConnection.State = ConnectionState.Open Then
                oOleDbConnection.Close()
            End If
        End If

        Try
            oOleDbConnection = New OleDbConnection(strConnectionString)
            oOleDbConnection.Open()
            blnReturnvalue = True
        Catch ex As Exception
            WriteToEventLog("Connection Error:" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")
            blnReturnvalue = False
        End Try

        Return blnReturnvalue
    End Function

    ''' <summary>
    ''' Clears oConnectToLive in every mode. Web mode drops the proxy, so the next
    ''' CreateSQLConnection rebuilds it and calls Discover again; the result is False if there was
    ''' no proxy. SQL mode closes the shared connection and leaves the field Nothing; if the field
    ''' was already Nothing, the Close call throws, which is caught and returns False.
    ''' </summary>
    Public Function CloseSQLConnection() As Boolean
        Dim blnReturnvalue As Boolean = False

        oConnectToLive = False

        If strDatabaseType = "WEBSERVICE" Then
            If Not IsNothing(oWebSVCDataAccess) Then
                oWebSVCDataAccess = Nothing
                blnReturnvalue = True
            End If

        ElseIf strDatabaseType = "SQLSERVER" Then
            Try
                oSQLConnection.Close()
                blnReturnvalue = True
            Catch ex As Exception
                blnReturnvalue = False
            Finally
                oSQLConnection = Nothing
            End Try

            If Not IsNothing(oSQLConnection) Then
                oSQLConnection.Dispose()
            End If
        End If

        Return blnReturnvalue
    End Function

    ''' <summary>
    ''' Closes the shared OleDb connection and sets it to Nothing. With no connection, the Close
    ''' call throws and the result is False.
    ''' </summary>
    Public Function CloseOleDbConnection() As Boolean
        Dim blnReturnvalue As Boolean = False

        Try
            oOleDbConnection.Close()
            blnReturnvalue = True
        Catch ex As Exception
            blnReturnvalue = False
        Finally
            oOleDbConnection = Nothing
        End Try

        If Not IsNothing(oOleDbConnection) Then
            oOleDbConnection.Dispose()
        End If

        Return blnReturnvalue
    End Function

#End Region

#Region "SQL Server Security"

    ''' <summary>
    ''' Tests connection settings without touching any module field. The branch depends on the
    ''' strDatabaseType parameter, and only a temporary connection is opened and closed. Web mode
    ''' passes strWebServiceURL to the two-argument overload, which treats its first argument as the
    ''' URL in that mode.
    ''' </summary>
    Public Function CheckSQLConnection(ByVal strServer As String, ByVal strDatabase As String, _
                                       ByVal strPort As String, ByVal strUsername As String, _
                                       ByVal strPassword As String, ByVal strAuthenticationType As String, _
                                       ByVal strWebServiceURL As String, ByVal strDatabaseType As String) As Boolean
        Dim strTestConnectionString As String
        Dim MyConnection As SqlConnection
        CheckSQLConnection = False

        If strDatabaseType = "WEBSERVICE" Then
            CheckSQLConnection = CheckSQLConnection(strWebServiceURL, strDatabaseType)

        ElseIf strDatabaseType = "SQLSERVER" Then
            ' SQL Server takes a port after a comma, so server "db1" with port "1433" becomes
            ' "db1,1433". An empty port leaves the server name unchanged.
            If strPort <> "" Then strServer = strServer + "," + strPort
            If strAuthenticationType = "NTAUTHENTICATION" Then
                ' Pooling=False makes the test open a new physical connection instead of taking
                ' one from the pool.
                strTestConnectionString = "Server=" + strServer + ";Database=" + strDatabase + ";Pooling=False;Integrated Security=SSPI;Persist Security Info=False;Trusted_Connection=Yes;"
            Else
                strTestConnectionString = "Server=" + strServer + ";User ID=" + strUsername + ";Password=" + strPassword + ";Database=" + strDatabase + ";Pooling=False;"
            End If


            MyConnection = New Data.SqlClient.SqlConnection(strTestConnectionString)

            Try
                MyConnection.Open()
                MyConnection.Close()
                CheckSQLConnection = True

            Catch ex As Exception
                CheckSQLConnection = False
            End Try

        End If

    End Function


    ''' <summary>
    ''' Web mode builds a throwaway proxy for the URL in strTestConnectionString and reports its
    ''' IsOperational after Discover. SQL mode opens and closes a connection with that string. Any
    ''' exception, and any other strDatabaseType, returns False.
    ''' </summary>
    Public Function CheckSQLConnection(ByVal strTestConnectionString As String, ByVal strDatabaseType As String) As Boolean
        Dim MyConnection As SqlConnection
        Dim test As JalnoRex.WebSVC

        CheckSQLConnection = False

        If strDatabaseType = "WEBSERVICE" Then
            test = New JalnoRex.WebSVC()

            Try
                test = New JalnoRex.WebSVC()
                test.Url = strTestConnectionString
                test.Discover()
                CheckSQLConnection = False
                If Not IsNothing(test) Then
                    If test.IsOperational Then
                        CheckSQLConnection = True
                    End If
                End If

            Catch ex As Exception
                CheckSQLConnection = False
            End Try

            test = Nothing

        ElseIf strDatabaseType = "SQLSERVER" Then
            MyConnection = New Data.SqlClient.SqlConnection(strTestConnectionString)

            Try
                MyConnection.Open()
                MyConnection.Close()
                CheckSQLConnection = True

            Catch ex As Exception
                CheckSQLConnection = False
            End Try

        End If


    End Function


#End Region

#Region "SQL Functions"
    ' -------------------------------------------------------------------------
    ' ObjectExists(strObjectType, strObjectName, blnConnectToLive)
    ' Purpose: This function takes a database object TYPE and NAME and 
    '          determines whether such an object exists or not.
    ' -------------------------------------------------------------------------
    Public Function ObjectExists(ByVal strObjectType As String, ByVal strObjectName As String, Optional blnConnectToLive As Boolean = False) As Boolean
        Dim blnReturnValue As Boolean = False
        Dim dsRes As DataSet = Nothing
        Dim strQuery As String

        Try
            ' -- Check the Query --
            strQuery = "SELECT Type_Desc, Name FROM sys.objects WHERE Type_Desc = '" & Strings.Replace(strObjectType, "'", "''") & "' AND Name = '" & Strings.Replace(strObjectName, "'", "''") & "'"

            ' -- Execute the Query --
            CreateSQLConnection(blnConnectToLive)
            ' Doubling single quotes keeps each name inside its string literal, so O'Brien becomes
            ' 'O''Brien'. The connection is opened for this one query and closed afterwards.
            ' Because CloseSQLConnection closes the shared connection, or drops the web proxy, a
            ' caller that already had one open must reopen it.
            dsRes = GetDataSet(strQuery, "Results", blnConnectToLive)
            CloseSQLConnection()

            ' GetDataSet returns Nothing when the SQL query fails, which counts as not found, as
            ' does any exception.
            If Not IsNothing(dsRes) Then
                ' Check Results
                If dsRes.Tables("Results").Rows.Count > 0 Then
                    blnReturnValue = True
                End If
            End If
        Catch ex As Exception
            blnReturnValue = False
        End Try

        Return blnReturnValue
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and returns text: "n rows affected." on success, or
    ''' "An Error occurred -  " plus the message when a failure is caught. Web mode sends the
    ''' encrypted target and statement to SetData and uses its reply as n; if the proxy is not
    ''' operational, n is empty and the result is " rows affected.". SQL mode needs oSQLConnection
    ''' to be open already.
    ''' </summary>
    Public Function ExecSQLCommand(ByVal ExecString As String, Optional ByVal DoFormatting As Boolean = True, Optional blnConnectToLive As Boolean = False) As String
        Dim strReturnValue As String = ""
        Dim strErrorMessage As String = ""

        If strDatabaseType = "WEBSERVICE" Then
            Try
                If oWebSVCDataAccess.IsOperational Then
                    strReturnValue = oWebSVCDataAccess.SetData(oCryptography.EncryptData(IIf(oConnectToLive Or blnConnectToLive, "LIVE", "STAGING")), _
                                                               oCryptography.EncryptData(ExecString))
                End If
            Catch ex As Exception
                strReturnValue = "-1"
                strErrorMessage = "An Error occurred -  " & ex.Message
                WriteToEventLog(ex.Message & vbCrLf & "ExecString= " & ExecString & ex.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")
            End Try

        ElseIf strDatabaseType = "SQLSERVER" Then
            Try
                Try
                    ' Maps backtick database prefixes to bracketed names with dbo. For example, if
                    ' strStagingDatabaseName is Stg, "`cla-staging`.Clients" becomes
                    ' "[Stg].dbo.Clients". Curly apostrophes become backticks, and NOW() becomes
                    ' GETDATE().
                    ExecString = ExecString.Replace("`cla-staging`.", "[" & strStagingDatabaseName & "].dbo.")
                    ExecString = ExecString.Replace("`cla-server`.", "[" & strLiveDatabaseName & "].dbo.")
                    ExecString = ExecString.Replace("`cla-reminders`.", "[" & strRemindersDatabaseName & "].dbo.")
                    ExecString = ExecString.Replace("’", "`")
                    ExecString = ExecString.Replace("NOW()", "GETDATE()")

                    oSQLCommand = New SqlCommand(ExecString, oSQLConnection)
                    ' A CommandTimeout of 0 lets the statement run with no time limit.
                    oSQLCommand.CommandTimeout = 0
                    strReturnValue = CStr(oSQLCommand.ExecuteNonQuery())

                Catch ex As Exception
                    Dim strTableName As String = ""
                    Dim strShortTableName As String = ""
                    Dim strQuery As String = ""

                    ' Only this error text triggers the retry. Any other error is rethrown below
                    ' to the outer handler, which logs it and returns the message.
                    If UCase(ex.Message).Contains("IDENTITY_INSERT IS SET TO OFF") Then
                        ' Retry the insert with IDENTITY_INSERT switched on for the table
                        strTableName = ExecString.Replace("INSERT INTO ", "").Trim().Replace("INSERT ", "").Trim()
                        ' The table name is the text before the first "(". For example, "INSERT
                        ' INTO [Stg].dbo.Clients (Id, Name) VALUES (...)" gives
                        ' "[Stg].dbo.Clients", and the short name "Clients" is used for the
                        ' OBJECTPROPERTY lookup. A statement with no "(" makes Substring throw,
                        ' which ends in the outer handler.
                        strTableName = strTableName.Substring(0, strTableName.IndexOf("(")).Trim()
                        strShortTableName = strTableName.Replace("[" & strStagingDatabaseName & "].dbo.", "").Replace("[" & strLiveDatabaseName & "].dbo.", "").Replace("[" & strRemindersDatabaseName & "].dbo.", "")

                        strQuery = "SELECT OBJECTPROPERTY(object_id('" & strShortTableName & "'), 'TableHasIdentity') AS HasIdentity"
                        ' Runs on the same shared connection through GetDataSet. If that query
                        ' fails, getField returns "", which takes the Else path.
                        Dim dsIdentity As DataSet = GetDataSet(strQuery, "TableHasIdentity", blnConnectToLive)

                        Try
                            If getField(dsIdentity, "HasIdentity") = "1" Then
                                ' IDENTITY_INSERT is a per-session setting, so ON, the insert and
                                ' OFF must all run on the same oSQLConnection. SQL Server allows
                                ' it ON for only one table per session, so it is switched OFF
                                ' again straight after the insert, whether that succeeds or not.
                                strQuery = "SET IDENTITY_INSERT " & strTableName & " ON"
                                oSQLCommand = New SqlCommand(strQuery, oSQLConnection)
                                oSQLCommand.ExecuteNonQuery()

                                oSQLCommand = New SqlCommand(ExecString, oSQLConnection)
                                Try
                                    strReturnValue = CStr(oSQLCommand.ExecuteNonQuery())
                                Finally
                                    strQuery = "SET IDENTITY_INSERT " & strTableName & " OFF"
                                    oSQLCommand = New SqlCommand(strQuery, oSQLConnection)
                                    oSQLCommand.ExecuteNonQuery()
                                End Try
                            Else
                                ' No identity column was reported, so the statement is run once
                                ' more unchanged.
                                oSQLCommand = New SqlCommand(ExecString, oSQLConnection)
                                strReturnValue = CStr(oSQLCommand.ExecuteNonQuery())
                            End If
                        Catch exIdentity As Exception
                            ' Wraps the failure with whatever text strQuery last held, either the
                            ' OBJECTPROPERTY query or a SET IDENTITY_INSERT query, and passes it
                            ' to the outer handler.
                            Throw New Exception(exIdentity.Message & " while executing the query '" & strQuery & "'", exIdentity.InnerException)
                        End Try
                    Else
                        Throw New Exception(ex.Message, ex.InnerException)
                    End If
                End Try

            Catch exCommand As Exception
                ' Every failure above ends here. It is logged together with the statement, and the
                ' error text replaces the row count in the returned string.
                strReturnValue = "-1"
                strErrorMessage = "An Error occurred -  " & exCommand.Message
                WriteToEventLog(exCommand.Message & vbCrLf & "ExecString= " & ExecString & exCommand.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")
            Finally
                If Not IsNothing(oSQLCommand) Then
                    oSQLCommand.Dispose()
                End If
            End Try
        End If

        ' For example, a statement that touches 3 rows returns "3 rows affected.".
        Return IIf(strErrorMessage <> "", strErrorMessage, strReturnValue & " rows affected.")
    End Function

    ''' <summary>
    ''' Runs a query and returns its rows as a table named BindingData, which the table-name
    ''' overload of getField can read. Web mode returns the service's DataSet, or an empty one when
    ''' the proxy is not operational, and lets exceptions reach the caller. SQL mode needs
    ''' oSQLConnection open; on failure it returns Nothing and stores the message in sSQLMessages,
    ''' so callers must check for Nothing.
    ''' </summary>
    Public Function GetDataSet(ByVal QueryString As String, ByVal BindingData As String, Optional blnConnectToLive As Boolean = False) As DataSet
        Dim dsReturn As New DataSet()

        If strDatabaseType = "WEBSERVICE" Then
            If oWebSVCDataAccess.IsOperational Then
                dsReturn = oWebSVCDataAccess.GetData(oCryptography.EncryptData(IIf(oConnectToLive Or blnConnectToLive, "LIVE", "STAGING")), _
                                                     oCryptography.EncryptData(QueryString), _
                                                     oCryptography.EncryptData(BindingData))
            End If

        ElseIf strDatabaseType = "SQLSERVER" Then
            Try
                QueryString = QueryString.Replace("`cla-staging`.", "[" & strStagingDatabaseName & "].dbo.")
                QueryString = QueryString.Replace("`cla-server`.", "[" & strLiveDatabaseName & "].dbo.")
                QueryString = QueryString.Replace("`cla-reminders`.", "[" & strRemindersDatabaseName & "].dbo.")
                QueryString = QueryString.Replace("NOW()", "GETDATE()")

                oSQLCommand = New SqlCommand(QueryString, oSQLConnection)
                oSQLCommand.CommandTimeout = 0
                oSQLDataAdapter = New SqlDataAdapter(oSQLCommand)
                oSQLDataAdapter.Fill(dsReturn, BindingData)
            Catch ex As Exception
                dsReturn = Nothing
                sSQLMessages = ex.Message
            Finally
                If Not IsNothing(oSQLCommand) Then
                    oSQLDataAdapter.Dispose()
                End If
                If Not IsNothing(oSQLCommand) Then
                    oSQLCommand.Dispose()
                End If
            End Try
        End If

        Return dsReturn
    End Function

    ''' <summary>
    ''' Adds a query's rows to the caller's DataSet under the table name BindingData instead of
    ''' building a new DataSet. In SQL mode, Fill creates that table or adds rows to an existing
    ''' table of the same name, updating rows that match a primary key. Web mode merges in the
    ''' returned DataSet. SQL errors return False without logging, while web errors reach the
    ''' caller.
    ''' </summary>
    Public Function AppendDataSet(ByRef dsDataset As DataSet, ByVal QueryString As String, ByVal BindingData As String, Optional blnConnectToLive As Boolean = False) As Boolean
        Dim blnReturnValue As Boolean = False

        If strDatabaseType = "WEBSERVICE" Then
            If oWebSVCDataAccess.IsOperational Then
                dsDataset.Merge(oWebSVCDataAccess.GetData(oCryptography.EncryptData(IIf(oConnectToLive Or blnConnectToLive, "LIVE", "STAGING")), _
                                          oCryptography.EncryptData(QueryString), _
                                          oCryptography.EncryptData(BindingData)))
                blnReturnValue = True
            End If

        ElseIf strDatabaseType = "SQLSERVER" Then
            Try
                QueryString = QueryString.Replace("`cla-staging`.", "[" & strStagingDatabaseName & "].dbo.")
                QueryString = QueryString.Replace("`cla-server`.", "[" & strLiveDatabaseName & "].dbo.")
                QueryString = QueryString.Replace("`cla-reminders`.", "[" & strRemindersDatabaseName & "].dbo.")
                QueryString = QueryString.Replace("NOW()", "GETDATE()")

                oSQLCommand = New SqlCommand(QueryString, oSQLConnection)
                oSQLCommand.CommandTimeout = 0
                oSQLDataAdapter = New SqlDataAdapter(oSQLCommand)
                oSQLDataAdapter.Fill(dsDataset, BindingData)
                blnReturnValue = True
            Catch ex As Exception
                blnReturnValue = False
            Finally
                If Not IsNothing(oSQLCommand) Then
                    oSQLDataAdapter.Dispose()
                End If
                If Not IsNothing(oSQLCommand) Then
                    oSQLCommand.Dispose()
                End If
            End Try
        End If

        Return blnReturnValue
    End Function


#End Region

#Region "OleDb Functions"

    ''' <summary>
    ''' Returns the provider's schema table listing tables on the shared OleDb connection, one row
    ''' per table. Any failure, including no connection having been created, returns Nothing.
    ''' </summary>
    Public Function GetOleDbTables() As DataTable
        Dim dtBase As DataTable

        Try
            dtBase = oOleDbConnection.GetSchema("Tables")
        Catch ex As Exception
            dtBase = Nothing
        End Try

        Return dtBase
    End Function

    ''' <summary>
    ''' Runs a statement on the shared OleDb connection with no time limit and without rewriting the
    ''' text. It returns the affected-row count, or -1 on any error. ExecuteNonQuery also returns -1
    ''' for statements that do not count rows, so -1 alone does not prove a failure.
    ''' </summary>
    Public Function ExecOleDbSQLCommand(ByVal ExecString As String) As Long
        Dim lngReturnValue As Long = 0

        Try
            oOleDbCommand = New OleDbCommand(ExecString, oOleDbConnection)
            oOleDbCommand.CommandTimeout = 0
            lngReturnValue = oOleDbCommand.ExecuteNonQuery()
        Catch ex As Exception
            lngReturnValue = -1
        End Try

        Return lngReturnValue
    End Function

    ''' <summary>
    ''' OleDb counterpart of GetDataSet. It fills a new DataSet table named BindingData from the
    ''' shared OleDb connection and returns Nothing on any error, without logging.
    ''' </summary>
    Public Function GetOleDbDataSet(ByVal QueryString As String, ByVal BindingData As String) As DataSet
        Dim dsReturn As New DataSet()

        Try
            oOleDbCommand = New OleDbCommand(QueryString, oOleDbConnection)
            oOleDbCommand.CommandTimeout = 0
            oOleDbDataAdapter = New OleDbDataAdapter(oOleDbCommand)
            oOleDbDataAdapter.Fill(dsReturn, BindingData)
        Catch ex As Exception
            dsReturn = Nothing
        Finally
            If Not IsNothing(oOleDbCommand) Then
                oOleDbDataAdapter.Dispose()
            End If
            If Not IsNothing(oOleDbCommand) Then
                oOleDbCommand.Dispose()
            End If
        End Try

        Return dsReturn
    End Function

    ''' <summary>
    ''' OleDb counterpart of AppendDataSet. It fills rows into the caller's DataSet under
    ''' BindingData and returns False on error.
    ''' </summary>
    Public Function AppendOleDbDataSet(ByRef dsDataset As DataSet, ByVal QueryString As String, ByVal BindingData As String) As Boolean
        Dim blnReturnValue As Boolean = False

        Try
            oOleDbCommand = New OleDbCommand(QueryString, oOleDbConnection)
            oOleDbCommand.CommandTimeout = 0
            oOleDbDataAdapter = New OleDbDataAdapter(oOleDbCommand)
            oOleDbDataAdapter.Fill(dsDataset, BindingData)
            blnReturnValue = True
        Catch ex As Exception
            blnReturnValue = False
        Finally
            If Not IsNothing(oOleDbCommand) Then
                oOleDbDataAdapter.Dispose()
            End If
            If Not IsNothing(oOleDbCommand) Then
                oOleDbCommand.Dispose()
            End If
        End Try

        Return blnReturnValue
    End Function


#End Region

#Region "Other Functions"

    ' -------------------------------------------------------------------------
    ' This function takes in a DataSet and transforms it to an XML file
    ' -------------------------------------------------------------------------
    Public Sub GenerateXMLFromDataset(ByVal strXMLFilePath As String, ByRef dsDataSet As DataSet)

        Try
            ' IgnoreSchema writes only the data, with no inline schema, so column types are not
            ' stored in the file. Errors are logged, not raised.
            dsDataSet.WriteXml(strXMLFilePath, XmlWriteMode.IgnoreSchema)
        Catch ex As Exception
            WriteToEventLog(ex.Message & vbCrLf & ex.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")
        End Try

    End Sub

    ' -------------------------------------------------------------------------
    ' Transforms a Dataset into a CSV file.
    ' -------------------------------------------------------------------------
    Public Function GenerateCSVFromDataSet(ByVal strCSVHeader As String, ByRef dsDataSet As DataSet) As String
        ' The output starts with two blank lines, then the optional header and a blank line. Next
        ' come the column names and one line per row of table 0. Every value, names included, is
        ' followed by a comma. For example, Id and Name with row 7, Ann gives "Id,Name," then
        ' "7,Ann,". A value holding a comma, a quote or a line break is written in double quotes,
        ' its quotes doubled. Any error, including a Nothing header, gives "".
        Dim strCSV As String = ""

        Try

            strCSV = strCSV & vbNewLine & vbNewLine

            ' -- Handle any altering of CSV Content --
            If strCSVHeader.Trim <> "" Then
                strCSV = strCSV & strCSVHeader.Trim & vbNewLine & vbNewLine
            End If

            For Each mycolumn As DataColumn In dsDataSet.Tables(0).Columns
                strCSV = strCSV & mycolumn.ColumnName & ","
            Next
            strCSV = strCSV & vbNewLine

            For Each mydatarow As DataRow In dsDataSet.Tables(0).Rows
                For Each mycolumn As DataColumn In dsDataSet.Tables(0).Columns
                    ' getField gives "" for DBNull and trimmed text otherwise. Boolean and Byte
                    ' columns come back as "True" or "False", so a Byte value of 0 is written as
                    ' False.
                    Dim strValue As String = getField(mydatarow, mycolumn.ColumnName)
                    If strValue.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then strValue = """" & strValue.Replace("""", """""") & """"
                    strCSV = strCSV & strValue & ","
                Next
                strCSV = strCSV & vbNewLine
            Next

        Catch ex As Exception
            WriteToEventLog(ex.Message & vbCrLf & ex.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")

            strCSV = ""
        Finally
            GenerateCSVFromDataSet = strCSV
        End Try
    End Function

    ' -------------------------------------------------------------------------
    ' Transforms a CSV file into a DataSet.
    ' The first row of the CSV file MUST contain column names, 
    ' more importantly these names MUST exist in the database table for the
    ' code to run properly.
    ' -------------------------------------------------------------------------
    Public Function GenerateDatasetFromCSV(ByVal strCSVFilePath As String) As DataSet
        Dim strFilename As String
        Dim strDirectory As String
        Dim strConnString As String
        Dim objConnection As System.Data.Odbc.OdbcConnection
        Dim ObjDataAdapter As System.Data.Odbc.OdbcDataAdapter
        Dim dtDataTable As DataTable
        Dim dsDataSet As DataSet

        Try
            ' Splits the path at the last backslash, so "C:\data\in.csv" gives directory "C:\data"
            ' and file "in.csv". A path with no backslash makes the second Substring throw, and
            ' Nothing is returned.
            strFilename = strCSVFilePath.Substring(strCSVFilePath.LastIndexOf("\") + 1)
            strDirectory = strCSVFilePath.Substring(0, strCSVFilePath.LastIndexOf("\"))

            ' The ODBC text driver treats the directory as the database and each file as a table.
            ' HDR=Yes takes the column names from the first line.
            strConnString = "Driver={Microsoft Text Driver (*.txt; *.csv)};Dbq=" & strDirectory & ";Extended Properties=""Text;HDR=Yes;FMT=Delimited"""
            objConnection = New System.Data.Odbc.OdbcConnection(strConnString)
            ObjDataAdapter = New System.Data.Odbc.OdbcDataAdapter("SELECT * FROM [" & strFilename & "]", objConnection)
            dtDataTable = New DataTable(strFilename)
            dsDataSet = New DataSet()
            ' The connection is never opened here, so Fill opens and closes it itself. The table
            ' is named after the file, so callers can find it as Tables("in.csv").
            ObjDataAdapter.Fill(dtDataTable)
            dsDataSet.Tables.Add(dtDataTable)

            Return dsDataSet
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#End Region

#Region "BLOB Functions"

    ' ---------------------------------------------------------------------------------------------------------------------
    ' This routine reads a file and writes it into a bolb column in the SQL Server.
    ' ---------------------------------------------------------------------------------------------------------------------
    Public Sub WriteBLOB(ByVal strQuery As String, ByVal strField As String, ByVal strFile As String, Optional blnConnectToLive As Boolean = False)
        ' Every "?" in the query and the field name becomes "@". For example, query "UPDATE Docs
        ' SET Data = ?Data WHERE Id = 5" with field "?Data" binds the file to @Data. The query
        ' must contain no other "?". In SQL mode the function uses its own connection. In both
        ' modes an error raises to the caller.
        Dim objFileStream As FileStream

        If strDatabaseType = "WEBSERVICE" Then
            ' Web mode reads the whole file into memory and sends nothing for an empty file.
            Dim buffer() As [Byte] = System.IO.File.ReadAllBytes(strFile)

            If buffer.Length > 0 Then
                Dim blnCreateConnection As Boolean = False

                ' A proxy is created only if none exists, and only one created here is closed
                ' afterwards, so a caller's open proxy stays in place. Creating and closing it
                ' here also sets and then clears oConnectToLive.
                If IsNothing(oWebSVCDataAccess) Then
                    CreateSQLConnection(blnConnectToLive)
                    blnCreateConnection = True
                End If

                oWebSVCDataAccess.SetBlob(oCryptography.EncryptData(IIf(oConnectToLive Or blnConnectToLive, "LIVE", "STAGING")), _
                                          oCryptography.EncryptData(strQuery), oCryptography.EncryptData(strField), buffer)

                If blnCreateConnection Then
                    CloseSQLConnection()
                End If
            End If
        ElseIf strDatabaseType = "SQLSERVER" Then
            Dim conn As SqlConnection = Nothing
            Dim command As SqlCommand = Nothing


            ' The file is opened before the Try, so a missing or locked file raises to the caller
            ' before any connection is made.
            objFileStream = New FileStream(strFile, FileMode.Open, FileAccess.Read)

            Try
                ' Open a connection

                If blnConnectToLive Then
                    conn = New SqlConnection(strLiveConnectionString)
                Else
                    conn = New SqlConnection(strStagingConnectionString)
                End If


                strQuery = strQuery.Replace("?", "@")
                strField = strField.Replace("?", "@")
                ' The same prefix rewriting as ExecSQLCommand is applied here, but NOW() is left
                ' unchanged.
                strQuery = strQuery.Replace("`cla-staging`.", "[" & strStagingDatabaseName & "].dbo.")
                strQuery = strQuery.Replace("`cla-server`.", "[" & strLiveDatabaseName & "].dbo.")
                strQuery = strQuery.Replace("`cla-reminders`.", "[" & strRemindersDatabaseName & "].dbo.")

                conn.Open()

                ' Create a command (setting a reasonable timeout)
                command = New SqlCommand(strQuery, conn)
                command.CommandTimeout = 0

                ' Create a byte array for the filestream length
                Dim blobData(0 To objFileStream.Length - 1) As Byte

                ' Read the file into a byte array
                objFileStream.Read(blobData, 0, blobData.Length)

                ' Close out the filestream
                objFileStream.Close()
                objFileStream = Nothing

                ' Set the command parameter's value 
                ' to the contents of the file
                Dim blob As New SqlParameter(strField, SqlDbType.Image, blobData.Length)
                ' The parameter is typed Image and sized to the byte count, so a 2048-byte file
                ' binds as 2048 bytes of binary data, and an empty file gives a zero-length array.
                blob.Value = blobData

                command.Parameters.Add(blob)
                ' Execute the statement
                command.ExecuteNonQuery()

            Catch ex As Exception
                ' Rethrown unchanged, after the Finally block releases the file and the
                ' connection.
                Throw
            Finally

                ' Make sure to close the filestream and the connection
                If Not IsNothing(objFileStream) Then
                    objFileStream.Close()
                    objFileStream = Nothing
                End If

                If Not IsNothing(command) Then
                    command = Nothing
                End If

                If Not IsNothing(conn) Then
                    conn.Close()
                    conn = Nothing
                End If

            End Try
        End If
    End Sub

    ' ---------------------------------------------------------------------------------------------------------------------
    ' This function reads a Blob field and writes it to a file.
    ' ---------------------------------------------------------------------------------------------------------------------
    Public Function ReadBLOB(ByVal strQuery As String, ByVal strWriteTo As String, Optional blnConnectToLive As Boolean = False) As Boolean
        ' Writes the binary value in column 0 of the query result to strWriteTo and reports
        ' whether a file was written. Web mode requests it from GetBlob with the binding name
        ' "Blob", creates and closes a proxy only if none existed, and lets errors reach the
        ' caller. SQL mode uses its own connection, leaves oSQLConnection alone, and logs errors
        ' instead of raising them.
        ReadBLOB = False

        If strDatabaseType = "WEBSERVICE" Then
            Dim blnCreateConnection As Boolean = False

            If IsNothing(oWebSVCDataAccess) Then
                CreateSQLConnection(blnConnectToLive)
                blnCreateConnection = True
            End If

            Dim blobData() As Byte

            blobData = oWebSVCDataAccess.GetBlob(oCryptography.EncryptData(IIf(oConnectToLive Or blnConnectToLive, "LIVE", "STAGING")), _
                                                oCryptography.EncryptData(strQuery), _
                                                oCryptography.EncryptData("Blob"))

            If blnCreateConnection Then
                CloseSQLConnection()
            End If

            ' WriteAllBytes creates the file or overwrites an existing one.
            System.IO.File.WriteAllBytes(strWriteTo, blobData)
            ReadBLOB = True

        ElseIf strDatabaseType = "SQLSERVER" Then
            Dim blobData() As Byte = Nothing
            Dim objFileStream As FileStream = Nothing
            Dim conn As SqlConnection = Nothing
            Dim command As SqlCommand = Nothing
            Dim reader As SqlDataReader = Nothing

            Try
                ' Open a connection
                If blnConnectToLive Then
                    conn = New SqlConnection(strLiveConnectionString)
                Else
                    conn = New SqlConnection(strStagingConnectionString)
                End If


                strQuery = strQuery.Replace("`cla-staging`.", "[" & strStagingDatabaseName & "].dbo.")
                strQuery = strQuery.Replace("`cla-server`.", "[" & strLiveDatabaseName & "].dbo.")
                strQuery = strQuery.Replace("`cla-reminders`.", "[" & strRemindersDatabaseName & "].dbo.")

                conn.Open()

                ' Create a command (setting a reasonable timeout)
                command = New SqlCommand(strQuery, conn)
                command.CommandTimeout = 0

                reader = command.ExecuteReader()

                ' Now loop through the returned rows
                ' and write the bytes out to the file

                While reader.Read()

                    ' Column 0 must be binary; a NULL fails this cast, ends the loop and is logged.
                    blobData = CType(reader(0), [Byte]())

                    ' FileMode.Create truncates the file for each row, so with several rows the
                    ' file ends up holding the last row's bytes.
                    objFileStream = New FileStream(strWriteTo, FileMode.Create)

                    objFileStream.Write(blobData, 0, blobData.Length)

                    objFileStream.Close()
                    objFileStream = Nothing
                    ' Set only once a row has been written, so a query that returns no rows gives
                    ' False and leaves the file as it was.
                    ReadBLOB = True

                End While

            Catch ex As Exception
                WriteToEventLog(ex.Message & vbCrLf & ex.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")
            Finally

                ' Make sure to close the filestream, reader and the connection
                If Not IsNothing(objFileStream) Then
                    objFileStream.Close()
                    objFileStream = Nothing
                End If

                If Not IsNothing(reader) Then
                    reader.Close()
                    reader = Nothing
                End If

                If Not IsNothing(command) Then
                    command = Nothing
                End If

                If Not IsNothing(conn) Then
                    conn.Close()
                    conn = Nothing
                End If

            End Try
        End If

    End Function

#End Region

#Region "Get Field for DataSet & Datarow"

    ' -------------------------------------------------------------------------
    ' For getField functions here --
    ' -------------------------------------------------------------------------
    Public Function getField(ByRef ds As DataSet, ByVal field As String) As String

        ' Reads the named column of row 0 of table 0 as trimmed text. DBNull, a missing table, row
        ' or column, or a failed conversion all give "". Boolean and Byte columns go back through
        ' CBool, so True stays "True" and a Byte of 1 becomes "True".
        Try
            If (ds.Tables(0).Rows(0).Item(field) Is DBNull.Value) Then
                getField = ""
            Else
                getField = CStr(ds.Tables(0).Rows(0).Item(field)).Trim()
                If ds.Tables(0).Columns(field).DataType Is GetType(Boolean) Or ds.Tables(0).Columns(field).DataType Is GetType(Byte) Then
                    getField = CBool(getField)
                End If
            End If
        Catch e As Exception
            getField = ""
        End Try
    End Function

    ''' <summary>
    ''' Same as the row-0 overload but reads row rw. An index past the last row gives "".
    ''' </summary>
    Public Function getField(ByRef ds As DataSet, ByVal rw As Integer, ByVal field As String) As String
        Try
            If (ds.Tables(0).Rows(rw).Item(field) Is DBNull.Value) Then
                getField = ""
            Else
                getField = CStr(ds.Tables(0).Rows(rw).Item(field)).Trim()
                If ds.Tables(0).Columns(field).DataType Is GetType(Boolean) Or ds.Tables(0).Columns(field).DataType Is GetType(Byte) Then
                    getField = CBool(getField)
                End If
            End If
        Catch e As Exception
            getField = ""
        End Try
    End Function

    ''' <summary>
    ''' Reads from the table named tb instead of table 0, such as a BindingData name passed to
    ''' GetDataSet.
    ''' </summary>
    Public Function getField(ByRef ds As DataSet, ByVal tb As String, ByVal rw As Integer, ByVal field As String) As String
        Try
            If (ds.Tables(tb).Rows(rw).Item(field) Is DBNull.Value) Then
                getField = ""
            Else
                getField = CStr(ds.Tables(tb).Rows(rw).Item(field)).Trim()
                If ds.Tables(tb).Columns(field).DataType Is GetType(Boolean) Or ds.Tables(tb).Columns(field).DataType Is GetType(Byte) Then
                    getField = CBool(getField)
                End If
            End If
        Catch e As Exception
            getField = ""
        End Try
    End Function

    ''' <summary>
    ''' DataRow version that looks up the column by name. A blank name gives "" before any lookup.
    ''' </summary>
    Public Function getField(ByRef mydatarow As DataRow, ByVal field As String) As String
        Try
            If field.Trim() = "" Then
                getField = ""
            ElseIf mydatarow.Item(field) Is DBNull.Value Then
                getField = ""
            Else
                getField = CStr(mydatarow.Item(field)).Trim()
                If mydatarow.Table.Columns(field).DataType Is GetType(Boolean) Or mydatarow.Table.Columns(field).DataType Is GetType(Byte) Then
                    getField = CBool(getField)
                End If
            End If
        Catch e As Exception
            getField = ""
        End Try
    End Function

    ''' <summary>
    ''' DataRow version that looks up the column by position. A position outside the columns gives
    ''' "".
    ''' </summary>
    Public Function getField(ByRef mydatarow As DataRow, ByVal field As Integer) As String
        Try
            If mydatarow.Item(field) Is DBNull.Value Then
                getField = ""
            Else
                getField = CStr(mydatarow.Item(field)).Trim()
                If mydatarow.Table.Columns(field).DataType Is GetType(Boolean) Or mydatarow.Table.Columns(field).DataType Is GetType(Byte) Then
                    getField = CBool(getField)
                End If
            End If
        Catch e As Exception
            getField = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 for DBNull, non-numeric text, a missing column or a value outside Integer range.
    ''' CInt rounds halves to the even number, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Public Function getField_Integer(ByRef mydatarow As DataRow, ByVal field As String) As Integer
        Try
            If mydatarow.Item(field) Is DBNull.Value Then
                getField_Integer = 0
            Else
                If Not IsNumeric(mydatarow.Item(field)) Then
                    getField_Integer = 0
                Else
                    getField_Integer = CInt(mydatarow.Item(field))
                End If
            End If
        Catch e As Exception
            getField_Integer = 0
        End Try
    End Function

    ''' <summary>
    ''' Same rules as the name overload, with the column chosen by position.
    ''' </summary>
    Public Function getField_Integer(ByRef mydatarow As DataRow, ByVal field As Integer) As Integer
        Try
            If mydatarow.Item(field) Is DBNull.Value Then
                getField_Integer = 0
            Else
                If Not IsNumeric(mydatarow.Item(field)) Then
                    getField_Integer = 0
                Else
                    getField_Integer = CInt(mydatarow.Item(field))
                End If
            End If
        Catch e As Exception
            getField_Integer = 0
        End Try
    End Function

    ''' <summary>
    ''' CDate("") cannot convert, so DBNull or a non-date value throws here, and the Catch returns
    ''' the date parsed from "1900/01/01", as a missing column does. A date value is returned as it
    ''' is.
    ''' </summary>
    Public Function getField_Date(ByRef mydatarow As DataRow, ByVal field As String) As Date
        Try
            If mydatarow.Item(field) Is DBNull.Value Then
                getField_Date = CDate("")
            Else
                If Not IsDate(mydatarow.Item(field)) Then
                    getField_Date = CDate("")
                Else
                    getField_Date = mydatarow.Item(field)
                End If
            End If
        Catch e As Exception
            getField_Date = CDate("1900/01/01")
        End Try
    End Function

    ''' <summary>
    ''' CBool gives False for 0, True for any other number, reads "True" or "False" text, and throws
    ''' on other text. DBNull, errors and missing columns all give False.
    ''' </summary>
    Public Function getField_Boolean(ByRef mydatarow As DataRow, ByVal field As String) As Boolean
        Try
            If mydatarow.Item(field) Is DBNull.Value Then
                getField_Boolean = False
            Else
                getField_Boolean = CBool(mydatarow.Item(field))
            End If
        Catch e As Exception
            getField_Boolean = False
        End Try
    End Function

#End Region

#Region "Toolkit Functions"

    ''' <summary>
    ''' Works like the SQL branch of CreateSQLConnection but takes the live and staging strings from
    ''' the caller and ignores strDatabaseType. It replaces the shared oSQLConnection used by every
    ''' SQL-mode query method.
    ''' </summary>
    Public Function CreateSQLConnectionToolkit(ByVal strLiveConstring As String, ByVal strStagingConstring As String, Optional blnConnToLive As Boolean = False) As Boolean
        Dim blnReturnvalue As Boolean = False

        If Not IsNothing(oSQLConnection) Then
            If oSQLConnection.State = ConnectionState.Open Then
                oSQLConnection.Close()
            End If
        End If

        Try
            If blnConnToLive Then
                oSQLConnection = New SqlConnection(strLiveConstring)
            Else
                oSQLConnection = New SqlConnection(strStagingConstring)
            End If
            oSQLConnection.Open()
            blnReturnvalue = True
        Catch ex As Exception
            WriteToEventLog("Connection Error:" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "CLA-Administration-Shared", EventLogEntryType.Error, "Application")
            blnReturnvalue = False
        End Try

        Return blnReturnvalue
    End Function

    ''' <summary>
    ''' Runs a query on the shared oSQLConnection in SQL mode whatever strDatabaseType says. It maps
    ''' the staging and live prefixes to the database names passed in, while the reminders prefix
    ''' still uses strRemindersDatabaseName. Errors return Nothing and set sSQLMessages, as in
    ''' GetDataSet.
    ''' </summary>
    Public Function GetToolkittDataSet(ByVal QueryString As String, ByVal BindingData As String, ByVal strLiveDBName As String, ByVal strStagingDBName As String, Optional blnConnectToLive As Boolean = False) As DataSet
        Dim dsReturn As New DataSet()

        Try
            QueryString = QueryString.Replace("`cla-staging`.", "[" & strStagingDBName & "].dbo.")
            QueryString = QueryString.Replace("`cla-server`.", "[" & strLiveDBName & "].dbo.")
            QueryString = QueryString.Replace("`cla-reminders`.", "[" & strRemindersDatabaseName & "].dbo.")
            QueryString = QueryString.Replace("NOW()", "GETDATE()")

            oSQLCommand = New SqlCommand(QueryString, oSQLConnection)
            oSQLCommand.CommandTimeout = 0
            oSQLDataAdapter = New SqlDataAdapter(oSQLCommand)
            oSQLDataAdapter.Fill(dsReturn, BindingData)
        Catch ex As Exception
            dsReturn = Nothing
            sSQLMessages = ex.Message
        Finally
            If Not IsNothing(oSQLCommand) Then
                oSQLDataAdapter.Dispose()
            End If
            If Not IsNothing(oSQLCommand) Then
                oSQLCommand.Dispose()
            End If
        End Try

        Return dsReturn
    End Function

#End Region

End Module
