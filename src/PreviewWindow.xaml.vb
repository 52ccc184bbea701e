' Shows an image and an optional earlier image in a WPF window, either side by side or stacked, at
' an integer zoom. The host pushes raw pixel arrays in, and each update reuses its WriteableBitmap
' unless the size changed. ApplyView then rebuilds the layout from shared state: the comparison
' combo's selection, the stack flag and CurrentZoom. It sets panel visibility, grid row and column
' sizes, image sizes and the title. Zoom buttons change CurrentZoom and highlight themselves,
' while orientation buttons only pass their Tag out through an event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Partial Public Class PreviewWindow
#Disable Warning CA1003 ' Use generic Event Handler instances
    Public Event OrientationRequested(operation As String)
#Enable Warning CA1003 ' Use generic Event Handler instances
    Private PreviewBitmap As WriteableBitmap
    Private BeforeBitmap As WriteableBitmap
    ''' <summary>
    ''' Whole-number magnification taken from a zoom button's Tag. A 320×200 bitmap at zoom 3 is
    ''' laid out as 960×600 units.
    ''' </summary>
    Private CurrentZoom As Integer = 1
    ''' <summary>
    ''' When true, After sits below Before instead of beside it. It only matters while both panels
    ''' are shown.
    ''' </summary>
    Private _stackComparison As Boolean = False
    ''' <summary>
    ''' Kept apart from Title so the zoom suffix can be rebuilt without piling up.
    ''' </summary>
    Private BaseTitleText As String = "Preview"

    Public Sub UpdateBitmap(pixels As UInteger(), width As Integer, height As Integer)
        ' A new bitmap is made only when none exists or the size differs. Source must then be
        ' reassigned because the Image still points at the old bitmap.
        If PreviewBitmap Is Nothing OrElse PreviewBitmap.PixelWidth <> width OrElse PreviewBitmap.PixelHeight <> height Then
            PreviewBitmap = New WriteableBitmap(width, height, 96, 96, PixelFormats.Bgra32, Nothing)
            Img_Preview.Source = PreviewBitmap
        End If
        ' Each UInteger is one Bgra32 pixel of four bytes, so the stride is width*4, and the array
        ' needs at least width*height entries.
        PreviewBitmap.WritePixels(New Int32Rect(0, 0, width, height), pixels, width * 4, 0)
        ApplyView()
    End Sub

    Public Sub UpdateBeforeBitmap(pixels As UInteger(), width As Integer, height As Integer)
        If BeforeBitmap Is Nothing OrElse BeforeBitmap.PixelWidth <> width OrElse BeforeBitmap.PixelHeight <> height Then
            BeforeBitmap = New WriteableBitmap(width, height, 96, 96, PixelFormats.Bgra32, Nothing)
            Img_Before.Source = BeforeBitmap
        End If
        BeforeBitmap.WritePixels(New Int32Rect(0, 0, width, height), pixels, width * 4, 0)
        ApplyView()
    End Sub

    Public Sub SetBaseTitle(text As String)
        BaseTitleText = text
        ' For example, "Preview" at zoom 2 gives "Preview  ·  2×".
        Title = String.Concat(BaseTitleText, "  ·  ", CurrentZoom.ToString, "×")
    End Sub

    Private Sub ApplyView()
        ' Returns early while either panel is still unset, so calls arriving before the layout
        ' exists do nothing.
        If Panel_Before Is Nothing OrElse Panel_After Is Nothing Then Return

        Dim activeComparison As ComboBoxItem = TryCast(CB_PreviewComparison.SelectedItem, ComboBoxItem)
        ' With no selection, the view counts as "After". "After" shows only the after panel,
        ' "Before" shows only the before panel, and any other text shows both.
        Dim ComparisonMode = If(activeComparison Is Nothing, "After", CStr(activeComparison.Content))
        Dim ShowBefore = ComparisonMode <> "After"
        Dim ShowAfter = ComparisonMode <> "Before"

        Panel_Before.Visibility = If(ShowBefore, Visibility.Visible, Visibility.Collapsed)
        Panel_After.Visibility = If(ShowAfter, Visibility.Visible, Visibility.Collapsed)

        Dim showComparison = ShowBefore AndAlso ShowAfter
        Bt_ToggleSplit.IsEnabled = showComparison
        ' The label names the layout a click would switch to.
        Bt_ToggleSplit.Content = If(_stackComparison, "One row", "One column")

        Grid.SetColumn(Panel_Before, 0)
        Grid.SetRow(Panel_Before, 0) ' Panel Before always goes into column 0, row 0

        If showComparison AndAlso _stackComparison Then
            ' STACKED layout:
            ' col: [Before] | [0px] | [0px]
            ' row: [Before] | [8px] | [After ]
            Column_Before.Width = New GridLength(1, GridUnitType.Star)
            Column_Gap.Width = New GridLength(0)
            Column_After.Width = New GridLength(0)
            Row_Before.Height = New GridLength(1, GridUnitType.Star)
            Row_Gap.Height = New GridLength(8)
            Row_After.Height = New GridLength(1, GridUnitType.Star)
            Grid.SetColumn(Panel_After, 0)
            Grid.SetRow(Panel_After, 2)
        Else
            ' SIDE-BY-SIDE layout:
            ' col: [Before] | [8px or 0px] | [After]
            ' row: [Before] | [0px        ] | [0px  ]
            Column_Before.Width = If(ShowBefore, New GridLength(1, GridUnitType.Star), New GridLength(0))
            Column_After.Width = If(ShowAfter, New GridLength(1, GridUnitType.Star), New GridLength(0))
            ' The 8-unit gap appears only when both panels are visible.
            Column_Gap.Width = New GridLength(If(showComparison, 8, 0))
            Row_Before.Height = New GridLength(1, GridUnitType.Star)
            Row_Gap.Height = New GridLength(0)
            Row_After.Height = New GridLength(0)
            Grid.SetColumn(Panel_After, 2)
            Grid.SetRow(Panel_After, 0)
        End If

        For Each img In {Img_Before, Img_Preview}
            Dim src = TryCast(img.Source, BitmapSource)
            If src IsNot Nothing Then
                img.Width = src.PixelWidth * CurrentZoom
                img.Height = src.PixelHeight * CurrentZoom
                ' Nearest-neighbour scaling keeps each enlarged pixel a sharp square block instead
                ' of a blur.
                RenderOptions.SetBitmapScalingMode(img, BitmapScalingMode.NearestNeighbor)
                img.SnapsToDevicePixels = True
            End If
        Next

        ' Refreshes the title so it shows the current zoom.
        SetBaseTitle(BaseTitleText)
    End Sub

    Private Sub ToggleSplit_Click(sender As Object, e As RoutedEventArgs) Handles Bt_ToggleSplit.Click
        If Not Bt_ToggleSplit.IsEnabled Then Return
        _stackComparison = Not _stackComparison
        ApplyView()
    End Sub

    Private Sub ComparisonChanged(sender As Object, e As SelectionChangedEventArgs) Handles CB_PreviewComparison.SelectionChanged
        ApplyView()
    End Sub

    Private Sub PreviewWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PreviewToolbar.Measure(New Size(Double.PositiveInfinity, 70))
        ' Chrome depth is the window width minus its content width. With a 500-unit toolbar and 16
        ' units of chrome, MinWidth becomes 528.
        Dim chromeDepth As Double = Math.Max(0, Me.ActualWidth - CType(Me.Content, FrameworkElement).ActualWidth)
        MinWidth = Math.Ceiling(PreviewToolbar.DesiredSize.Width + chromeDepth + 12)

        HighlightActiveZoomButton(Bt_Zoom1x)

        ApplyView()
    End Sub

    Private Sub Bt_Zoom_Click(sender As Object, e As RoutedEventArgs) Handles Bt_Zoom1x.Click, Bt_Zoom2x.Click, Bt_Zoom3x.Click, Bt_Zoom4x.Click
        Dim btn = CType(sender, Button)
        ' The Tag must be integer text, parsed with the invariant culture. Other text makes
        ' Integer.Parse throw.
        CurrentZoom = Integer.Parse(CStr(btn.Tag), System.Globalization.CultureInfo.InvariantCulture)
        ApplyView()
        HighlightActiveZoomButton(btn)
    End Sub

    Private Sub OrientationClick(sender As Object, e As RoutedEventArgs) Handles Bt_90CCW.Click, Bt_180.Click, Bt_90CW.Click, Bt_FlipHorizontal.Click, Bt_FlipVertical.Click, Bt_Transpose.Click
        ' The window does not change the image itself. The host gets the button's Tag text, such
        ' as "90" for a clockwise quarter turn, and is expected to send back a new bitmap.
        RaiseEvent OrientationRequested(CStr(CType(sender, Button).Tag))
    End Sub

    Private Sub HighlightActiveZoomButton(active As Button)
        For Each btn In {Bt_Zoom1x, Bt_Zoom2x, Bt_Zoom3x, Bt_Zoom4x}
            If btn Is active Then
                btn.Background = Brushes.Goldenrod
                btn.FontWeight = FontWeights.Bold
            Else
                ' ClearValue lets the style or default background show again instead of fixing a
                ' colour.
                btn.ClearValue(Control.BackgroundProperty)
                btn.FontWeight = FontWeights.Normal
            End If
        Next
    End Sub

End Class
