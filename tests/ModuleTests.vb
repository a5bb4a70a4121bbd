Imports System.IO
Imports System.Text
Imports MeloongCore
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The modules' jobs, through their own code. Each test runs on the files and environment variables as the constructor
''' leaves them, and Dispose puts back what was there before.
''' </summary>
Public Class ModuleTests
    Implements IDisposable

    ''' <summary>
    ''' Paths.Base ends in a separator, so plain concatenation gives a path inside the program's PCL
    ''' subfolder.
    ''' </summary>
    Private ReadOnly LinkFile As String = Paths.Base & "PCL\LinkConfig.json"
    Private ReadOnly AuthorityFile As String = Paths.Base & "PCL\MsAuthority.txt"
    Private ReadOnly ClientIdFile As String = ModMsOAuth.ClientIdPath()
    Private ReadOnly LastAuthorityFile As String = Paths.AppDataThenName & "MsLastAuthority.txt"
    ''' <summary>
    ''' Each file's bytes before the test, or Nothing when it was absent, so Dispose knows whether
    ''' to write the file back or delete it.
    ''' </summary>
    Private ReadOnly SavedFiles As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Nothing here means the variable was unset, and Dispose sets it back to unset.
    ''' </summary>
    Private ReadOnly SavedEnv As New Dictionary(Of String, String)

    Public Sub New()
        ' Every test starts with none of the four files, so each lookup falls to its built-in
        ' value until the test writes one.
        For Each FilePath In {LinkFile, AuthorityFile, ClientIdFile, LastAuthorityFile}
            SavedFiles(FilePath) = If(File.Exists(FilePath), File.ReadAllBytes(FilePath), Nothing)
            File.Delete(FilePath)
        Next
        ' Cleared because these variables win over the files, as the precedence tests show.
        For Each Name In {"PCL_MS_AUTHORITY", "PCL_MS_CLIENT_ID"}
            SavedEnv(Name) = Environment.GetEnvironmentVariable(Name)
            Environment.SetEnvironmentVariable(Name, Nothing)
        Next
        ' Empty, so AuthorityBase looks past it to the remembered authority and then MsAuthority.
        ModMsOAuth.CurrentAuthority = ""
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so every test gets
    ''' this restore.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Saved In SavedFiles
            If Saved.Value Is Nothing Then File.Delete(Saved.Key) Else File.WriteAllBytes(Saved.Key, Saved.Value)
        Next
        For Each Saved In SavedEnv
            Environment.SetEnvironmentVariable(Saved.Key, Saved.Value)
        Next
        ModMsOAuth.CurrentAuthority = ""
        ' Without this, a Client ID that a test saved would stay in ModSecret's cache for the next
        ' test.
        ModSecret.MsOAuthResetClientId()
    End Sub

    ''' <summary>
    ''' A file with a Link object comes back whole: unknown keys such as Extra survive, and no
    ''' built-in Peers is merged in.
    ''' </summary>
    <Fact>
    Public Sub LinkConfigFileWithLinkIsReturnedAsItIs()
        File.WriteAllText(LinkFile, "{""Link"": {""DiscoverPeer"": ""tcp://127.0.0.1:11010""}, ""Extra"": 1}")
        Dim Config = ModLinkConfig.LoadLinkConfig()
        Assert.Equal("tcp://127.0.0.1:11010", Config("Link")("DiscoverPeer").ToString())
        Assert.Equal(1, Config("Extra").ToObject(Of Integer)())
        Assert.Null(Config("Link")("Peers"))
    End Sub

    <Fact>
    Public Sub LinkConfigFallsBackToAFreshBuiltInConfig()
        Dim Absent = ModLinkConfig.LoadLinkConfig()
        Assert.Equal(ModLinkConfig.DefaultPeer, Absent("Link")("DiscoverPeer").ToString())
        Assert.Equal(ModLinkConfig.BuiltInEasyTierVersion, Absent("Link")("EasyTierVersion").ToObject(Of Integer)())
        ' Each call builds a new object, so changing one result leaves the next untouched.
        CType(Absent("Link")("Peers"), JArray).Clear()
        Assert.Single(CType(ModLinkConfig.LoadLinkConfig()("Link")("Peers"), JArray))

        ' A file that parses but lacks Link, and one that doesn't parse at all, both give the
        ' built-in config.
        File.WriteAllText(LinkFile, "{""Other"": {}}")
        Assert.Equal(ModLinkConfig.DefaultPeer, ModLinkConfig.LoadLinkConfig()("Link")("DiscoverPeer").ToString())
        File.WriteAllText(LinkFile, "{ not json")
        Assert.Equal(ModLinkConfig.DefaultPeer, ModLinkConfig.LoadLinkConfig()("Link")("DiscoverPeer").ToString())
    End Sub

    ''' <summary>
    ''' Whitespace counts as empty at each level and values are trimmed, so " consumers" in the file
    ''' gives "consumers", and a blank variable still defers to the file.
    ''' </summary>
    <Fact>
    Public Sub MsAuthorityPrefersEnvironmentThenFileThenBuiltIn()
        Assert.Equal(ModMsOAuth.BuiltInAuthority, ModMsOAuth.MsAuthority())
        File.WriteAllText(AuthorityFile, "   ")
        Assert.Equal(ModMsOAuth.BuiltInAuthority, ModMsOAuth.MsAuthority())
        File.WriteAllText(AuthorityFile, " consumers" & vbCrLf)
        Assert.Equal("consumers", ModMsOAuth.MsAuthority())
        Environment.SetEnvironmentVariable("PCL_MS_AUTHORITY", " ")
        Assert.Equal("consumers", ModMsOAuth.MsAuthority())
        Environment.SetEnvironmentVariable("PCL_MS_AUTHORITY", " organizations ")
        Assert.Equal("organizations", ModMsOAuth.MsAuthority())
    End Sub

    ''' <summary>
    ''' AuthorityBase prefixes the first non-empty of CurrentAuthority, the remembered authority and
    ''' MsAuthority with the sign-in host.
    ''' </summary>
    <Fact>
    Public Sub AuthorityBasePrefersCurrentThenRememberedThenMsAuthority()
        File.WriteAllText(AuthorityFile, "consumers")
        Assert.Equal("https://login.microsoftonline.com/consumers", ModMsOAuth.AuthorityBase)
        ModMsOAuth.SaveLastAuthority("remembered")
        Assert.Equal("https://login.microsoftonline.com/remembered", ModMsOAuth.AuthorityBase)
        ModMsOAuth.CurrentAuthority = "current"
        Assert.Equal("https://login.microsoftonline.com/current", ModMsOAuth.AuthorityBase)
        ' MsBaseUrl follows MsAuthority alone.
        Assert.Equal("https://login.microsoftonline.com/consumers", ModMsOAuth.MsBaseUrl)
    End Sub

    <Fact>
    Public Sub LoadClientIdPrefersEnvironmentThenQuotedFileThenBuiltIn()
        Assert.Equal(ModMsOAuth.BuiltInClientId, ModMsOAuth.LoadClientId())
        ' Surrounding spaces, the line break and the quotes are all stripped from the file's
        ' value.
        File.WriteAllText(ClientIdFile, "  ""abc-123""  " & vbCrLf)
        Assert.Equal("abc-123", ModMsOAuth.LoadClientId())
        Environment.SetEnvironmentVariable("PCL_MS_CLIENT_ID", " env-id ")
        Assert.Equal("env-id", ModMsOAuth.LoadClientId())
    End Sub

    <Fact>
    Public Sub SaveClientIdWritesWithoutBomAndTheNextReadSeesIt()
        ' This read fills ModSecret's cache, so the later asserts pass only if saving drops the
        ' kept value.
        Dim Before = ModSecret.OAuthClientId
        ModMsOAuth.SaveClientId("  11111111-2222-3333-4444-555555555555 ")
        ' The bytes must match exactly: trimmed, with no byte-order mark and no trailing newline.
        Assert.Equal(Encoding.ASCII.GetBytes("11111111-2222-3333-4444-555555555555"), File.ReadAllBytes(ClientIdFile))
        Assert.NotEqual(Before, ModSecret.OAuthClientId)
        Assert.Equal("11111111-2222-3333-4444-555555555555", ModSecret.OAuthClientId)
        Assert.True(ModMsOAuth.IsConfigured())
    End Sub

    <Fact>
    Public Sub LastAuthoritySavesReadsTrimmedAndClears()
        ' With no file, the remembered authority reads as empty rather than Nothing.
        Assert.Equal("", ModMsOAuth.ReadLastAuthority())
        ModMsOAuth.SaveLastAuthority(" tenant-a " & vbLf)
        Assert.Equal("tenant-a", ModMsOAuth.ReadLastAuthority())
        ModMsOAuth.ClearLastAuthority()
        Assert.False(File.Exists(LastAuthorityFile))
        Assert.Equal("", ModMsOAuth.ReadLastAuthority())
    End Sub

End Class
