' Stand-in for the COM object WScript.Shell (Windows Script Host), with the members the programs
' call: Run, SpecialFolders and CreateShortcut. CreateObject("WScript.Shell") finds it by its ProgId
' in this assembly beside the programs.
<Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class Shell

    ' Starts the program that the command line names (a quoted path, or the first word) with the
    ' rest as its arguments. Windows paths are turned into this machine's, and a bare name is looked
    ' for as .exe in the programs' own folder first. Throws when the program cannot be started.
    Public Function Run(Command As String, Optional WindowStyle As Integer = 1, Optional WaitOnReturn As Boolean = False) As Integer
        Dim commandLine = Command.Replace("\", "/").Trim()
        Dim fileName As String
        Dim arguments As String
        If commandLine.StartsWith("""") Then
            Dim closing = commandLine.IndexOf(""""c, 1)
            fileName = commandLine.Substring(1, closing - 1)
            arguments = commandLine.Substring(closing + 1).Trim()
        Else
            Dim space = commandLine.IndexOf(" "c)
            If space < 0 Then space = commandLine.Length
            fileName = commandLine.Substring(0, space)
            arguments = commandLine.Substring(space).Trim()
        End If
        If Not fileName.Contains("/") Then
            Dim own = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
            If IO.Path.GetExtension(own) = "" Then own &= ".exe"
            If IO.File.Exists(own) Then fileName = own
        End If

        Dim started = Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False})
        If Not WaitOnReturn Then Return 0
        started.WaitForExit()
        Return started.ExitCode
    End Function

    ' Only the desktop folder is asked for; it is made if this user has none yet.
    Public ReadOnly Property SpecialFolders(Name As String) As String
        Get
            Return IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)).FullName
        End Get
    End Property

    Public Function CreateShortcut(PathLink As String) As Shortcut
        Return New Shortcut With {.FullName = PathLink}
    End Function
End Class

' A shortcut file, written by Save as plain text: its target and its icon.
Public Class Shortcut
    Public Property FullName As String
    Public Property TargetPath As String
    Public Property IconLocation As String

    Public Sub Save()
        IO.File.WriteAllText(FullName.Replace("\", "/"), "TargetPath=" & TargetPath & vbLf & "IconLocation=" & IconLocation & vbLf)
    End Sub
End Class
