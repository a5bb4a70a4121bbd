''' <summary>
''' The main window: chooses between the pages, each created once and shown again when chosen, opens the Client ID
''' dialog and shows the hints.
''' </summary>
Public Class FormMain

    Private ReadOnly FrmAccount As New PageAccount
    Private ReadOnly FrmAbout As New PageOtherAbout
    Private ReadOnly HintTimer As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(4)}

    Private Sub FormMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler HintTimer.Tick,
            Sub()
                HintTimer.Stop()
                PanHint.Visibility = Visibility.Collapsed
            End Sub
        PanContent.Content = FrmAccount
    End Sub

    Private Sub BtnAccount_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnAccount.Click
        PanContent.Content = FrmAccount
    End Sub

    Private Sub BtnAbout_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnAbout.Click
        PanContent.Content = FrmAbout
    End Sub

    Private Sub BtnClientId_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnClientId.Click
        ModMsOAuth.ShowConfigDialog()
    End Sub

    ''' <summary>Shows the text in the hint bar in the type's colour, until a few seconds pass without another hint.</summary>
    Public Sub ShowHint(Text As String, Type As HintType)
        LabHint.Text = Text
        PanHint.Background = If(Type = HintType.Red, New MyColor(230, 70, 70), If(Type = HintType.Green, New MyColor(40, 160, 70), New MyColor(19, 112, 243)))
        PanHint.Visibility = Visibility.Visible
        HintTimer.Stop()
        HintTimer.Start()
    End Sub

End Class
