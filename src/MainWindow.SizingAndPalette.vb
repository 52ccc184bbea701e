' Handles output sizing, the three-colour panel palette, per-pixel quantization into a black/white
' plane and an accent plane, cleanup of isolated pixels, a custom panel colour dialog and profile
' saving. The flags _ready, _changingSettings and _suppressPipelineRebuild gate every change
' handler, so code that sets controls can do so without re-entering the handlers. Sizing edits go
' through InvalidateSizing, which restarts _resizeTimer instead of rebuilding at once. Palette and
' processing edits call ConfigurePalette and then FullPipelineRebuild. ConfigurePalette must run
' before PrepareQuantizationParameters and the quantizers, because they read _paletteLab,
' _paletteColors and _paletteKey.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Restores default processing settings and clears preview data. _changingSettings stays set
    ''' until the end, so the SelectChoice calls and the control assignments below do not trigger
    ''' rebuilds. _geometryDirty forces the next rebuild to recompute sizing.
    ''' </summary>
    Private Sub ResetImageProcessingControls()
        _resizeTimer.Stop()
        _changingSettings = True
        _geometryDirty = True
        _sourceDigest = ""
        _orientation.Clear()
        SelectChoice(CB_RemoveIsolatedPixels, "Off")
        SelectChoice(CB_DitherPlanes, "Both planes")
        SelectChoice(CB_ImagePreset, "Custom")

        If CurrentPreviewWindow IsNot Nothing Then CurrentPreviewWindow.Close()
        PreviewIsValid = False
        PreviewOriginalWidth = 0
        PreviewOriginalHeight = 0
        PreviewOriginalPixels = Nothing
        ResetProcessingCaches()
        PreviewBwPlane = Nothing
        PreviewRyPlane = Nothing
        PreviewRyMask = Nothing
        PreviewSourceFileName = ""
        ResetSliderValues()

        CB_Dither_Type.SelectedIndex = 0
        CBox_Invert.IsChecked = False
        CBox_Edge_Preservation.IsChecked = True
        CBox_Auto_Levels.IsChecked = True

        TB_Output.Clear()
        ' A fresh reset shows zeros here, while ClearStatistics shows a dash to mark figures that
        ' are only stale.
        Lbl_BlackPixels.Content = "0  0%"
        Lbl_WhitePixels.Content = "0  0%"
        Lbl_RedYellowPixels.Content = "0  0%"
        Lbl_CompressionMath.Content = "0"
        Lbl_AutoHexBytes.Content = "0"
        Lbl_BitmapHexBytes.Content = "0"
        Lbl_RleHexBytes.Content = "0"
        UpdateSliderValueLabels()
        _changingSettings = False
    End Sub

    Private Sub Bt_SaveProfile_Click(sender As Object, e As RoutedEventArgs) Handles Bt_SaveProfile.Click

        Dim dialog As New SaveFileDialog With {
            .Filter = "INI settings (*.ini)|*.ini",
            .FileName = "profile.ini"
        }

        ' Cancelling the dialog makes ShowDialog return False, so nothing is written.
        If Not dialog.ShowDialog() Then Return

        Try

            ' Writes the lines from CaptureSettings as UTF-8. Any I/O failure is reported in a
            ' message box and is not rethrown.
            File.WriteAllLines(dialog.FileName, CaptureSettings(False), Text.Encoding.UTF8)

        Catch ex As Exception
            ShowGlassMessage("Could not save profile:" & vbCrLf & ex.Message, "Error",
                             MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Parses with the invariant culture, so "1.5" is read the same way whatever the user's locale.
    ''' Values that fail to parse, or that come out as NaN or infinity (for example the text "NaN"),
    ''' return the fallback.
    ''' </summary>
    Private Function ParseDoubleInvariant(s As String, fallback As Double) As Double
        Dim value As Double

        If Double.TryParse(s, Globalization.NumberStyles.Float,
                           Globalization.CultureInfo.InvariantCulture, value) AndAlso
           Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value) Then Return value

        Return fallback
    End Function

    ''' <summary>
    ''' Returns the display text of the selection: the Content of a ComboBoxItem, or ToString for
    ''' plain items. With no box or no selection it returns an empty string, so comparisons against
    ''' option names are simply false.
    ''' </summary>
    Private Shared Function Choice(box As ComboBox) As String
        If box Is Nothing OrElse box.SelectedItem Is Nothing Then Return ""
        Dim item = TryCast(box.SelectedItem, ComboBoxItem)
        Return If(item Is Nothing, box.SelectedItem.ToString(), CStr(item.Content))
    End Function

    ''' <summary>
    ''' Selects the first item whose text matches, ignoring case. If nothing matches, the current
    ''' selection is left as it is. Setting SelectedIndex raises SelectionChanged, which is why
    ''' callers set _changingSettings around it.
    ''' </summary>
    Private Shared Sub SelectChoice(box As ComboBox, value As String)
        For i As Integer = 0 To box.Items.Count - 1
            Dim item = TryCast(box.Items(i), ComboBoxItem)
            Dim text As String = If(item Is Nothing, box.Items(i).ToString(), CStr(item.Content))
            If String.Equals(text, value, StringComparison.OrdinalIgnoreCase) Then
                box.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets _ready, which every guarded handler checks, before applying the enabled state and
    ''' building the palette. Change events raised earlier return without doing anything.
    ''' </summary>
    Private Sub InitializeExtendedControls()
        AddHandler _resizeTimer.Tick, AddressOf ResizeTimerTick
        _ready = True
        BtnPickColor.Background = New SolidColorBrush(CType(ColorConverter.ConvertFromString(GlobalColor),
                                                             Color))
        UpdateExtendedEnabledState()
        ConfigurePalette()
    End Sub

    ''' <summary>
    ''' Validates both size text boxes and throws ArgumentException if they are unusable. The
    ''' product uses CLng because 65535 × 65535 = 4,294,836,225 would overflow Int32 before being
    ''' compared with MaximumImagePixels.
    ''' </summary>
    Private Function ReadTargetDimensions() As Tuple(Of Integer, Integer)

        Dim targetWidth, targetHeight As Integer

        If Not Integer.TryParse(TextBoxWidth.Text, targetWidth) OrElse
           Not Integer.TryParse(TextBoxHeight.Text, targetHeight) OrElse
           targetWidth < 1 OrElse targetHeight < 1 OrElse targetWidth > 65535 OrElse targetHeight > 65535 OrElse
           CLng(targetWidth) * targetHeight > MaximumImagePixels Then
            Throw New ArgumentException(
                "Enter positive dimensions up to 65535 per side and 16 million pixels in total.")
        End If

        Return Tuple.Create(targetWidth, targetHeight)
    End Function

    ''' <summary>
    ''' Saves the previous value of _changingSettings and restores it afterwards, instead of
    ''' clearing it, so a caller that already holds the flag keeps it. Writing the text boxes would
    ''' otherwise run TargetDimensionChanged.
    ''' </summary>
    Private Sub SetDimensions(targetWidth As Integer, targetHeight As Integer)
        Dim restore As Boolean = _changingSettings
        _changingSettings = True

        Try

            TextBoxWidth.Text = targetWidth.ToString(Globalization.CultureInfo.InvariantCulture)
            TextBoxHeight.Text = targetHeight.ToString(Globalization.CultureInfo.InvariantCulture)
            ' Both operands are Integer, so / gives a Double ratio: 800 × 480 gives 1.6667.
            ' Math.Max guards against division by zero.
            _lockedRatio = targetWidth / Math.Max(1, targetHeight)

        Finally
            _changingSettings = restore
        End Try
    End Sub

    Private Sub ClearStatistics()
        TB_Output.Clear()

        For Each statistic In New ContentControl() {
            Lbl_BlackPixels, Lbl_WhitePixels, Lbl_RedYellowPixels,
            Lbl_CompressionMath, Lbl_AutoHexBytes, Lbl_BitmapHexBytes,
            Lbl_RleHexBytes}
            ' ChrW(8212) is an em dash, shown until the next rebuild fills in real numbers.
            statistic.Content = ChrW(8212)
        Next
    End Sub

    ''' <summary>
    ''' Marks the preview and statistics as out of date and debounces the rebuild. Stopping and
    ''' restarting _resizeTimer means a burst of edits leads to a single tick after the last one.
    ''' The timer starts only when source pixels and an input path exist.
    ''' </summary>
    Private Sub InvalidateSizing()
        If Not _ready OrElse _changingSettings OrElse _suppressPipelineRebuild Then Return

        _geometryDirty = True
        PreviewIsValid = False
        ClearStatistics()
        If CurrentPreviewWindow IsNot Nothing Then CurrentPreviewWindow.SetBaseTitle(
                                                   "Updating preview" & ChrW(8230))

        _resizeTimer.Stop()

        If PreviewOriginalPixels IsNot Nothing AndAlso Not String.IsNullOrEmpty(FilePathIn) Then _resizeTimer.Start()
    End Sub

    ''' <summary>
    ''' With the aspect lock on, derives the other side from the typed one. For a ratio of 1.6667,
    ''' typing width 400 sets height Round(400 / 1.6667) = 240, and typing height 300 sets width
    ''' 500. Results are clamped to 1..65535.
    ''' </summary>
    Private Sub TargetDimensionChanged(sender As Object, e As TextChangedEventArgs) _
        Handles TextBoxWidth.TextChanged, TextBoxHeight.TextChanged

        If Not _ready OrElse _changingSettings OrElse _suppressPipelineRebuild Then Return

        Dim value As Integer

        ' IsChecked is nullable, so the indeterminate state counts as unlocked. A ratio of zero or
        ' less also disables the lock.
        Dim lockActive = CBox_LockAspectRatio.IsChecked.HasValue AndAlso
                         CBox_LockAspectRatio.IsChecked.Value AndAlso _lockedRatio > 0

        Dim validText = lockActive AndAlso
                        Integer.TryParse(CType(sender, TextBox).Text, value)

        Dim ready = validText AndAlso value > 0

        If ready AndAlso value <= 65535 Then
            ' Holding the flag keeps the derived text change from re-entering this handler.
            _changingSettings = True

            Try

                If sender Is TextBoxWidth Then
                    TextBoxHeight.Text = CInt(Math.Max(1, Math.Min(65535, Math.Round(value / _lockedRatio)))).ToString()
                Else
                    TextBoxWidth.Text = CInt(Math.Max(1, Math.Min(65535, Math.Round(value * _lockedRatio)))).ToString()
                End If

            Finally
                _changingSettings = False
            End Try
        End If

        ' Any manual size edit, whether locked or not, switches the preset box to Custom. It then
        ' invalidates only after the flag is cleared, because InvalidateSizing returns while the
        ' flag is set.
        _changingSettings = True
        SelectChoice(CB_DisplaySize, "Custom")
        _changingSettings = False
        InvalidateSizing()

    End Sub

    ''' <summary>
    ''' Only the Checked event is handled. It captures the ratio from the current text, and if that
    ''' text is invalid it unticks the box instead of locking to a bad ratio.
    ''' </summary>
    Private Sub AspectLockChanged(sender As Object, e As RoutedEventArgs) _
        Handles CBox_LockAspectRatio.Checked

        If Not _ready OrElse _changingSettings Then Return

        Try

            Dim target = ReadTargetDimensions()
            _lockedRatio = target.Item1 / target.Item2

        Catch ex As ArgumentException
            CBox_LockAspectRatio.IsChecked = False
        End Try

    End Sub

    ''' <summary>
    ''' Preset items have the form "W × H" with the multiplication sign. "800 × 480" splits into
    ''' "800 " and " 480", which are trimmed and applied. Entries without the sign, such as Custom,
    ''' give one part and return.
    ''' </summary>
    Private Sub DisplaySizeChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles CB_DisplaySize.SelectionChanged

        If Not _ready OrElse _changingSettings OrElse _suppressPipelineRebuild Then Return

        Dim parts = Choice(CB_DisplaySize).Split("×"c)
        If parts.Length <> 2 Then Return
        SetDimensions(Integer.Parse(parts(0).Trim()), Integer.Parse(parts(1).Trim()))
        _changingSettings = True
        ' Choosing a preset size leaves Original size mode for Fit, because a preset implies an
        ' explicit target.
        If Choice(CB_SizingMode) = "Original size" Then SelectChoice(CB_SizingMode, "Fit")
        _changingSettings = False
        UpdateExtendedEnabledState()
        InvalidateSizing()

    End Sub

    Private Sub SizingOptionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles CB_SizingMode.SelectionChanged, CB_ResizeMethod.SelectionChanged

        If Not _ready OrElse _changingSettings OrElse _suppressPipelineRebuild Then Return

        ' Original size copies the source file's dimensions into the boxes. When the queued
        ' orientation operations swap the axes, width and height are exchanged first. Errors are
        ' shown, and the enabled state and invalidation still run.
        If Choice(CB_SizingMode) = "Original size" AndAlso File.Exists(FilePathIn) Then

            Try

                Dim sourceSize = GetDimensions(FilePathIn)
                Dim swapped = OrientationSwapsAxes()

                If swapped Then
                    SetDimensions(sourceSize.Item2, sourceSize.Item1)
                Else
                    SetDimensions(sourceSize.Item1, sourceSize.Item2)
                End If

                _changingSettings = True
                SelectChoice(CB_DisplaySize, "Custom")
                _changingSettings = False
            Catch ex As Exception
                ShowGlassMessage("Could not read source dimensions: " & ex.Message, "Error", MessageBoxImage.Error)
            End Try
        End If

        UpdateExtendedEnabledState()
        InvalidateSizing()
    End Sub

    ''' <summary>
    ''' Manual size inputs are disabled in Original size mode. The cleanup target is enabled only
    ''' while isolated-pixel removal is on, and the profile editor only for the Custom panel
    ''' profile.
    ''' </summary>
    Private Sub UpdateExtendedEnabledState()
        Dim originalSize = Choice(CB_SizingMode) = "Original size"
        TextBoxWidth.IsEnabled = Not originalSize
        TextBoxHeight.IsEnabled = Not originalSize
        CB_ResizeMethod.IsEnabled = Not originalSize
        CBox_LockAspectRatio.IsEnabled = Not originalSize
        CB_CleanupTarget.IsEnabled = Choice(CB_RemoveIsolatedPixels) <> "Off"
        Bt_EditPanelProfile.IsEnabled = Choice(CB_PanelProfile) = "Custom"
    End Sub

    ''' <summary>
    ''' These options affect quantization and cleanup but not geometry, so they rebuild at once
    ''' instead of going through the resize timer.
    ''' </summary>
    Private Sub ExtendedProcessingChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles CB_DitherPlanes.SelectionChanged, CB_RemoveIsolatedPixels.SelectionChanged,
                CB_CleanupTarget.SelectionChanged

        If Not _ready OrElse _changingSettings OrElse _suppressPipelineRebuild Then Return

        UpdateExtendedEnabledState()
        ConfigurePalette()
        FullPipelineRebuild()
    End Sub

    Private Sub LightRangeChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) _
        Handles SL_Shadows.ValueChanged, SL_Highlights.ValueChanged

        ' ValueChanged can fire while the window is still being built, before the labels exist.
        ' The null check avoids that case.
        If Lbl_Shadows Is Nothing OrElse Lbl_Highlights Is Nothing Then Return
        Lbl_Shadows.Content = "Shadows " & FormatSigned(SL_Shadows.Value)
        Lbl_Highlights.Content = "Highlights " & FormatSigned(SL_Highlights.Value)
        FullPipelineRebuild()

    End Sub

    ''' <summary>
    ''' Adds a lift weighted by Rec. 709 luma, which is scaled to 0..1. Shadows use the weight (1 −
    ''' L)², so darks move most. Highlights use L², so brights move most. A slider at 25 gives
    ''' strength 0.5, and a pixel with L = 0.2 then gets (0.8)² × 50 = 32 added to each channel.
    ''' Negative values darken. Results are clamped to bytes.
    ''' </summary>
    Private Sub ApplyLightRange(forShadows As Boolean)

        Dim strength As Double = If(forShadows, SL_Shadows.Value, SL_Highlights.Value) / 50.0

        If strength = 0 Then Return

        For i As Integer = 0 To WorkR.Length - 1
            Dim lightness = (0.2126 * WorkR(i) + 0.7152 * WorkG(i) +
                            0.0722 * WorkB(i)) / 255.0

            Dim weight As Double = If(forShadows, (1 - lightness) ^ 2, lightness ^ 2)
            Dim lift = strength * 100 * weight
            WorkR(i) = ClampByte(CInt(WorkR(i) + lift))
            WorkG(i) = ClampByte(CInt(WorkG(i) + lift))
            WorkB(i) = ClampByte(CInt(WorkB(i) + lift))
        Next

    End Sub

    ''' <summary>
    ''' A profile named "Generic X" also selects type "X" in CB_Type. Substring(8) skips the eight
    ''' characters of "Generic ". The flag stops CB_Type's own handler from running.
    ''' </summary>
    Private Sub PanelProfileChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles CB_PanelProfile.SelectionChanged

        If Not _ready OrElse _changingSettings OrElse _suppressPipelineRebuild Then Return

        _changingSettings = True
        Try
            Dim profile = Choice(CB_PanelProfile)
            If profile.StartsWith("Generic ", StringComparison.Ordinal) Then SelectChoice(CB_Type,
                                                                                           profile.Substring(8))
        Finally
            _changingSettings = False
        End Try
        UpdateExtendedEnabledState()
        ConfigurePalette()
        FullPipelineRebuild()
    End Sub

    ''' <summary>
    ''' Rebuilds the palette only when its key changes or no palette exists yet. The key combines
    ''' the type, the profile and the three custom colours. Custom uses the user's colours;
    ''' otherwise the palette is black, white, and yellow for BWY or red for any other type.
    ''' _paletteKey also feeds the cache key in PrepareQuantizationParameters.
    ''' </summary>
    Private Sub ConfigurePalette()
        Dim key = Choice(CB_Type) & "|" & Choice(CB_PanelProfile) & "|" &
                  ColorHex(_customBlack) & "|" & ColorHex(_customWhite) & "|" &
                  ColorHex(_customAccent)

        If key <> _paletteKey OrElse _paletteLab Is Nothing Then
            _paletteColors =
                If(Choice(CB_PanelProfile) = "Custom", New Color() {_customBlack, _customWhite, _customAccent},
                   New Color() {Colors.Black, Colors.White,
                                If(Choice(CB_Type) = "BWY", Colors.Yellow, Colors.Red)})
            _paletteLab = New PerceptualColor(2) {}

            For i = 0 To 2
                _paletteLab(i) = ToOklab(_paletteColors(i).R, _paletteColors(i).G, _paletteColors(i).B)
            Next

            Rect_B.Fill = New SolidColorBrush(_paletteColors(0))
            Rect_W.Fill = New SolidColorBrush(_paletteColors(1))
            Rect_RY.Fill = New SolidColorBrush(_paletteColors(2))
            _paletteKey = key
        End If
    End Sub

    ''' <summary>
    ''' Squared distance, since results are only compared with each other. The chroma terms are
    ''' scaled by ClassificationChromaWeight, while lightness keeps full weight.
    ''' </summary>
    Private Shared Function PaletteDistance(pixel As PerceptualColor,
                                            target As PerceptualColor) As Double
        Dim l = pixel.Lightness - target.Lightness
        Dim a = pixel.A - target.A
        Dim b = pixel.B - target.B
        Return l ^ 2 + ClassificationChromaWeight * (a ^ 2 + b ^ 2)
    End Function

    ''' <summary>
    ''' Index 0 is black when bw = 0 (whatever ry is), 2 is the accent when bw = 1 and ry = 1, and 1
    ''' is white otherwise.
    ''' </summary>
    Private Sub SetQuantizedTarget(bw As Byte, ry As Byte,
                                   ByRef r As Integer, ByRef g As Integer, ByRef b As Integer)
        Dim paletteColor = _paletteColors(If(bw = 0, 0, If(ry = 1, 2, 1)))
        r = paletteColor.R
        g = paletteColor.G
        b = paletteColor.B
    End Sub

    ''' <summary>
    ''' Picks the nearest palette entry using the cached values from PrepareQuantizationParameters,
    ''' which must already match the current settings. The bias makes black nearer and white further
    ''' away, moving the boundary between them. The accent is ruled out for BW panels and at ryPct
    ''' 100 by leaving its distance infinite. The accent must beat both black and white to win.
    ''' </summary>
    Private Sub QuantizePixelCore(r As Integer, g As Integer, b As Integer, epdType As String,
                                  bwPct As Double, ryPct As Double,
                                  ByRef bw As Byte, ByRef ry As Byte,
                                  ByRef targetR As Integer, ByRef targetG As Integer,
                                  ByRef targetB As Integer)
        Dim pixel = CachedOklab(r, g, b)
        Dim threshold = _quantThreshold
        Dim bias = _quantBias
        Dim distanceToBlack = PaletteDistance(pixel, _paletteLab(0)) - bias
        Dim distanceToWhite = PaletteDistance(pixel, _paletteLab(1)) + bias
        Dim distanceToAccent = Double.PositiveInfinity

        ' A multiplier below 1 makes the accent win more often, and one above 1 makes it win less
        ' often.
        If epdType <> "BW" AndAlso ryPct < 100 Then distanceToAccent = PaletteDistance(pixel, _paletteLab(2)) *
                   _quantAccentMultiplier

        ' Threshold endpoints override the distances: 0 forces every pixel white and 1 forces
        ' every pixel black.
        If threshold <= 0 Then
            bw = 1
            ry = 0
        ElseIf threshold >= 1 Then
            bw = 0
            ry = 0
        ElseIf distanceToAccent < distanceToBlack AndAlso distanceToAccent < distanceToWhite Then
            bw = 1
            ry = 1
        Else
            bw = If(distanceToBlack < distanceToWhite, CByte(0), CByte(1))
            ry = 0
        End If
        SetQuantizedTarget(bw, ry, targetR, targetG, targetB)
    End Sub

    ''' <summary>
    ''' Recomputes only when the palette key or either percentage changes. The "R" format means any
    ''' change in value also changes the key. At bwPct 50 the bias is 0. At 75 it is 0.25 × range²,
    ''' which pushes more pixels to black. The accent multiplier is 0.25 at 0%, 1 at 50%, 2 at 75%
    ''' and 50 at 99%, and the Math.Max guard keeps it finite near 100.
    ''' </summary>
    Private Sub PrepareQuantizationParameters(bwPct As Double, ryPct As Double)
        Dim key = _paletteKey & "|" & bwPct.ToString("R", Globalization.CultureInfo.InvariantCulture) &
                  "|" & ryPct.ToString("R", Globalization.CultureInfo.InvariantCulture)

        If key <> _quantParameterKey Then
            _quantThreshold = Math.Max(0, Math.Min(100, bwPct)) / 100.0
            Dim lightnessRange = _paletteLab(1).Lightness - _paletteLab(0).Lightness
            _quantBias = (_quantThreshold - 0.5) * lightnessRange * lightnessRange
            _quantAccentMultiplier = If(ryPct <= 50, 0.25 + 0.75 * ryPct / 50,
                                        50.0 / Math.Max(0.000001, 100.0 - ryPct))
            _quantParameterKey = key
        End If
    End Sub

    ''' <summary>
    ''' Applies the dither-plane restriction against the base planes _baseBw and _baseRy. "Black /
    ''' white only" keeps accent pixels from the base and requantizes the rest as BW. "Accent only"
    ''' takes black/white from the base unless the pixel became accent. The target colour is then
    ''' reset so the caller sees the final palette colour.
    ''' </summary>
    Private Sub QuantizePixel(r As Integer, g As Integer, b As Integer, epdType As String,
                              bwPct As Double, ryPct As Double,
                              ByRef bw As Byte, ByRef ry As Byte,
                              ByRef tr As Integer, ByRef tg As Integer, ByRef tb As Integer,
                              pixelIndex As Integer)
        QuantizePixelCore(r, g, b, epdType, bwPct, ryPct, bw, ry, tr, tg, tb)

        If epdType <> "BW" AndAlso _baseBw IsNot Nothing Then
            If _activeDitherPlanes = "Black / white only" Then
                If _baseRy(pixelIndex) = 1 Then
                    bw = 1
                    ry = 1
                Else
                    QuantizePixelCore(r, g, b, "BW", bwPct, ryPct, bw, ry, tr, tg, tb)
                End If
            ElseIf _activeDitherPlanes = "Accent only" Then
                bw = If(ry = 1, CByte(1), _baseBw(pixelIndex))
            End If
        End If

        SetQuantizedTarget(bw, ry, tr, tg, tb)
    End Sub

    ''' <summary>
    ''' Merges the planes into codes: 0 black, 1 white, 2 accent, where accent takes precedence. A
    ''' pixel is replaced when it has at most maximumSupport same-coloured neighbours (0 for Light,
    ''' 1 for Medium, 2 otherwise) and another code holds a strict majority. Decisions read the
    ''' unmodified codes snapshot, so earlier replacements do not affect later pixels.
    ''' </summary>
    Private Sub RemoveIsolatedPixels()
        Dim setting = Choice(CB_RemoveIsolatedPixels)

        If setting = "Off" Then Return

        Dim maximumSupport = If(setting = "Light", 0, If(setting = "Medium", 1, 2))

        Dim cleanupTarget = Choice(CB_CleanupTarget)
        Dim planeWidth = PreviewOriginalWidth
        Dim planeHeight = PreviewOriginalHeight
        Dim codes As Byte() =
                New Byte(PreviewBwPlane.Length - 1) {}

        For i = 0 To codes.Length - 1
            codes(i) = If(PreviewRyPlane(i) = 1, CByte(2), PreviewBwPlane(i))
        Next

        For y = 0 To planeHeight - 1

            For x = 0 To planeWidth - 1
                Dim index = y * planeWidth + x
                Dim current As Integer = codes(index)

                If cleanupTarget = "Accent only" AndAlso current <> 2 Then Continue For
                If cleanupTarget = "Black / white" AndAlso current = 2 Then Continue For

                Dim counts As Integer() =
                        New Integer(2) {}

                Dim neighbours = 0

                For dy = -1 To 1

                    For dx = -1 To 1
                        If dx = 0 AndAlso dy = 0 Then Continue For
                        Dim xx = x + dx
                        Dim yy = y + dy

                        If xx >= 0 AndAlso xx < planeWidth AndAlso yy >= 0 AndAlso yy < planeHeight Then
                            counts(codes(yy * planeWidth + xx)) += 1
                            neighbours += 1
                        End If
                    Next
                Next

                ' Pixels with fewer than three in-bounds neighbours are skipped. This happens only
                ' at the ends of one-pixel-wide or one-pixel-tall images, since a corner pixel
                ' still has three.
                If neighbours < 3 OrElse counts(current) > maximumSupport Then Continue For
                Dim replacement As Integer = current

                ' Only one code can exceed half the neighbours, so at most one is chosen. An
                ' accent replacement is allowed only with "All colors". For example, under Light
                ' an interior white pixel with 6 black and 2 accent neighbours has no white
                ' support, and black (6 > 4) replaces it.
                For code = 0 To 2

                    If (cleanupTarget <> "All colors" AndAlso code = 2) OrElse
                       Not counts(code) > neighbours / 2 Then
                        Continue For
                    End If

                    replacement = code
                Next

                If replacement = current Then Continue For

                ' Writes all three planes together so they stay consistent: an accent pixel is bw
                ' 1 and ry 1.
                PreviewRyPlane(index) = If(replacement = 2, CByte(1), CByte(0))
                PreviewBwPlane(index) = If(replacement <> 0, CByte(1), CByte(0))
                PreviewRyMask(index) = replacement = 2
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each "90", "-90" or "T" operation toggles the result, so ["90","90"] cancels out and returns
    ''' False.
    ''' </summary>
    Private Function OrientationSwapsAxes() As Boolean
        Dim result = False

        For Each operation In _orientation

            If operation = "90" OrElse
               operation = "-90" OrElse operation = "T" Then
                result = Not result
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Alpha is left out. The result is used both in the palette key and in button labels.
    ''' </summary>
    Private Shared Function ColorHex(shade As Color) As String
        Return "#" & shade.R.ToString("X2") & shade.G.ToString("X2") & shade.B.ToString("X2")
    End Function

    Private Sub EditPanelProfile(sender As Object, e As RoutedEventArgs) _
        Handles Bt_EditPanelProfile.Click

        ' The dialog edits this copy, and the fields change only on Apply.
        Dim panelColors = New Color() {_customBlack, _customWhite, _customAccent}

        Dim Labels = New String() {"Black", "White", "Accent"}

        Dim Dialog As New Window With {
            .Owner = Me,
            .Title = "Custom panel colors",
            .Width = 330,
            .Height = 245,
            .ResizeMode = ResizeMode.NoResize,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .Background = CType(FindResource("GlassBackdrop"), Brush),
            .Foreground = CType(FindResource("GlassText"), Brush)
        }

        Dim layout As New StackPanel With {.Margin = New Thickness(16)}

        layout.Children.Add(
            New TextBlock With {.Text = "Approximate the panel's visible colors. These are not hardware calibration measurements.",
                    .TextWrapping = TextWrapping.Wrap})

        For i = 0 To 2
            ' A per-iteration copy of the loop variable. Each Click lambda must capture its own
            ' index rather than the shared For variable, which ends at 3.
            Dim Index = i
            Dim SwatchButton As New Button With {.Content = Labels(Index) & "  " & ColorHex(panelColors(Index)),
                .Height = 28, .Margin = New Thickness(0, 5, 0, 0),
                .Style = CType(FindResource("btnGlass"), Style)}

            AddHandler SwatchButton.Click, Sub()

                                               Dim selected = panelColors(Index)

                                               Dim picker As New PwrColorPicker.ColorPickerWindow(selected) With {.Owner = Dialog}

                                               ' Only a confirmed pick updates the local copy and
                                               ' the button label.
                                               If picker.ShowDialog() = True Then
                                                   panelColors(Index) = picker.ColorResult
                                                   SwatchButton.Content = Labels(Index) & "  " & ColorHex(picker.ColorResult)
                                               End If
                                           End Sub

            layout.Children.Add(SwatchButton)
        Next

        Dim apply As New Button With {.Content = "Apply", .Height = 28, .Margin = New Thickness(0, 10, 0, 0),
            .Style = CType(FindResource("btnGlass"), Style)}
        ' Setting DialogResult closes the modal window. Closing it any other way leaves the result
        ' not True, so the edits are discarded.
        AddHandler apply.Click, Sub() Dialog.DialogResult = True
        layout.Children.Add(apply)
        Dialog.Content = layout

        ' After Apply, the palette key changes through the new custom colours, so ConfigurePalette
        ' rebuilds before the pipeline runs.
        If Dialog.ShowDialog() = True Then
            _customBlack = panelColors(0)
            _customWhite = panelColors(1)
            _customAccent = panelColors(2)
            ConfigurePalette()
            FullPipelineRebuild()
        End If

    End Sub

    ''' <summary>
    ''' Gathers the sliders, combo boxes and check boxes that make up a settings profile, so code
    ''' elsewhere can iterate over them.
    ''' </summary>
    Private Function SettingSliders() As Slider()
        Return New Slider() {SL_BlackWhite_Threshold, SL_Red_Yellow_Threshold, SL_DitheringStrenght,
                             SL_Brightness, SL_Gamma, SL_Contrast, SL_Saturation,
                             SL_Sharpening, SL_Shadows, SL_Highlights}
    End Function

    Private Function SettingChoices() As ComboBox()
        Return New ComboBox() {CB_Type, CB_Dither_Type, CB_SizingMode, CB_ResizeMethod,
                               CB_DisplaySize, CB_PanelProfile, CB_DitherPlanes,
                               CB_RemoveIsolatedPixels, CB_CleanupTarget,
                               CB_ImagePreset}
    End Function

    Private Function SettingChecks() As CheckBox()
        Return New CheckBox() {CBox_Invert, CBox_Edge_Preservation, CBox_Auto_Levels,
                               CBox_LockAspectRatio, CBox_SaveSettingsWithBmp}
    End Function

    ''' <summary>
    ''' Streams the file through SHA-256 and returns the hash as 64 uppercase hex characters without
    ''' separators.
    ''' </summary>
    Private Shared Function FileDigest(path As String) As String

        Using source = File.OpenRead(path),
                hash = Security.Cryptography.SHA256.Create()
            Return BitConverter.ToString(hash.ComputeHash(source)).Replace("-", "")
        End Using
    End Function

End Class
