Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>The base of the right-hand pages.</summary>
Public Class MyPageRight
    Inherits UserControl
End Class

Public Class MyScrollViewer
    Inherits ScrollViewer
End Class

''' <summary>A white card with rounded corners that holds one child.</summary>
Public Class MyCard
    Inherits Border
    Public Sub New()
        Background = Brushes.White
        CornerRadius = New CornerRadius(6)
        Padding = New Thickness(20, 15, 20, 15)
    End Sub
End Class

''' <summary>A bordered text button that raises Click on a left click.</summary>
Public Class MyButton
    Inherits Border

    Private ReadOnly Label As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
    Public Event Click(sender As Object, e As MouseButtonEventArgs)

    Public Property Text As String
        Get
            Return Label.Text
        End Get
        Set(value As String)
            Label.Text = value
        End Set
    End Property

    Public Sub New()
        Child = Label
        Padding = New Thickness(14, 6, 14, 6)
        CornerRadius = New CornerRadius(4)
        BorderThickness = New Thickness(1)
        Background = Brushes.Transparent
        Cursor = Cursors.Hand
        SetResourceReference(BorderBrushProperty, "ColorBrush1")
        Label.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
    End Sub

    Private Sub MyButton_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        RaiseEvent Click(Me, e)
    End Sub

End Class

''' <summary>A list row: a title, an info text and, for links, a logo on the left. Each property shows as soon as it is set.</summary>
Public Class MyListItem
    Inherits DockPanel

    Public Enum CheckType
        Title
        Text
        Links
    End Enum

    Private ReadOnly ImgLogo As New Image With {.Width = 36, .Height = 36, .Margin = New Thickness(0, 0, 12, 0), .Visibility = Visibility.Collapsed}
    Private ReadOnly LabTitle As New TextBlock With {.FontSize = 14, .Visibility = Visibility.Collapsed}
    Private ReadOnly LabInfo As New TextBlock With {.FontSize = 12.5, .TextWrapping = TextWrapping.Wrap, .Visibility = Visibility.Collapsed}
    Private _Type As CheckType = CheckType.Text

    Public Sub New()
        Children.Add(ImgLogo)
        Dim Texts As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center}
        Texts.Children.Add(LabTitle)
        Texts.Children.Add(LabInfo)
        Children.Add(Texts)
        LabTitle.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushCard1")
        LabInfo.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushContrast2")
    End Sub

    ''' <summary>Title rows show a large bold title; the others a bold title over their info.</summary>
    Public Property [Type] As CheckType
        Get
            Return _Type
        End Get
        Set(value As CheckType)
            _Type = value
            LabTitle.FontSize = If(value = CheckType.Title, 17, 14)
            LabTitle.FontWeight = If(value = CheckType.Title, FontWeights.Normal, FontWeights.Bold)
        End Set
    End Property

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(value As String)
            ShowText(LabTitle, value)
        End Set
    End Property

    Public Property Info As String
        Get
            Return LabInfo.Text
        End Get
        Set(value As String)
            ShowText(LabInfo, value)
        End Set
    End Property

    ''' <summary>Shows the text, or hides the label while it is empty.</summary>
    Private Shared Sub ShowText(Label As TextBlock, Text As String)
        Label.Text = Text
        Label.Visibility = If(String.IsNullOrEmpty(Text), Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>The logo's URI, such as a pack URI of a resource image.</summary>
    Public Property Logo As String
        Get
            Return If(ImgLogo.Source?.ToString(), "")
        End Get
        Set(value As String)
            ImgLogo.Source = New BitmapImage(New Uri(value))
            ImgLogo.Visibility = Visibility.Visible
        End Set
    End Property

End Class

''' <summary>An RGB colour usable wherever a Brush is expected.</summary>
Public Class MyColor
    Public ReadOnly Color As Color
    Public Sub New(R As Byte, G As Byte, B As Byte)
        Color = Color.FromRgb(R, G, B)
    End Sub
    Public Shared Widening Operator CType(Value As MyColor) As Brush
        Return New SolidColorBrush(Value.Color)
    End Operator
End Class
