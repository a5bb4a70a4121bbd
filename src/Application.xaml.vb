Imports MeloongCore

Class Application

    ''' <summary>Routes what the log asks the user to see, then shows the main window.</summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Set before the main window is built, so an entry logged meanwhile still arrives here;
        ' its Toast then shows nothing, since Hint calls FrmMain?.ShowHint while FrmMain is
        ' Nothing.
        Logger.Show =
            Sub(Text As String, Behavior As LogBehavior)
                Select Case Behavior
                    Case LogBehavior.Toast
                        Hint(Text, HintType.Red, False)
                    Case LogBehavior.Alert
                        MyMsgBox(Text, "出错了", "确定", "", "", True, True, False, Nothing, Nothing, Nothing)
                    ' Shows nothing in a Release build; Logger.Write has already written the entry
                    ' to the log file.
                    Case LogBehavior.ToastIfDebug
#If DEBUG Then
                        Hint(Text, HintType.Red, False)
#End If
                End Select
            End Sub
        FrmMain = New FormMain
        FrmMain.Show()
    End Sub

End Class
