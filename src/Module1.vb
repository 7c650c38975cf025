Imports Microsoft.Win32
Imports System.IO

Module Module1

    Sub Main()
        Dim InstName As String
        Dim ProductCode As String

        Dim SQLPath As String
        Dim SQLDataRoot As String
        Dim i As Integer
        Dim Key As String

        ' The whole argument string becomes the instance name, spaces included. With no arguments
        ' the default instance name is used.
        If Command() <> "" Then
            InstName = Command()
        Else
            InstName = "FastCash"
        End If

        ProductCode = RegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\" & InstName & "\Setup", "ProductCode")

        ' With no product code the instance is treated as absent, and nothing is purged or
        ' deleted.
        If Not ProductCode Is Nothing Then
            SQLPath = RegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\" & InstName & _
                               "\Setup", "SQLPath")
            SQLDataRoot = RegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\" & InstName & _
                               "\Setup", "SQLDataRoot")


            ' Quotes are stripped and then re-added so the product code reaches the utility as one
            ' argument. Wait is True, so registry deletion starts only after the utility exits.
            Shell("msizap.exe T """ & Replace(ProductCode, """", "") & """", AppWinStyle.NormalFocus, True)

            RegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server", InstName, , True)
            RegValue(RegistryHive.LocalMachine, "SYSTEM\CurrentControlSet\Services", "MSSQL$" & InstName, , True)
            RegValue(RegistryHive.LocalMachine, "SYSTEM\CurrentControlSet\Services", "SQLAgent$" & InstName, , True)

            ' Slots 1 to 999 are checked, and only the first value matching the product code is
            ' removed.
            For i = 1 To 999
                Key = "SOFTWARE\Microsoft\Microsoft SQL Server\Component Set"
                If ProductCode = RegValue(RegistryHive.LocalMachine, Key, "InstanceComponentSet." & i) Then
                    RegValue(RegistryHive.LocalMachine, Key, "InstanceComponentSet." & i, , True)
                    Exit For
                End If
            Next i

            DeleteDirectory(SQLPath)
            DeleteDirectory(SQLDataRoot)
        End If
    End Sub

    Public Function RegValue(ByVal Hive As RegistryHive, ByVal Key As String, _
      ByVal ValueName As String, Optional ByRef ErrInfo As String = "", _
      Optional ByVal DeleteKey As Boolean = False) As String
        ' Purpose   : Maintains all registry data.
        ' Inputs    : Hive         - Registry hive to use.
        '             Key          - Path according to the API functions, i.e.
        '                            everything between hive and the value name,
        '                            with regular back slashes
        '             ValueName    - Name of the value to query.
        '             DeleteKey    - If set to true, removes the specified key or value
        ' Outputs   : ErrInfo      - Returned if an error occures.
        ' Returns   : Value as a string. If the key or value isn't found, empty string is returned.

        Dim RegObj As RegistryKey
        Dim RegSubKey As RegistryKey
        Dim ErrObj As Exception

        ' Get the hive
        Select Case Hive
            Case RegistryHive.ClassesRoot
                RegObj = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                RegObj = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                RegObj = Registry.CurrentUser
            Case RegistryHive.DynData
                RegObj = Registry.DynData
            Case RegistryHive.LocalMachine
                RegObj = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                RegObj = Registry.PerformanceData
            Case RegistryHive.Users
                RegObj = Registry.Users
        End Select

        Try

            ' Get the key's value
            RegSubKey = RegObj.OpenSubKey(Key, True)

            ' Handle a missing registry entry
            If Not RegSubKey Is Nothing Then
                If DeleteKey Then
                    'Delete the key, or value if that is specified
                    Try
                        ' A name is tried as a value first. If that fails, it is removed as a
                        ' whole subkey tree.
                        RegSubKey.DeleteValue(ValueName)
                    Catch
                        RegSubKey.DeleteSubKeyTree(ValueName)
                    End Try
                Else
                    RegValue = CStr(RegSubKey.GetValue(ValueName))
                End If
            End If

        Catch ErrObj
            ' Exceptions are swallowed, so callers only see the message in ErrInfo.
            ErrInfo = ErrObj.Message           ' Return error information (if needed)
        Finally
            ' The delete path never sets a return value, so ErrInfo is always filled after a
            ' delete.
            If ErrInfo = "" And RegValue = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
            If Not RegSubKey Is Nothing Then RegSubKey.Close()
        End Try

    End Function

    Public Function DeleteDirectory(ByVal FullPath As String) As Boolean
        Try
            Dim di As New DirectoryInfo(FullPath)
            ' True deletes all contents recursively. Any failure returns False instead of
            ' throwing.
            di.Delete(True)
            Return True
        Catch
            Return False
        End Try
    End Function

End Module
