' 替身：代替 Windows 脚本宿主（Windows Script Host）的 COM 对象 WScript.Shell，Mono 没有它。
' 只含 Installer1.CreateShortcut 调用的成员；Save 把快捷方式的五个值按 Name=value 逐行写入链接文件。

''' <summary>
''' WScript.Shell 的替身，CreateObject("WScript.Shell") 按 ProgId 找到它
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ProgId("WScript.Shell")> Public Class WScriptShell

    ''' <summary>
    ''' 返回指定链接路径的快捷方式对象
    ''' </summary>
    ''' <param name="vLinkPath">快捷方式文件的路径</param>
    ''' <remarks></remarks>
    Public Function CreateShortcut(ByVal vLinkPath As String) As WshShortcut
        Return New WshShortcut(vLinkPath)
    End Function

End Class

''' <summary>
''' 快捷方式对象，调用者设置它的值后用 Save 保存
''' </summary>
''' <remarks></remarks>
Public Class WshShortcut

    Private mLinkPath As String

    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property IconLocation As String
    Public Property WindowStyle As Integer
    Public Property Description As String

    Friend Sub New(ByVal vLinkPath As String)
        mLinkPath = vLinkPath
    End Sub

    ''' <summary>
    ''' 把设置的值按 Name=value 逐行写入链接文件
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save()
        Dim vText As String = "TargetPath=" & TargetPath & vbLf &
            "WorkingDirectory=" & WorkingDirectory & vbLf &
            "IconLocation=" & IconLocation & vbLf &
            "WindowStyle=" & WindowStyle & vbLf &
            "Description=" & Description & vbLf
        My.Computer.FileSystem.WriteAllText(mLinkPath, vText, False)
    End Sub

End Class
