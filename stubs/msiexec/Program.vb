' Stand-in for Windows Installer's msiexec.exe, as the programs run it:
'   msiexec /X<product code> /norestart /Passive
' uninstalls the product by removing its key from where Windows lists installed products,
' HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall. Other options are passed over.
Module Program
    Const UninstallKey = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"

    Sub Main(args As String())
        For Each arg In args
            If arg.StartsWith("/X", StringComparison.OrdinalIgnoreCase) Then
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(UninstallKey & "\" & arg.Substring(2))
            End If
        Next
    End Sub
End Module
