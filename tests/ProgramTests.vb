Imports Xunit

' One test a job of each program, then the error paths that the programs check. Each runs the built
' programs in bin/ under the test run's X display.
Public Class ProgramTests
    ' The products the programs remove, each under a product code of the test's own.
    Shared ReadOnly Listed As New Dictionary(Of String, String) From {
        {"{c2005}", "Microsoft Office Communicator 2005"},
        {"{addin}", "Microsoft Office Outlook용 Microsoft 회의 추가 기능"},
        {"{lm2007}", "Microsoft Office Live Meeting 2007"},
        {"{c2007}", "Microsoft Office Communicator 2007"},
        {"{c2007r2}", "Microsoft Office Communicator 2007 R2"},
        {"{lync2010}", "Microsoft Lync 2010"}}
    ''' <summary>
    ''' Products that must stay installed: a later Lync, and a Communicator name that differs from a
    ''' listed one only in its last word, so removal has to match names exactly rather than by their
    ''' start.
    ''' </summary>
    Shared ReadOnly Others As New Dictionary(Of String, String) From {
        {"{lync2013}", "Microsoft Lync 2013"},
        {"{other}", "Microsoft Office Communicator 2007 R3"}}
    ''' <summary>
    ''' Install reads InstallationDirectory under this key, and the shortcut tests expect that
    ''' folder with Lync.exe and Lync.ico appended.
    ''' </summary>
    Const LyncKey = "SOFTWARE\Microsoft\Office\15.0\Lync"

    ''' <summary>
    ''' Every test that checks removal starts from the same registry, with all eight products
    ''' listed, whether they are to be removed or kept.
    ''' </summary>
    Private Shared Function WithProducts() As ProgramRun
        Dim run = New ProgramRun()
        For Each product In Listed.Concat(Others)
            run.AddProduct(product.Key, product.Value)
        Next
        Return run
    End Function

    ''' <summary>
    ''' Each inner assert carries the product code as its message, so a failure names the code that
    ''' was wrongly removed or kept.
    ''' </summary>
    Private Shared Sub AssertListedRemovedOthersKept(run As ProgramRun)
        Assert.All(Listed.Keys, Sub(code) Assert.False(run.IsInstalled(code), code))
        Assert.All(Others.Keys, Sub(code) Assert.True(run.IsInstalled(code), code))
    End Sub

    ' The program folder less one file, so that the program cannot start it.
    Private Shared Function FolderWithout(run As ProgramRun, fileName As String) As String
        ' Every other file of bin is copied, so the program still finds its neighbours except the
        ' one left out, since Shell.Run looks for a bare name in the programs' own folder first.
        Dim copy = IO.Directory.CreateDirectory(IO.Path.Combine(run.Folder, "program")).FullName
        For Each file In IO.Directory.GetFiles(ProgramRun.ProgramFolder)
            If IO.Path.GetFileName(file) <> fileName Then IO.File.Copy(file, IO.Path.Combine(copy, IO.Path.GetFileName(file)))
        Next
        Return copy
    End Function

    ' A process named name: a copy of sleep.
    Private Shared Function StartProcessNamed(run As ProgramRun, name As String) As Process
        Dim copy = IO.Path.Combine(run.Folder, name)
        IO.File.Copy("/bin/sleep", copy)
        Return Process.Start(New ProcessStartInfo(copy, "120") With {.UseShellExecute = False})
    End Function

    ' Takes Install's placeholder certificate out of Mono's machine root store; tells how many copies
    ' were there.
    Private Shared Function TakeCertificateFromRootStore() As Integer
        Dim cms = New Security.Cryptography.Pkcs.SignedCms()
        ' The certificate is the first one in the PKCS #7 package, and its raw bytes are what a
        ' store file must equal.
        cms.Decode(IO.File.ReadAllBytes(IO.Path.Combine(ProgramRun.ProgramFolder, "Package", "Certficate.p7b")))
        Dim certificate = cms.Certificates(0).RawData
        ' Store files count only when their bytes equal the certificate exactly.
        Dim found = IO.Directory.GetFiles("/usr/share/.mono/certs/Trust").Where(Function(file) IO.File.ReadAllBytes(file).SequenceEqual(certificate)).ToList()
        found.ForEach(AddressOf IO.File.Delete)
        ' Zero when absent, so a call before a run empties the store and a call after counts what
        ' the run added.
        Return found.Count
    End Function

    <Fact>
    Public Sub UnInstall_removes_exactly_the_listed_products()
        Dim run = WithProducts()
        run.Start("UnInstall.exe")
        ' Nothing fails here, so UnInstall shows no box at all.
        Assert.Empty(run.Messages)
        AssertListedRemovedOthersKept(run)
    End Sub

    <Fact>
    Public Sub StartUnInstall_on_Yes_ends_LYNC_EXE_and_runs_UnInstall()
        Dim run = WithProducts()
        Dim lync = StartProcessNamed(run, "LYNC.EXE")
        run.Start("StartUnInstall.exe")
        ' Assert.Single checks that exactly one box appeared and returns its copied text.
        Assert.Contains("Microsoft Lync messenger is running.", Assert.Single(run.Messages))
        ' Return takes the default answer, Yes, so StartUnInstall terminates the process; it is
        ' given five seconds to end.
        Assert.True(lync.WaitForExit(5000))
        AssertListedRemovedOthersKept(run)
    End Sub

    <Fact>
    Public Sub StartUnInstall_on_No_leaves_LYNC_EXE_running_and_removes_nothing()
        Dim run = WithProducts()
        Dim lync = StartProcessNamed(run, "LYNC.EXE")
        Try
            ' The Korean locale switches the message to Korean, and the key n answers No.
            run.Start("StartUnInstall.exe", lang:="ko_KR.UTF-8", answer:="n")
            Assert.Contains("Microsoft Lync 메신저가 실행 중입니다.", Assert.Single(run.Messages))
            Assert.False(lync.HasExited)
            Assert.All(Listed.Keys, Sub(code) Assert.True(run.IsInstalled(code), code))
        Finally
            ' On No the sleep copy keeps running, so it is killed here even if an assert failed.
            lync.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Install_removes_the_listed_products_adds_the_certificate_and_puts_the_shortcut()
        Dim run = WithProducts()
        run.SetMachineValue(LyncKey, "InstallationDirectory", "C:\Program Files\Office15")
        ' Clears copies left by earlier runs, so the count after Install is only what Install
        ' added.
        TakeCertificateFromRootStore()
        run.Start("Install.exe")
        Assert.Contains("Installation is complete.", Assert.Single(run.Messages))
        AssertListedRemovedOthersKept(run)
        Assert.Equal(1, TakeCertificateFromRootStore())
        ' Shortcut.Save writes the target and icon lines as given, backslashes included.
        Assert.Equal("TargetPath=C:\Program Files\Office15\Lync.exe" & vbLf & "IconLocation=C:\Program Files\Office15\Lync.ico" & vbLf, IO.File.ReadAllText(IO.Path.Combine(run.Desktop, "Messenger.LNK")))
    End Sub

    <Fact>
    Public Sub UnInstall_when_msiexec_cannot_be_started_says_so_and_removes_nothing()
        Dim run = WithProducts()
        run.Start("UnInstall.exe", programFolder:=FolderWithout(run, "msiexec.exe"))
        Assert.Contains("Delete Error!!", Assert.Single(run.Messages))
        ' Products are removed only by msiexec deleting their keys, so with it unreachable all
        ' listed ones remain.
        Assert.All(Listed.Keys, Sub(code) Assert.True(run.IsInstalled(code), code))
    End Sub

    <Fact>
    Public Sub StartUnInstall_without_UnInstall_beside_it_says_so()
        Dim run = New ProgramRun()
        run.Start("StartUnInstall.exe", programFolder:=FolderWithout(run, "UnInstall.exe"))
        Assert.Contains("StartUnInstall Error!!", Assert.Single(run.Messages))
    End Sub

    <Fact>
    Public Sub Install_in_Korean_names_the_shortcut_and_tells_the_end_in_Korean()
        Dim run = New ProgramRun()
        run.SetMachineValue(LyncKey, "InstallationDirectory", "C:\Office15")
        run.Start("Install.exe", lang:="ko_KR.UTF-8")
        ' Removes the certificate Install added, so other tests find it absent.
        TakeCertificateFromRootStore()
        Assert.Contains("설치가 완료되었습니다.", Assert.Single(run.Messages))
        ' Only the target line is checked here; the shortcut's file name itself is localized.
        Assert.StartsWith("TargetPath=C:\Office15\Lync.exe" & vbLf, IO.File.ReadAllText(IO.Path.Combine(run.Desktop, "메신저.LNK")))
    End Sub
End Class
