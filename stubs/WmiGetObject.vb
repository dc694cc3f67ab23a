' Stand-in for WMI, compiled into StartUnInstall off Windows, where Visual Basic's GetObject cannot
' bind a moniker. This GetObject is bound before Interaction.GetObject: for a winmgmts: moniker it
' gives a service whose ExecQuery("SELECT * FROM Win32_Process WHERE Name = 'X'") finds this
' machine's processes named X; any other call goes on to Interaction.GetObject.
Friend Module WmiGetObject
    Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If PathName IsNot Nothing AndAlso PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Return New WmiService()
        Return Interaction.GetObject(PathName, [Class])
    End Function
End Module

Friend Class WmiService
    Public Function ExecQuery(Query As String) As List(Of Win32Process)
        Dim name = Query.Split("'"c)(1)
        Return Process.GetProcessesByName(name).Select(Function(found) New Win32Process(found)).ToList()
    End Function
End Class

Friend Class Win32Process
    Private ReadOnly running As Process

    Public Sub New(running As Process)
        Me.running = running
    End Sub

    Public Sub Terminate()
        running.Kill()
    End Sub
End Class
