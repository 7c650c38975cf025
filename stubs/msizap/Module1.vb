' Stand-in for Windows Installer's msizap cleanup utility, which this machine lacks. Only the
' form SQLUninstall calls is served: "msizap.exe T <ProductCode>" removes that product's
' Windows Installer registration (its Uninstall key tree) from the registry.
Imports Microsoft.Win32

Module Module1

    Function Main(ByVal Args() As String) As Integer
        If Args.Length <> 2 OrElse Args(0).ToUpper() <> "T" Then
            Console.WriteLine("Usage: msizap.exe T <ProductCode>")
            Return 1
        End If

        Dim Uninstall As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", True)
        If Not Uninstall Is Nothing Then
            If Not Uninstall.OpenSubKey(Args(1)) Is Nothing Then
                Uninstall.DeleteSubKeyTree(Args(1))
                Console.WriteLine("Removed product " & Args(1))
            End If
            Uninstall.Close()
        End If
        Return 0
    End Function

End Module
