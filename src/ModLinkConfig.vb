Imports System.IO
Imports Newtonsoft.Json.Linq
Imports MeloongCore

Public Module ModLinkConfig

    Public Const BuiltInEasyTierVersion As Integer = 264
    Public Const DefaultPeer As String = "tcp://easytier-us.relay.example:11010"
    Public Const DefaultPeerId As Integer = 1

    ''' <summary>
    ''' 任何时候都返回一份可用的联机配置 JObject。
    ''' 若存在 PCL\LinkConfig.json 且包含 Link 节点则使用；否则构建内置默认配置。
    ''' </summary>
    Public Function LoadLinkConfig() As JObject
        ' Any read or parse failure is logged and drops through to the built-in config, so callers
        ' always receive a JObject that has a Link node.
        Try
            Dim Path = Paths.Base & "PCL\LinkConfig.json"
            If File.Exists(Path) Then
                Dim Parsed As JObject = JObject.Parse(File.ReadAllText(Path))
                ' Only the presence of Link is checked. Its contents are returned unvalidated, and
                ' a file without Link is ignored entirely rather than merged with the defaults.
                If Parsed("Link") IsNot Nothing Then
                    Logger.Info($"使用自定义联机配置：{Path}")
                    Return Parsed
                Else
                    Logger.Warn("自定义联机配置缺少 Link 节点，将使用内置配置", LogBehavior.ToastIfDebug)
                End If
            End If
        Catch ex As Exception
            Logger.Warn(ex, "读取自定义联机配置失败，将使用内置配置", LogBehavior.ToastIfDebug)
        End Try

        Return BuildDefault()
    End Function

    ''' <summary>
    ''' New objects are built on every call, so a caller can modify the result without affecting
    ''' later calls.
    ''' </summary>
    Private Function BuildDefault() As JObject
        Dim Link As New JObject From {
            {"DiscoverPeerId", DefaultPeerId},
            {"DiscoverPeer", DefaultPeer},
            {"Peers", New JArray() From {DefaultPeer}},
            {"MandatoryPeers", New JArray()},
            {"PeersBlackList", New JArray()},
            {"RandomPeer", 0},
            {"EasyTierVersion", BuiltInEasyTierVersion},
            {"Argument", ""},
            {"Downloads", New JArray() From {
                "https://ghfast.top/https://github.com/EasyTier/EasyTier/releases/download/v2.6.4/easytier-windows-{arch}-v2.6.4.zip",
                "https://gh-proxy.com/https://github.com/EasyTier/EasyTier/releases/download/v2.6.4/easytier-windows-{arch}-v2.6.4.zip",
                "https://github.com/EasyTier/EasyTier/releases/download/v2.6.4/easytier-windows-{arch}-v2.6.4.zip"
            }}
        }

        Return New JObject From {
            {"Link", Link}
        }
    End Function

End Module
