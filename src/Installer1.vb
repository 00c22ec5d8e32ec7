Imports System.ComponentModel
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.AccessControl

''' <summary>
''' 自定义安装卸载过程
''' </summary>
''' <remarks></remarks>
<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

    'Installer 安装程序所必需的
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The constructor creates the component container before the installer runtime raises the
    ''' AfterInstall and AfterUninstall events that are handled below.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Installer 重写 Dispose 以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Because this call is in Finally, the base installer is disposed even if disposing
            ' the container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '注意: 以下过程是 Installer 安装程序所必需的
    '可以使用 Windows 安装程序修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#Region "仿真安装"

    ''' <summary>
    ''' 安装完毕，添加文件夹的完全控制权限，创建文件类型的关联
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Installer1_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterInstall

        ' The setup must pass a "targetdir" parameter to this custom action; without it, Item
        ' returns Nothing, ToString throws, and the install stops here.
        Dim vTargetDir As String = Context.Parameters.Item("targetdir").ToString

        '添加所有更改权限到ALLUSER路径下
        Dim ALLUSERDir As String = My.Computer.FileSystem.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "AutoFTA")
        ' The shared application-data folder gets the new access rules only when this install
        ' creates it, so a folder left by an earlier install keeps its current permissions.
        If My.Computer.FileSystem.DirectoryExists(ALLUSERDir) = False Then
            My.Computer.FileSystem.CreateDirectory(ALLUSERDir)
            AddSecurity(ALLUSERDir)
        End If
        ' The picture and help folders under the install directory get the rules on every install.
        AddSecurity(My.Computer.FileSystem.CombinePath(vTargetDir, "picture"))
        AddSecurity(My.Computer.FileSystem.CombinePath(vTargetDir, "help"))
        '创建文件类型关联
        '创建.fta文件的默认打开程序和图标关联
        Dim AutoFTAExe As String = My.Computer.FileSystem.CombinePath(vTargetDir, "AutoFTA.exe")
        ' Both extensions point at the same icon file, so the two association-and-shortcut pairs
        ' differ only in their executable.
        Dim Icopath As String = My.Computer.FileSystem.CombinePath(vTargetDir, "Picture\项目文件.ico")
        CreateAssociation(".fta", Icopath, AutoFTAExe)
        '创建桌面快捷方式
        CreateShortcut(AutoFTAExe, "AutoFTA.Lnk", "启动故障树软件AutoFTA")
        ' The executable variable is reused, so the association and shortcut below point at the
        ' second program.
        AutoFTAExe = My.Computer.FileSystem.CombinePath(vTargetDir, "AutoDFTA.exe")
        Icopath = My.Computer.FileSystem.CombinePath(vTargetDir, "Picture\项目文件.ico")
        CreateAssociation(".dfta", Icopath, AutoFTAExe)
        '创建桌面快捷方式
        CreateShortcut(AutoFTAExe, "AutoFTA动态故障树模块.Lnk", "启动AutoFTA动态故障树模块")

    End Sub

    ''' <summary>
    ''' 添加对文件和文件夹的完全控制权限
    ''' </summary>
    ''' <param name="vdir"></param>
    ''' <remarks></remarks>
    Private Sub AddSecurity(ByVal vdir As String)
        Dim FInfo As New DirectoryInfo(vdir)
        ' The whole existing ACL is read first, so SetAccessControl writes it back with the two
        ' rules added rather than replacing the other entries.
        Dim fSecurity As DirectorySecurity = FInfo.GetAccessControl(AccessControlSections.All)
        '添加具有完全控制权限的新规则
        Dim fpsEveryoneRule As New FileSystemAccessRule("Everyone", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)
        ' Both rules use ContainerInherit and ObjectInherit with no propagation limit, so files
        ' and subfolders created later inherit full control too.
        Dim fpsUsersRule As New FileSystemAccessRule("Users", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)
        Dim ModifySuccessFlag As Boolean = False
        ' Add merges a rule into an existing allow entry for the same account where possible,
        ' instead of stacking a duplicate entry.
        fSecurity.ModifyAccessRule(AccessControlModification.Add, fpsEveryoneRule, ModifySuccessFlag)
        fSecurity.ModifyAccessRule(AccessControlModification.Add, fpsUsersRule, ModifySuccessFlag)
        'Change folder permissions
        FInfo.SetAccessControl(fSecurity)
    End Sub

    ''' <summary>
    ''' 创建文件类型关联
    ''' </summary>
    ''' <param name="fileType">关联的文件类型</param>
    ''' <param name="iconPath">关联的图标位置</param>
    ''' <param name="execPath">关联的默认打开程序</param>
    ''' <remarks></remarks>
    Private Sub CreateAssociation(ByVal fileType As String, ByVal iconPath As String, ByVal execPath As String)
        Dim key As RegistryKey
        Dim keyopen As RegistryKey

        ' FileType可能的值:".fta"  ".dfta"
        Dim programName As String = fileType
        ' The open verb sits directly under the extension key, with no separate program key; for
        ' example, ".fta" becomes ".fta\shell\open\command".
        Dim fileTypeShell As String = programName & "\shell\open\command"
        '创建文件类型
        keyopen = Registry.ClassesRoot.CreateSubKey(programName)
        ' The default value is the type description shown by the shell, for example ".fta file".
        keyopen.SetValue("", fileType & " file")
        ' CreateSubKey opens a key that already exists, so a reinstall overwrites these values
        ' instead of failing.
        keyopen.Close()
        '添加默认打开程序
        keyopen = Registry.ClassesRoot.CreateSubKey(fileTypeShell)
        ' Both the executable path and %1 are quoted, so paths with spaces reach the program as
        ' single arguments; an install in C:\A B gives "C:\A B\AutoFTA.exe" "%1".
        keyopen.SetValue("", """" & execPath & """ ""%1""")
        keyopen.Close()

        '关联文件图标
        key = Registry.ClassesRoot.CreateSubKey(programName & "\DefaultIcon")
        ' The DefaultIcon value holds only the icon path.
        key.SetValue("", iconPath)
        key.Close()

    End Sub

    ''' <summary>
    ''' 创建桌面快捷方式
    ''' </summary>
    ''' <param name="vTargetExePath">快捷方式所要链接的物理路径</param>
    ''' <param name="vLinkFileName">快捷方式的名字</param>
    ''' <param name="vDescription">快捷方式的说明</param>
    ''' <remarks></remarks>
    Public Sub CreateShortcut(ByVal vTargetExePath As String, ByVal vLinkFileName As String, ByVal vDescription As String)
        ' The working directory and icon are taken from the executable's own folder; the icon file
        ' name is fixed whichever executable is linked.
        Dim vTargetDir As String = My.Computer.FileSystem.GetParentPath(vTargetExePath)
        Dim vLinkPath As String = My.Computer.FileSystem.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), vLinkFileName)
        Dim vIcoLink As String = My.Computer.FileSystem.CombinePath(vTargetDir, "picture\AutoFTA.ico")
        ' Deleting an existing link of the same name first means no properties from an earlier
        ' shortcut carry over into this one.
        If My.Computer.FileSystem.FileExists(vLinkPath) Then
            My.Computer.FileSystem.DeleteFile(vLinkPath)
        End If
        ' The shell object is late-bound, so every member call below is resolved at run time.
        Dim WSHShell As Object = CreateObject("WScript.Shell")
        Dim MyShortcut As Object = WSHShell.CreateShortcut(vLinkPath)
        MyShortcut.TargetPath = vTargetExePath '所链接的外部程序
        MyShortcut.WorkingDirectory = vTargetDir '起始目录
        MyShortcut.IconLocation = vIcoLink
        MyShortcut.WindowStyle = 1 '一般窗体,最大化窗体9，最小化窗体7，一般窗体1
        MyShortcut.Description = vDescription '说明
        ' Nothing is written to the desktop until Save is called.
        MyShortcut.Save()

    End Sub

#End Region

    ''' <summary>
    ''' 卸载完毕后删除桌面快捷方式
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Installer1_AfterUninstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterUninstall

        ' This handler touches only the two desktop links, rebuilt from the same common desktop
        ' folder and the same names that the install step used.
        Dim vLinkPath As String = My.Computer.FileSystem.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), "AutoFTA.Lnk")
        If My.Computer.FileSystem.FileExists(vLinkPath) Then
            My.Computer.FileSystem.DeleteFile(vLinkPath)
        End If
        vLinkPath = My.Computer.FileSystem.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), "AutoFTA动态故障树模块.Lnk")
        If My.Computer.FileSystem.FileExists(vLinkPath) Then
            My.Computer.FileSystem.DeleteFile(vLinkPath)
        End If

    End Sub


End Class
