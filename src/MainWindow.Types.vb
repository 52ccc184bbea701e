' Nested helpers for MainWindow: GlassMessageContext routes title-bar drags, close clicks and the
' load event to its host window, and PerceptualColor holds three numeric components.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window

    Friend NotInheritable Class GlassMessageContext

        ''' <summary>
        ''' Host and CloseButton must both be set before any handler runs.
        ''' </summary>
        Public Host As Window

        Public CloseButton As Button

        Friend Sub OnTitleBarMouseDown(sender As Object, args As MouseButtonEventArgs)

            ' DragMove works only while the left button is held, so presses of other buttons are
            ' ignored.
            If args.LeftButton = MouseButtonState.Pressed Then Host.DragMove()

        End Sub

        Friend Sub OnCloseClicked(sender As Object, e As RoutedEventArgs)

            CloseWindow()

        End Sub

        Friend Sub CloseWindow()

            Host.Close()

        End Sub

        Friend Sub OnLoaded(sender As Object, e As EventArgs)

            ' Loading puts keyboard focus on the close button.
            SetInitialFocus()

        End Sub

        Friend Sub SetInitialFocus()

            CloseButton.Focus()

        End Sub

    End Class

    Private Structure PerceptualColor
        Public Lightness As Double
        Public A As Double
        Public B As Double
    End Structure

End Class
