' Saves and restores the window's processing settings as "key=value" text lines, applies named
' image presets, loads a source image path, and shows a styled modal message window.
' CaptureSettings writes lines that ReadSettings parses back into a dictionary, and
' RestoreSettings pushes that dictionary into the controls. RestoreSettings and ApplyImagePreset
' set _suppressPipelineRebuild and _changingSettings for the whole batch of control changes and
' clear them in Finally, so they are reset even when a step throws. Labels, enabled state and
' sizing are then refreshed once. LoadSource follows the same flag pattern and then marks geometry
' dirty and the preview invalid.
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Builds the lines in a fixed order: constant header values, then sliders, choice boxes,
    ''' priority boxes and check boxes keyed by control Name, which RestoreSettings looks up by the
    ''' same names. Compression tests Bitmap first, then RLE, and writes "Auto" when neither is
    ''' checked.
    ''' </summary>
    Private Function CaptureSettings(includeSource As Boolean) As List(Of String)
        Dim values As New List(Of String) From {
            "PipelineVersion=3",
            "ClassifierVersion=2",
            "Width=" & TextBoxWidth.Text,
            "Height=" & TextBoxHeight.Text,
            "Background=" & GlobalColor,
            "Orientation=" & String.Join(",", _orientation),
            "Alias=" & TextBoxAlias.Text,
            "CustomBlack=" & ColorHex(_customBlack),
            "CustomWhite=" & ColorHex(_customWhite),
            "CustomAccent=" & ColorHex(_customAccent),
            "Compression=" & If(RB_Bitmap.IsChecked, "Bitmap", If(RB_RLE.IsChecked, "RLE", "Auto")),
            "RandomSeed=12345"
        }

        ' Invariant culture keeps "." as the decimal separator whatever the user's locale, so the
        ' file reads back the same on any machine.
        For Each slider In SettingSliders()
            values.Add(slider.Name & "=" & slider.Value.ToString(CultureInfo.InvariantCulture))
        Next

        For Each combo In SettingChoices()
            values.Add(combo.Name & "=" & Choice(combo))
        Next

        For Each combo In _priorityControls
            values.Add(combo.Name & "=" & Choice(combo))
        Next

        For Each check In SettingChecks()
            ' IsChecked is nullable, so an unset box writes an empty value, which Boolean.TryParse
            ' rejects on restore, leaving that box unchanged.
            values.Add(check.Name & "=" & check.IsChecked.ToString())
        Next

        If includeSource Then
            values.Add("SourcePath=" & Path.GetFullPath(FilePathIn))
            ' Reuses the cached digest when one exists and hashes the file only otherwise.
            values.Add("SourceSHA256=" & If(String.IsNullOrEmpty(_sourceDigest), FileDigest(FilePathIn), _sourceDigest))
        End If

        Return values
    End Function

    ''' <summary>
    ''' Each line is split at its first "=", and key and value are trimmed, so "Width = 800" gives
    ''' key "Width" and value "800". Lines with no "=", with "=" as the first character, or starting
    ''' with ";" after leading spaces are skipped. Keys ignore case, and a repeated key keeps its
    ''' last value.
    ''' </summary>
    Private Shared Function ReadSettings(path As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each line In File.ReadAllLines(path, Encoding.UTF8)
            Dim split = line.IndexOf("="c)
            If split > 0 AndAlso Not line.TrimStart().StartsWith(";") Then
                values(line.Substring(0, split).Trim()) = line.Substring(split + 1).Trim()
            End If
        Next

        Return values
    End Function

    ''' <summary>
    ''' The fallback is used only when the key is absent; a key present with an empty value returns
    ''' the empty string.
    ''' </summary>
    Private Shared Function Saved(values As Dictionary(Of String, String), key As String, fallback As String) As String
        Dim value As String = Nothing
        If Not values.TryGetValue(key, value) Then Return fallback
        Return value
    End Function

    Private Shared Function ReadSavedColor(value As String, fallback As Color) As Color
        ' Only the exact "#RRGGBB" form is accepted; "#FF0000" converts, while "Red" or an
        ' eight-digit "#AARRGGBB" returns the fallback.
        If Not Regex.IsMatch(value, "^#[0-9A-Fa-f]{6}$") Then Return fallback
        Return DirectCast(ColorConverter.ConvertFromString(value), Color)
    End Function

    Private Sub RestoreSettings(values As Dictionary(Of String, String))
        _suppressPipelineRebuild = True
        _changingSettings = True

        Try
            ' These four controls are reset first, so a file lacking their keys restores them to
            ' these defaults instead of keeping the current values.
            SL_Shadows.Value = 0
            SL_Highlights.Value = 0
            SelectChoice(CB_RemoveIsolatedPixels, "Off")
            SelectChoice(CB_DitherPlanes, "Both planes")

            For Each slider In SettingSliders()
                If values.ContainsKey(slider.Name) Then
                    ' Unparsable text keeps the slider's current value, and the result is clamped
                    ' to the slider range; with a range of -20 to 20, a saved "35" becomes 20.
                    slider.Value = Math.Max(slider.Minimum, Math.Min(slider.Maximum, ParseDoubleInvariant(values(slider.Name), slider.Value)))
                End If
            Next

            For Each combo In SettingChoices()
                If values.ContainsKey(combo.Name) Then SelectChoice(combo, values(combo.Name))
            Next

            For Each check In SettingChecks()
                Dim state As Boolean
                If values.ContainsKey(check.Name) AndAlso Boolean.TryParse(values(check.Name), state) Then check.IsChecked = state
            Next

            Dim priorities(_priorityControls.Length - 1) As Integer
            For i = 0 To _priorityControls.Length - 1
                ' A missing key yields "-", which fails to parse and leaves that priority as 0;
                ' the TryParse result is deliberately not checked.
                Integer.TryParse(Saved(values, _priorityControls(i).Name, "-"), priorities(i))
            Next
            SetProcessingPriorities(priorities)

            Dim widthValue As Integer
            Dim heightValue As Integer
            ' Both sizes fall back to the current text, must parse, lie in 1..65535, and their
            ' product must stay within MaximumImagePixels. CLng is needed because 65535 × 65535 =
            ' 4,294,836,225 overflows Integer. If any test fails the dimensions are left as they
            ' are.
            If Integer.TryParse(Saved(values, "Width", TextBoxWidth.Text), widthValue) AndAlso
               Integer.TryParse(Saved(values, "Height", TextBoxHeight.Text), heightValue) AndAlso
               widthValue > 0 AndAlso heightValue > 0 AndAlso
               widthValue <= 65535 AndAlso
               heightValue <= 65535 AndAlso
               CLng(widthValue) * heightValue <= MaximumImagePixels Then
                SetDimensions(widthValue, heightValue)
            End If

            _orientation.Clear()
            ' Only known tokens are kept, in their saved order and with repeats; a missing key
            ' splits to a single empty item, which is rejected, so the list ends up empty.
            For Each item In Saved(values, "Orientation", "").Split(","c)
                If {"90", "-90", "180", "H", "V", "T"}.Contains(item) Then _orientation.Add(item)
            Next

            _customBlack = ReadSavedColor(Saved(values, "CustomBlack", "#000000"), Colors.Black)
            _customWhite = ReadSavedColor(Saved(values, "CustomWhite", "#FFFFFF"), Colors.White)
            ' The default accent follows the current type, yellow for "BWY" and red otherwise,
            ' while malformed saved text always falls back to red.
            _customAccent = ReadSavedColor(Saved(values, "CustomAccent", If(Choice(CB_Type) = "BWY", "#FFFF00", "#FF0000")), Colors.Red)

            Dim customDark = ToOklab(_customBlack.R, _customBlack.G, _customBlack.B).Lightness
            Dim customLight = ToOklab(_customWhite.R, _customWhite.G, _customWhite.B).Lightness
            ' Custom black must be darker than custom white in Oklab lightness; a swapped pair
            ' such as black "#FFFFFF" with white "#000000" resets both to pure black and white.
            If customDark >= customLight Then
                _customBlack = Colors.Black
                _customWhite = Colors.White
            End If

            ' Round-tripping through ReadSavedColor and ColorHex normalises the background, so
            ' malformed saved text becomes black.
            GlobalColor = ColorHex(ReadSavedColor(Saved(values, "Background", GlobalColor), Colors.Black))
            BtnPickColor.Background = New SolidColorBrush(ReadSavedColor(GlobalColor, Colors.Black))
            TextBoxAlias.Text = Saved(values, "Alias", TextBoxAlias.Text)

            ' Any value other than "Bitmap" or "RLE", including a missing key, selects Auto.
            Select Case Saved(values, "Compression", "Auto")
                Case "Bitmap" : RB_Bitmap.IsChecked = True
                Case "RLE" : RB_RLE.IsChecked = True
                Case Else : RB_Auto.IsChecked = True
            End Select

            ' A non-Custom panel profile is replaced by the generic one for the current type, so
            ' type "BWY" selects "Generic BWY".
            If Choice(CB_PanelProfile) <> "Custom" Then SelectChoice(CB_PanelProfile, "Generic " & Choice(CB_Type))
        Finally
            _suppressPipelineRebuild = False
            _changingSettings = False
        End Try

        ' Refreshes run after the flags are cleared, once for the whole restore rather than per
        ' control.
        UpdateSliderValueLabels()
        UpdateExtendedEnabledState()
        InvalidateSizing()
    End Sub

    '------------------------------------------------------------------------------------
    'Image Presets

    Private Sub ApplyImagePreset(sender As Object, e As RoutedEventArgs) Handles Bt_ApplyImagePreset.Click
        Dim preset As String = Choice(CB_ImagePreset)
        ' "Custom" has no preset values, so the current settings stay untouched.
        If preset = "Custom" Then Return

        _changingSettings = True
        _suppressPipelineRebuild = True

        Try
            ' Presets start from reset sliders and cleared options, so none inherits values from a
            ' previously applied preset.
            ResetSliderValues()

            CBox_Invert.IsChecked = False
            CBox_Auto_Levels.IsChecked = False
            CBox_Edge_Preservation.IsChecked = False
            SelectChoice(CB_RemoveIsolatedPixels, "Off")
            SelectChoice(CB_DitherPlanes, "Both planes")
            SelectChoice(CB_Dither_Type, "N/A")
            ' Priorities become 1, 2, 3 … in the order of _priorityControls.
            Dim defaultPriorities(_priorityControls.Length - 1) As Integer
            For i = 0 To defaultPriorities.Length - 1
                defaultPriorities(i) = i + 1
            Next
            SetProcessingPriorities(defaultPriorities)

            Select Case preset
                Case "Photograph", "Portrait"
                    SelectChoice(CB_ResizeMethod, "Lanczos")
                    SelectChoice(CB_Dither_Type, "Floyd Steinberg")
                    SL_DitheringStrenght.Value = 75
                    SL_Gamma.Value = -4
                    SL_Contrast.Value = 6
                    SL_Shadows.Value = 8
                    SL_Highlights.Value = -8
                    SL_Sharpening.Value = 4

                    ' Portrait takes the Photograph resize, dither type and strength, then
                    ' overrides five sliders.
                    If preset = "Portrait" Then
                        SL_Gamma.Value = -6
                        SL_Contrast.Value = 3
                        SL_Shadows.Value = 12
                        SL_Highlights.Value = -10
                        SL_Sharpening.Value = 2
                    End If
                Case "Text"
                    SelectChoice(CB_ResizeMethod, "Bicubic")
                    SL_Contrast.Value = 20
                    SL_Sharpening.Value = 12
                    SL_BlackWhite_Threshold.Value = 60
                Case "Line Art"
                    SelectChoice(CB_ResizeMethod, "Bicubic")
                    SL_Contrast.Value = 12
                    SL_Sharpening.Value = 8
                ' Pixel Art changes only the resize method, so dithering stays "N/A" from the
                ' reset above.
                Case "Pixel Art"
                    SelectChoice(CB_ResizeMethod, "Nearest neighbour")
            End Select
        Finally
            _changingSettings = False
            _suppressPipelineRebuild = False
        End Try

        UpdateSliderValueLabels()
        UpdateExtendedEnabledState()
        InvalidateSizing()
    End Sub
    '------------------------------------------------------------------------------------
    'File Processing

    Private Sub LoadSource(sourcePath As String)
        ' Dimensions are read first, so if reading the source fails nothing in the window has been
        ' changed yet.
        Dim dimensions = GetDimensions(sourcePath)
        ResetImageProcessingControls()
        _changingSettings = True

        Try
            FilePathIn = Path.GetFullPath(sourcePath)
            FileAddress = Path.GetDirectoryName(FilePathIn)
            FileNameIn = Path.GetFileName(sourcePath)
            FileNameNoExtension = Path.GetFileNameWithoutExtension(sourcePath)
            ' The output goes beside the source with a fixed suffix; "C:\img\photo.png" gives
            ' "C:\img\photo_processed.bmp".
            FileNameOut = FileNameNoExtension & "_processed.bmp"
            FilePathOut = Path.Combine(FileAddress, FileNameOut)

            TextBoxInput.Text = FilePathIn
            TextBoxOutput.Text = FilePathOut

            TextBoxInput.ScrollToHome()
            TextBoxOutput.ScrollToHome()

            ' A new source drops any saved orientation and takes its own pixel size, with display
            ' size marked "Custom".
            _orientation.Clear()
            SetDimensions(dimensions.Item1, dimensions.Item2)
            SelectChoice(CB_DisplaySize, "Custom")
        Finally
            _changingSettings = False
        End Try

        _geometryDirty = True
        PreviewIsValid = False
    End Sub

    ''' <summary>
    ''' Packs as 0xAARRGGBB with alpha forced to FF; R=&amp;H12, G=&amp;H34, B=&amp;H56 gives
    ''' &amp;HFF123456.
    ''' </summary>
    Private Shared Function PackedColor(c As Color) As UInt32
        Return CType(c.R, UInt32) << 16 Or CType(c.G, UInt32) << 8 Or CType(c.B, UInt32) Or &HFF000000UI
    End Function

    ''' <summary>
    ''' Keeps the top 5 bits of red, 6 of green and 5 of blue; (255, 128, 0) gives 31&lt;&lt;11 +
    ''' 32&lt;&lt;5 + 0 = 64512, or &amp;HFC00.
    ''' </summary>
    Private Shared Function Color565(c As Color) As UInt16
        Return CType(((CInt(c.R) >> 3) << 11) Or ((CInt(c.G) >> 2) << 5) Or (CInt(c.B) >> 3), UInt16)
    End Function

    '------------------------------------------------------------------------------------
    'Message Dialogs

    Friend Sub ShowGlassMessage(message As String, Optional caption As String = "Positron Pixel Foundry", Optional icon As MessageBoxImage = MessageBoxImage.Information)
        Dim bounds = SystemParameters.WorkArea

        Dim dialog As New Window With {.Title = caption}
        ' Width stays between 240 and 560 and 40 px narrower than the work area when possible; a
        ' 200 px wide work area still gives 240.
        dialog.Width = Math.Min(560, Math.Max(240, bounds.Width - 40))
        dialog.MaxHeight = Math.Max(180, bounds.Height - 60)
        dialog.SizeToContent = SizeToContent.Height
        dialog.WindowStyle = WindowStyle.None
        dialog.ResizeMode = ResizeMode.NoResize
        ' WPF allows a transparent window only with WindowStyle.None, so the rounded border drawn
        ' below is the dialog's whole visible frame.
        dialog.AllowsTransparency = True
        dialog.Background = Brushes.Transparent
        dialog.ShowInTaskbar = False
        dialog.FontFamily = New FontFamily("Segoe UI")
        dialog.FontSize = 12
        dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen

        ' Merging this window's resources lets elements inside the dialog resolve the same keys;
        ' the FindResource calls themselves search from this window.
        dialog.Resources.MergedDictionaries.Add(Resources)
        dialog.Foreground = DirectCast(FindResource("GlassText"), Brush)

        ' The owner is the first visible, active window other than the dialog, else this window if
        ' visible; with neither, the dialog stays centred on screen.
        Dim ownerWindow As Window = Nothing
        If Application.Current IsNot Nothing Then
            For Each w As Window In Application.Current.Windows
                If w IsNot dialog AndAlso w.IsVisible AndAlso w.IsActive Then
                    ownerWindow = w
                    Exit For
                End If
            Next
        End If
        If ownerWindow Is Nothing AndAlso IsVisible Then ownerWindow = Me

        If ownerWindow IsNot Nothing Then
            dialog.Owner = ownerWindow
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        End If

        Dim surround = New Border With {
                .CornerRadius = New CornerRadius(14),
                .BorderThickness = New Thickness(1),
                .BorderBrush = DirectCast(FindResource("GlassEdge"), Brush),
                .Background = DirectCast(FindResource("GlassBackdrop"), Brush)
            }

        Dim layout = New Grid With {.Margin = New Thickness(16)}
        layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        Dim header = New Grid With {.Margin = New Thickness(0, 0, 0, 12), .Background = Brushes.Transparent}
        header.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        header.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})

        Dim prefix As String = ""
        ' Warning and Error both add the same "!" prefix to the title; other icon values add
        ' nothing and no image is shown.
        Select Case icon
            Case MessageBoxImage.Warning : prefix = "!  "
            Case MessageBoxImage.Error : prefix = "!  "
        End Select

        Dim titleText = New TextBlock With {
                .Text = prefix & caption,
                .FontSize = 15,
                .FontWeight = FontWeights.SemiBold,
                .Foreground = DirectCast(FindResource("GlassAccent"), Brush),
                .VerticalAlignment = VerticalAlignment.Center,
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0, 0, 12, 0)
            }
        header.Children.Add(titleText)

        Dim closeButton = New Button With {
                .Content = "×",
                .Width = 30,
                .Height = 28,
                .Style = DirectCast(FindResource("btnGlass"), Style),
                .ToolTip = "Close message"
            }
        Grid.SetColumn(closeButton, 1)
        header.Children.Add(closeButton)

        AddHandler closeButton.Click, Sub() dialog.Close()
        ' With no title bar, dragging the header is the only way to move the dialog.
        AddHandler header.MouseLeftButtonDown, Sub() dialog.DragMove()
        layout.Children.Add(header)

        ' A read-only TextBox lets the user select and copy the message; a null message shows as
        ' empty.
        Dim body = New TextBox With {.Text = If(message, "")}
        body.IsReadOnly = True
        body.TextWrapping = TextWrapping.Wrap
        body.AcceptsReturn = True
        body.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        body.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        ' The body cap leaves room for header and button; a work area 1040 px high gives MaxHeight
        ' 980 and a body limit of 840.
        body.MaxHeight = Math.Max(60, dialog.MaxHeight - 140)
        ' An empty style blocks any implicit TextBox style picked up from the merged resources.
        body.Style = New Style(GetType(TextBox))
        body.Background = Brushes.Transparent
        body.Foreground = DirectCast(FindResource("GlassText"), Brush)
        body.BorderThickness = New Thickness(0)
        body.Padding = New Thickness(2)
        body.FontFamily = New FontFamily("Segoe UI")
        body.FontSize = 12

        Dim messagePanel = New Border With {
                .CornerRadius = New CornerRadius(9),
                .Child = body,
                .Background = DirectCast(FindResource("GlassPanel"), Brush),
                .BorderBrush = DirectCast(FindResource("GlassEdge"), Brush),
                .BorderThickness = New Thickness(1),
                .Padding = New Thickness(12)
            }
        Grid.SetRow(messagePanel, 1)
        layout.Children.Add(messagePanel)

        ' IsDefault and IsCancel together make both Enter and Escape close the dialog.
        Dim ok = New Button With {
                .Content = "OK",
                .MinWidth = 88,
                .Height = 30,
                .Padding = New Thickness(16, 0, 16, 0),
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(0, 12, 0, 0),
                .IsDefault = True,
                .IsCancel = True,
                .Style = DirectCast(FindResource("btnGlass"), Style)
            }
        AddHandler ok.Click, AddressOf dialog.Close
        Grid.SetRow(ok, 2)
        layout.Children.Add(ok)

        surround.Child = layout
        dialog.Content = surround

        ' Focus is set after the content renders, once the button exists on screen.
        AddHandler dialog.ContentRendered, Sub()
                                               ok.Focus()
                                           End Sub
        ' ShowDialog blocks the caller until the dialog closes.
        dialog.ShowDialog()
    End Sub

End Class
