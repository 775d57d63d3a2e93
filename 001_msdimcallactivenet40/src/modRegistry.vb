''' <summary>
''' Reads and writes registry values by hive name ("HKEY_LOCAL_MACHINE", "HKEY_CURRENT_USER",
''' "HKEY_USERS"). A missing key or value reads as "", and a failed write gives False.
''' </summary>
Public Module modRegistry

    Private Function GetHiveKey(ByVal strHive As String) As RegistryKey
        Select Case strHive
            Case "HKEY_LOCAL_MACHINE"
                Return Registry.LocalMachine
            Case "HKEY_CURRENT_USER"
                Return Registry.CurrentUser
            Case "HKEY_USERS"
                Return Registry.Users
        End Select
        Throw New ArgumentException("Unknown registry hive: " & strHive)
    End Function

    Public Function GetRegistryKeyDataValue(ByVal strHive As String, ByVal strSubKey As String, ByVal strValueName As String) As String
        Try
            Using oKey As RegistryKey = GetHiveKey(strHive).OpenSubKey(strSubKey)
                If oKey IsNot Nothing AndAlso oKey.GetValue(strValueName) IsNot Nothing Then
                    Return CStr(oKey.GetValue(strValueName))
                End If
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Kind is "REG_SZ" (the default) or "REG_QWORD"; the key is created when it is missing.
    ''' </summary>
    Public Function SetRegistryKeyDataValue(ByVal strHive As String, ByVal strSubKey As String, ByVal strValueName As String, ByVal strValue As String, Optional ByVal strKind As String = "REG_SZ") As Boolean
        Try
            Using oKey As RegistryKey = GetHiveKey(strHive).CreateSubKey(strSubKey)
                If strKind = "REG_QWORD" Then
                    oKey.SetValue(strValueName, CLng(strValue), RegistryValueKind.QWord)
                Else
                    oKey.SetValue(strValueName, strValue, RegistryValueKind.String)
                End If
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
