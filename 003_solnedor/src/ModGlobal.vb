' Loads program-wide settings from an encrypted key/value text file into a shared DataSet, then
' copies database-related keys into module variables and builds connection strings for the Live,
' Staging and Reminders databases. GetSettings must run first: it rebuilds the Settings table,
' records the domain, machine and user names, and then calls Get_Database_Settings, which reads
' only that table. Most helpers catch their own exceptions and either write them to the Windows
' event log through WriteToEventLog or return an empty or default value, so callers get blanks
' rather than errors. The rest of the module holds small helpers for random numbers, SQL-style
' date text, registry access and HTML font tags built from Application_Fonts rows.
Imports System.IO

Public Module ModGlobal

    ''' <summary>
    ''' Holds one table named "Settings" with Key and Value columns. GetSettings replaces it on
    ''' every call, and Get_Database_Settings reads from it.
    ''' </summary>
    Public Settings As New DataSet
    Public strParameterLines() As String

    Public intDomain_ID As Integer
    ''' <summary>
    ''' Filled by Get_Database_Settings from the intProvider_ID or CURRENTPROVIDERID key. Unlike the
    ''' string settings it is not reset first, so it keeps its old value when a reloaded file lacks
    ''' the key.
    ''' </summary>
    Public intProvider_ID As Integer
    Public intPolicy_STM_ID As Integer
    Public intQuestion_ID As Integer
    Public intResponse_ID As Integer
    Public intIs_Survey_Complete As Integer
    Public strDocument_To_Load As String
    Public strWebsite As String
    Public strEmail As String
    Public strTitle As String
    Public strIntroduction As String
    Public strConclusion As String
    Public strSnoozeCount As String
    Public strCaptureInfo As String
    Public strPolicyCriticalSnoozes As String
    Public strPolicyCriticalDateTime As String
    Public strPassword As String
    Public strResponseOptions As String
    Public boolSaveLocalCopyAllowed As Boolean
    Public strSkin_ID As String
    Public imgPDABackground As Bitmap
    Public strLast_Show_DT As String

    ''' <summary>
    ''' These identity values are stored trimmed and upper-cased by GetSettings, so comparisons
    ''' against them should use upper case.
    ''' </summary>
    Public strDomainName As String = ""
    Public strComputerName As String = ""
    Public strUserName As String = ""
    ''' <summary>
    ''' Used as the WHERE filter in Update_DB_Names, with any single quotes doubled there.
    ''' </summary>
    Public strProviderID As String = ""

    ''' <summary>
    ''' The key and seed are passed to the Simple3Des instance below as (key, seed), but to
    ''' EncryptDecryptString as (seed, key). Keep that order in mind when changing either call. The
    ''' seed is declared as a String despite its prefix.
    ''' </summary>
    Public strCryptographyKey As String = "<CRYPTOGRAPHY_KEY>"
    Public lngCryptographySeed As String = "<CRYPTOGRAPHY_SEED>"
    Public oCryptography As New Simple3Des(strCryptographyKey, lngCryptographySeed)

    ''' <summary>
    ''' The value "WEBSERVICE" makes Get_Database_Settings point all three connection strings at
    ''' strWebServiceURL.
    ''' </summary>
    Public strDatabaseType As String = ""
    ''' <summary>
    ''' The value "NTAUTHENTICATION" makes Get_Database_Settings build integrated-security
    ''' connection strings; any other value embeds the user name and password.
    ''' </summary>
    Public strDatabaseAuthentication As String = ""
    Public strWebServiceURL As String = ""

    ''' <summary>
    ''' Get_Database_Settings rebuilds each connection string after reading the file, so a
    ''' strLiveConnectionString line in the file is overwritten. The port and "Instant" credential
    ''' fields are read but do not appear in the built strings.
    ''' </summary>
    Public strLiveConnectionString As String = ""
    Public strLiveDatabaseServer As String = ""
    Public strLiveDatabasePort As String = ""
    Public strLiveDatabaseName As String = ""
    Public strLiveDatabaseUserName As String = ""
    Public strLiveDatabasePassword As String = ""
    Public strLiveDatabaseInstantUserName As String = ""
    Public strLiveDatabaseInstantPassword As String = ""

    Public strStagingConnectionString As String = ""
    Public strStagingDatabaseServer As String = ""
    Public strStagingDatabasePort As String = ""
    Public strStagingDatabaseName As String = ""
    Public strStagingDatabaseUserName As String = ""
    Public strStagingDatabasePassword As String = ""
    Public strStagingDatabaseInstantUserName As String = ""
    Public strStagingDatabaseInstantPassword As String = ""

    Public strRemindersConnectionString As String = ""
    Public strRemindersDatabaseServer As String = ""
    Public strRemindersDatabasePort As String = ""
    Public strRemindersDatabaseName As String = ""
    Public strRemindersDatabaseUserName As String = ""
    Public strRemindersDatabasePassword As String = ""
    Public strRemindersDatabaseInstantUserName As String = ""
    Public strRemindersDatabaseInstantPassword As String = ""

    'Collection to store Fonts '
    Public oInstalledFonts As System.Drawing.Text.FontCollection = New System.Drawing.Text.InstalledFontCollection
    Public oPrivateFonts As System.Drawing.Text.FontCollection = New System.Drawing.Text.PrivateFontCollection

    ''' <summary>
    ''' With no argument, the file path is Settings.ini beside the executable, or a fixed
    ''' machine-wide path when that file does not exist. The fallback path is not checked. A missing
    ''' file makes ReadEncryptedTextFile log the error and return "", which leaves the table with
    ''' zero rows.
    ''' </summary>
    Public Sub GetSettings(Optional strSettingsFilePath As String = "")
        Try

            ' A fresh DataSet on every call keeps a reload from appending duplicate rows to the
            ' previous settings.
            Settings = New DataSet

            'Add and configure settings table '
            Settings.Tables.Add("Settings")
            Settings.Tables("Settings").Columns.Add("Key")
            Settings.Tables("Settings").Columns.Add("Value")

            If strSettingsFilePath = "" Then
                strSettingsFilePath = ApplicationPath() & "\Settings.ini"
                If Not File.Exists(strSettingsFilePath) Then
                    strSettingsFilePath = "C:\ProgramData\RalviDor\Settings.ini"
                End If
            End If

            'Open and load settings ini file into system settings (Old school settings file from the win ini/winsock days) '
            Dim strLines() As String
            ' The text is split on carriage return only. With CRLF files, the line feed stays at
            ' the start of the next piece and is removed by the Trim below.
            strLines = ReadEncryptedTextFile(strSettingsFilePath).Split(vbCr)
            Dim strLine As String
            For Each strLine In strLines
                strLine = strLine.Trim
                ' '>' is tested before '=', and both splits keep at most two parts. For example,
                ' "A>b=c" gives key "A" and value "b=c", while "A=b>c" gives key "A=b" and value
                ' "c". Lines with neither character, such as blanks or section headers, are
                ' skipped. Duplicate keys are all added as separate rows.
                If strLine.Contains(">") Then
                    Dim strParameters() As String = strLine.Split({">"c}, 2)
                    strParameters(0) = strParameters(0).Trim
                    strParameters(1) = strParameters(1).Trim
                    Settings.Tables("Settings").Rows.Add(strParameters)
                ElseIf strLine.Contains("=") Then
                    Dim strParameters() As String = strLine.Split({"="c}, 2)
                    strParameters(0) = strParameters(0).Trim
                    strParameters(1) = strParameters(1).Trim
                    Settings.Tables("Settings").Rows.Add(strParameters)
                End If
            Next

            ' GetDomainID has no Try of its own, so a WMI failure jumps to the Catch below. That
            ' skips the machine and user names and Get_Database_Settings, but leaves the loaded
            ' table in place.
            strDomainName = UCase(Trim(GetDomainID()))
            strComputerName = UCase(Trim(GetMachineID()))
            strUserName = UCase(Trim(GetUserID()))

            ' Must come after the table is filled, because it reads only
            ' Settings.Tables("Settings").
            Get_Database_Settings()

        Catch ex As Exception
            WriteToEventLog(ex.Message & vbNewLine & ex.StackTrace, My.Application.Info.AssemblyName, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the folder of the running assembly, or "" on failure. In that case GetSettings looks
    ''' for "\Settings.ini".
    ''' </summary>
    Public Function ApplicationPath() As String
        Dim strApplicationPath As String = ""
        Try
            strApplicationPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Catch ex As Exception
            strApplicationPath = ""
        End Try
        Return strApplicationPath
    End Function

    ''' <summary>
    ''' Reads the whole file and passes it to EncryptDecryptString with the seed first and the key
    ''' second. Any read or decrypt error is logged and yields "", which callers treat as an empty
    ''' file.
    ''' </summary>
    Public Function ReadEncryptedTextFile(strFilePath As String) As String
        Dim strFileContents As String = ""
        Try
            Dim CypherText As String = File.ReadAllText(strFilePath)
            strFileContents = EncryptDecryptString(CypherText, lngCryptographySeed, strCryptographyKey)
        Catch ex As Exception
            WriteToEventLog(ex.Message & vbNewLine & ex.StackTrace, My.Application.Info.AssemblyName, EventLogEntryType.Error)
        End Try
        Return strFileContents
    End Function

    ''' <summary>
    ''' Asks WMI for Win32_ComputerSystem and takes the Domain of the first item only. ".local" is
    ''' removed from the result; for example, "CORP.local" becomes "CORP". When the remaining name
    ''' equals the machine name in a case-insensitive comparison, the machine is treated as not
    ''' joined to a domain and "WORKGROUP" is returned.
    ''' </summary>
    Public Function GetDomainID() As String
        Dim strMachineID As Object = ""
        Dim strDomainName As Object = ""
        Dim objCol As Object = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\cimv2").ExecQuery("SELECT * FROM Win32_ComputerSystem")
        If objCol.Count > 0 Then
            For Each objitem As Object In objCol
                strDomainName = objitem.Domain
                Exit For
            Next
        End If
        strDomainName = Replace(CStr(strDomainName), ".local", "")
        strMachineID = GetMachineID()
        If UCase(strDomainName) = UCase(strMachineID) Then
            strDomainName = "WORKGROUP"
        End If
        Return CStr(strDomainName)
    End Function

    ''' <summary>
    ''' Returns "" instead of throwing if the machine name cannot be read.
    ''' </summary>
    Public Function GetMachineID() As String
        Dim strMachineName As String = ""
        Try
            strMachineName = Environment.MachineName
        Catch ex As Exception
        End Try
        Return strMachineName
    End Function

    ''' <summary>
    ''' Returns "" instead of throwing if the user name cannot be read.
    ''' </summary>
    Public Function GetUserID() As String
        Dim strNTUser As String = ""
        Try
            strNTUser = Environment.UserName
        Catch ex As Exception
        End Try
        Return strNTUser
    End Function

    ''' <summary>
    ''' Resets every database and password variable to "" first, so a reload never keeps values from
    ''' a previous file. Rows are then matched against two accepted spellings of each key: the
    ''' variable name or an upper-case alias. Rows whose keys match neither are ignored.
    ''' </summary>
    Public Sub Get_Database_Settings()
        Try

            'Database Variables '
            strDatabaseType = ""
            strWebServiceURL = ""
            strDatabaseAuthentication = ""

            strLiveConnectionString = ""
            strLiveDatabaseServer = ""
            strLiveDatabasePort = ""
            strLiveDatabaseName = ""
            strLiveDatabaseUserName = ""
            strLiveDatabasePassword = ""
            strLiveDatabaseInstantUserName = ""
            strLiveDatabaseInstantPassword = ""

            strStagingConnectionString = ""
            strStagingDatabaseServer = ""
            strStagingDatabasePort = ""
            strStagingDatabaseName = ""
            strStagingDatabaseUserName = ""
            strStagingDatabasePassword = ""
            strStagingDatabaseInstantUserName = ""
            strStagingDatabaseInstantPassword = ""

            strRemindersConnectionString = ""
            strRemindersDatabaseServer = ""
            strRemindersDatabasePort = ""
            strRemindersDatabaseName = ""
            strRemindersDatabaseUserName = ""
            strRemindersDatabasePassword = ""
            strRemindersDatabaseInstantUserName = ""
            strRemindersDatabaseInstantPassword = ""

            'Provider Variables '
            strPassword = ""

            Dim objRow As DataRow
            ' Rows are visited in file order and each match overwrites the variable. When a key
            ' appears twice, the later line wins.
            For Each objRow In Settings.Tables("Settings").Rows

                ' Establish database settings '
                If CStr(objRow("Key")) = "strDatabaseType" OrElse CStr(objRow("Key")) = "DATABASE_TYPE" Then
                    strDatabaseType = getField(objRow, "Value")

                ElseIf CStr(objRow("Key")) = "strWebServiceURL" OrElse CStr(objRow("Key")) = "WEBSERVICE_URL" Then
                    strWebServiceURL = getField(objRow, "Value")

                ElseIf CStr(objRow("Key")) = "strDatabaseAuthentication" OrElse CStr(objRow("Key")) = "DATABASE_AUTHENTICATION" Then
                    strDatabaseAuthentication = getField(objRow, "Value")


                ElseIf CStr(objRow("Key")) = "strLiveConnectionString" Then
                    strLiveConnectionString = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strLiveDatabaseServer" OrElse CStr(objRow("Key")) = "SERVER_LIVE" Then
                    strLiveDatabaseServer = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strLiveDatabasePort" OrElse CStr(objRow("Key")) = "PORT_LIVE" Then
                    strLiveDatabasePort = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strLiveDatabaseName" OrElse CStr(objRow("Key")) = "DATABASE_LIVE" Then
                    strLiveDatabaseName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strLiveDatabaseUserName" OrElse CStr(objRow("Key")) = "UID_LIVE" Then
                    strLiveDatabaseUserName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strLiveDatabasePassword" OrElse CStr(objRow("Key")) = "PWD_LIVE" Then
                    strLiveDatabasePassword = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strLiveDatabaseInstantUserName" OrElse CStr(objRow("Key")) = "UID_INSTANT_LIVE" Then
                    strLiveDatabaseInstantUserName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strLiveDatabaseInstantPassword" OrElse CStr(objRow("Key")) = "PWD_INSTANT_LIVE" Then
                    strLiveDatabaseInstantPassword = getField(objRow, "Value")


                ElseIf CStr(objRow("Key")) = "strStagingConnectionString" Then
                    strStagingConnectionString = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strStagingDatabaseServer" OrElse CStr(objRow("Key")) = "SERVER_STAGING" Then
                    strStagingDatabaseServer = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strStagingDatabasePort" OrElse CStr(objRow("Key")) = "PORT_STAGING" Then
                    strStagingDatabasePort = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strStagingDatabaseName" OrElse CStr(objRow("Key")) = "DATABASE_STAGING" Then
                    strStagingDatabaseName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strStagingDatabaseUserName" OrElse CStr(objRow("Key")) = "UID_STAGING" Then
                    strStagingDatabaseUserName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strStagingDatabasePassword" OrElse CStr(objRow("Key")) = "PWD_STAGING" Then
                    strStagingDatabasePassword = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strStagingDatabaseInstantUserName" OrElse CStr(objRow("Key")) = "UID_INSTANT_STAGING" Then
                    strStagingDatabaseInstantUserName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strStagingDatabaseInstantPassword" OrElse CStr(objRow("Key")) = "PWD_INSTANT_STAGING" Then
                    strStagingDatabaseInstantPassword = getField(objRow, "Value")

                ElseIf CStr(objRow("Key")) = "strRemindersConnectionString" Then
                    strRemindersConnectionString = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strRemindersDatabaseServer" OrElse CStr(objRow("Key")) = "SERVER_REMINDERS" Then
                    strRemindersDatabaseServer = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strRemindersDatabasePort" OrElse CStr(objRow("Key")) = "PORT_REMINDERS" Then
                    strRemindersDatabasePort = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strRemindersDatabaseName" OrElse CStr(objRow("Key")) = "DATABASE_REMINDERS" Then
                    strRemindersDatabaseName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strRemindersDatabaseUserName" OrElse CStr(objRow("Key")) = "UID_REMINDERS" Then
                    strRemindersDatabaseUserName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strRemindersDatabasePassword" OrElse CStr(objRow("Key")) = "PWD_REMINDERS" Then
                    strRemindersDatabasePassword = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strRemindersDatabaseInstantUserName" OrElse CStr(objRow("Key")) = "UID_INSTANT_REMINDERS" Then
                    strRemindersDatabaseInstantUserName = getField(objRow, "Value")
                ElseIf CStr(objRow("Key")) = "strRemindersDatabaseInstantPassword" OrElse CStr(objRow("Key")) = "PWD_INSTANT_REMINDERS" Then
                    strRemindersDatabaseInstantPassword = getField(objRow, "Value")

                ' Provider information '
                ElseIf CStr(objRow("Key")) = "intProvider_ID" OrElse CStr(objRow("Key")) = "CURRENTPROVIDERID" Then
                    ' CInt throws on a non-numeric value. That exits the loop into the Catch, so
                    ' later rows are not read and the connection strings below are not rebuilt.
                    intProvider_ID = CInt(getField(objRow, "Value"))

                End If

            Next

            ' In web-service mode all three "connection strings" hold the same URL, and the
            ' server, name and credential fields are ignored.
            If strDatabaseType = "WEBSERVICE" Then
                strLiveConnectionString = strWebServiceURL
                strStagingConnectionString = strWebServiceURL
                strRemindersConnectionString = strWebServiceURL

            Else
                ' For example, server "SQL1" and database "Live" give
                ' "Server=SQL1;Database=Live;Pooling=False;Integrated Security=SSPI;..." with no
                ' user or password. Pooling is turned off in both forms, so each connection opens
                ' a new session.
                If strDatabaseAuthentication = "NTAUTHENTICATION" Then
                    strLiveConnectionString = "Server=" & strLiveDatabaseServer & ";Database=" & strLiveDatabaseName & ";Pooling=False;Integrated Security=SSPI;Persist Security Info=False;Trusted_Connection=Yes;"
                    strStagingConnectionString = "Server=" & strStagingDatabaseServer & ";Database=" & strStagingDatabaseName & ";Pooling=False;Integrated Security=SSPI;Persist Security Info=False;Trusted_Connection=Yes;"
                    strRemindersConnectionString = "Server=" & strRemindersDatabaseServer & ";Database=" & strRemindersDatabaseName & ";Pooling=False;Integrated Security=SSPI;Persist Security Info=False;Trusted_Connection=Yes;"
                Else
                    ' The user name and password are inserted as-is into the string. A value
                    ' containing ';' would therefore split into an extra connection-string
                    ' keyword.
                    strLiveConnectionString = "Server=" & strLiveDatabaseServer & ";User ID=" & strLiveDatabaseUserName & ";Password=" & strLiveDatabasePassword & ";Database=" & strLiveDatabaseName & ";Pooling=False;"
                    strStagingConnectionString = "Server=" & strStagingDatabaseServer & ";User ID=" & strStagingDatabaseUserName & ";Password=" & strStagingDatabasePassword & ";Database=" & strStagingDatabaseName & ";Pooling=False;"
                    strRemindersConnectionString = "Server=" & strRemindersDatabaseServer & ";User ID=" & strRemindersDatabaseUserName & ";Password=" & strRemindersDatabasePassword & ";Database=" & strRemindersDatabaseName & ";Pooling=False;"
                End If
            End If

        Catch ex As Exception
            WriteToEventLog(ex.Message & vbNewLine & ex.StackTrace, My.Application.Info.AssemblyName, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the entry was written and False on any failure; it never throws. This lets
    ''' the module's Catch blocks call it without any risk of a second exception.
    ''' </summary>
    Public Function WriteToEventLog(ByVal Entry As String, Optional ByVal AppName As String = "CLA-Administration-Shared", Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal LogName As String = "Application") As Boolean
        Dim objEventLog As New EventLog
        Try
            '  Register the App as an Event Source
            If Not EventLog.SourceExists(AppName) Then
                EventLog.CreateEventSource(AppName, LogName)
            End If
            objEventLog.Source = AppName
            'Log the entry to the Application Log, or any other Log that the user has created for this app
            objEventLog.WriteEntry(Entry, EventType)
            Return True
        Catch Ex As Exception
            Return False
        Finally
            ' Disposed in Finally so the EventLog handle is released on both the success and
            ' failure paths.
            objEventLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a boxed Integer between the two bounds, inclusive. For example, with 1 and 6, Rnd()
    ''' is in [0,1), so 6*Rnd()+1 is in [1,7) and Int gives 1 to 6. Randomize() reseeds from the
    ''' system timer on each call.
    ''' </summary>
    Public Function GetRandomNumber(vnMinimumNumber As Integer, vnMaximumNumber As Integer) As Object
        Dim vnRandomNumber As Object = 0
        Try
            Randomize()
            vnRandomNumber = CInt(Int((vnMaximumNumber - vnMinimumNumber + 1) * Rnd() + vnMinimumNumber))
        Catch ex As Exception
            WriteToEventLog(ex.Message & vbNewLine & ex.StackTrace, My.Application.Info.AssemblyName, EventLogEntryType.Error)
        End Try
        Return vnRandomNumber
    End Function

    Public Sub Update_DB_Names()
        Try
            ' Each value has its single quotes doubled so it stays inside its SQL literal; for
            ' example, O'Brien becomes 'O''Brien'.
            Dim strSQL As String = " UPDATE Provider_Updates " & _
                " SET CLA_STAGING_DB = '" & Replace(strStagingDatabaseName, "'", "''") & "', " & _
                     "     CLA_SERVER_DB = '" & Replace(strLiveDatabaseName, "'", "''") & "', " & _
                     "     CLA_REMINDERS_DB = '" & Replace(strRemindersDatabaseName, "'", "''") & "' " & _
                " WHERE Provider_ID = '" & Replace(strProviderID, "'", "''") & "' "
            ' The same UPDATE runs over two connections, opened with False and then True. Each
            ' connection is closed before the next one opens, and an error on the first skips the
            ' second.
            CreateSQLConnection(False)
            ExecSQLCommand(strSQL, True, False)
            CloseSQLConnection()
            CreateSQLConnection(True)
            ExecSQLCommand(strSQL, True, False)
            CloseSQLConnection()
        Catch ex As Exception
            WriteToEventLog(ex.Message & vbNewLine & ex.StackTrace, My.Application.Info.AssemblyName, EventLogEntryType.Error)
        End Try
    End Sub

#Region "Registry Functions"

    ''' <summary>
    ''' Returns "" when the registry read throws, so callers cannot tell a missing value from an
    ''' empty one.
    ''' </summary>
    Public Function GetKeyDataValue(strHive As String, strAddress As String, strKey As String) As String
        Dim strValue As String
        Try

            strValue = GetRegistryKeyDataValue(strHive, strAddress, strKey)

        Catch ex As Exception
            strValue = ""
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' Returns False when the registry write throws, and otherwise whatever SetRegistryKeyDataValue
    ''' reported.
    ''' </summary>
    Public Function SetKeyDataValue(strHive As String, strAddress As String, strKey As String, strValue As String) As Boolean
        Dim blnResult As Boolean
        Try

            blnResult = SetRegistryKeyDataValue(strHive, strAddress, strKey, strValue)

        Catch ex As Exception
            blnResult = False
        End Try
        Return blnResult
    End Function

#End Region

    ''' <summary>
    ''' Produces text in the form year/month/day followed by a 24-hour time. In .NET formats "/"
    ''' stands for the current culture's date separator, so the Replace calls turn a space, '-', '.'
    ''' or '\' separator back into '/'. Returns "" on error.
    ''' </summary>
    Public Function SQL_Date_Format(dtDate As DateTime) As String
        Dim strSQLDate As String
        Try

            strSQLDate = Format(dtDate, "yyyy/MM/dd").Replace(" ", "/").Replace("-", "/").Replace(".", "/").Replace("\", "/") & " " & Format(dtDate, "HH:mm:ss")

        Catch ex As Exception
            strSQLDate = ""
        End Try
        Return strSQLDate
    End Function


    ''' <summary>
    ''' Starts from Arial, size 12, no styles, colour 0, and overrides them from the component's
    ''' Application_Fonts row. When there is no row, or any conversion throws, the result is "". The
    ''' tags are opened in the order bold, italic, underline, and GenerateDefaultFontFooter closes
    ''' them in reverse, so both must be called for the same component.
    ''' </summary>
    Public Function GenerateDefaultFontHeader(intComponent_ID As Integer, Optional blnPreviewMode As Boolean = False) As String
        Dim strHeader As String = ""
        Try

            Dim strFont_Name As String = "Arial"
            Dim strHeight As String = "12"
            Dim blnBold As Boolean = False
            Dim blnItalics As Boolean = False
            Dim blnUnderline As Boolean = False
            Dim strColor As String = "0"
            'load font information for this component'
            Dim strSQL As String = " SELECT Component_ID, " & _
                                        " Font_Name, Font_Style, Font_Size, " & _
                                        " Foreground_Color, Background_Color, " & _
                                        " Strikethrough, Underline " & _
                                   " FROM Application_Fonts " & _
                                   " WHERE Component_ID = '" & intComponent_ID & "' "
            ' This connection is opened with False, and GetDataSet is also given False.
            CreateSQLConnection(False)
            Dim objDS As DataSet = GetDataSet(strSQL, "Application_Fonts", False)
            If objDS.Tables("Application_Fonts").Rows.Count > 0 Then
                'set font name'
                Dim objFont As FontFamily
                ' A font name is accepted only if it exactly matches an installed family.
                ' Otherwise Arial stays, so the face attribute never names a font missing from
                ' this machine.
                For Each objFont In oInstalledFonts.Families
                    If objFont.Name = getField(objDS, "Font_Name") Then
                        strFont_Name = objFont.Name
                        Exit For
                    End If
                Next
                ' Only the exact texts "Bold", "Italic" and "Bold Italic" set styles; any other
                ' value, such as "Regular", leaves both off.
                If getField(objDS, "Font_Style") = "Bold" Then
                    blnBold = True
                ElseIf getField(objDS, "Font_Style") = "Italic" Then
                    blnItalics = True
                ElseIf getField(objDS, "Font_Style") = "Bold Italic" Then
                    blnBold = True
                    blnItalics = True
                End If
                If CBool(getField(objDS, "Underline")) Then
                    blnUnderline = True
                End If
                ' CLng rounds to the nearest whole number, so a stored "11.6" becomes "12", which
                ' PointSizeToHTMLFontSize maps to size 3.
                strHeight = CStr(CLng(getField(objDS, "Font_Size")))
                strColor = getField(objDS, "Foreground_Color")
                ' For example, a colour of 255 at 12 points gives <font color=#FF0000 size=3
                ' face="Arial">.
                strHeader = "<font color=" & ColorToHTML(CLng(strColor)) & " size=" & PointSizeToHTMLFontSize(CInt(strHeight)) & " face=""" & strFont_Name & """>"
                If blnBold Then strHeader = strHeader & "<strong>"
                If blnItalics Then strHeader = strHeader & "<em>"
                If blnUnderline Then strHeader = strHeader & "<u>"
            End If
        Catch ex As Exception
            strHeader = ""
        End Try
        Return strHeader
    End Function

    ''' <summary>
    ''' Repeats the header's query and style logic so the closing tags match what
    ''' GenerateDefaultFontHeader opened for the same row. It closes underline, then italic, then
    ''' bold, then the font tag, and returns "" when there is no row.
    ''' </summary>
    Public Function GenerateDefaultFontFooter(intComponent_ID As Integer, Optional blnPreviewMode As Boolean = False) As String
        Dim strFooter As String = ""
        Try

            Dim blnBold As Boolean = False
            Dim blnItalics As Boolean = False
            Dim blnUnderline As Boolean = False
            'load font information for this component'
            Dim strSQL As String = " SELECT Component_ID, " & _
                                        " Font_Name, Font_Style, Font_Size, " & _
                                        " Foreground_Color, Background_Color, " & _
                                        " Strikethrough, Underline " & _
                                   " FROM Application_Fonts " & _
                                   " WHERE Component_ID = '" & intComponent_ID & "' "
            CreateSQLConnection(False)
            Dim objDS As DataSet = GetDataSet(strSQL, "Application_Fonts", False)
            If objDS.Tables("Application_Fonts").Rows.Count > 0 Then
                'determine style'
                If getField(objDS, "Font_Style") = "Bold" Then
                    blnBold = True
                ElseIf getField(objDS, "Font_Style") = "Italic" Then
                    blnItalics = True
                ElseIf getField(objDS, "Font_Style") = "Bold Italic" Then
                    blnBold = True
                    blnItalics = True
                End If
                'determine if underline'
                If CBool(getField(objDS, "Underline")) Then
                    blnUnderline = True
                End If
                If blnUnderline Then strFooter = strFooter & "</u>"
                If blnItalics Then strFooter = strFooter & "</em>"
                If blnBold Then strFooter = strFooter & "</strong>"
                strFooter = strFooter & "</font>"
            End If
        Catch ex As Exception
            strFooter = ""
        End Try
        Return strFooter
    End Function

    ''' <summary>
    ''' Treats the value as blue-green-red byte order and swaps it into HTML's red-green-blue order.
    ''' For example, 255 gives hex "0000FF", which becomes "#FF0000", and 16711680 ("FF0000")
    ''' becomes "#0000FF". Only the first six hex digits are used, so longer values lose their low
    ''' bytes.
    ''' </summary>
    Public Function ColorToHTML(ByVal lngColor As Long) As String
        Try
            Dim sHex As String = Hex(lngColor).PadLeft(6, "0"c)
            Return "#" & sHex.Substring(4, 2) & sHex.Substring(2, 2) & sHex.Substring(0, 2)
        Catch ex As Exception
            'Return hard coded color '
            Return CStr(lngColor)
        End Try
    End Function

    ''' <summary>
    ''' Maps a point size to HTML sizes 1 to 7 in bands: below 8 is 1, 8–9 is 2, 10–13 is 3, 14–17
    ''' is 4, 18–23 is 5, 24–35 is 6, and 36 or more is 7. A negative size matches no band and
    ''' returns 0.
    ''' </summary>
    Public Function PointSizeToHTMLFontSize(ByVal intPointSize As Integer) As Integer
        Dim intHTMLFontSize As Integer
        Try
            If intPointSize >= 0 And intPointSize < 8 Then
                intHTMLFontSize = 1
            ElseIf intPointSize >= 8 And intPointSize < 10 Then
                intHTMLFontSize = 2
            ElseIf intPointSize >= 10 And intPointSize < 14 Then
                intHTMLFontSize = 3
            ElseIf intPointSize >= 14 And intPointSize < 18 Then
                intHTMLFontSize = 4
            ElseIf intPointSize >= 18 And intPointSize < 24 Then
                intHTMLFontSize = 5
            ElseIf intPointSize >= 24 And intPointSize < 36 Then
                intHTMLFontSize = 6
            ElseIf intPointSize >= 36 Then
                intHTMLFontSize = 7
            End If
        Catch ex As Exception
            'Return hard coded font size '
            intHTMLFontSize = 3
        End Try
        Return intHTMLFontSize
    End Function


End Module
