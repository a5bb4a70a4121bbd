Imports System.ComponentModel
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
''' <summary>
''' 账号管理页：
''' 账号切换（正版 / 离线）、离线账号新建删除、自定义皮肤（导入文件 / 按 ID 下载）+ 身体预览。
''' </summary>
Partial Public Class PageAccount
    Inherits MyPageRight

    ''' <summary>
    ''' Row model for the account list template. Only Avatar raises PropertyChanged because it is
    ''' the only property assigned after the row is on screen: LoadAvatars fills it later. The other
    ''' properties are set once in the initializer, before ItemsSource is assigned.
    ''' </summary>
    Public Class AccItem
        Implements INotifyPropertyChanged

        Public Property Name As String
        Public Property TypeText As String
        Public Property StateText As String
        Public Property IsMs As Boolean

        Private _avatar As BitmapImage
        Public Property Avatar As BitmapImage
            Get
                Return _avatar
            End Get
            Set(value As BitmapImage)
                _avatar = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Avatar"))
            End Set
        End Property
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    End Class

    ''' <summary>
    ''' Guards the one-time initial fill in the Loaded handler. It also lets TxtSearch_TextChanged
    ''' ignore text events raised before that first fill.
    ''' </summary>
    Private IsLoaded As Boolean = False

    ''' <summary>
    ''' Loaded can fire each time the page is shown. The scroll back to the top runs every time: a
    ''' background thread waits 600 ms, then hands the scroll to the UI thread. The lists are filled
    ''' only on the first load; later refreshes come from BtnRefresh or from switching or deleting.
    ''' </summary>
    Private Sub PageAccount_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RunInNewThread(
        Sub()
            System.Threading.Thread.Sleep(600)
            RunInUi(Sub() PanBack.ScrollToHome(), False)
        End Sub, "AccountPageScroll", System.Threading.ThreadPriority.Normal)
        If IsLoaded Then Exit Sub
        IsLoaded = True
        RefreshAccounts()
        RefreshSkins()
        RefreshPreview()
    End Sub

#Region "账号列表"

    ''' <summary>正版账号的用户名列表（存于 LoginMsJson 的键里）。</summary>
    Private Function MsNames() As List(Of String)
        ' LoginMsJson holds a JSON object keyed by account name, and only the keys are read here.
        ' A parse failure, or a null result, yields an empty list, so offline accounts still show.
        Dim Result As New List(Of String)
        Try
            Dim JCache As JObject = Settings.Get(Of String)("LoginMsJson").DeserializeJson()
            If JCache IsNot Nothing Then
                For Each P In JCache.Properties()
                    Result.Add(P.Name)
                Next
            End If
        Catch ex As Exception
            Logger.Warn(ex, "读取正版账号列表失败", LogBehavior.ToastIfDebug)
        End Try
        Return Result
    End Function

    ''' <summary>离线账号名称列表（存于 LoginLegacyName，¨ 分隔，第一项是当前账号）。</summary>
    Private Function LegacyNames() As List(Of String)
        ' Order is kept and blank entries are dropped. For example, "Ann¨¨Bob" gives [Ann, Bob],
        ' and Ann counts as the current offline account.
        Dim Raw = Settings.Get(Of String)("LoginLegacyName")
        Dim Result As New List(Of String)
        If String.IsNullOrWhiteSpace(Raw) Then Return Result
        For Each N In Raw.Split("¨"c)
            If Not String.IsNullOrWhiteSpace(N) Then Result.Add(N)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Online accounts are listed first, then offline ones. An online row is marked current when
    ''' its name equals CacheMsV2Name. The first offline name is marked current only when
    ''' CacheMsV2Name is exactly "". For example, CacheMsV2Name "" with LoginLegacyName "Bob¨Ann"
    ''' marks Bob as 当前（离线）.
    ''' </summary>
    Private Sub RefreshAccounts()
        Dim Items As New List(Of AccItem)
        Dim CurrentMs = Settings.Get(Of String)("CacheMsV2Name")
        For Each N In MsNames()
            Items.Add(New AccItem With {
                .Name = N,
                .TypeText = "正版",
                .IsMs = True,
                .StateText = If(N = CurrentMs, "当前", "")
            })
        Next
        For Each N In LegacyNames()
            Items.Add(New AccItem With {
                .Name = N,
                .TypeText = "离线",
                .IsMs = False,
                .StateText = If(N = LegacyNames().FirstOrDefault() AndAlso CurrentMs = "", "当前（离线）", "")
            })
        Next
        ' Clearing ItemsSource first drops the old rows and resets SelectedIndex to -1. As a
        ' result, the check below always selects the first row when any rows exist.
        ListAccounts.ItemsSource = Nothing
        ListAccounts.ItemsSource = Items
        ' Called after binding, so the rows already exist when avatars arrive through the Avatar
        ' setter.
        LoadAvatars(Items)
        If Items.Count > 0 AndAlso ListAccounts.SelectedIndex < 0 Then
            ListAccounts.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>异步加载各账号的头像（mc-heads.net），加载完回填。</summary>
    Private Sub LoadAvatars(Items As List(Of AccItem))
        ' A single background thread fetches one 32-pixel head per name from mc-heads.net, one
        ' name after another, with the name URL-escaped. Each image is decoded fully from memory
        ' and frozen so it can be handed to the UI thread. A failed name is skipped and the loop
        ' continues. A later refresh binds new items, so this thread then fills rows that are no
        ' longer shown.
        RunInNewThread(
        Sub()
            For Each Item In Items
                Try
                    Dim Bytes() As Byte
                    Using Client As New WebClient()
                        Bytes = Client.DownloadData($"https://mc-heads.net/avatar/{Uri.EscapeDataString(Item.Name)}/32")
                    End Using
                    Dim Img As New BitmapImage()
                    Img.BeginInit()
                    Img.CacheOption = BitmapCacheOption.OnLoad
                    Img.StreamSource = New IO.MemoryStream(Bytes)
                    Img.EndInit()
                    Img.Freeze()
                    RunInUi(Sub() Item.Avatar = Img, False)
                Catch ex As Exception
                    ' 头像拿不到就算了
                End Try
            Next
        End Sub, "AccountAvatars", System.Threading.ThreadPriority.Normal)
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnRefresh.Click
        RefreshAccounts()
        RefreshSkins()
        RefreshPreview()
        Hint("已刷新", HintType.Blue, False)
    End Sub

    ''' <summary>
    ''' An online switch sets LoginType to 5 and CacheMsV2Name to the chosen name. An offline switch
    ''' sets LoginType to 0, clears CacheMsV2Name and moves the name to the front, for example
    ''' "Ann¨Bob¨Cid" to "Cid¨Ann¨Bob". RefreshAccounts and RefreshPreview both give CacheMsV2Name
    ''' priority over the offline list, so it must be empty for the offline name to be current.
    ''' </summary>
    Private Sub BtnSwitch_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSwitch.Click
        Dim Item = TryCast(ListAccounts.SelectedItem, AccItem)
        If Item Is Nothing Then
            Hint("请先选择一个账号", HintType.Red, True)
            Exit Sub
        End If
        Try
            If Item.IsMs Then
                Settings.Set("LoginType", 5)
                Settings.Set("CacheMsV2Name", Item.Name)
            Else
                Settings.Set("LoginType", 0)
                Settings.Set("CacheMsV2Name", "")
                Dim Rest = LegacyNames()
                Rest.RemoveAll(Function(x) x = Item.Name)
                Rest.Insert(0, Item.Name)
                Settings.Set("LoginLegacyName", String.Join("¨", Rest))
            End If
            RefreshAccounts()
            RefreshPreview()
            Hint($"已切换到 {Item.Name}，重启游戏后生效", HintType.Green, False)
        Catch ex As Exception
            Logger.Error(ex, "切换账号失败", LogBehavior.Alert)
        End Try
    End Sub

    ''' <summary>
    ''' Deletion goes ahead only when the dialog returns 1. For an online account, its key is
    ''' removed and the JSON is rewritten compactly; CacheMsV2Name is cleared if it named that
    ''' account, so the first offline name becomes current. For an offline account, every occurrence
    ''' of the name is removed; if it was first, the next name becomes current.
    ''' </summary>
    Private Sub BtnDelete_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnDelete.Click
        Dim Item = TryCast(ListAccounts.SelectedItem, AccItem)
        If Item Is Nothing Then
            Hint("请先选择一个账号", HintType.Red, True)
            Exit Sub
        End If
        If MyMsgBox($"确定要删除账号「{Item.Name}」吗？" & vbCrLf & "正版账号删除后需要重新登录。", "删除账号", "删除", "取消", "", True, True, False, Nothing, Nothing, Nothing) <> 1 Then Exit Sub
        Try
            If Item.IsMs Then
                ' If LoginMsJson does not parse to an object, JCache is null and the failure is
                ' caught and alerted below.
                Dim JCache As JObject = Settings.Get(Of String)("LoginMsJson").DeserializeJson()
                JCache.Remove(Item.Name)
                Settings.Set("LoginMsJson", JCache.ToString(Formatting.None))
                If Settings.Get(Of String)("CacheMsV2Name") = Item.Name Then
                    Settings.Set("CacheMsV2Name", "")
                End If
            Else
                Dim Rest = LegacyNames()
                Rest.RemoveAll(Function(x) x = Item.Name)
                Settings.Set("LoginLegacyName", String.Join("¨", Rest))
            End If
            RefreshAccounts()
            RefreshPreview()
            Hint("已删除", HintType.Green, False)
        Catch ex As Exception
            Logger.Error(ex, "删除账号失败", LogBehavior.Alert)
        End Try
    End Sub

    ''' <summary>
    ''' The name is trimmed and then limited to 16 by String.Length, which counts UTF-16 units. The
    ''' duplicate check is an exact, case-sensitive match. The new name goes to the front, so it
    ''' becomes the current offline account without LoginType being changed.
    ''' </summary>
    Private Sub BtnAddOffline_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnAddOffline.Click
        Dim Name = MyMsgBoxInput("添加离线账号", "输入一个游戏内名称（支持中文、1~16 个字符）。",
                                 Nothing, Nothing, "玩家名", "确定", "取消", False)
        If String.IsNullOrWhiteSpace(Name) Then Exit Sub
        Name = Name.Trim()
        If Name.Length > 16 Then Hint("名字不能超过 16 个字符", HintType.Red, True) : Exit Sub
        Dim Rest = LegacyNames()
        If Rest.Contains(Name) Then Hint("这个离线账号已经存在了", HintType.Red, True) : Exit Sub
        Rest.Insert(0, Name)
        Settings.Set("LoginLegacyName", String.Join("¨", Rest))
        RefreshAccounts()
        Hint($"已添加离线账号 {Name}", HintType.Green, False)
    End Sub

#End Region

#Region "皮肤"

    ''' <summary>皮肤图片存放文件夹（AppData 下的 Skins\，不行就退回基础目录下的 PCL\Skins\）。</summary>
    Private ReadOnly Property SkinFolder As String
        Get
            ' Both folders are created on every access. If creating the fallback folder fails,
            ' that failure is swallowed and the path is still returned. Callers then fail in their
            ' own catch blocks.
            Dim Path_ = Paths.AppDataThenName & "Skins\"
            Try
                IO.Directory.CreateDirectory(Path_)
                Return Path_
            Catch
            End Try
            Path_ = Paths.Base & "PCL\Skins\"
            Try
                IO.Directory.CreateDirectory(Path_)
            Catch
            End Try
            Return Path_
        End Get
    End Property

    Private ReadOnly Property CustomSkinPath As String
        Get
            ' Fixed target that an applied skin is copied to. RefreshPreview shows it when
            ' LaunchSkinType is 4. It sits outside SkinFolder, so it is never listed as a tile.
            Return Paths.AppDataThenName & "CustomSkin.png"
        End Get
    End Property

    ''' <summary>
    ''' Skins holds every PNG from the last scan, unfiltered, for the count label. SelectedSkin is a
    ''' full path set by a tile click, an import or a download. It outlives refreshes even after the
    ''' file is gone, which is why Apply checks that the file still exists.
    ''' </summary>
    Private ReadOnly Skins As New List(Of String)
    Private SelectedSkin As String = Nothing

    Private Sub TxtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TxtSearch.TextChanged
        If Not IsLoaded Then Exit Sub
        RefreshSkins()
    End Sub

    ''' <summary>
    ''' Rebuilds every tile from scratch, including on each search keystroke. The filter is a
    ''' case-insensitive substring match on the file name with its extension, so "png" matches every
    ''' file. With 5 files and 2 matches the label reads 筛出 2 / 5 张. The empty-folder message
    ''' appears only when there are no skins at all, not when the filter hides them all.
    ''' </summary>
    Private Sub RefreshSkins()
        PanSkins.Children.Clear()
        Skins.Clear()
        Try
            For Each Path_ In IO.Directory.GetFiles(SkinFolder, "*.png")
                Skins.Add(Path_)
            Next
        Catch ex As Exception
            Logger.Warn(ex, "读取皮肤文件夹失败", LogBehavior.ToastIfDebug)
        End Try
        Dim Key = If(TxtSearch.Text, "").Trim()
        Dim Filtered As List(Of String) = Skins.Where(
            Function(f) Key = "" OrElse IO.Path.GetFileName(f).IndexOf(Key, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        LabSkinCount.Text = If(Key = "", $"共 {Skins.Count} 张", $"筛出 {Filtered.Count} / {Skins.Count} 张")
        For Each Path_ In Filtered
            Dim Item As New Button With {
                .Width = 78, .Height = 110, .Margin = New Thickness(0, 0, 10, 10),
                .Padding = New Thickness(2), .Tag = Path_,
                .ToolTip = IO.Path.GetFileName(Path_)
            }
            Try
                ' LoadBitmap decodes eagerly, so an unreadable file throws here and the tile shows
                ' its file name instead.
                Item.Content = New Image With {.Stretch = Media.Stretch.Uniform, .Source = LoadBitmap(Path_)}
            Catch
                Item.Content = IO.Path.GetFileName(Path_)
            End Try
            AddHandler Item.Click,
                Sub(s As Object, e As RoutedEventArgs)
                    SelectedSkin = DirectCast(s, Button).Tag
                    UpdatePreviewFrom(SelectedSkin)
                End Sub
            ' A double-click also raises Click, so selection happens twice before the skin is
            ' applied. Null arguments are passed because the apply handler never reads them.
            AddHandler Item.MouseDoubleClick,
                Sub(s As Object, e As MouseButtonEventArgs)
                    SelectedSkin = DirectCast(s, Button).Tag
                    UpdatePreviewFrom(SelectedSkin)
                    BtnApplySkin_Click(Nothing, Nothing)
                End Sub
            PanSkins.Children.Add(Item)
        Next
        If Skins.Count = 0 Then
            PanSkins.Children.Add(New TextBlock With {
                .Text = "还没有皮肤，点「导入皮肤文件」或「按玩家 ID 下载」",
                .FontSize = 12, .Foreground = New MyColor(140, 148, 160),
                .Margin = New Thickness(4, 40, 0, 0)
            })
        End If
    End Sub

    ''' <summary>
    ''' OnLoad reads the whole file during EndInit and does not keep it open. This lets File.Copy
    ''' overwrite CustomSkinPath while it is being previewed. The image is not frozen, so it must be
    ''' used on the UI thread.
    ''' </summary>
    Private Function LoadBitmap(Path_ As String) As BitmapImage
        Dim Img As New BitmapImage()
        Img.BeginInit()
        Img.CacheOption = BitmapCacheOption.OnLoad
        Img.UriSource = New Uri(Path_, UriKind.Absolute)
        Img.EndInit()
        Return Img
    End Function

    ''' <summary>
    ''' The current account is CacheMsV2Name, otherwise the first offline name. The local custom
    ''' skin is shown when LaunchSkinType is 4 and the file exists; otherwise a remote body render
    ''' is fetched.
    ''' </summary>
    Private Sub RefreshPreview()
        Dim Current As String = Settings.Get(Of String)("CacheMsV2Name")
        If Current = "" Then Current = LegacyNames().FirstOrDefault()
        If String.IsNullOrWhiteSpace(Current) Then
            LabPreview.Text = "当前没有登录账号"
            ImgPreview.Source = Nothing
            Exit Sub
        End If
        LabPreview.Text = Current
        ' 自定义皮肤启用时，预览用本地皮肤；否则尝试远程预览
        If Settings.Get(Of Integer)("LaunchSkinType") = 4 AndAlso IO.File.Exists(CustomSkinPath) Then
            ' UpdatePreviewFrom replaces the account name just written to LabPreview with 已选中：
            ' followed by CustomSkin.png.
            UpdatePreviewFrom(CustomSkinPath)
        Else
            LoadRemotePreview(Current)
        End If
    End Sub

    ''' <summary>
    ''' Fetches a 180-pixel body render on a background thread and sets it on the UI thread. On
    ''' failure only the label changes, so ImgPreview keeps whatever it showed before.
    ''' </summary>
    Private Sub LoadRemotePreview(Name_ As String)
        RunInNewThread(
        Sub()
            Try
                Dim Bytes() As Byte
                Using Client As New WebClient()
                    Bytes = Client.DownloadData($"https://mc-heads.net/body/{Uri.EscapeDataString(Name_)}/180")
                End Using
                Dim Img As New BitmapImage()
                Img.BeginInit()
                Img.CacheOption = BitmapCacheOption.OnLoad
                Img.StreamSource = New IO.MemoryStream(Bytes)
                Img.EndInit()
                Img.Freeze()
                RunInUi(Sub() ImgPreview.Source = Img, False)
            Catch ex As Exception
                Logger.Warn(ex, $"获取 {Name_} 的皮肤预览失败", LogBehavior.ToastIfDebug)
                RunInUi(Sub() LabPreview.Text = Name_ & "（预览获取失败）", False)
            End Try
        End Sub, "SkinPreview", System.Threading.ThreadPriority.Normal)
    End Sub

    ''' <summary>
    ''' On a decode failure, the previous image and label stay as they were.
    ''' </summary>
    Private Sub UpdatePreviewFrom(Path_ As String)
        Try
            ImgPreview.Source = LoadBitmap(Path_)
            LabPreview.Text = "已选中：" & IO.Path.GetFileName(Path_)
        Catch ex As Exception
            Logger.Warn(ex, "加载皮肤预览失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' The selected file overwrites CustomSkinPath. A 64×32 legacy skin is always classic. A square
    ''' skin counts as slim when its pixel at (54, 20) of 64×64, which only the classic arm uses, is
    ''' transparent. If decoding fails, IsSlim stays False. Both settings are written only after the
    ''' copy succeeds.
    ''' </summary>
    Private Sub BtnApplySkin_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnApplySkin.Click
        If SelectedSkin Is Nothing OrElse Not IO.File.Exists(SelectedSkin) Then
            Hint("请先在下面选一张皮肤", HintType.Red, True)
            Exit Sub
        End If
        Try
            IO.File.Copy(SelectedSkin, CustomSkinPath, True)
            Dim IsSlim As Boolean = False
            Try
                Dim Img = LoadBitmap(SelectedSkin)
                If Img.PixelWidth = Img.PixelHeight Then
                    Dim Pixel(3) As Byte
                    Dim Bgra As New FormatConvertedBitmap(Img, Media.PixelFormats.Bgra32, Nothing, 0)
                    Bgra.CopyPixels(New Int32Rect(Img.PixelWidth * 54 \ 64, Img.PixelHeight * 20 \ 64, 1, 1), Pixel, 4, 0)
                    IsSlim = Pixel(3) = 0
                End If
            Catch
            End Try
            Settings.Set("LaunchSkinType", 4)
            Settings.Set("LaunchSkinSlim", IsSlim)
            UpdatePreviewFrom(CustomSkinPath)
            Hint($"已应用皮肤（{If(IsSlim, "纤细 Alex", "经典 Steve")}模型），离线启动时生效", HintType.Green, True)
        Catch ex As Exception
            Logger.Error(ex, "应用皮肤失败", LogBehavior.Alert)
        End Try
    End Sub

    ''' <summary>
    ''' The file keeps its own name, so it silently replaces a same-named skin. SelectedSkin is set
    ''' after RefreshSkins, so the new file stays selected even when the search filter hides its
    ''' tile.
    ''' </summary>
    Private Sub BtnImportSkin_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnImportSkin.Click
        Dim Dialog As New OpenFileDialog() With {
            .Filter = "Minecraft 皮肤 (*.png)|*.png",
            .Title = "选择皮肤文件"
        }
        If Not Dialog.ShowDialog() Then Exit Sub
        Try
            Dim NewPath = IO.Path.Combine(SkinFolder, IO.Path.GetFileName(Dialog.FileName))
            IO.File.Copy(Dialog.FileName, NewPath, True)
            RefreshSkins()
            SelectedSkin = NewPath
            UpdatePreviewFrom(NewPath)
            Hint("已导入皮肤", HintType.Green, False)
        Catch ex As Exception
            Logger.Error(ex, "导入皮肤失败", LogBehavior.Alert)
        End Try
    End Sub

    ''' <summary>
    ''' Reading SkinFolder creates the folder first, so Explorer opens an existing path unless both
    ''' creations failed.
    ''' </summary>
    Private Sub BtnOpenSkins_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnOpenSkins.Click
        Try
            Process.Start("explorer.exe", SkinFolder)
        Catch ex As Exception
            Logger.Warn(ex, "打开皮肤文件夹失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' The ID is read on the UI thread before the worker starts. It is URL-escaped for the request
    ''' but used raw as the file name "&lt;ID&gt;.png", which overwrites any earlier download.
    ''' Responses under 1000 bytes are rejected as not a skin. Every control update goes back
    ''' through RunInUi, and failures show the exception message in a hint.
    ''' </summary>
    Private Sub BtnDownload_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnDownload.Click
        Dim Input_ = If(TxtDownload.Text, "").Trim()
        If Input_ = "" Then Hint("请输入玩家 ID", HintType.Red, True) : Exit Sub
        RunInNewThread(
        Sub()
            Try
                Dim Bytes() As Byte
                Using Client As New WebClient()
                    Bytes = Client.DownloadData($"https://mc-heads.net/skin/{Uri.EscapeDataString(Input_)}")
                End Using
                If Bytes.Length < 1000 Then Throw New Exception("返回的内容不是有效的皮肤")
                Dim SavePath = IO.Path.Combine(SkinFolder, Input_ & ".png")
                IO.File.WriteAllBytes(SavePath, Bytes)
                RunInUi(Sub()
                            RefreshSkins()
                            SelectedSkin = SavePath
                            UpdatePreviewFrom(SavePath)
                            Hint($"已下载 {Input_} 的皮肤", HintType.Green, True)
                        End Sub, False)
            Catch ex As Exception
                Logger.Warn(ex, "下载皮肤失败", LogBehavior.ToastIfDebug)
                RunInUi(Sub() Hint("下载失败：" & ex.Message, HintType.Red, True), False)
            End Try
        End Sub, "SkinDownload", System.Threading.ThreadPriority.Normal)
    End Sub

#End Region

End Class
