Imports System.Threading
Imports MeloongCore

''' <summary>
''' Threads, processes and the clipboard, as the pages call them.
''' </summary>
Public Module ModBase

    ''' <summary>Runs the action on the UI thread: at once when already on it, else queued, and waited for when ForceWait is True.</summary>
    Public Sub RunInUi(Action As Action, ForceWait As Boolean)
        Dim Dispatcher = Application.Current.Dispatcher
        If Dispatcher.CheckAccess() Then
            Action()
        ElseIf ForceWait Then
            Dispatcher.Invoke(Action)
        Else
            Dispatcher.BeginInvoke(Action)
        End If
    End Sub

    ''' <summary>Runs the action on a new named background thread; an exception that escapes it is logged.</summary>
    Public Sub RunInNewThread(Action As Action, Name As String, Priority As ThreadPriority)
        Dim Worker As New Thread(
            Sub()
                Try
                    Action()
                Catch ex As Exception
                    Logger.Error(ex, $"线程 {Name} 出错", LogBehavior.ToastIfDebug)
                End Try
            End Sub) With {.Name = Name, .Priority = Priority, .IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub OpenWebsite(Url As String)
        Try
            Process.Start(New ProcessStartInfo(Url) With {.UseShellExecute = True})
        Catch ex As Exception
            Logger.Warn(ex, "打开网页失败：" & Url, LogBehavior.Toast)
        End Try
    End Sub

    ''' <summary>Puts the text on the clipboard, which only the UI thread may touch; waits for it when ForceWait is True.</summary>
    Public Sub ClipboardSet(Text As String, ForceWait As Boolean)
        RunInUi(
        Sub()
            Try
                Clipboard.SetText(Text)
            Catch ex As Exception
                Logger.Warn(ex, "复制到剪贴板失败", LogBehavior.Toast)
            End Try
        End Sub, ForceWait)
    End Sub

    ''' <summary>Starts the program with the arguments; throws when it can't.</summary>
    Public Sub StartProcess(FileName As String, Arguments As String)
        Process.Start(FileName, Arguments)
    End Sub

End Module
