Imports System.IO
Imports System.Text
Imports System.Windows
Imports MeloongCore

''' <summary>
''' Only CurrentAuthority is held in memory. Every other value here is read again from the
''' environment or from disk on each call, so editing the files changes later results without any
''' cached copy.
''' </summary>
Public Module ModMsOAuth

    Public Const ClientIdFileName As String = "MsClientId.txt"

    ''' <summary>
    ''' 内置的默认 tenant。
    ''' </summary>
    Public Const BuiltInAuthority As String = "YOUR_TENANT_ID"

    ''' <summary>
    ''' 注册步骤的官方文档地址。
    ''' </summary>
    Public Const GuideUrl As String = "https://learn.microsoft.com/entra/identity-platform/quickstart-register-app"

    Public Const BuiltInClientId As String = "YOUR_CLIENT_ID"

    ''' <summary>
    ''' Empty by default. Any non-blank value set here beats every other tenant source in
    ''' AuthorityBase. It is never written to disk; SaveLastAuthority is the separate way to keep a
    ''' tenant across runs.
    ''' </summary>
    Public CurrentAuthority As String = ""

    ''' <summary>
    ''' 解析 tenant MS 授权端点域名。
    ''' 优先级：环境变量 PCL_MS_AUTHORITY → 本地文件 PCL\MsAuthority.txt → 内置 BuiltInAuthority。
    ''' </summary>
    Public Function MsAuthority() As String
        ' An exception from either the environment or the file read is logged and drops through to
        ' the built-in tenant, so the function never throws.
        Try
            Dim Env = System.Environment.GetEnvironmentVariable("PCL_MS_AUTHORITY")
            ' The environment value is trimmed, and a whitespace-only value counts as unset rather
            ' than being returned.
            If Not String.IsNullOrWhiteSpace(Env) Then Return Env.Trim()
            ' The path is built by plain concatenation, so Paths.Base must already end with a
            ' separator for the file to land inside the PCL folder.
            Dim AuthorityFile = Paths.Base & "PCL\MsAuthority.txt"
            If File.Exists(AuthorityFile) Then
                Dim s = File.ReadAllText(AuthorityFile).Trim()
                ' A file that exists but holds only whitespace also drops through to the built-in
                ' tenant.
                If s.Length > 0 Then Return s
            End If
        Catch ex As Exception
            Logger.Warn(ex, "读取微软登录 authority 失败", LogBehavior.ToastIfDebug)
        End Try
        Return BuiltInAuthority
    End Function

    ''' <summary>
    ''' 当前有效的授权端点域名（不含路径）。
    ''' 优先级：用户输入的 CurrentAuthority → 上一次登录的 tenant → MsAuthority() 默认。
    ''' </summary>
    Public ReadOnly Property AuthorityBase As String
        Get
            Dim Auth = CurrentAuthority
            ' The file is read on every property access. A missing file or a read error gives an
            ' empty string, which lets the next fallback run.
            If String.IsNullOrWhiteSpace(Auth) Then Auth = ReadLastAuthority()
            If String.IsNullOrWhiteSpace(Auth) Then Auth = MsAuthority()
            Return $"https://login.microsoftonline.com/{Auth}"
        End Get
    End Property

    ''' <summary>
    ''' 兼容旧代码的默认 MS 基地址（不含路径）。
    ''' </summary>
    Public ReadOnly Property MsBaseUrl As String
        Get
            ' Only MsAuthority is used, so this ignores both CurrentAuthority and the remembered
            ' tenant and can differ from AuthorityBase.
            Return $"https://login.microsoftonline.com/{MsAuthority()}"
        End Get
    End Property

    ''' <summary>
    ''' 优先级：环境变量 PCL_MS_CLIENT_ID → 本地文件 PCL\MsClientId.txt → 内置 BuiltInClientId。
    ''' </summary>
    Public Function LoadClientId() As String
        Try
            ' The precedence pattern matches MsAuthority: a non-blank environment variable wins
            ' and is trimmed.
            Dim Env = System.Environment.GetEnvironmentVariable("PCL_MS_CLIENT_ID")
            If Not String.IsNullOrWhiteSpace(Env) Then Return Env.Trim()
            Dim IdFile = ClientIdPath()
            ' The content is trimmed, stripped of surrounding double quotes, then trimmed again,
            ' so a pasted value of spaces plus "abc" in quotes becomes abc. Unlike MsAuthority, an
            ' existing file is returned even when this leaves it empty, so the built-in ID is not
            ' used in that case.
            If File.Exists(IdFile) Then Return File.ReadAllText(IdFile).Trim().Trim(""""c).Trim()
        Catch ex As Exception
            Logger.Warn(ex, "读取微软登录 Client ID 失败", LogBehavior.ToastIfDebug)
        End Try
        ' Reached when neither the variable nor the file exists, or when reading threw.
        Return BuiltInClientId.Trim()
    End Function

    ''' <summary>
    ''' 是否已配置可用的 Client ID。
    ''' </summary>
    Public Function IsConfigured() As Boolean
        ' This checks ModSecret.OAuthClientId rather than calling LoadClientId, and a
        ' whitespace-only value counts as not configured.
        Return Not String.IsNullOrWhiteSpace(ModSecret.OAuthClientId)
    End Function

    ''' <summary>
    ''' 弹出简易的 Client ID 配置窗口：贴上本人 Azure 应用 ID → 保存到 MsClientId.txt → 重新登录。
    ''' </summary>
    Public Sub ShowConfigDialog()
        ' The whole dialog is built and shown inside the delegate passed to RunInUi. Any exception
        ' inside it is logged with an alert instead of propagating to the caller.
        RunInUi(
        Sub()
            Try
                Dim Window As New Window With {
                .Title = "正版登录配置",
                .Width = 640,
                .Height = 520,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .ResizeMode = ResizeMode.NoResize,
                .FontFamily = New Media.FontFamily("Microsoft YaHei UI"),
                .Background = New Media.SolidColorBrush(Media.Color.FromRgb(245, 248, 252))
            }
                ' An owner is attached only when the main form exists and is loaded. Without an
                ' owner, CenterOwner has nothing to centre on.
                If FrmMain IsNot Nothing AndAlso FrmMain.IsLoaded Then Window.Owner = FrmMain

                Dim Stack As New Controls.StackPanel With {.Margin = New Thickness(22, 18, 22, 18)}
                Stack.Children.Add(New Controls.TextBlock With {.Text = "微软正版登录：配置 Client ID", .FontSize = 19, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 6)})
                Stack.Children.Add(New Controls.TextBlock With {
                .Text = "正版登录必须使用你自己注册的 Azure 应用 ID。别人的应用 ID 不能借用（会被微软封禁），所以这里需要你花 3 分钟注册一个（免费，不需要 Azure 订阅）。",
                .TextWrapping = TextWrapping.Wrap, .FontSize = 12.5,
                .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(90, 100, 115)),
                .Margin = New Thickness(0, 0, 0, 10)
            })
                Stack.Children.Add(New Controls.TextBlock With {
                .TextWrapping = TextWrapping.Wrap, .FontSize = 12.5, .LineHeight = 20, .Margin = New Thickness(0, 0, 0, 10),
                .Text = "1. 打开 portal.azure.com → Microsoft Entra ID → 应用注册 → 新注册" & vbCrLf &
                    "2. 名称随便填；帐户类型选「个人 Microsoft 帐户」（第 3 项）" & vbCrLf &
                    "3. 注册完复制页面上的「应用程序(客户端) ID」" & vbCrLf &
                    "4. 左侧「身份验证」→ 拉到最下面，把「允许公共客户端流」设为「是」→ 保存" & vbCrLf &
                    "5. 若登录时提示 AADSTS65001（未同意权限），到「API 权限 → 添加权限 → 我的 API」" & vbCrLf &
                    "    添加 Xbox Live 的 XboxLive.signin 委托权限，再重试" & vbCrLf &
                    "6. 把 ID 粘贴到下面，点保存，然后回登录页重试"
            })

                ' The box is prefilled with the client ID currently in use, so pressing Save
                ' without edits writes the same value back.
                Dim Box As New Controls.TextBox With {.Text = ModSecret.OAuthClientId, .FontFamily = New Media.FontFamily("Consolas"), .FontSize = 13, .Padding = New Thickness(6), .Height = 30, .VerticalContentAlignment = VerticalAlignment.Center}
                Stack.Children.Add(New Controls.TextBlock With {.Text = "Client ID（形如 00000000-0000-0000-0000-000000000000）", .FontSize = 12, .Margin = New Thickness(0, 4, 0, 4)})
                Stack.Children.Add(Box)

                Dim PathLabel = New Controls.TextBlock With {
                .Text = "保存位置：" & ClientIdPath(),
                .FontSize = 11, .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(140, 148, 160)),
                .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 0)
            }
                Stack.Children.Add(PathLabel)

                Dim Btns = New Controls.StackPanel With {.Orientation = Controls.Orientation.Horizontal, .Margin = New Thickness(0, 14, 0, 0)}
                Dim BtnOpen = New Controls.Button With {.Content = "打开注册页面", .Width = 116, .Height = 30, .Margin = New Thickness(0, 0, 10, 0)}
                AddHandler BtnOpen.Click, Sub(s, e) OpenWebsite("https://portal.azure.com/#view/Microsoft_AAD_RegisteredApps/CreateApplicationBlade")
                Btns.Children.Add(BtnOpen)
                Dim BtnGuide = New Controls.Button With {.Content = "官方文档", .Width = 92, .Height = 30, .Margin = New Thickness(0, 0, 10, 0)}
                AddHandler BtnGuide.Click, Sub(s, e) OpenWebsite(GuideUrl)
                Btns.Children.Add(BtnGuide)
                Dim BtnSave = New Controls.Button With {.Content = "保存", .Width = 96, .Height = 30, .Margin = New Thickness(0, 0, 10, 0), .Background = New Media.SolidColorBrush(Media.Color.FromRgb(0, 110, 220)), .Foreground = Media.Brushes.White, .BorderThickness = New Thickness(0)}
                AddHandler BtnSave.Click,
                Sub(s, e)
                    ' The checks run in order: empty input is rejected outright, a non-GUID asks
                    ' for confirmation, and only then is the ID written and the window closed.
                    Dim Id = Box.Text.Trim()
                    If Id.Length = 0 Then MyMsgBox("请先填入 Client ID。若还没有，请点「打开注册页面」按上面的步骤注册。", "正版登录配置", "确定", "", "", True, True, False, Nothing, Nothing, Nothing) : Return
                    Dim ParsedGuid As Guid
                    ' A valid GUID skips the prompt because AndAlso short-circuits. For a non-GUID
                    ' string, only a message-box result of 1 continues to the save; any other
                    ' result returns without saving.
                    If Not Guid.TryParse(Id, ParsedGuid) AndAlso MyMsgBox("这个 ID 看起来不是标准 GUID（形如 00000000-0000-0000-0000-000000000000）。" & vbCrLf & "仍然保存吗？", "格式提示", "仍然保存", "取消", "", True, True, False, Nothing, Nothing, Nothing) <> 1 Then Return
                    ' SaveClientId catches and shows its own errors; on a failed write the window
                    ' stays open and no success hint is shown.
                    If Not SaveClientId(Id) Then Return
                    Hint("已保存 Client ID，现在可以回到登录页重试", HintType.Green, True)
                    Window.Close()
                End Sub
                Btns.Children.Add(BtnSave)
                Dim BtnCancel = New Controls.Button With {.Content = "取消", .Width = 80, .Height = 30}
                AddHandler BtnCancel.Click, Sub(s, e) Window.Close()
                Btns.Children.Add(BtnCancel)
                Stack.Children.Add(Btns)

                If IsConfigured() Then
                    Stack.Children.Add(New Controls.TextBlock With {.Text = "当前已配置，登录时会使用：" & ModSecret.OAuthClientId, .FontSize = 12, .Margin = New Thickness(0, 12, 0, 0), .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(20, 140, 60))})
                End If

                Window.Content = Stack
                ' ShowDialog blocks until the Save or Cancel button closes the window or the user
                ' closes it directly.
                Window.ShowDialog()
            Catch ex As Exception
                Logger.Error(ex, "打开正版登录配置窗口失败", LogBehavior.Alert)
            End Try
        End Sub, False)
    End Sub

    Public Function ClientIdPath() As String
        ' LoadClientId, SaveClientId and the dialog's location label all use this one path, which
        ' keeps reads and writes pointed at the same file.
        Return Paths.Base & "PCL\" & ClientIdFileName
    End Function

    Public Function SaveClientId(Id As String) As Boolean
        Try
            Dim IdFile = ClientIdPath()
            ' The PCL folder is created first so that WriteAllText does not fail when the folder
            ' does not exist yet.
            Directory.CreateDirectory(Path.GetDirectoryName(IdFile))
            ' Writing UTF-8 without a BOM means the file starts directly with the ID characters,
            ' with no byte-order mark ahead of them.
            File.WriteAllText(IdFile, Id.Trim(), New UTF8Encoding(False))
            ' This runs only after the write succeeds, because an exception above jumps straight
            ' to the catch.
            ModSecret.MsOAuthResetClientId()
            Logger.Info($"已保存微软登录 Client ID（{Id.Trim()}）")
            Return True
        Catch ex As Exception
            Logger.Error(ex, "保存微软登录 Client ID 失败", LogBehavior.Toast)
            Return False
        End Try
    End Function

    Private ReadOnly Property LastAuthorityFile As String
        Get
            ' The file lives under the app-data location rather than Paths.Base, unlike the client
            ' ID file and the tenant override file.
            Return Paths.AppDataThenName & "MsLastAuthority.txt"
        End Get
    End Property

    ''' <summary>
    ''' 保存登录成功时使用的 tenant，下次登录直接复用。
    ''' </summary>
    Public Sub SaveLastAuthority(Authority As String)
        Try
            ' The tenant is written as given, without trimming; ReadLastAuthority trims it when
            ' reading it back.
            File.WriteAllText(LastAuthorityFile, Authority)
        Catch ex As Exception
            Logger.Warn(ex, "记录登录端点失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' 读取上一次登录时保存的 tenant（无则为空）。
    ''' </summary>
    Public Function ReadLastAuthority() As String
        Try
            ' A missing file gives an empty string, which AuthorityBase treats as no remembered
            ' tenant.
            If File.Exists(LastAuthorityFile) Then Return File.ReadAllText(LastAuthorityFile).Trim()
        Catch ex As Exception
            Logger.Warn(ex, "读取登录端点失败", LogBehavior.ToastIfDebug)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' 清除已保存的登录端点。
    ''' </summary>
    Public Sub ClearLastAuthority()
        Try
            ' After the file is deleted, AuthorityBase falls back to MsAuthority unless
            ' CurrentAuthority is set.
            If File.Exists(LastAuthorityFile) Then File.Delete(LastAuthorityFile)
        Catch ex As Exception
            Logger.Warn(ex, "清除登录端点失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

End Module
