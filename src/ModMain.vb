Imports System.Windows.Controls
Imports MeloongCore

''' <summary>
''' The main window, its hints and the program's dialogs.
''' </summary>
Public Module ModMain

    ''' <summary>The main window, set at the program's start.</summary>
    Public FrmMain As FormMain

    Public Enum HintType
        Blue
        Green
        Red
    End Enum

    ''' <summary>A short message shown in the main window in the type's colour; also logged when Log is True.</summary>
    Public Sub Hint(Text As String, Type As HintType, Log As Boolean)
        If Log Then Logger.Info("[Hint] " & Text)
        RunInUi(Sub() FrmMain?.ShowHint(Text, Type), False)
    End Sub

    ''' <summary>
    ''' A modal dialog with the buttons whose text is not empty. Returns the number (1 to 3) of the button pressed, after
    ''' running its action, or 0 when the dialog is closed otherwise or, off the UI thread without ForceWait, only queued.
    ''' </summary>
    Public Function MyMsgBox(Caption As String, Title As String, Button1 As String, Button2 As String, Button3 As String,
                             IsWarn As Boolean, HighLight As Boolean, ForceWait As Boolean,
                             Action1 As Action, Action2 As Action, Action3 As Action) As Integer
        Dim Result = 0
        RunInUi(
        Sub()
            Result = ShowBox(Title, New TextBlock With {.Text = Caption, .TextWrapping = TextWrapping.Wrap}, {Button1, Button2, Button3}, IsWarn, HighLight)
            If Result > 0 Then CType({Action1, Action2, Action3}(Result - 1), Action)?.Invoke()
        End Sub, ForceWait)
        Return Result
    End Function

    ''' <summary>
    ''' A modal input dialog. Returns the text on Button1, Nothing on Button2 or close. A rule returns a message for
    ''' text that it refuses; the message is hinted and the dialog asked again.
    ''' </summary>
    Public Function MyMsgBoxInput(Title As String, Text As String, DefaultInput As String, Rules As IEnumerable(Of Func(Of String, String)),
                                  HintText As String, Button1 As String, Button2 As String, IsWarn As Boolean) As String
        Dim Input As String = Nothing
        RunInUi(
        Sub()
            Dim Stack As New StackPanel
            Stack.Children.Add(New TextBlock With {.Text = Text, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)})
            Stack.Children.Add(New TextBlock With {.Text = HintText, .FontSize = 12, .Foreground = New MyColor(140, 148, 160)})
            Dim Box As New TextBox With {.Text = DefaultInput, .Height = 28, .MinWidth = 300, .VerticalContentAlignment = VerticalAlignment.Center}
            Stack.Children.Add(Box)
            If ShowBox(Title, Stack, {Button1, Button2}, IsWarn, True) = 1 Then Input = Box.Text
        End Sub, True)
        Dim Refused = If(Input Is Nothing OrElse Rules Is Nothing, Nothing, Rules.Select(Function(Rule) Rule(Input)).FirstOrDefault(Function(Message) Not String.IsNullOrEmpty(Message)))
        If Refused Is Nothing Then Return Input
        Hint(Refused, HintType.Red, False)
        Return MyMsgBoxInput(Title, Text, Input, Rules, HintText, Button1, Button2, IsWarn)
    End Function

    ''' <summary>Shows a modal window with the title, the content and the non-empty buttons; returns the number of the button pressed, or 0.</summary>
    Private Function ShowBox(Title As String, Content As UIElement, Buttons As String(), IsWarn As Boolean, HighLight As Boolean) As Integer
        Dim Result = 0
        Dim Box As New Window With {
            .Title = Title, .SizeToContent = SizeToContent.WidthAndHeight, .MaxWidth = 560, .ResizeMode = ResizeMode.NoResize,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner, .ShowInTaskbar = False
        }
        If FrmMain IsNot Nothing AndAlso FrmMain.IsLoaded Then Box.Owner = FrmMain
        Dim Stack As New StackPanel With {.Margin = New Thickness(22, 18, 22, 18)}
        Stack.Children.Add(New TextBlock With {.Text = Title, .FontSize = 17, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 10),
                                               .Foreground = If(IsWarn, New MyColor(215, 50, 50), New MyColor(52, 61, 74))})
        Stack.Children.Add(Content)
        Dim Btns As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 16, 0, 0)}
        For i = 0 To Buttons.Length - 1
            If String.IsNullOrEmpty(Buttons(i)) Then Continue For
            Dim Number = i + 1
            Dim Btn As New Button With {.Content = Buttons(i), .MinWidth = 80, .Height = 30, .Padding = New Thickness(12, 0, 12, 0),
                                        .Margin = New Thickness(10, 0, 0, 0), .IsDefault = HighLight AndAlso Number = 1}
            AddHandler Btn.Click,
                Sub()
                    Result = Number
                    Box.Close()
                End Sub
            Btns.Children.Add(Btn)
        Next
        Stack.Children.Add(Btns)
        Box.Content = Stack
        Box.ShowDialog()
        Return Result
    End Function

End Module
