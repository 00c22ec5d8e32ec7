Imports Xunit

''' <summary>
''' Installer1 的三项工作；它们都改变工作目录（Mono 的公共桌面目录为空，链接落在工作目录），放在一个类中不并行运行
''' </summary>
''' <remarks></remarks>
Public Class Installer1Tests

    ''' <summary>
    ''' 建立一个空的临时目录
    ''' </summary>
    Private Function NewTempDir() As String
        ' A fresh GUID-named folder under the temp directory keeps each test's files apart from
        ' earlier runs.
        Dim vDir As String = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, Guid.NewGuid.ToString)
        My.Computer.FileSystem.CreateDirectory(vDir)
        Return vDir
    End Function

    <Fact>
    Public Sub CreateShortcut_WritesLinkWithCallersValues_AndReplacesExistingLink()
        Dim vOldDir As String = Environment.CurrentDirectory
        ' The class remarks note that Mono's common desktop folder is empty, so the link lands in
        ' the working directory, and a fresh one keeps it isolated.
        Environment.CurrentDirectory = NewTempDir()
        Try
            Dim vTargetDir As String = NewTempDir()
            Dim vExe As String = My.Computer.FileSystem.CombinePath(vTargetDir, "AutoFTA.exe")
            Dim vLinkPath As String = My.Computer.FileSystem.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), "AutoFTA.Lnk")
            Dim vInstaller As New 获取路径权限.Installer1
            ' The first call leaves a link with an old description, so the second call must
            ' replace that file rather than fail or keep the old text.
            vInstaller.CreateShortcut(vExe, "AutoFTA.Lnk", "旧说明")
            vInstaller.CreateShortcut(vExe, "AutoFTA.Lnk", "启动故障树软件AutoFTA")
            ' The expected text follows the stub's Save format: the working directory is the exe's
            ' folder, the icon is picture\AutoFTA.ico under it, and the window style is 1.
            Dim vExpected As String = "TargetPath=" & vExe & vbLf &
                "WorkingDirectory=" & vTargetDir & vbLf &
                "IconLocation=" & My.Computer.FileSystem.CombinePath(vTargetDir, "picture\AutoFTA.ico") & vbLf &
                "WindowStyle=1" & vbLf &
                "Description=启动故障树软件AutoFTA" & vbLf
            Assert.Equal(vExpected, My.Computer.FileSystem.ReadAllText(vLinkPath))
        Finally
            ' Restored even when an assertion fails, because the current directory is process-wide
            ' state.
            Environment.CurrentDirectory = vOldDir
        End Try
    End Sub

    <Fact>
    Public Sub AfterInstall_CreatesAllUsersFolder_ThenStopsInPermissionsStep()
        Dim vTargetDir As String = NewTempDir()
        My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.CombinePath(vTargetDir, "picture"))
        My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.CombinePath(vTargetDir, "help"))
        ' Removing any leftover AutoFTA folder under common application data lets the later
        ' existence check prove that this run created it.
        Dim vAllUserDir As String = My.Computer.FileSystem.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "AutoFTA")
        If My.Computer.FileSystem.DirectoryExists(vAllUserDir) Then
            My.Computer.FileSystem.DeleteDirectory(vAllUserDir, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        ' Reflection wraps the handler's failure in TargetInvocationException; the run must create
        ' the folder first and then fail with PlatformNotSupportedException inside a method named
        ' AddSecurity.
        Dim vError As Exception = Assert.Throws(Of Reflection.TargetInvocationException)(Sub() example.Program.Main(New String() {"/targetdir=" & vTargetDir}))
        Assert.True(My.Computer.FileSystem.DirectoryExists(vAllUserDir))
        Assert.IsType(Of PlatformNotSupportedException)(vError.InnerException)
        Assert.Contains("AddSecurity", vError.InnerException.StackTrace)
    End Sub

    <Fact>
    Public Sub AfterUninstall_DeletesBothLinks_AndPassesWhenNoneExists()
        Dim vOldDir As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = NewTempDir()
        Try
            Dim vLinks() As String = {"AutoFTA.Lnk", "AutoFTA动态故障树模块.Lnk"}
            For Each vLink As String In vLinks
                ' Empty files carry the two link names that the uninstall step is expected to
                ' delete.
                My.Computer.FileSystem.WriteAllText(vLink, "", False)
                Assert.True(My.Computer.FileSystem.FileExists(vLink))
            Next
            example.Program.Main(New String() {"/u"})
            For Each vLink As String In vLinks
                Assert.False(My.Computer.FileSystem.FileExists(vLink))
            Next
            ' A second uninstall with no links present must finish without throwing.
            example.Program.Main(New String() {"/u"})
        Finally
            Environment.CurrentDirectory = vOldDir
        End Try
    End Sub

End Class
