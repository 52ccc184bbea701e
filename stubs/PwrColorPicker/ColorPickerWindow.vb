' Stand-in for the PwrColorPicker library's ColorPickerWindow, which no package registry serves:
' a dialog that shows the starting colour on a swatch and sets red, green and blue with three
' 0-255 sliders. OK closes it with DialogResult True and ColorResult the chosen colour; any other
' way of closing it gives False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ColorPickerWindow
    Inherits Window

    Private ReadOnly _sliders(2) As Slider
    Private ReadOnly _swatch As New Border With {.Height = 48, .BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1)}

    Public Property ColorResult As Color

    Public Sub New(initial As Color)
        Title = "Pick a color"
        Width = 300
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        Dim layout As New StackPanel With {.Margin = New Thickness(12)}
        layout.Children.Add(_swatch)
        Dim names = {"Red", "Green", "Blue"}
        Dim values = {initial.R, initial.G, initial.B}
        For channel As Integer = 0 To 2
            layout.Children.Add(New TextBlock With {.Text = names(channel), .Margin = New Thickness(0, 8, 0, 0)})
            _sliders(channel) = New Slider With {.Minimum = 0, .Maximum = 255, .Value = values(channel),
                                                 .TickFrequency = 1, .IsSnapToTickEnabled = True}
            AddHandler _sliders(channel).ValueChanged, Sub() ShowColor()
            layout.Children.Add(_sliders(channel))
        Next

        Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 80, .Margin = New Thickness(0, 12, 0, 0),
                                   .HorizontalAlignment = HorizontalAlignment.Right}
        AddHandler ok.Click, Sub() DialogResult = True
        layout.Children.Add(ok)
        Content = layout
        ShowColor()
    End Sub

    Private Sub ShowColor()
        ColorResult = Color.FromRgb(CByte(_sliders(0).Value), CByte(_sliders(1).Value), CByte(_sliders(2).Value))
        _swatch.Background = New SolidColorBrush(ColorResult)
    End Sub

End Class
