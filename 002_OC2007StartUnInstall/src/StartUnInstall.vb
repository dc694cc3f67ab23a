Option Strict Off
Option Explicit On
Friend Class StartUnInstall
    Inherits System.Windows.Forms.Form

    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Private Declare Function GetSystemDefaultUILanguage Lib "kernel32" () As Short

    Private Sub StartUnInstall_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim WshShell, AppPath

        Dim strComputer As Object = "."
        Dim objWMIService As Object
        Dim objItems As Object
        Dim objItem As Object
        Dim intChoice As Object

        ' With errors resumed, a failed WMI connection just skips this check, and failures inside
        ' the block are ignored.
        On Error Resume Next

        objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputer & "\root\cimv2")
        If Err.Number = 0 Then
            ' The loop never repeats, since every branch leaves through Exit While or End on the
            ' first pass.
            While (1)
                objItems = objWMIService.ExecQuery("SELECT * FROM Win32_Process WHERE Name = 'LYNC.EXE'")
                If objItems.Count <> 0 Then

                    ' A system UI language ID whose hex form is 412 selects the Korean prompt, and
                    ' any other ID gets English.
                    If Hex(GetSystemDefaultUILanguage) = "412" Then
                        intChoice = MsgBox("Microsoft Lync 메신저가 실행 중입니다. 종료해 주십시요" & vbCrLf & "종료 후 삭제를 계속하겠습니까?", MsgBoxStyle.YesNo)
                    Else
                        intChoice = MsgBox("Microsoft Lync messenger is running." & vbCrLf & "Continue the uninstallaton after a forced shutdown?", MsgBoxStyle.YesNo)
                    End If
                    If intChoice = MsgBoxResult.Yes Then
                        For Each objItem In objItems
                            Call objItem.Terminate()
                        Next
                        Sleep(3000)
                        Exit While
                    Else
                        ' Answering No ends the whole program, so the uninstaller never starts.
                        Sleep(3000)
                        End
                    End If
                Else
                    Sleep(2000)
                    Exit While
                End If
            End While
            objWMIService = Nothing

            Err.Clear()
        End If

        On Error Resume Next
        objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputer & "\root\cimv2")
        If Err.Number = 0 Then
            objItems = objWMIService.ExecQuery("SELECT * FROM Win32_Process WHERE Name = 'TABSERVICE.EXE'")
            If objItems.Count <> 0 Then
                For Each objItem In objItems
                    Call objItem.Terminate()
                Next
                Sleep(3000)
            Else
                Sleep(2000)
            End If
            objWMIService = Nothing
            Err.Clear()
        End If

        On Error Resume Next
        WshShell = CreateObject("WScript.Shell")
        If Err.Number <> 0 Then
            MsgBox("CreateObject ""WScript.Shell"" Error!! : " & Err.Description)
            End
        End If
        AppPath = My.Application.Info.DirectoryPath
        On Error Resume Next
        ' Quotes keep a path with spaces as one command, and Run is not told to wait, so End
        ' follows right after the launch.
        WshShell.Run("""" & AppPath & "\UnInstall.exe" & """")
        WshShell = Nothing
        If Err.Number Then
            MsgBox("StartUnInstall Error!! : " & Err.Description)
        End If

        End
    End Sub


    <System.STAThread()> _
    Public Shared Sub Main()
        ' Load does all the work and ends with End, so the program exits once the uninstaller is
        ' launched.
        System.Windows.Forms.Application.Run(My.Forms.StartUnInstall)
    End Sub
End Class
