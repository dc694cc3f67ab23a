' Runs entirely at form load to uninstall a fixed set of communication products found through
' Windows Installer, and then ends the application so the form is never shown. The WScript.Shell
' object launches msiexec, and the WindowsInstaller.Installer object supplies installed product
' codes and their names. Both COM objects are shared across the loop. A launch failure shows a
' message and terminates immediately. UnRegHostsFile is a separate helper that rewrites a text
' file without lines mentioning the sharepoint.dev domain.
Option Strict Off
Option Explicit On
Partial Friend Class UnInstall
    Inherits System.Windows.Forms.Form
    Private Sub UnInstall_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim WSHShell As Object
        Dim Product As Object
        Dim MsiObject As Object
        ' With Resume Next active, failures do not throw, so each risky call is followed by an
        ' Err.Number check; End here stops the whole application.
        On Error Resume Next
        WSHShell = CreateObject("WScript.Shell")
        If Err.Number Then
            MsgBox("CreateObject ""WScript.Shell"" ERROR!! : " & Err.Description)
            End
        End If
        Product = ""
 
        On Error Resume Next
        MsiObject = CreateObject("WindowsInstaller.Installer")

        ' If the installer object cannot be created, the loop is skipped and the application ends
        ' silently with no message.
        If Err.Number = 0 Then
            ' Products yields product codes, and ProductInfo looks up each code's "ProductName";
            ' only names equal to a Case string are uninstalled, and every other product is
            ' ignored.
            For Each Product In MsiObject.Products
                Select Case MsiObject.ProductInfo(Product, "ProductName")


                    Case "Microsoft Office Communicator 2005"
                        On Error Resume Next
                        ' Product is a product code from Products. Waiting (True) makes each
                        ' uninstall finish before the next starts. Err reports only a failure to
                        ' launch msiexec.
                        WSHShell.Run("msiexec /X" & Product & " /norestart /Passive", 1, True)

                        ' On a launch failure the COM references are released and End stops
                        ' everything, so products later in the enumeration are not attempted.
                        If Err.Number Then
                            MsgBox("Delete Error!! Office Communicator 2005 : " & Err.Description)
                            WSHShell = Nothing
                            MsiObject = Nothing
                            End
                        End If

                    ' This case follows the same launch-check-terminate steps as the others and
                    ' differs only in the matched name and message.
                    Case "Microsoft Office Outlook용 Microsoft 회의 추가 기능"
                        On Error Resume Next
                        WSHShell.Run("msiexec /X" & Product & " /norestart /Passive", 1, True)

                        If Err.Number Then
                            MsgBox("Delete Error!! Office Live Meeting 2007 Outlook Add-in : " & Err.Description)
                            WSHShell = Nothing
                            MsiObject = Nothing
                            End
                        End If

                    Case "Microsoft Office Live Meeting 2007"
                        On Error Resume Next
                        WSHShell.Run("msiexec /X" & Product & " /norestart /Passive", 1, True)

                        If Err.Number Then
                            MsgBox("Delete Error!! Office Live Meeting 2007 : " & Err.Description)
                            WSHShell = Nothing
                            MsiObject = Nothing
                            End
                        End If

                    Case "Microsoft Office Communicator 2007"
                        On Error Resume Next
                        WSHShell.Run("msiexec /X" & Product & " /norestart /Passive", 1, True)

                        If Err.Number Then
                            MsgBox("Delete Error!! Office Communicator 2007 : " & Err.Description)
                            WSHShell = Nothing
                            MsiObject = Nothing
                            End
                        End If

                    Case "Microsoft Office Communicator 2007 R2"
                        On Error Resume Next
                        WSHShell.Run("msiexec /X" & Product & " /norestart /Passive", 1, True)

                        If Err.Number Then
                            MsgBox("Delete Error!! Office Communicator 2007 : " & Err.Description)
                            WSHShell = Nothing
                            MsiObject = Nothing
                            End
                        End If

                    Case "Microsoft Lync 2010"
                        On Error Resume Next
                        WSHShell.Run("msiexec /X" & Product & " /norestart /Passive", 1, True)

                        If Err.Number Then
                            MsgBox("Delete Error!! Microsoft Lync 2010 : " & Err.Description)
                            WSHShell = Nothing
                            MsiObject = Nothing
                            End
                        End If


                End Select
            Next
            ' Released only on the success path, because the failure branches have already
            ' released it before End.
            MsiObject = Nothing
        End If

        ' The final End closes the application straight from Load, whether or not anything was
        ' uninstalled.
        WSHShell = Nothing

        End

    End Sub


    ''' <summary>
    ''' Reads the whole file, deletes matching lines, and writes the remainder back; there is no
    ''' error handling, so open or write failures reach the caller.
    ''' </summary>
    Private Sub UnRegHostsFile(ByRef pFileName As Object)
        Dim FSO As Object
        Dim TS As Object
        Dim File_Data As Object
        Dim RegExp As Object

        FSO = CreateObject("Scripting.FileSystemObject")

        TS = FSO.OpenTextFile(pFileName, 1S)

        File_Data = TS.ReadAll
        TS.Close()

        RegExp = CreateObject("VBScript.RegExp")
        ' Because "." excludes "\n", each match spans a single line, and a "\r" before "\n" is
        ' consumed too. A matching last line with no trailing "\n" is not removed.
        RegExp.Pattern = ".*\.sharepoint\.dev.*\n"
        RegExp.IgnoreCase = True
        RegExp.Global = True
        Dim New_Data As Object
        New_Data = RegExp.Replace(File_Data, "")

        ' Mode 2 opens the file for writing and truncates it. WriteLine then adds a line break
        ' after the retained text.
        TS = FSO.OpenTextFile(pFileName, 2S)

        TS.WriteLine(New_Data)
        TS.Close()

        FSO = Nothing
        TS = Nothing

    End Sub
End Class
