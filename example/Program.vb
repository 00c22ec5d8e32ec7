''' <summary>
''' 示例：代替安装程序加载 Installer1，传入安装目录，引发安装后或卸载后事件
''' </summary>
''' <remarks></remarks>
Public Module Program

    ''' <summary>
    ''' /targetdir=DIR 引发 AfterInstall；/u 引发 AfterUninstall
    ''' </summary>
    ''' <param name="args">命令行参数</param>
    ''' <remarks></remarks>
    Public Sub Main(ByVal args() As String)
        Dim vInstaller As New 获取路径权限.Installer1
        vInstaller.Context = New System.Configuration.Install.InstallContext
        ' Install is the default; only an exact, case-sensitive "/u" switches to uninstall, and no
        ' later argument switches it back.
        Dim vMethodName As String = "OnAfterInstall"
        For Each vArg As String In args
            If vArg.StartsWith("/targetdir=", StringComparison.OrdinalIgnoreCase) Then
                ' The prefix match ignores case, so "/TARGETDIR=D:\App" stores "D:\App"; a
                ' repeated switch overwrites the earlier value.
                vInstaller.Context.Parameters("targetdir") = vArg.Substring("/targetdir=".Length)
            ElseIf vArg = "/u" Then
                vMethodName = "OnAfterUninstall"
            End If
        Next
        '与 installutil 一样，通过反射调用 Installer 受保护的 OnAfterInstall / OnAfterUninstall
        Dim vMethod As System.Reflection.MethodInfo = GetType(System.Configuration.Install.Installer).GetMethod(vMethodName, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        ' Invoke wraps any exception thrown by the handler in TargetInvocationException, and the
        ' empty Hashtable is passed as the saved-state argument.
        vMethod.Invoke(vInstaller, New Object() {New Hashtable})
    End Sub

End Module
