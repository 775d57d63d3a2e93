Option Explicit On

Imports System.Diagnostics
Imports Microsoft.Win32

Module ModMain
    ''' <summary>
    ''' When this flag is on, every per-user value in the check methods is read and written under
    ''' HKEY_USERS\&lt;SID&gt; instead of HKEY_CURRENT_USER. This lets a process running as another
    ''' account report for a given user.
    ''' </summary>
    Dim blnUse_Specific_UserSID As Boolean = False
    Dim strUserSID As String = ""
    Dim blnCheckForActiveCall As Boolean = False
    Dim blnCheckForDisplayPowerRequests As Boolean = False
    ''' <summary>
    ''' Entry point. Arguments can come in any order because flags are collected first and the
    ''' checks run afterwards. A check that is not named on the command line writes nothing.
    ''' </summary>
    Sub Main()
        Try
            For Each strItem As String In My.Application.CommandLineArgs
                ' Matching uses Contains, so any argument that holds this text anywhere turns the
                ' check on.
                If strItem.Contains("CheckForActiveCall") Then
                    blnCheckForActiveCall = True
                End If
                If strItem.Contains("CheckForDisplayPowerRequests") Then
                    blnCheckForDisplayPowerRequests = True
                End If
                ' SID= is matched only at the start of an argument and is case sensitive.
                If strItem.StartsWith("SID=") Then
                    Try
                        blnUse_Specific_UserSID = True
                        ' Only the text between the first and second "=" is kept. "SID=" with
                        ' nothing after it gives an empty SID while SID mode stays on.
                        strUserSID = strItem.Split("=")(1)
                    Catch ex As Exception
                        blnUse_Specific_UserSID = False
                        strUserSID = ""
                    End Try
                End If
            Next
            ' Both checks run after the whole command line is read, so a SID given after a check
            ' name still applies to that check.
            If blnCheckForActiveCall = True Then
                CheckForActiveCall()
            End If
            If blnCheckForDisplayPowerRequests = True Then
                CheckForDisplayPowerRequests()
            End If
        Catch ex As Exception
            ' Both check methods catch their own exceptions, so this block runs only for failures
            ' they do not handle. It reports "no call" in every per-user field and "no display
            ' request" on the machine side.
            If blnUse_Specific_UserSID = True Then
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM", "0", "REG_SZ")
            Else
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM", "0", "REG_SZ")
            End If

            ' A non-empty UpgradeCounter under WOW6432Node decides that DisplayPowerRequestActive
            ' goes to that branch. Otherwise it goes to the native SOFTWARE branch. The same rule
            ' appears in CheckForDisplayPowerRequests and must stay in step with it.
            If modRegistry.GetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\WOW6432Node\MSDIM\SETTINGS", "UpgradeCounter") <> "" Then
                modRegistry.SetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\WOW6432Node\MSDIM\SETTINGS", "DisplayPowerRequestActive", "0", "REG_SZ")
            Else
                modRegistry.SetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\MSDIM\SETTINGS", "DisplayPowerRequestActive", "0", "REG_SZ")
            End If
            WriteToEventLog(ex.Message & vbNewLine & ex.StackTrace, My.Application.Info.AssemblyName, EventLogEntryType.Error, "Application")
        End Try

    End Sub
    ''' <summary>
    ''' Looks for a desktop app that holds the microphone right now. The machine-wide consent store
    ''' is checked first and the user's store only if that finds nothing. The first match wins.
    ''' Found details are written to the per-user MSDIM settings, and CallActive summarises both
    ''' hives.
    ''' </summary>
    Sub CheckForActiveCall()
        ' The summary values go to the same per-user settings as the details: HKEY_USERS\<SID> in SID mode.
        Dim strSettingsHive As String = IIf(blnUse_Specific_UserSID, "HKEY_USERS", "HKEY_CURRENT_USER")
        Dim strSettingsKey As String = IIf(blnUse_Specific_UserSID, strUserSID & "\", "") & "SOFTWARE\MSDIM\SETTINGS"
        Try
            Dim blnFoundActiveAppUnderNonPackaged As Boolean = False
            Dim blnFoundActiveAppUnderNonPackaged_CU As Boolean = False
            Dim RegKey As RegistryKey = Nothing
            'Reset values before detection flow, will later be set accordingly found value for reporting purposes-----------------------------------------
            If blnUse_Specific_UserSID = True Then
                ' The per-hive flags and app details are cleared on every run so a finished call
                ' leaves no stale data. CallActive_App, its path and its initial detection time
                ' are left alone here, so the first detection time of the same app can survive
                ' across runs.
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_LastUsedTimeStart", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_LastUsedTimeStop", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_Registry_Path", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_LastUsedTimeStart", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_LastUsedTimeStop", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_Registry_Path", "", "REG_SZ")
            Else
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_LastUsedTimeStart", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_LastUsedTimeStop", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_Registry_Path", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_LastUsedTimeStart", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_LastUsedTimeStop", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_Registry_Path", "", "REG_SZ")
            End If
            ' If this key does not exist, OpenSubKey returns Nothing and the next line throws. The
            ' Catch then reports CallActive as 0.
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged")
            Dim strSubKeyNames() As String = RegKey.GetSubKeyNames()
            For Each strSubKeyName As String In strSubKeyNames
                Dim strRegPath As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName
                Dim strLastUsedTimeStart As String = modRegistry.GetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStart")
                Dim strLastUsedTimeStop As String = modRegistry.GetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop")
                ' An app counts as using the microphone when it has a start time and its stop time
                ' is still "0". The comparison is on the strings the helper returns, so any other
                ' text for an unused value does not match.
                If strLastUsedTimeStart <> "0" And strLastUsedTimeStop = "0" Then
                    If blnUse_Specific_UserSID = True Then
                        modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM", "1", "REG_SZ")
                        modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App", strSubKeyName, "REG_SZ")
                        modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_LastUsedTimeStart", strLastUsedTimeStart, "REG_SZ")
                        modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_LastUsedTimeStop", strLastUsedTimeStop, "REG_SZ")
                        modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_Registry_Path", strRegPath, "REG_SZ")
                    Else
                        modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM", "1", "REG_SZ")
                        modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App", strSubKeyName, "REG_SZ")
                        modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_LastUsedTimeStart", strLastUsedTimeStart, "REG_SZ")
                        modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_LastUsedTimeStop", strLastUsedTimeStop, "REG_SZ")
                        modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKLM_App_Registry_Path", strRegPath, "REG_SZ")
                    End If
                    'Start initial detection match logic 
                    Dim strprevKeyValue_CallActive_App_Registry_Path As String = ""
                    'Check for previous initial detection of same app not on most recent top position, get its previous detection date. 
                    'Keeps track of initial detection over extended time and multiple reboots if underlying app is detected as powerrequest and sends same top detection each time. 
                    'previous reference on top must be of same app, but not same timestamp, next app that takes over top position or after restart will update to reference accordingly.
                    If blnUse_Specific_UserSID = True Then
                        ' This is the app path stored by an earlier run. It is compared with the
                        ' current match to decide whether the initial detection time restarts.
                        strprevKeyValue_CallActive_App_Registry_Path = modRegistry.GetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Registry_Path")
                    Else
                        strprevKeyValue_CallActive_App_Registry_Path = modRegistry.GetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Registry_Path")

                    End If
                    'Set new initial detection
                    If strprevKeyValue_CallActive_App_Registry_Path = "" Or (strprevKeyValue_CallActive_App_Registry_Path <> "" And strprevKeyValue_CallActive_App_Registry_Path <> strRegPath) Then
                        ' This branch runs when nothing was stored or a different path was stored.
                        ' A new app therefore always gets a fresh initial detection time, and the
                        ' same app keeps its first one.
                        If blnUse_Specific_UserSID = True Then
                            modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App", strSubKeyName, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Registry_Path", strRegPath, "REG_SZ")
                            ' The later IsDate and DateDiff check reads this text back, so the
                            ' format must stay parseable as a date.
                            modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Initial_Detection_DT", Format(Now(), "yyyy/MM/dd HH:mm:ss"), "REG_SZ")
                        Else
                            modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App", strSubKeyName, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Registry_Path", strRegPath, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Initial_Detection_DT", Format(Now(), "yyyy/MM/dd HH:mm:ss"), "REG_SZ")
                        End If
                        '"existing initial detection" check for same app, since both identical check for difference of initial detection date to decide if new detection should be sent or only continuous detection field if used should be updated with new info
                    ElseIf strprevKeyValue_CallActive_App_Registry_Path = strRegPath Then
                        Dim strPrevCallActive_App_Initial_Detection_DT As String = ""
                        If blnUse_Specific_UserSID = True Then
                            strPrevCallActive_App_Initial_Detection_DT = modRegistry.GetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Initial_Detection_DT")
                        Else
                            ' Example of the age test below: stored at 09:00 and checked at 13:00
                            ' gives 240 minutes and triggers. Checked at 12:59 gives 239 and does
                            ' not. A value that is empty or not a date never triggers.
                            strPrevCallActive_App_Initial_Detection_DT = modRegistry.GetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Initial_Detection_DT")
                        End If
                        'Check for 4 hrs difference to an existing previously stored initial detection, if conditions are met, force reinitiation of the PowerRequest and CallActive detection scenario,  to make up for any updates that would be missed where app continuously reports PowerRequest and is running in the background but is inactive
                        If IsDate(strPrevCallActive_App_Initial_Detection_DT) = True AndAlso strPrevCallActive_App_Initial_Detection_DT <> "" AndAlso DateDiff(DateInterval.Minute, CDate(strPrevCallActive_App_Initial_Detection_DT), Now()) >= 240 Then
                            'force reset of the RT active reg detection on HKLM reg check portion of the detection logic as well as the PowerRequest detection logic
                            modRegistry.SetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop", strLastUsedTimeStart, "REG_QWORD")
                            ' Values are re-read after LastUsedTimeStop was set to the start
                            ' value. If the write took effect, Start equals Stop, no flag is
                            ' raised, and the app stops matching on later runs. The current run
                            ' still counts it as found.
                            strLastUsedTimeStart = modRegistry.GetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStart")
                            strLastUsedTimeStop = modRegistry.GetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop")
                            'If identical exit detection is set, if different do not exit, continue with generating new identical initial detection value and processing as usual, since underlying app has changed reinitiate full detection process by continuing
                            If strLastUsedTimeStart <> strLastUsedTimeStop Then
                                'only exit detection to allow for GUI update but preserved initial detection, in case app is detected as powerrequest and continuously blocking, leading to a GUI refresh without the preserved initial detection being wiped out
                                'Exit by following existing code structure with detection flow and reinitiating the detection of both the PowerReq and CallActive detection by both calling the primary detection methode on the next run, and providing  a flag to run RT active check to ensure results are detected and written to reg in case underlying app is about the leave reported RT active state. 
                                If blnUse_Specific_UserSID = True Then
                                    ' Reached only when Start and Stop still differ after the
                                    ' write. The flag asks the next run to redo both the call and
                                    ' the display request checks.
                                    modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "ForceCheckForActiveCallDisplayPowerRequest", "1", "REG_SZ") 'checkForActiveCall
                                Else
                                    modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "ForceCheckForActiveCallDisplayPowerRequest", "1", "REG_SZ") 'checkForActiveCall
                                End If
                            End If
                        End If
                    End If
                    ' Exit For means only the first matching app is reported, even if several hold
                    ' the microphone.
                    blnFoundActiveAppUnderNonPackaged = True
                    Exit For
                End If
            Next
            RegKey.Close()
            ' CallActive_HKCU stays 0 whenever the machine-wide store produced a match, because
            ' the user store is never read in that case.
            If blnFoundActiveAppUnderNonPackaged = False Then
                ' first check under HKLM, onl y check HKCU, that is accessible by the logged on user , if no result in HKLM
                ' HKCU check does not qualify for apps that run in supervised privilege as that requires admin privileges.
                If blnUse_Specific_UserSID = True Then
                    ' Under HKEY_USERS the SID is part of the subkey path. An empty SID makes this
                    ' path start with a backslash.
                    RegKey = Registry.Users.OpenSubKey(strUserSID & "\SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged")
                Else
                    RegKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged")
                End If
                Dim strSubKeyNames_CU() As String = RegKey.GetSubKeyNames()
                For Each strSubKeyName As String In strSubKeyNames_CU
                    ' This path always carries the HKEY_CURRENT_USER prefix, so the same app found
                    ' here and earlier under HKEY_LOCAL_MACHINE counts as a different path in the
                    ' initial detection check.
                    Dim strRegPath As String = "HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName
                    Dim strLastUsedTimeStart As String = ""
                    Dim strLastUsedTimeStop As String = ""
                    If blnUse_Specific_UserSID = True Then
                        strLastUsedTimeStart = modRegistry.GetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStart")
                        strLastUsedTimeStop = modRegistry.GetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop")
                    Else
                        strLastUsedTimeStart = modRegistry.GetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStart")
                        strLastUsedTimeStop = modRegistry.GetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop")
                    End If
                    ' The same rule applies as for the machine-wide store: started, and the stop
                    ' value still "0".
                    If strLastUsedTimeStart <> "0" And strLastUsedTimeStop = "0" Then
                        If blnUse_Specific_UserSID = True Then
                            modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU", "1", "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App", strSubKeyName, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_LastUsedTimeStart", strLastUsedTimeStart, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_LastUsedTimeStop", strLastUsedTimeStop, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_Registry_Path", strRegPath, "REG_SZ")
                        Else
                            modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU", "1", "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App", strSubKeyName, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_LastUsedTimeStart", strLastUsedTimeStart, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_LastUsedTimeStop", strLastUsedTimeStop, "REG_SZ")
                            modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_HKCU_App_Registry_Path", strRegPath, "REG_SZ")
                        End If
                        'Start initial detection match logic 
                        Dim strprevKeyValue_CallActive_App_Registry_Path As String

                        'Check for previous initial detection of same app not on most recent top position, get its previous detection date
                        'Keeps track of initial detection over extended time and multiple reboots if underlying app is detected as powerrequest and sends same top detection each time. 
                        'previous reference on top must be of same app, but not same timestamp, next app that takes over top position or after restart will update to reference accordingly.
                        If blnUse_Specific_UserSID = True Then
                            strprevKeyValue_CallActive_App_Registry_Path = modRegistry.GetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Registry_Path")
                        Else
                            strprevKeyValue_CallActive_App_Registry_Path = modRegistry.GetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Registry_Path")

                        End If
                        'Set new initial detection
                        If strprevKeyValue_CallActive_App_Registry_Path = "" Or (strprevKeyValue_CallActive_App_Registry_Path <> "" And strprevKeyValue_CallActive_App_Registry_Path <> strRegPath) Then
                            ' A new or different app path restarts the initial detection time,
                            ' just as in the machine-wide pass.
                            If blnUse_Specific_UserSID = True Then
                                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App", strSubKeyName, "REG_SZ")
                                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Registry_Path", strRegPath, "REG_SZ")
                                modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Initial_Detection_DT", Format(Now(), "yyyy/MM/dd HH:mm:ss"), "REG_SZ")
                            Else
                                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App", strSubKeyName, "REG_SZ")
                                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Registry_Path", strRegPath, "REG_SZ")
                                modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Initial_Detection_DT", Format(Now(), "yyyy/MM/dd HH:mm:ss"), "REG_SZ")
                            End If
                            '"existing initial detection" check for same app, since both identical check for difference of initial detection date to decide if new detection should be sent or only continuous detection field if used should be updated with new info
                        ElseIf strprevKeyValue_CallActive_App_Registry_Path = strRegPath Then
                            Dim strPrevCallActive_App_Initial_Detection_DT As String = ""
                            If blnUse_Specific_UserSID = True Then
                                strPrevCallActive_App_Initial_Detection_DT = modRegistry.GetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Initial_Detection_DT")
                            Else
                                strPrevCallActive_App_Initial_Detection_DT = modRegistry.GetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "CallActive_App_Initial_Detection_DT")
                            End If
                            'Check for 4 hrs difference to an existing previously stored initial detection, if conditions are met, force reinitiation of the PowerRequest and CallActive detection scenario to make up for any updates that would be missed where app continuously reports PowerRequest and is running in the background but is inactive
                            If IsDate(strPrevCallActive_App_Initial_Detection_DT) = True AndAlso strPrevCallActive_App_Initial_Detection_DT <> "" AndAlso DateDiff(DateInterval.Minute, CDate(strPrevCallActive_App_Initial_Detection_DT), Now()) >= 240 Then
                                'prevent accidental HKLM reg check detection, add the old timestop value to current HKLM reg to properly confirm again no active RT app present under HKLM after forcing redetection of powerrequest and CallActive detection
                                If blnUse_Specific_UserSID = True Then
                                    ' The start value is written as the stop value under the
                                    ' user's own consent store, so the app stops matching once the
                                    ' write sticks.
                                    modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop", strLastUsedTimeStart, "REG_QWORD")
                                Else
                                    modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop", strLastUsedTimeStart, "REG_QWORD")
                                End If
                                'force reset of the RT active reg detection on HKCU reg check portion of the detection logic as well as the PowerRequest detection logic
                                If blnUse_Specific_UserSID = True Then
                                    ' The values are re-read to see whether the write above took
                                    ' effect. If Start and Stop are now equal, no flag is set.
                                    strLastUsedTimeStart = modRegistry.GetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStart")
                                    strLastUsedTimeStop = modRegistry.GetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop")
                                Else
                                    strLastUsedTimeStart = modRegistry.GetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStart")
                                    strLastUsedTimeStop = modRegistry.GetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged\" & strSubKeyName, "LastUsedTimeStop")
                                End If

                                'If identical exit detection is set, if different do not exit, continue with generating new identical initial detection value and processing as usual, since underlying app has changed reinitiate full detection process by continuing
                                If strLastUsedTimeStart <> strLastUsedTimeStop Then
                                    'only exit detection to allow for GUI update but preserved initial detection, in case app is detected as powerrequest and continuously blocking, leading to a GUI refresh without the preserved initial detection being wiped out
                                    'Exit by following existing code structure with detection flow and reinitiating the detection of both the PowerRequest and CallActive detection by both calling the primary detection methode on the next run, and providing  a flag to run RT active check to ensure results are detected and written to reg in case underlying app is about the leave reported RT active state.
                                    If blnUse_Specific_UserSID = True Then
                                        ' Reached only when Start and Stop still differ after the
                                        ' write. The flag asks the next run for a full recheck.
                                        modRegistry.SetRegistryKeyDataValue("HKEY_USERS", strUserSID & "\SOFTWARE\MSDIM\SETTINGS", "ForceCheckForActiveCallDisplayPowerRequest", "1", "REG_SZ") 'checkForActiveCall
                                    Else
                                        modRegistry.SetRegistryKeyDataValue("HKEY_CURRENT_USER", "SOFTWARE\MSDIM\SETTINGS", "ForceCheckForActiveCallDisplayPowerRequest", "1", "REG_SZ") 'checkForActiveCall
                                    End If
                                End If
                            End If
                        End If
                        'End initial detection match logic
                        blnFoundActiveAppUnderNonPackaged_CU = True
                        ' Only the first matching app in the user store is reported.
                        Exit For
                    End If
                Next
                RegKey.Close()
            End If
            ' CallActive is 1 when either hive produced a match.
            If blnFoundActiveAppUnderNonPackaged = True Or blnFoundActiveAppUnderNonPackaged_CU = True Then
                modRegistry.SetRegistryKeyDataValue(strSettingsHive, strSettingsKey, "CallActive", "1", "REG_SZ")
            Else
                ' With no match, the stored app, its path and its initial detection time are
                ' cleared, so the next detection of any app starts a fresh four-hour window.
                modRegistry.SetRegistryKeyDataValue(strSettingsHive, strSettingsKey, "CallActive", "0", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue(strSettingsHive, strSettingsKey, "CallActive_App", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue(strSettingsHive, strSettingsKey, "CallActive_App_Registry_Path", "", "REG_SZ")
                modRegistry.SetRegistryKeyDataValue(strSettingsHive, strSettingsKey, "CallActive_App_Initial_Detection_DT", "", "REG_SZ")
            End If
        Catch ex As Exception
            ' Any failure in the detection flow reports CallActive as 0. The per-hive values may
            ' by then be partly reset or partly written.
            modRegistry.SetRegistryKeyDataValue(strSettingsHive, strSettingsKey, "CallActive", "0", "REG_SZ")
            WriteToEventLog(ex.Message & vbNewLine & ex.StackTrace, My.Application.Info.AssemblyName, EventLogEntryType.Error, "Application")
        End Try
    End Sub
    ''' <summary>
    ''' Runs powercfg /requests and records whether any display power request is listed. The result
    ''' goes to the machine-wide MSDIM settings as "1" or "0".
    ''' </summary>
    Sub CheckForDisplayPowerRequests()
        ' Declared outside the Try so the Catch writes whatever was known at the point of failure.
        ' A failure before parsing records "0".
        Dim strDisplayPowerRequestActive As String = "0"
        Try

            'powercfg /requests
            Dim PowerRequestDetectionProc As New Process()
            PowerRequestDetectionProc.StartInfo.CreateNoWindow = True
            PowerRequestDetectionProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            ' UseShellExecute must be False for RedirectStandardOutput to work, and it also lets
            ' CreateNoWindow take effect.
            PowerRequestDetectionProc.StartInfo.UseShellExecute = False
            PowerRequestDetectionProc.StartInfo.RedirectStandardOutput = True
            PowerRequestDetectionProc.StartInfo.FileName = "powercfg"
            PowerRequestDetectionProc.StartInfo.Arguments = "/requests"
            PowerRequestDetectionProc.Start()
            ' Output is read to the end before waiting. If the wait came first and the output
            ' filled the pipe buffer, powercfg would block on writing and WaitForExit would never
            ' return.
            Dim PowerRequestDetectionProc_Results As String = PowerRequestDetectionProc.StandardOutput.ReadToEnd()
            PowerRequestDetectionProc.WaitForExit()
            PowerRequestDetectionProc.Dispose()
            ' Only this exact text counts as "no display request". It is the DISPLAY: heading, a
            ' Windows line break, then None. Any other output counts as active, including an error
            ' message or a listing without that text.
            If PowerRequestDetectionProc_Results.Contains("DISPLAY:" & vbNewLine & "None.") = False Then
                ' means display power request is active
                strDisplayPowerRequestActive = "1"
            Else
                strDisplayPowerRequestActive = "0"
            End If
            ' This uses the same rule as the Main failure path. A non-empty UpgradeCounter under
            ' WOW6432Node selects that branch for the result.
            If modRegistry.GetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\WOW6432Node\MSDIM\SETTINGS", "UpgradeCounter") <> "" Then
                modRegistry.SetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\WOW6432Node\MSDIM\SETTINGS", "DisplayPowerRequestActive", strDisplayPowerRequestActive, "REG_SZ")
            Else
                modRegistry.SetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\MSDIM\SETTINGS", "DisplayPowerRequestActive", strDisplayPowerRequestActive, "REG_SZ")
            End If
        Catch ex As Exception
            ' The last known value is written on failure, so a failure after the output was parsed
            ' still records the parsed result.
            If modRegistry.GetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\WOW6432Node\MSDIM\SETTINGS", "UpgradeCounter") <> "" Then
                modRegistry.SetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\WOW6432Node\MSDIM\SETTINGS", "DisplayPowerRequestActive", strDisplayPowerRequestActive, "REG_SZ")
            Else
                modRegistry.SetRegistryKeyDataValue("HKEY_LOCAL_MACHINE", "SOFTWARE\MSDIM\SETTINGS", "DisplayPowerRequestActive", strDisplayPowerRequestActive, "REG_SZ")
            End If
            WriteToEventLog(ex.Message & vbNewLine & ex.StackTrace, My.Application.Info.AssemblyName, EventLogEntryType.Error, "Application")
        End Try
    End Sub
    ''' <summary>
    ''' Writes one entry to a Windows event log and returns whether it worked. Callers here always
    ''' pass the assembly name as the source, so the default name is not used by them.
    ''' </summary>
    Public Function WriteToEventLog(ByVal Entry As String, Optional ByVal AppName As String = "CLA-CallActiveDisplayPowerRequestActive", Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal LogName As String = "Application") As Boolean
        Dim objEventLog As New EventLog()

        Try
            'Register the App as an Event Source
            If Not EventLog.SourceExists(AppName) Then
                ' Creating an event source needs rights to write under HKEY_LOCAL_MACHINE. Without
                ' them this throws, the method returns False, and the entry is lost.
                EventLog.CreateEventSource(AppName, LogName)
            End If

            objEventLog.Source = AppName

            'WriteEntry is overloaded; this is one
            'of 10 different constructions available.
            objEventLog.WriteEntry(Entry, EventType)

            Return True

        Catch ex As Exception
            ' Every failure ends here, and none of the callers check the result, so a failed log
            ' write is silent.
            Return False

        Finally
            objEventLog.Dispose()
        End Try

    End Function
End Module
