' Stand-in for the COM object WindowsInstaller.Installer, with the members the programs call:
' Products and ProductInfo. It reads where Windows lists installed products, the registry key
' HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\<product code>.
<Runtime.InteropServices.ProgId("WindowsInstaller.Installer")>
Public Class Installer
    Const UninstallKey = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"

    Public ReadOnly Property Products As String()
        Get
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(UninstallKey)
                If key Is Nothing Then Return New String() {}
                Return key.GetSubKeyNames()
            End Using
        End Get
    End Property

    ' The product's name is kept in the value DisplayName; a product that is not listed has none.
    Public ReadOnly Property ProductInfo(Product As String, Attribute As String) As String
        Get
            If Attribute = "ProductName" Then Attribute = "DisplayName"
            Return CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\" & UninstallKey & "\" & Product, Attribute, Nothing))
        End Get
    End Property
End Class
