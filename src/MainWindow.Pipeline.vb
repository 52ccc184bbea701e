' Turns the working image into two per-pixel byte planes (black/white and red/yellow), shows them
' in a preview window and estimates their encoded size. Every image-setting handler calls
' FullPipelineRebuild, which reclassifies only when the classifier key changes. Isolated-pixel
' cleanup is then re-run from a saved pre-cleanup copy, and _planesRevision is bumped.
' PushPreviewUpdate and UpdateCompressionLabels compare their own revision counters against
' _planesRevision, so each redraws or recounts at most once per new set of planes. The encoded
' form is a 4-byte width/height header followed by each plane flipped vertically and written as a
' bitmap or RLE.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Copies the working RGB into the Diff buffers, sets up palette and quantization parameters,
    ''' and then fills the preview planes. With no dithering it thresholds each pixel directly;
    ''' otherwise it dispatches to the selected dither routine with the same thresholds.
    ''' </summary>
    Private Sub RebuildClassificationFull(epdType As String, ditherType As String, strength As Double)
        Dim imageWidth = PreviewOriginalWidth
        Dim imageHeight = PreviewOriginalHeight
        Dim pixelCount = imageWidth * imageHeight

        Dim BlackWhiteThreshold = SL_BlackWhite_Threshold.Value
        Dim RedYellowThreshold = SL_Red_Yellow_Threshold.Value

        ' The Diff buffers are reused across rebuilds and reallocated only when the pixel count
        ' changes, for example after a resize.
        If DiffR Is Nothing OrElse DiffR.Length <> pixelCount Then
            ReDim DiffR(pixelCount - 1), DiffG(pixelCount - 1), DiffB(pixelCount - 1)
        End If
        ' The undithered branch quantizes from this Diff copy, while the base classification below
        ' reads WorkR/G/B directly.
        For i = 0 To pixelCount - 1
            DiffR(i) = WorkR(i)
            DiffG(i) = WorkG(i)
            DiffB(i) = WorkB(i)
        Next

        ConfigurePalette()
        _activeDitherPlanes = Choice(CB_DitherPlanes)
        PrepareQuantizationParameters(BlackWhiteThreshold, RedYellowThreshold)

        ' Compute base (undithered) classification
        _baseBw = Nothing
        ' Both base arrays are cleared on every rebuild so that a base from earlier settings is
        ' never reused; they stay Nothing unless the condition below holds.
        _baseRy = Nothing
        ' An undithered base is built only for colour panels (type other than "BW"), when not both
        ' planes are dithered, and when strength is positive. For example, "BW" or "Both planes"
        ' skip it.
        If epdType <> "BW" AndAlso _activeDitherPlanes <> "Both planes" AndAlso strength > 0 Then
            ReDim _baseBw(pixelCount - 1), _baseRy(pixelCount - 1)
            For i = 0 To pixelCount - 1
                Dim br As Integer, bg As Integer, bb As Integer
                ' Only the plane outputs are kept; the quantized RGB returned in br/bg/bb is
                ' discarded.
                QuantizePixelCore(WorkR(i), WorkG(i), WorkB(i), epdType, BlackWhiteThreshold, RedYellowThreshold, _baseBw(i), _baseRy(i), br, bg, bb)
            Next
        End If

        ' A zero or negative strength overrides the chosen dither, so the plain threshold path
        ' runs even if "Bayer" is selected.
        If strength <= 0 Then ditherType = "N/A"
        Select Case ditherType
            Case "N/A"
                For pixelIdx = 0 To pixelCount - 1
                    Dim outB As Byte, outR As Byte
                    Dim quantR As Integer, quantG As Integer, quantB As Integer
                    QuantizePixel(CInt(DiffR(pixelIdx)), CInt(DiffG(pixelIdx)), CInt(DiffB(pixelIdx)), epdType, BlackWhiteThreshold, RedYellowThreshold, outB, outR, quantR, quantG, quantB, pixelIdx)
                    PreviewBwPlane(pixelIdx) = outB
                    PreviewRyPlane(pixelIdx) = outR
                    ' The mask is true exactly where the red/yellow plane holds 1.
                    PreviewRyMask(pixelIdx) = (outR = 1)
                Next
            Case "Bayer"
                ' Each ordered matrix is passed with its own size value: 8 here and for blue noise
                ' and halftone, 32 for Void-and-Cluster.
                RunOrderedDither(GetBayerMatrix(), 8, pixelCount, imageWidth, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            Case "Blue noise"
                RunOrderedDither(GetBlueNoiseMatrix(), 8, pixelCount, imageWidth, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            Case "Void-and-Cluster"
                RunOrderedDither(GetVoidClusterMatrix(), 32, pixelCount, imageWidth, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            Case "Halftone"
                RunOrderedDither(GetHalftoneMatrix(), 8, pixelCount, imageWidth, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            Case "Random"
                RunRandomDither(pixelCount, imageWidth, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            Case "Riemersma"
                RunRiemersmaDither(imageWidth, imageHeight, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            Case "Ostromoukhov"
                RunOstromoukhovDither(imageWidth, imageHeight, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            Case "Dot Diffusion"
                RunDotDiffusionDither(imageWidth, imageHeight, pixelCount, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            Case "Direct Binary Search"
                RunDirectBinarySearchDither(imageWidth, imageHeight, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
            ' Any dither name not listed above is treated as an error-diffusion kernel name and
            ' passed through unchanged.
            Case Else
                RunErrorDiffusionDither(ditherType, imageWidth, imageHeight, epdType, BlackWhiteThreshold, RedYellowThreshold, strength)
        End Select
    End Sub

    Private Sub FullPipelineRebuild()
        ' Returns silently while the window is not ready, during batched setting changes, when
        ' rebuilds are suppressed, while geometry is pending, or without a valid preview image.
        If Not _ready OrElse _changingSettings OrElse _suppressPipelineRebuild OrElse _geometryDirty OrElse PreviewOriginalPixels Is Nothing OrElse Not PreviewIsValid Then Return

        ConfigurePalette()
        RebuildWorkingImage()

        Dim cls As String = ClassifierKey()
        If _classificationKey <> cls OrElse _uncleanBw Is Nothing Then
            ' Both keys are cleared before the rebuild, so if it throws, the next call sees stale
            ' keys and redoes classification and cleanup.
            _classificationKey = Nothing : _cleanupKey = Nothing
            Dim dither As String = Choice(CB_Dither_Type)
            RebuildClassificationFull(Choice(CB_Type), dither, GetDitheringStrengthFraction(dither))
            ' Clones keep the uncleaned planes, so a later cleanup-only change can restart from
            ' them without dithering again.
            _uncleanBw = DirectCast(PreviewBwPlane.Clone(), Byte())
            _uncleanRy = DirectCast(PreviewRyPlane.Clone(), Byte())
            _classificationKey = cls
        End If

        ' The cleanup key embeds the classification key, so any reclassification also forces
        ' cleanup to run again.
        Dim clean As String = cls & "|" & Choice(CB_RemoveIsolatedPixels) & "|" & Choice(CB_CleanupTarget)
        If _cleanupKey <> clean Then
            _cleanupKey = Nothing
            ' Restoring from the snapshot makes cleanup always start from the dithered planes,
            ' never from a previous cleanup's result.
            Array.Copy(_uncleanBw, PreviewBwPlane, _uncleanBw.Length)
            Array.Copy(_uncleanRy, PreviewRyPlane, _uncleanRy.Length)
            For i = 0 To PreviewRyMask.Length - 1 : PreviewRyMask(i) = (PreviewRyPlane(i) = 1) : Next
            RemoveIsolatedPixels()
            ' Bumping _planesRevision makes PushPreviewUpdate rebuild the after image and queue a
            ' fresh compression count.
            _cleanupKey = clean : _planesRevision += 1L : PushPreviewUpdate()
        ElseIf CurrentPreviewWindow IsNot Nothing AndAlso Not ReferenceEquals(_afterWindow, CurrentPreviewWindow) Then
            PushPreviewUpdate()
        End If
    End Sub

    Private Sub SL_BlackWhite_Threshold_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SL_BlackWhite_Threshold.ValueChanged
        ' The label may not exist yet when the slider fires during window initialisation, hence
        ' the null check.
        If Lbl_BW_Current IsNot Nothing Then Lbl_BW_Current.Content = "BW Threshold " & CInt(SL_BlackWhite_Threshold.Value).ToString() & "%"
        FullPipelineRebuild()
    End Sub

    Private Sub SL_Red_Yellow_Threshold_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SL_Red_Yellow_Threshold.ValueChanged
        If Lbl_RY_Current IsNot Nothing Then Lbl_RY_Current.Content = "R/Y Threshold " & CInt(SL_Red_Yellow_Threshold.Value).ToString() & "%"
        FullPipelineRebuild()
    End Sub

    Private Sub CB_Type_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CB_Type.SelectionChanged
        If Not _ready OrElse _changingSettings OrElse _suppressPipelineRebuild Then Return
        ' The flag blocks the rebuild that the profile change would otherwise trigger, so only the
        ' single rebuild below runs.
        _changingSettings = True
        ' A non-custom profile follows the type, for example type "BWR" selects "Generic BWR".
        If Choice(CB_PanelProfile) <> "Custom" Then SelectChoice(CB_PanelProfile, "Generic " & Choice(CB_Type))
        _changingSettings = False

        ConfigurePalette()
        FullPipelineRebuild()
    End Sub

    Private Sub CB_Dither_Type_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CB_Dither_Type.SelectionChanged
        FullPipelineRebuild()
    End Sub


    Private Sub SL_DitheringStrenght_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SL_DitheringStrenght.ValueChanged
        Lbl_Dithering.Content = "Dithering " & CInt(SL_DitheringStrenght.Value).ToString() & "%"
        FullPipelineRebuild()
    End Sub

    Private Sub SL_Contrast_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SL_Contrast.ValueChanged
        Lbl_Contrast.Content = "Contrast " & FormatSigned(SL_Contrast.Value)
        FullPipelineRebuild()
    End Sub

    Private Sub SL_Brightness_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SL_Brightness.ValueChanged
        Lbl_Brightness.Content = "Brightness " & FormatSigned(SL_Brightness.Value)
        FullPipelineRebuild()
    End Sub

    Private Sub SL_Gamma_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SL_Gamma.ValueChanged
        Lbl_Gamma.Content = "Gamma " & FormatSigned(SL_Gamma.Value)
        FullPipelineRebuild()
    End Sub

    Private Sub SL_Saturation_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SL_Saturation.ValueChanged
        Lbl_Saturation.Content = "Saturation " & FormatSigned(SL_Saturation.Value)
        FullPipelineRebuild()
    End Sub


    Private Sub SL_Sharpening_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SL_Sharpening.ValueChanged
        Lbl_Sharpening.Content = "Sharpening " & FormatSigned(SL_Sharpening.Value)
        FullPipelineRebuild()
    End Sub


    Private Sub CBox_Invert_CheckChanged(sender As Object, e As RoutedEventArgs) Handles CBox_Invert.Checked, CBox_Invert.Unchecked
        FullPipelineRebuild()
    End Sub
    Private Sub CBox_Edge_Preservation_CheckChanged(sender As Object, e As RoutedEventArgs) Handles CBox_Edge_Preservation.Checked, CBox_Edge_Preservation.Unchecked
        FullPipelineRebuild()
    End Sub
    Private Sub CBox_Auto_Levels_CheckChanged(sender As Object, e As RoutedEventArgs) Handles CBox_Auto_Levels.Checked, CBox_Auto_Levels.Unchecked
        FullPipelineRebuild()
    End Sub

    ''' <summary>
    ''' Converts the planes into packed display colours once per plane revision and sends the before
    ''' and after bitmaps only to a preview window that has not received them yet. It also resets
    ''' the compression labels when their figures are out of date.
    ''' </summary>
    Private Sub PushPreviewUpdate()
        If PreviewBwPlane Is Nothing OrElse PreviewRyPlane Is Nothing Then Return

        Dim Pixels = PreviewOriginalWidth * PreviewOriginalHeight

        If _displayRevision <> _planesRevision OrElse _afterPixels Is Nothing Then
            _afterPixels = New UInteger(Pixels - 1) {}
            ' Palette slots 0, 1 and 2 supply the black, white and accent colours used below.
            Dim PackedBlack = PackedColor(_paletteColors(0))
            Dim PackedWhite = PackedColor(_paletteColors(1))
            Dim PackedRed = PackedColor(_paletteColors(2))
            Dim BlackCount = 0, WhiteCount = 0, ColorCount = 0
            For i = 0 To Pixels - 1
                ' Black takes priority: a pixel with BW 0 and RY 1 is drawn and counted as black,
                ' so the three counts always sum to Pixels.
                If PreviewBwPlane(i) = 0 Then
                    _afterPixels(i) = PackedBlack : BlackCount += 1
                ElseIf PreviewRyPlane(i) = 1 Then
                    _afterPixels(i) = PackedRed : ColorCount += 1
                Else
                    _afterPixels(i) = PackedWhite : WhiteCount += 1
                End If
            Next
            UpdatePixelCountLabels(BlackCount, WhiteCount, ColorCount, Pixels)
            _displayRevision = _planesRevision
            ' Clearing _afterWindow forces the new after bitmap to be sent below, and TB_Output is
            ' cleared because its content no longer matches the planes.
            _afterWindow = Nothing
            TB_Output.Clear()
        End If

        If CurrentPreviewWindow IsNot Nothing Then
            ' The before image is expanded from RGB565 only on first use and reused afterwards.
            If _beforePixels Is Nothing Then
                _beforePixels = New UInteger(Pixels - 1) {}
                For i = 0 To Pixels - 1
                    Dim R As Byte, G As Byte, B As Byte
                    ExpandRgb565To8(PreviewOriginalPixels(i), R, G, B)
                    _beforePixels(i) = PackedColor(Color.FromRgb(R, G, B))
                Next
            End If

            ' Each bitmap is sent once per preview window instance, tracked by reference.
            If Not ReferenceEquals(_beforeWindow, CurrentPreviewWindow) Then
                CurrentPreviewWindow.UpdateBeforeBitmap(_beforePixels, PreviewOriginalWidth, PreviewOriginalHeight)
                _beforeWindow = CurrentPreviewWindow
            End If
            If Not ReferenceEquals(_afterWindow, CurrentPreviewWindow) Then
                CurrentPreviewWindow.UpdateBitmap(_afterPixels, PreviewOriginalWidth, PreviewOriginalHeight)
                _afterWindow = CurrentPreviewWindow
            End If

            Dim sourceName = If(String.IsNullOrEmpty(PreviewSourceFileName),
                          "Preview", Path.GetFileName(PreviewSourceFileName))
            CurrentPreviewWindow.SetBaseTitle(sourceName & " (" & PreviewOriginalWidth.ToString() & "x" & PreviewOriginalHeight.ToString() & ")")
        End If

        ' The labels show "…" until the queued compression update fills them in.
        If _compressionRevision <> _planesRevision Then
            For Each Lbl In {Lbl_CompressionMath, Lbl_AutoHexBytes, Lbl_BitmapHexBytes, Lbl_RleHexBytes}
                Lbl.Content = "…"
            Next
            QueueCompressionUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Rounds the three percentages so they total exactly 100. Each one is floored, and the points
    ''' still missing go to the largest fractional parts. For example, counts 1, 1, 1 of 3 give
    ''' 33.33 each; the floors sum to 99, and the spare point goes to black, giving 34/33/33. A
    ''' total of zero leaves all three at 0%.
    ''' </summary>
    Private Sub UpdatePixelCountLabels(blackCount As Integer, whiteCount As Integer, colorCount As Integer, totalPixels As Integer)
        Dim Pct(2) As Integer

        If totalPixels > 0 Then
            Dim Exact(2) As Double
            Exact(0) = blackCount / totalPixels * 100.0
            Exact(1) = whiteCount / totalPixels * 100.0
            Exact(2) = colorCount / totalPixels * 100.0

            Dim Remainder(2) As Double
            Dim Sum = 0

            For i = 0 To 2
                Pct(i) = CInt(Math.Floor(Exact(i)))
                Remainder(i) = Exact(i) - Pct(i)
                Sum += Pct(i)
            Next

            Dim Order = New Integer() {0, 1, 2}

            ' Sorts indices by descending remainder; the strict comparison keeps lower indices
            ' first on ties.
            For i = 0 To 1
                For j = i + 1 To 2
                    If Remainder(Order(j)) > Remainder(Order(i)) Then
                        Dim Tmp = Order(i)
                        Order(i) = Order(j)
                        Order(j) = Tmp
                    End If
                Next
            Next

            ' When the counts add up to the total, the remainders sum to an integer below 3, so at
            ' most two points are handed out.
            Dim RemainderPoints = 100 - Sum

            For i = 0 To RemainderPoints - 1
                Pct(Order(i)) += 1
            Next
        End If

        Lbl_BlackPixels.Content = blackCount.ToString() & "  " & Pct(0).ToString() & "%"
        Lbl_WhitePixels.Content = whiteCount.ToString() & "  " & Pct(1).ToString() & "%"
        Lbl_RedYellowPixels.Content = colorCount.ToString() & "  " & Pct(2).ToString() & "%"
    End Sub

    ''' <summary>
    ''' Returns the encoded byte count of one plane: 0 for an empty plane, 1 for a plane that is
    ''' entirely 0 or entirely 1, and otherwise 1 plus the data length of the named method. Any
    ''' other method name takes the smaller of bitmap and RLE.
    ''' </summary>
    Private Function ComputePlaneBytesForMethod(plane As Byte(), method As String, BmpWidth As Integer, BmpHeight As Integer) As Integer
        If plane Is Nothing OrElse plane.Length = 0 Then Return 0

        Dim AllBlack = True
        Dim AllWhite = True
        For i = 0 To plane.Length - 1
            If plane(i) <> 0 Then AllBlack = False
            If plane(i) <> 1 Then AllWhite = False
            ' Scanning stops as soon as the plane is known to be mixed.
            If Not AllBlack AndAlso Not AllWhite Then Exit For
        Next

        If AllBlack OrElse AllWhite Then Return 1

        Select Case method
            Case "Bitmap"
                Dim Data As New List(Of Byte)
                AppendBitmapPlaneData(Data, plane, BmpWidth, BmpHeight)
                Return 1 + Data.Count
            Case "RLE"
                Dim Data As New List(Of Byte)
                AppendRlePlaneData(Data, plane)
                Return 1 + Data.Count
            Case Else
                Dim BitmapData As New List(Of Byte)
                Dim RleData As New List(Of Byte)
                AppendBitmapPlaneData(BitmapData, plane, BmpWidth, BmpHeight)
                AppendRlePlaneData(RleData, plane)
                Return 1 + Math.Min(BitmapData.Count, RleData.Count)
        End Select
    End Function

    Private Function ComputeTotalHexBytesForMethod(method As String) As Integer
        If PreviewBwPlane Is Nothing OrElse PreviewRyPlane Is Nothing Then Return 0

        ' The planes are flipped first because BuildHexStringFromPlanes encodes them in flipped
        ' row order, so sizes must be measured the same way.
        Dim FlippedBw = FlipPlaneVertically(PreviewBwPlane, PreviewOriginalWidth, PreviewOriginalHeight)
        Dim FlippedRy = FlipPlaneVertically(PreviewRyPlane, PreviewOriginalWidth, PreviewOriginalHeight)

        Return 4 + ComputePlaneBytesForMethod(FlippedBw, method, PreviewOriginalWidth, PreviewOriginalHeight) + ComputePlaneBytesForMethod(FlippedRy, method, PreviewOriginalWidth, PreviewOriginalHeight)
    End Function

    ''' <summary>
    ''' Computes all three totals at once per plane revision. Auto picks the cheaper method per
    ''' plane, so it can beat both whole-image figures. For example, BW bitmap 100 / RLE 60 and RY
    ''' bitmap 100 / RLE 150 give auto 164, bitmap 204 and RLE 214.
    ''' </summary>
    Private Sub UpdateCompressionLabels()
        If PreviewBwPlane Is Nothing OrElse PreviewRyPlane Is Nothing Then Return

        Dim Pixels = PreviewOriginalWidth * PreviewOriginalHeight

        If _compressionRevision <> _planesRevision Then
            _autoBytes = 4
            _bitmapBytes = 4
            _rleBytes = 4

            For Each plane In {PreviewBwPlane, PreviewRyPlane}
                Dim Flipped = FlipPlaneVertically(plane, PreviewOriginalWidth, PreviewOriginalHeight)
                Dim B = ComputePlaneBytesForMethod(Flipped, "Bitmap", PreviewOriginalWidth, PreviewOriginalHeight)
                Dim R = ComputePlaneBytesForMethod(Flipped, "RLE", PreviewOriginalWidth, PreviewOriginalHeight)
                _autoBytes += Math.Min(B, R)
                _bitmapBytes += B
                _rleBytes += R
            Next

            _compressionRevision = _planesRevision
        End If

        Lbl_AutoHexBytes.Content = _autoBytes.ToString()
        Lbl_BitmapHexBytes.Content = _bitmapBytes.ToString()
        Lbl_RleHexBytes.Content = _rleBytes.ToString()

        ' If neither Bitmap nor RLE is checked, the auto total is shown.
        Dim Selected = If(RB_Bitmap.IsChecked = True, _bitmapBytes, If(RB_RLE.IsChecked = True, _rleBytes, _autoBytes))

        Dim Pct = 0
        If Pixels > 0 Then
            ' The result is bytes per pixel as a percentage, rounded by CInt: 164 bytes over 1000
            ' pixels gives 16%.
            Pct = CInt(Selected / Pixels * 100.0)
        End If

        Lbl_CompressionMath.Content = Selected.ToString() & " B (" & Pct.ToString() & "%)"
    End Sub

    Private Sub CompressionMethod_Checked(sender As Object, e As RoutedEventArgs) Handles RB_Auto.Checked, RB_Bitmap.Checked, RB_RLE.Checked
        If Not _ready OrElse _changingSettings OrElse _geometryDirty Then Return

        UpdateCompressionLabels()
        ' The output text is cleared because it may have been produced with the previous method.
        TB_Output.Clear()
    End Sub

    ''' <summary>
    ''' Builds the converter argument string for a single RGB565 little-endian frame. The filter
    ''' order is orientation steps, alpha composited over GlobalColor, then scaling according to the
    ''' sizing mode.
    ''' </summary>
    Private Sub BuildPreviewCli(outputPath As String)
        Dim Dimensions = GetDimensions(FilePathIn)
        ' Source sizes are swapped when the orientation turns the image by 90 degrees, so they
        ' compare correctly with the target.
        Dim SourceWidth = If(OrientationSwapsAxes(), Dimensions.Item2, Dimensions.Item1)
        Dim SourceHeight = If(OrientationSwapsAxes(), Dimensions.Item1, Dimensions.Item2)
        ' "Original size" makes the target equal to the source, so no scale filter is added below.
        If Choice(CB_SizingMode) = "Original size" Then
            SetDimensions(SourceWidth, SourceHeight)
        End If

        Dim TargetDimensions = ReadTargetDimensions()
        Dim Tw = TargetDimensions.Item1.ToString(CultureInfo.InvariantCulture)
        Dim Th = TargetDimensions.Item2.ToString(CultureInfo.InvariantCulture)

        ' Unlisted resize methods fall back to nearest neighbour.
        Dim FlagsList As String = "neighbor"
        Select Case Choice(CB_ResizeMethod)
            Case "Bilinear" : FlagsList = "bilinear"
            Case "Bicubic" : FlagsList = "bicubic"
            Case "Lanczos" : FlagsList = "lanczos"
            Case "Area" : FlagsList = "area"
        End Select

        Dim Chain As New List(Of String)
        For Each Item In _orientation
            Select Case Item
                Case "90" : Chain.Add("transpose=1")
                Case "-90" : Chain.Add("transpose=2")
                Case "180" : Chain.Add("hflip") : Chain.Add("vflip")
                Case "H" : Chain.Add("hflip")
                Case "V" : Chain.Add("vflip")
                Case "T" : Chain.Add("transpose=0")
            End Select
        Next

        Dim BgR As Integer, BgG As Integer, BgB As Integer
        ParseColorToRgb(GlobalColor, BgR, BgG, BgB)
        Chain.Add("format=rgba")
        ' Each channel becomes c*a/255 + bg*(1-a/255); for example, c=200, a=128 over bg=255 gives
        ' about 227. Commas are escaped so they are not read as filter separators.
        Chain.Add("geq=r='r(X\,Y)*alpha(X\,Y)/255+" & BgR.ToString() & "*(1-alpha(X\,Y)/255)':g='g(X\,Y)*alpha(X\,Y)/255+" & BgG.ToString() & "*(1-alpha(X\,Y)/255)':b='b(X\,Y)*alpha(X\,Y)/255+" & BgB.ToString() & "*(1-alpha(X\,Y)/255)':a=255:interpolation=nearest")
        Chain.Add("format=rgb24")

        Dim Scale = "scale=" & Tw & ":" & Th & ":flags=" & FlagsList & ":sws_dither=none"
        If SourceWidth <> TargetDimensions.Item1 OrElse SourceHeight <> TargetDimensions.Item2 Then
            Select Case Choice(CB_SizingMode)
                Case "Fit"
                    ' "Fit" shrinks the image to lie inside the target box and pads it, centred,
                    ' with the background colour.
                    Chain.Add(Scale & ":force_original_aspect_ratio=decrease")
                    Chain.Add("format=rgb24")
                    Chain.Add("pad=" & Tw & ":" & Th & ":(ow-iw)/2:(oh-ih)/2:color=0x" & GlobalColor.TrimStart("#"c))
                Case "Fill / crop"
                    ' "Fill / crop" enlarges the image to cover the target box and crops the
                    ' centre to the exact size.
                    Chain.Add(Scale & ":force_original_aspect_ratio=increase")
                    Chain.Add("crop=" & Tw & ":" & Th & ":(iw-ow)/2:(ih-oh)/2:exact=1")
                Case "Original size"
                Case Else
                    Chain.Add(Scale)
            End Select
        End If

        Dim Vf = String.Join(",", Chain)
        If SourceWidth = TargetDimensions.Item1 AndAlso SourceHeight = TargetDimensions.Item2 AndAlso Choice(CB_SizingMode) <> "Original size" Then
            ' Without an explicit scale filter, graph-level scaler flags keep any implicit
            ' conversion on the chosen algorithm with dithering off.
            Vf = "sws_flags=" & FlagsList & ":sws_dither=none;" & Vf
        End If

        ' A single frame is written and an existing output file is overwritten.
        Cli = "-y -v error -filter_threads 1 -i """ & FilePathIn & """ -vf """ & Vf & """ -pix_fmt rgb565le -frames:v 1 -sws_dither none -update 1 -f image2 """ & outputPath & """"
    End Sub

    ''' <summary>
    ''' Output row r is input row height-1-r; with height 3, rows 2, 1, 0 become rows 0, 1, 2. The
    ''' plane must hold at least width*height bytes.
    ''' </summary>
    Private Function FlipPlaneVertically(plane As Byte(), width As Integer, height As Integer) As Byte()
        Dim Flipped(plane.Length - 1) As Byte
        For row = 0 To height - 1
            Array.Copy(plane, ((height - 1) - row) * width, Flipped, row * width, width)
        Next
        Return Flipped
    End Function

    Private Function BuildHexStringFromPlanes(width As Integer, height As Integer, bwPlane As Byte(), ryPlane As Byte()) As String
        Dim Data As New List(Of Byte)

        ' Width and height are written as big-endian 16-bit values: width 300 gives 0x01 0x2C.
        ' Higher bits are dropped.
        Data.Add(CByte((width >> 8) And &HFF))
        Data.Add(CByte(width And &HFF))
        Data.Add(CByte((height >> 8) And &HFF))
        Data.Add(CByte(height And &HFF))

        AppendBestPlane(Data, FlipPlaneVertically(bwPlane, width, height), width, height)
        AppendBestPlane(Data, FlipPlaneVertically(ryPlane, width, height), width, height)

        Return BytesToHexString(Data)
    End Function

    Private Sub Bt_Picture_Click(sender As Object, e As RoutedEventArgs) Handles Bt_Picture.Click
        ' Controls are reset only when a file was actually chosen.
        If PromptForInputFile() Then ResetImageProcessingControls()
    End Sub

End Class
