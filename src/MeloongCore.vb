Imports System.IO
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Core services that the modules and pages stand on: folders, the log and the settings file.
''' Holds no WPF type, so it also loads where WPF cannot.
''' </summary>
Namespace Global.MeloongCore

    Public NotInheritable Class Paths

        ''' <summary>The program's folder, ending in a separator.</summary>
        Public Shared ReadOnly Property Base As String = AppContext.BaseDirectory

        ''' <summary>The per-user data folder followed by the program's name and a separator; created when missing.</summary>
        Public Shared ReadOnly Property AppDataThenName As String
            Get
                Dim Folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PCL") & Path.DirectorySeparatorChar
                Directory.CreateDirectory(Folder)
                Return Folder
            End Get
        End Property

    End Class

    ''' <summary>What an entry asks the user to see, besides being written to the log file.</summary>
    Public Enum LogBehavior
        ''' <summary>A red hint, in a Debug build only.</summary>
        ToastIfDebug
        ''' <summary>A red hint.</summary>
        Toast
        ''' <summary>A message box.</summary>
        Alert
    End Enum

    Public NotInheritable Class Logger

        ''' <summary>Shows an entry to the user as its behaviour asks; set by the program at its start.</summary>
        Public Shared Show As Action(Of String, LogBehavior)
        Private Shared ReadOnly WriteLock As New Object

        Public Shared Sub Info(Text As String)
            Write("Info", Text, Nothing, Nothing)
        End Sub

        Public Shared Sub Warn(Text As String, Behavior As LogBehavior)
            Write("Warn", Text, Nothing, Behavior)
        End Sub

        Public Shared Sub Warn(Ex As Exception, Text As String, Behavior As LogBehavior)
            Write("Warn", Text, Ex, Behavior)
        End Sub

        Public Shared Sub [Error](Ex As Exception, Text As String, Behavior As LogBehavior)
            Write("Error", Text, Ex, Behavior)
        End Sub

        Private Shared Sub Write(Level As String, Text As String, Ex As Exception, Behavior As LogBehavior?)
            Try
                SyncLock WriteLock
                    File.AppendAllText(Paths.AppDataThenName & "Log.txt",
                        $"[{Date.Now:yyyy-MM-dd HH:mm:ss.fff}] [{Level}] {Text}{If(Ex Is Nothing, "", "：" & Ex.ToString())}{Environment.NewLine}")
                End SyncLock
            Catch
                ' The log must never take the program down with it.
            End Try
            If Behavior.HasValue AndAlso Show IsNot Nothing Then Show(If(Ex Is Nothing, Text, Text & "：" & Ex.Message), Behavior.Value)
        End Sub

    End Class

    ''' <summary>
    ''' Settings kept in one JSON file under Paths.AppDataThenName, read once and written on each change.
    ''' </summary>
    Public NotInheritable Class Settings

        Private Shared ReadOnly Defaults As New JObject From {
            {"LoginMsJson", "{}"},
            {"LoginLegacyName", ""},
            {"CacheMsV2Name", ""},
            {"LoginType", 0},
            {"LaunchSkinType", 0},
            {"LaunchSkinSlim", False}
        }
        Private Shared Data As JObject
        Private Shared ReadOnly DataLock As New Object

        Private Shared ReadOnly Property FilePath As String
            Get
                Return Paths.AppDataThenName & "Settings.json"
            End Get
        End Property

        ''' <summary>Loads the file on first use; a missing or broken file starts from the defaults.</summary>
        Private Shared Function Loaded() As JObject
            If Data Is Nothing Then
                Try
                    If File.Exists(FilePath) Then Data = JObject.Parse(File.ReadAllText(FilePath))
                Catch ex As Exception
                    Logger.Warn(ex, "读取设置失败，将使用默认设置", LogBehavior.Toast)
                End Try
                If Data Is Nothing Then Data = New JObject
            End If
            Return Data
        End Function

        Public Shared Function [Get](Of T)(Key As String) As T
            SyncLock DataLock
                Dim Value = If(Loaded()(Key), Defaults(Key))
                Return If(Value Is Nothing, Nothing, Value.ToObject(Of T)())
            End SyncLock
        End Function

        Public Shared Sub [Set](Key As String, Value As Object)
            SyncLock DataLock
                Loaded()(Key) = JToken.FromObject(Value)
                Try
                    File.WriteAllText(FilePath, Data.ToString())
                Catch ex As Exception
                    Logger.Error(ex, "保存设置失败", LogBehavior.Toast)
                End Try
            End SyncLock
        End Sub

    End Class

    Public Module Extensions

        ''' <summary>The JSON text as its Newtonsoft object (a JObject for an object), or Nothing for empty text.</summary>
        <Extension>
        Public Function DeserializeJson(Text As String) As Object
            Return JsonConvert.DeserializeObject(Text)
        End Function

    End Module

End Namespace
