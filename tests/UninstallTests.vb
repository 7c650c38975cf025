Imports System.IO
Imports Microsoft.Win32
Imports Xunit

' The tests share the machine's registry, so they stay in one class and run one after another.
Public Class UninstallTests

    ''' <summary>
    ''' Both prefixes end in a backslash, so instance and service names are appended to them
    ''' directly.
    ''' </summary>
    Const SqlServer As String = "SOFTWARE\Microsoft\Microsoft SQL Server\"
    Const Services As String = "SYSTEM\CurrentControlSet\Services\"
    Const ComponentSet As String = SqlServer & "Component Set"

    ' Each key is closed at once: Mono writes a key to disk only when it is closed.
    Private Shared Sub Seed(ByVal Key As String, ByVal ParamArray NamesAndValues() As String)
        Using SubKey = Registry.LocalMachine.CreateSubKey(Key)
            ' Callers pass names and values in alternating pairs, so the loop steps by two; with
            ' no arguments the key is only created.
            For i = 0 To NamesAndValues.Length - 1 Step 2
                SubKey.SetValue(NamesAndValues(i), NamesAndValues(i + 1))
            Next
        End Using
    End Sub

    Private Shared Function Exists(ByVal Key As String) As Boolean
        ' OpenSubKey returns Nothing for an absent key, so this checks presence without creating
        ' the key.
        Using SubKey = Registry.LocalMachine.OpenSubKey(Key)
            Return Not SubKey Is Nothing
        End Using
    End Function

    Private Shared Function Slot(ByVal i As Integer) As Object
        ' CreateSubKey makes the Component Set key if it is absent; GetValue returns Nothing for a
        ' slot that is not set.
        Using SubKey = Registry.LocalMachine.CreateSubKey(ComponentSet)
            Return SubKey.GetValue("InstanceComponentSet." & i)
        End Using
    End Function

    ' Runs the built program as a user does, with the msizap stand-in beside it on PATH.
    Private Shared Function Run(ByVal Args As String) As Integer
        Dim Dir = AppDomain.CurrentDomain.BaseDirectory
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(Dir, "SQLUninstall.exe") & """ " & Args)
        Info.UseShellExecute = False
        Info.EnvironmentVariables("PATH") = Dir & Path.PathSeparator & Info.EnvironmentVariables("PATH")
        Using Proc = Process.Start(Info)
            Proc.WaitForExit()
            Return Proc.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub InstanceWithoutProductCodeIsLeftAlone()
        ' A fresh GUID name keeps the seeded keys from clashing with real instances.
        Dim Name = Guid.NewGuid().ToString()
        Dim SQLPath = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Name)).FullName
        Dim Keys = {Services & "MSSQL$" & Name, Services & "SQLAgent$" & Name, SqlServer & Name & "\Setup"}
        Seed(Keys(0))
        Seed(Keys(1))
        ' The Setup key gets a SQLPath but no ProductCode, which is the case this test covers.
        Seed(Keys(2), "SQLPath", SQLPath)

        ' A zero exit code is expected even though this instance is left in place.
        Assert.Equal(0, Run(Name))

        Assert.True(Directory.Exists(SQLPath))
        Directory.Delete(SQLPath)
        For Each Key In Keys
            Assert.True(Exists(Key))
            Registry.LocalMachine.DeleteSubKeyTree(Key)
        Next
        ' Seed created this parent implicitly, and it is removed only after its Setup child is
        ' gone.
        Registry.LocalMachine.DeleteSubKey(SqlServer & Name)
    End Sub

    <Fact>
    Public Sub NamedInstanceIsPurged()
        Dim Name = "Test " & Guid.NewGuid().ToString()
        Dim ProductCode = "{" & Guid.NewGuid().ToString() & "}"
        Dim SQLPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' Appending "Data" without a separator makes the data root a sibling of SQLPath, so each
        ' directory's removal is checked on its own.
        Dim SQLDataRoot = Directory.CreateDirectory(SQLPath & "Data").FullName
        Directory.CreateDirectory(Path.Combine(SQLPath, "Binn"))
        File.WriteAllText(Path.Combine(SQLPath, "Binn", "sqlservr.exe"), "")
        Dim Keys = {SqlServer & Name, Services & "MSSQL$" & Name, Services & "SQLAgent$" & Name,
                    "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & ProductCode}
        Seed(Keys(0) & "\Setup", "ProductCode", ProductCode, "SQLPath", SQLPath, "SQLDataRoot", SQLDataRoot)
        Seed(Keys(1))
        Seed(Keys(2))
        Seed(Keys(3))
        ' Three free slots in a row: another code, then this code twice.
        Dim First = 1
        ' Or evaluates all three slots on every pass. If slots 1 and 3 are taken, First moves from
        ' 1 to 2 to 3 and stops at 4, where slots 4, 5 and 6 are free.
        While Not Slot(First) Is Nothing Or Not Slot(First + 1) Is Nothing Or Not Slot(First + 2) Is Nothing
            First += 1
        End While
        Seed(ComponentSet, "InstanceComponentSet." & First, Name,
             "InstanceComponentSet." & First + 1, ProductCode, "InstanceComponentSet." & First + 2, ProductCode)

        Assert.Equal(0, Run(Name))

        For Each Key In Keys
            Assert.False(Exists(Key))
        Next
        ' Only the first slot that holds this product code is expected to be cleared; the
        ' instance-name slot and the repeated code stay.
        Assert.Equal(Name, Slot(First))
        Assert.Null(Slot(First + 1))
        Assert.Equal(ProductCode, Slot(First + 2))
        Assert.False(Directory.Exists(SQLPath))
        Assert.False(Directory.Exists(SQLDataRoot))
        ' These are the two slots the run leaves behind.
        Using SubKey = Registry.LocalMachine.OpenSubKey(ComponentSet, True)
            SubKey.DeleteValue("InstanceComponentSet." & First)
            SubKey.DeleteValue("InstanceComponentSet." & First + 2)
        End Using
    End Sub

    <Fact>
    Public Sub NoArgumentsPurgeFastCash()
        ' Only the Setup key is seeded, and Run("") is expected to remove the whole FastCash tree.
        Seed(SqlServer & "FastCash\Setup", "ProductCode", "{" & Guid.NewGuid().ToString() & "}")

        Assert.Equal(0, Run(""))

        Assert.False(Exists(SqlServer & "FastCash"))
    End Sub

End Class
