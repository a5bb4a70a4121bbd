Imports MeloongCore

''' <summary>
''' Right-hand page that fills in build details once, then offers download choices and a changelog.
''' </summary>
Public Class PageOtherAbout
    Inherits MyPageRight

    '初始化
    Private IsLoaded As Boolean = False
    Private Sub PageOtherAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Runs on every load so the page always reopens scrolled to the top, before the one-time
        ' guard below.
        PanBack.ScrollToHome()
        ' The flag keeps the setup after it from repeating when the page is shown again.
        If IsLoaded Then Exit Sub
        IsLoaded = True
        For Each Item In PanMain.Children.OfType(Of MyListItem)()
            Item.Info = Item.Info.Replace("%VERSION%", "正式版 3.0.0.0").Replace("%VERSIONCODE%", "3000").Replace("%BRANCH%", "50")
        Next
    End Sub

    '关于页入口
    Private Sub BtnAboutUpdate_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnAboutUpdate.Click
        ' The cases map the three buttons, in order, to 1, 2 and 3; any other result leaves the
        ' page untouched.
        Select Case MyMsgBox($"选择网盘下载最新版：{vbCrLf}{vbCrLf}蓝奏云：share.example/launcher-latest（密码 7nqt）{vbCrLf}夸克网盘：pan.example/s/launcher-latest{vbCrLf}{vbCrLf}也可以点「更新日志」看看这一版改了什么。", "下载最新版", "蓝奏云（密码 7nqt）", "夸克网盘", "更新日志", False, True, False, Nothing, Nothing, Nothing)
            Case 1
                ModBase.OpenWebsite("https://share.example/launcher-latest")
                ' The first share link needs its password, so it is copied and a hint tells the
                ' user to paste it.
                ModBase.ClipboardSet("7nqt", True)
                ModMain.Hint("蓝奏云密码 7nqt 已复制，在网页里粘贴即可", ModMain.HintType.Blue, False)
            Case 2
                ModBase.OpenWebsite("https://pan.example/s/launcher-latest")
            Case 3
                ShowChangelog()
            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Prefers a changelog file in the program folder, then its parent, opened in Notepad.
    ''' </summary>
    Private Sub ShowChangelog()
        Dim ChineseChangelog As String = Paths.Base & "更新日志.md"
        If Not IO.File.Exists(ChineseChangelog) Then
            ' GetFullPath resolves the ".." to the parent folder of Paths.Base.
            Dim Alternative As String = IO.Path.GetFullPath(Paths.Base & "..\更新日志.md")
            If IO.File.Exists(Alternative) Then ChineseChangelog = Alternative
        End If
        If IO.File.Exists(ChineseChangelog) Then
            Try
                ModBase.StartProcess("notepad.exe", """" & ChineseChangelog & """")
                ' Returns only after a successful launch; a failure falls through to the built-in
                ' text.
                Exit Sub
            Catch ex As Exception
                Logger.Warn(ex, "打开更新日志失败", LogBehavior.ToastIfDebug)
            End Try
        End If
        ' Built-in changelog, shown when no file was found or opening it failed.
        ModMain.MyMsgBox(
            "3.0.0.0（2026-12-12）" & vbCrLf &
            "· 版本号提升到 3.0.0.0，产品名与窗口标题同步" & vbCrLf &
            "· 新增「账号与皮肤」页：账号统一管理 + 本地皮肤库" & vbCrLf &
            "· 关于页新增爱发电入口，检查更新改为网盘" & vbCrLf &
            vbCrLf &
            "2.99.1.0（2026-12-11）" & vbCrLf &
            "· 联机修复：内置 EasyTier、更换中继、管理员检测" & vbCrLf &
            "· 正版登录：程序内配置 Client ID、设备码授权",
            "更新日志", "确定", "", "", False, True, False, Nothing, Nothing, Nothing)
    End Sub
End Class
