' Runs as a one-shot setup step while the form loads: it uninstalls any of six named Windows
' Installer products, adds a certificate from the Package folder to the machine root store, reads
' an install folder from the registry and puts a desktop shortcut to it, then reports completion
' and ends the program. Most stages run under On Error Resume Next and check Err afterwards,
' ending the program on failure, so a later stage runs only if the earlier ones succeeded.
' OpenSubKey and its two reflection helpers open a registry key in a chosen 32- or 64-bit view and
' return it as a managed RegistryKey.
Option Strict Off
Option Explicit On
Partial Friend Class Install
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Access masks passed as samDesired to RegOpenKeyEx in OpenSubKey, where one of them is OR'd
	''' with a RegWow64Options value.
	''' </summary>
	Private Enum RegistryRights
		
		ReadKey = 131097
		WriteKey = 131078
	End Enum
	
	
	
	''' <summary>
	''' Does all its work during load and finishes with End, so the form itself is never shown. The
	''' steps run in a fixed order: remove older products, add the certificate, locate the install
	''' folder, create the shortcut, report.
	''' </summary>
	Private Sub Install_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim pMsiObject As Object
		Dim pProduct As Object
		Dim pProductName As Object
		Dim pShortcut As Object
		Dim pDesktopPath As Object
		Dim pShortcutPath As Object
		Dim pFolderPath As Object
		Dim pShell As Object
		Dim noAdmin As Boolean
		Dim r As Microsoft.Win32.RegistryKey

		Dim EnableLUA As String

		noAdmin = False
		On Error Resume Next
		' ReadValueEx returns an empty string when the key or value is missing, so noAdmin then
		' stays False; only the exact text 1 sets it.
		EnableLUA = ReadValueEx("2", "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System", "EnableLUA")
		If EnableLUA = "1" Then noAdmin = True

		' Every later stage needs this object (msiexec, certmgr and the shortcut), so a failure to
		' create it ends the program at once.
		pShell = CreateObject("WScript.Shell")
		If Err.Number Then
			MsgBox("CreateObject ""WScript.Shell"" ERROR!! : " & Err.Description)
			End
		End If

		On Error Resume Next
		'Create the Windows Installer object.
		pMsiObject = CreateObject("WindowsInstaller.Installer")
		' If the installer object can't be created, the removal loop is skipped and setup goes on
		' to the certificate.
		If Err.Number = 0 Then
			For Each pProduct In pMsiObject.Products
				' A product whose name can't be read keeps pProductName empty and matches no name below.
				' Err is cleared after each lookup: a failed lookup (also of a product just removed) is
				' no failed removal.
				pProductName = ""
				'Delete Office Communicator 2005
				pProductName = pMsiObject.ProductInfo(pProduct, "ProductName")
				Err.Clear()
				If pProductName = "Microsoft Office Communicator 2005" Then
					On Error Resume Next
					' Waiting (True) lets each msiexec removal finish before the next lookup;
					' /Passive shows progress only and /norestart holds back any reboot.
					pShell.Run("msiexec /X" & pProduct & " /norestart /Passive", 1, True)
				End If
				' This runs for every product, matched or not; as Err is cleared after each name
				' lookup, only a failure to start msiexec ends the program here.
				If Err.Number Then
					MsgBox("Delete Error!! Office Communicator 2005 : " & Err.Description)
					pShell = Nothing
					pMsiObject = Nothing
					End
				End If

				'Delete Office Live Meeting 2007 Outlook Add-in
				pProductName = pMsiObject.ProductInfo(pProduct, "ProductName")
				Err.Clear()
				' Only this exact localized display name matches; the same add-in installed under
				' another display name is left in place.
				If pProductName = "Microsoft Office Outlook용 Microsoft 회의 추가 기능" Then
					On Error Resume Next
					'한국어
					pShell.Run("msiexec /X" & pProduct & " /norestart /Passive", 1, True)
				End If
				If Err.Number Then
					MsgBox("Delete Error!! Office Live Meeting 2007 Outlook Add-in : " & Err.Description)
					pShell = Nothing
					pMsiObject = Nothing
					End
				End If

				'Delete Office Live Meeting 2007
				pProductName = pMsiObject.ProductInfo(pProduct, "ProductName")
				Err.Clear()
				If pProductName = "Microsoft Office Live Meeting 2007" Then
					On Error Resume Next
					pShell.Run("msiexec /X" & pProduct & " /norestart /Passive", 1, True)
				End If
				If Err.Number Then
					MsgBox("Delete Error!! Office Live Meeting 2007 : " & Err.Description)
					pShell = Nothing
					pMsiObject = Nothing
					End
				End If

				'Delete Office Communicator 2007
				pProductName = pMsiObject.ProductInfo(pProduct, "ProductName")
				Err.Clear()
				If pProductName = "Microsoft Office Communicator 2007" Then
					On Error Resume Next
					pShell.Run("msiexec /X" & pProduct & " /norestart /Passive", 1, True)
				End If
				If Err.Number Then
					MsgBox("Delete Error!! Office Communicator 2007 : " & Err.Description)
					pShell = Nothing
					pMsiObject = Nothing
					End
				End If

				'Delete Office Communicator 2007 R2
				pProductName = pMsiObject.ProductInfo(pProduct, "ProductName")
				Err.Clear()
				If pProductName = "Microsoft Office Communicator 2007 R2" Then
					On Error Resume Next
					pShell.Run("msiexec /X" & pProduct & " /norestart /Passive", 1, True)
				End If
				If Err.Number Then
					MsgBox("Delete Error!! Office Communicator 2007 R2 : " & Err.Description)
					pShell = Nothing
					pMsiObject = Nothing
					End
				End If

				'Delete Microsoft Lync 2010
				pProductName = pMsiObject.ProductInfo(pProduct, "ProductName")
				Err.Clear()
				If pProductName = "Microsoft Lync 2010" Then
					On Error Resume Next
					pShell.Run("msiexec /X" & pProduct & " /norestart /Passive", 1, True)
				End If
				If Err.Number Then
					MsgBox("Delete Error!! Microsoft Lync 2010 : " & Err.Description)
					pShell = Nothing
					pMsiObject = Nothing
					End
				End If
			Next
		End If
		
		pMsiObject = Nothing
		
		On Error Resume Next
		pFolderPath = My.Application.Info.DirectoryPath
		' Adds the certificate to the local machine Root store. The quotes from Chr(34) keep paths
		' with spaces whole, vbHide hides the window, and True waits for certmgr to finish. A
		' failure to start certmgr ends the program here.
		pShell.Run(Chr(34) & pFolderPath & "\Package\certmgr.exe"" -add -c """ & pFolderPath & "\Package\Certficate.p7b"" -s -r localMachine root", vbHide, True)
		If Err.Number Then
			MsgBox("Certificate Error!! : " & Err.Description)
			End
		End If
		
		r = Nothing
		' This variable is set only on 64-bit Windows, so both registry views are tried there,
		' while 32-bit Windows uses the plain managed open.
		If Environ("ProgramFiles(x86)") <> "" Then

			r = OpenSubKey(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Office\15.0\Lync", False, RegWow64Options.KEY_WOW64_64KEY)
			' The 64-bit view is read first, and an empty InstallationDirectory there sends the
			' lookup to the 32-bit view of the same key.
			If r.GetValue("InstallationDirectory").ToString = "" Then
				r = OpenSubKey(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Office\15.0\Lync", False, RegWow64Options.KEY_WOW64_32KEY)
			End If
		Else
			r = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Lync", False)
		End If

		' A failed try of the 64-bit view above is no error once the 32-bit view is read. If no Lync
		' key or no InstallationDirectory is found, the program ends here and puts no shortcut.
		On Error Resume Next
		pFolderPath = r.GetValue("InstallationDirectory").ToString
		If Err.Number Then
			MsgBox("Lync InstallationDirectory Error!! : " & Err.Description)
			End
		End If
		
		pDesktopPath = pShell.specialfolders("desktop")
		' Hex gives the ID without leading zeros, so an ID of &H0412 compares as the text 412 and
		' picks the Korean file name.
		If Hex(GetSystemDefaultUILanguage()) = "412" Then
			pShortcutPath = pDesktopPath & "\메신저.LNK"
		Else
			pShortcutPath = pDesktopPath & "\Messenger.LNK"
		End If
		
		' CreateShortcut only builds the shortcut object. Nothing is written until Save, which
		' stores the icon and target under the folder read from the registry.
		pShortcut = pShell.CreateShortcut(pShortcutPath)
		pShortcut.IconLocation = pFolderPath & "\Lync.ico"
		pShortcut.TargetPath = pFolderPath & "\Lync.exe"
		pShortcut.Save()
		' The completion message appears only when the shortcut was saved.
		If Err.Number Then
			MsgBox("Shortcut Error!! : " & Err.Description)
			End
		End If
		pShell = Nothing
		
		' This is the same language test as for the file name, so the message matches the
		' shortcut's language.
		If Hex(GetSystemDefaultUILanguage()) = "412" Then
			MsgBox("설치가 완료되었습니다.")
		Else
			MsgBox("Installation is complete.")
		End If

		End
	End Sub
	
	''' <summary>
	''' Returns the system's default UI language ID, which is compared in hex for the shortcut name
	''' and the final message.
	''' </summary>
	Private Declare Function GetSystemDefaultUILanguage Lib "kernel32" () As Short
	
	''' <summary>
	''' Reads the whole file, drops every line matching the pattern, appends four fixed entries and
	''' writes the result back. Mode 1 opens the file for reading, and mode 2 opens it for writing,
	''' which truncates it first. There is no error handling here, so a read or write failure goes
	''' to the caller.
	''' </summary>
	Private Sub RegHostsFile(ByRef pFileName As Object)
		Dim fso As Object
		Dim pTextStream As Object
		Dim regEx As Object
		Dim strText As Object
		Dim strNewText As Object
		
		fso = CreateObject("Scripting.FileSystemObject")
		
		pTextStream = fso.OpenTextFile(pFileName, 1S)
		strText = pTextStream.ReadAll
		pTextStream.Close()
		
		regEx = CreateObject("VBScript.RegExp")
		' The dot matches any character but \n, so a CR goes with its line, but a matching last
		' line with no trailing \n is kept. Example: for the text keep\r\nX\r\n where X matches,
		' the result is keep\r\n.
		regEx.Pattern = ".*\.corp\.example.*\n"
		regEx.IgnoreCase = True
		regEx.Global = True
		strNewText = regEx.Replace(strText, "")
		
		' Each entry is preceded by CRLF, and WriteLine adds one more at the end, so the file ends
		' with a line break.
		strNewText = strNewText & vbCrLf & "10.0.13.12  lyncpool.corp.example"
		strNewText = strNewText & vbCrLf & "10.0.13.12  lync.corp.example"
		strNewText = strNewText & vbCrLf & "10.0.13.12  meet.corp.example"
		strNewText = strNewText & vbCrLf & "10.0.13.12  dialin.corp.example"
		
		pTextStream = fso.OpenTextFile(pFileName, 2S)
		pTextStream.WriteLine(strNewText)
		pTextStream.Close()
		
		fso = Nothing
		pTextStream = Nothing
	End Sub
	
	''' <summary>
	''' Deletes the files directly in the folder but leaves its subfolders and their files. Errors
	''' such as a missing folder or a locked file are swallowed: Resume Next moves on to the next
	''' file, and the final Err.Clear leaves no error for the caller. Returns Nothing.
	''' </summary>
	Function Clear_Folder(ByRef pPath As Object)
		Dim pSourceFolder As Object
		Dim pFso As Object
		Dim pFile As Object
		
		On Error Resume Next
		
		pFso = CreateObject("Scripting.FileSystemObject")
		pSourceFolder = pFso.GetFolder(pPath)
		
		For Each pFile In pSourceFolder.Files
			pFso.DeleteFile(pFile.Path)
		Next pFile
		
		pFso = Nothing
		
		If Err.Number Then
			Err.Clear()
		End If
		
	End Function
	
	''' <summary>
	''' Creates the folder only when it is missing. A failure, such as a missing parent folder, is
	''' cleared before return, so the caller gets no sign of it.
	''' </summary>
	Function Create_Folder(ByRef pPath As Object)
		Dim pFso As Object
		
		On Error Resume Next
		
		pFso = CreateObject("Scripting.FileSystemObject")
		
		If Not pFso.FolderExists(pPath) Then
			pFso.CreateFolder(pPath)
		End If
		
		pFso = Nothing
		
		If Err.Number Then
			Err.Clear()
		End If
		
	End Function
	
	''' <summary>
	''' pType 1 reads under CurrentUser, 2 reads under LocalMachine, and any other value returns an
	''' empty string. A missing key or value makes OpenSubKey or GetValue return Nothing, so the
	''' chained call throws and the empty Catch leaves the result as an empty string.
	''' </summary>
	Private Function ReadValueEx(ByVal pType As String, ByVal pKey As String, ByVal pValue As String) As String
		Dim retVal As String
		retVal = ""
		Try
			If pType = "1" Then
				retVal = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(pKey).GetValue(pValue).ToString
			ElseIf pType = "2" Then
				retVal = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(pKey).GetValue(pValue).ToString
			End If
		Catch
		End Try
		
		ReadValueEx = retVal
	End Function
''' <summary>
''' Values OR'd into the access mask in OpenSubKey to pick the registry view; None adds no flag.
''' </summary>
Enum RegWow64Options
	None = 0
	KEY_WOW64_64KEY = &H100
	KEY_WOW64_32KEY = &H200
End Enum
''' <summary>
''' Opens SubKeyName under ParentKey through RegOpenKeyEx so a view flag can be passed, then wraps
''' the raw handle as a RegistryKey. Throws if the parent is not open or the open fails, and in the
''' second case the Win32 error code is kept as the inner exception.
''' </summary>
Function OpenSubKey(ByVal ParentKey As Microsoft.Win32.RegistryKey, ByVal SubKeyName As String, ByVal Writeable As Boolean, ByVal Options As RegWow64Options) As Microsoft.Win32.RegistryKey


	Const ERROR_SUCCESS As Integer = 0

	Dim rc As Integer
	Dim samDesired As Integer
	Dim hKey As Integer

	If ParentKey Is Nothing OrElse GetRegistryKeyHandle(ParentKey).Equals(IntPtr.Zero) Then
		Throw New Exception("OpenSubKey: Parent key is not open")
	End If

	samDesired = RegistryRights.ReadKey
	' Writeable replaces the read mask rather than adding to it, so a writable key is opened with
	' the write mask alone.
	If Writeable Then samDesired = RegistryRights.WriteKey

	' Attempt to open the named subkey
	rc = RegOpenKeyEx(GetRegistryKeyHandle(ParentKey), SubKeyName, 0, samDesired Or Options, hKey)

	' 0 (ERROR_SUCCESS) is the only success code
	If Not rc = ERROR_SUCCESS Then
		Throw New Exception("OpenSubKey: Exception encountered opening key", New ComponentModel.Win32Exception(rc))
	End If

	' ownsHandle is True, so the returned key closes hKey when it is disposed or collected.
	Return PointerToRegistryKey(New IntPtr(hKey), Writeable, True)

End Function

''' <summary>
''' Reads RegistryKey's non-public hkey field by reflection and returns its raw handle.
''' DangerousGetHandle takes no reference, so the handle is valid only while RegisteryKey stays
''' open. If the running framework has no such field, field is Nothing and the GetValue call throws.
''' </summary>
Private Function GetRegistryKeyHandle(ByVal RegisteryKey As Microsoft.Win32.RegistryKey) As System.IntPtr
	Dim field As Reflection.FieldInfo
	Dim safeHandle As System.Runtime.InteropServices.SafeHandle


	Dim thisType As Type = Type.GetType("Microsoft.Win32.RegistryKey")
	field = thisType.GetField("hkey", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

	' SafeHandle for the handle for the key
	safeHandle = CType(field.GetValue(RegisteryKey), System.Runtime.InteropServices.SafeHandle)

	Return safeHandle.DangerousGetHandle

End Function


''' <summary>
''' Builds a RegistryKey around an existing handle using the non-public constructors of
''' SafeRegistryHandle (handle, ownsHandle) and RegistryKey (handle, writable). With ownsHandle True
''' the SafeRegistryHandle closes hKey when released, and with False the caller keeps that duty.
''' </summary>
Private Function PointerToRegistryKey(ByVal hKey As IntPtr, ByVal writable As Boolean, ByVal ownsHandle As Boolean) As Microsoft.Win32.RegistryKey


	' Create a new Registry key using the private constructor using the handle

	Dim SafeRegistryHandleConstructor As System.Reflection.ConstructorInfo
	Dim SafeRegistryHandleTypeArray() As Type
	Dim SafeRegistryHandle As Object
	Dim constructor As System.Reflection.ConstructorInfo
	Dim typeArray() As Type
	Dim retKey As Microsoft.Win32.RegistryKey
	Dim bindingFlags As Reflection.BindingFlags

	bindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic

	' SafeRegistryHandle is looked up in the assembly that holds
	' SafeHandleZeroOrMinusOneIsInvalid.
	Dim safeRegistryHandleType As Type = GetType(Microsoft.Win32.SafeHandles.SafeHandleZeroOrMinusOneIsInvalid).Assembly.GetType("Microsoft.Win32.SafeHandles.SafeRegistryHandle")

	SafeRegistryHandleTypeArray = New Type() {GetType(IntPtr), GetType(Boolean)}

	SafeRegistryHandleConstructor = safeRegistryHandleType.GetConstructor(bindingFlags, Nothing, SafeRegistryHandleTypeArray, Nothing)
	SafeRegistryHandle = SafeRegistryHandleConstructor.Invoke(New Object() {hKey, ownsHandle})

	typeArray = New Type() {safeRegistryHandleType, GetType(Boolean)}
	constructor = GetType(Microsoft.Win32.RegistryKey).GetConstructor(bindingFlags, Nothing, typeArray, Nothing)
	retKey = CType(constructor.Invoke(New Object() {SafeRegistryHandle, writable}), Microsoft.Win32.RegistryKey)

	Return retKey

End Function


''' <summary>
''' Auto picks the ANSI or Unicode entry point to match string marshaling. A nonzero return is a
''' Win32 error code, and phkResult receives the opened handle.
''' </summary>
Private Declare Auto Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyEx" (ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer


End Class
