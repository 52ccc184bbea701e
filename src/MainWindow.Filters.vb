' Turns the RGB565 preview source into 8-bit working planes and runs a user-ordered chain of image
' filters over them, then supplies color math and threshold matrices for dithering.
' RebuildWorkingImage is the entry point: it keeps a snapshot after each stage, keyed by step name
' and parameter, and reruns only the stages after the first change. ApplyWorkingTone,
' ApplyWorkingClahe, ApplyWorkingSaturation, ApplyBilateralFilter and ApplyUnsharpMask all rewrite
' WorkR, WorkG and WorkB in place. The bilateral and unsharp filters stage their output in the
' Scratch planes. Each rebuild that changes the image bumps _workingRevision, which ClassifierKey
' includes so later classification sees the change. ValidateCachedOutput checks that this
' incremental path gives the same planes as a full uncached run.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

#Region "Working Buffers And Cache Management"

    ''' <summary>
    ''' Reconciles the evolving working image with the current processing classifier, reusing
    ''' the longest stage-snapshot prefix that still matches so only changed tail stages rerun.
    ''' </summary>
    Private Sub RebuildWorkingImage()
        ' The working and scratch planes must be sized before any stage or snapshot touches them.
        EnsureWorkBuffers()

        ' The comparison is by reference, so a new source array always resets every cache, even if
        ' its pixels are the same. Each source pixel is passed with the matching WorkR, WorkG and
        ' WorkB elements to ExpandRgb565To8, and the result is snapshotted as the base every stage
        ' restarts from.
        If Not ReferenceEquals(_cachedSource, PreviewOriginalPixels) Then
            ResetProcessingCaches()

            For i As Integer = 0 To PreviewOriginalPixels.Length - 1
                ExpandRgb565To8(PreviewOriginalPixels(i), WorkR(i), WorkG(i), WorkB(i))
            Next

            _sourceSnapshot = SnapshotWorking("Source")
            _cachedSource = PreviewOriginalPixels
        End If

        Dim desiredSteps As New List(Of String)
        ' Stage order comes from GetProcessingOrder, and Invert is always added last, so it is the
        ' final stage whatever the user ordering is.
        For Each orderedCombo As ComboBox In GetProcessingOrder()
            desiredSteps.Add(orderedCombo.Name)
        Next

        desiredSteps.Add("Invert")

        Dim desiredKeys As New List(Of String)
        ' Keys use the round-trip "R" format and the invariant culture, so any change to a stage
        ' parameter changes the key. For example, a step name with parameter 12.5 gives
        ' "name:12.5".
        For Each stepName As String In desiredSteps
            desiredKeys.Add(stepName & ":" & StageParameter(stepName).ToString("R", CultureInfo.InvariantCulture))
        Next

        ' Counts how many leading stage snapshots still have the same key. Example: cached keys A,
        ' B, C, Invert and desired keys A, B, D, Invert give a prefix of 2, so only D and Invert
        ' rerun.
        Dim prefixLength As Integer = 0
        While prefixLength < _stageSnapshots.Count AndAlso
              prefixLength < desiredKeys.Count AndAlso
              _stageSnapshots(prefixLength).Key = desiredKeys(prefixLength)

            prefixLength += 1
        End While

        ' When every stage matches, the planes already hold the right output, and _workingRevision
        ' is not bumped, so ClassifierKey stays the same.
        If prefixLength = desiredKeys.Count Then
            Return
        End If

        ' Rewinds the planes to the output of the last matching stage. With no match it rewinds to
        ' the source.
        RestoreWorking(If(prefixLength = 0, _sourceSnapshot, _stageSnapshots(prefixLength - 1)))

        If prefixLength < _stageSnapshots.Count Then
            ' Snapshots past the prefix describe stale stages and are dropped before new ones are
            ' appended, so the snapshot index keeps matching the stage index.
            _stageSnapshots.RemoveRange(prefixLength, _stageSnapshots.Count - prefixLength)
        End If

        ' Clearing these keys forces the classification and cleanup results that depend on the old
        ' planes to be recomputed.
        _classificationKey = Nothing
        _cleanupKey = Nothing

        For stageIndex As Integer = prefixLength To desiredSteps.Count - 1
            ' _stageInput is the snapshot this stage starts from. ApplyUnsharpMask compares it by
            ' reference to decide whether its cached blur is still valid.
            _stageInput = If(stageIndex = 0, _sourceSnapshot, _stageSnapshots(stageIndex - 1))
            Dim stepName As String = desiredSteps(stageIndex)

            Select Case stepName
                Case "CBox_Edge_Preservation_Priority"
                    ' A stage whose checkbox is off or whose slider is zero leaves the planes
                    ' unchanged, but it still records a snapshot, so the indexes stay aligned.
                    If CBox_Edge_Preservation.IsChecked = True Then ApplyBilateralFilter()
                Case "CBox_Auto_Levels_Priority"
                    If CBox_Auto_Levels.IsChecked = True Then ApplyWorkingClahe()
                Case "CB_Shadows_Priority"
                    ApplyLightRange(True)
                Case "CB_Highlights_Priority"
                    ApplyLightRange(False)
                Case "CB_Saturation_Priority"
                    ApplyWorkingSaturation()
                Case "CB_Sharpening_Priority"
                    ' A sharpening slider value of 50 gives an amount of 1.0, and 25 gives 0.5.
                    If SL_Sharpening.Value <> 0 Then ApplyUnsharpMask(SL_Sharpening.Value / 50.0)
                Case "Invert"
                    If CBox_Invert.IsChecked = True Then
                        For i As Integer = 0 To WorkR.Length - 1
                            WorkR(i) = CByte(255 - WorkR(i))
                            WorkG(i) = CByte(255 - WorkG(i))
                            WorkB(i) = CByte(255 - WorkB(i))
                        Next
                    End If
                Case Else
                    ' Any step name not handled above is treated as a tone curve stage.
                    ApplyWorkingTone(desiredSteps(stageIndex))
            End Select

            _stageSnapshots.Add(SnapshotWorking(desiredKeys(stageIndex)))
        Next

        ' The revision feeds ClassifierKey, so any rerun stage invalidates classifier results.
        _workingRevision += 1
    End Sub

    ''' <summary>
    ''' Runs a clean full-pipeline rebuild, clones the fresh plane outputs, discards every
    ''' cache, forces another uncached rebuild, and throws if the two outputs ever differ.
    ''' </summary>
    Public Function ValidateCachedOutput() As Boolean
        ' Both rebuilds need a valid preview with settled geometry.
        If Not PreviewIsValid OrElse _geometryDirty Then Throw New InvalidOperationException("Prepare a preview first.")

        ' This first run may reuse whatever stage snapshots already exist.
        FullPipelineRebuild()

        ' Cloning gives an independent copy, so the second rebuild cannot change what is being
        ' compared, even if it writes into the same arrays.
        Dim cachedBw As Byte() = CType(PreviewBwPlane.Clone(), Byte())
        Dim cachedRy As Byte() = CType(PreviewRyPlane.Clone(), Byte())

        ' Dropping every cache makes the second run process every stage from the source.
        ResetProcessingCaches()
        FullPipelineRebuild()

        If Not cachedBw.SequenceEqual(PreviewBwPlane) OrElse
           Not cachedRy.SequenceEqual(PreviewRyPlane) Then Throw New InvalidOperationException("Cached and full processing outputs differ.")

        Return True
    End Function

    ''' <summary>
    ''' Builds the key that tracks classifier invalidation after geometry, palette, ditherer,
    ''' working revision, or the tuned classifier controls change.
    ''' </summary>
    Private Function ClassifierKey() As String
        ' Joining with "|" gives one comparable string. A change to any part, including the
        ' working revision, yields a new key. Slider values use the "R" format so nearby doubles
        ' do not collapse into the same text.
        Return String.Join("|",
                           _workingRevision.ToString(CultureInfo.InvariantCulture),
                           _paletteKey,
                           Choice(CB_Type),
                           Choice(CB_Dither_Type),
                           Choice(CB_DitherPlanes),
                           SL_BlackWhite_Threshold.Value.ToString("R", CultureInfo.InvariantCulture),
                           SL_Red_Yellow_Threshold.Value.ToString("R", CultureInfo.InvariantCulture),
                           SL_DitheringStrenght.Value.ToString("R", CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Queues a single pending compression ratio label update on the dispatcher.
    ''' </summary>
    Private Sub QueueCompressionUpdate()
        ' The flag merges bursts of calls into one queued update until it runs.
        If _compressionPending Then Return

        _compressionPending = True

        ' Background priority lets input and rendering work finish before the labels are
        ' recomputed.
        Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(
        Sub()
            ' Clearing the flag first allows a later change to queue another update.
            _compressionPending = False

            ' The window state can change between queueing and running, so it is checked again
            ' when the callback runs.
            If Not _windowClosing AndAlso
            Not _geometryDirty AndAlso
            PreviewIsValid Then

                UpdateCompressionLabels()
            End If
        End Sub))
    End Sub

#End Region

#Region "Color Math And Filters"

    ''' <summary>
    ''' Returns a cached Oklab conversion for one RGB888 triple, keeping at most 262144 cache entries,
    ''' after clamping component values into the valid 0 through 255 range.
    ''' </summary>
    Private Function CachedOklab(r As Integer, g As Integer, b As Integer) As PerceptualColor
        ' Clamping before building the key keeps each channel in 8 bits, so the packed key is
        ' unique per triple.
        r = Math.Max(0, Math.Min(255, r))
        g = Math.Max(0, Math.Min(255, g))
        b = Math.Max(0, Math.Min(255, b))

        ' Example: r=255, g=128, b=0 packs to 0xFF8000, which is 16744448.
        Dim key As Integer = (r << 16) Or (g << 8) Or b
        Dim entry As PerceptualColor

        If _oklabCache.TryGetValue(key, entry) Then
            Return entry
        End If

        entry = ToOklab(r, g, b)

        ' After the cache holds 262144 entries, new colors are still converted and returned but
        ' not stored.
        If _oklabCache.Count < 262144 Then _oklabCache.Add(key, entry)
        Return entry
    End Function

    ''' <summary>
    ''' Applies one tone stage to the working image, caching the 256-entry remapping table by
    ''' step name until its stage parameter changes.
    ''' </summary>
    Private Sub ApplyWorkingTone(stepName As String)
        ' The table is reused only when the cached parameter for this step exactly equals the
        ' current one.
        Dim parameter As Double = StageParameter(stepName)
        Dim cached As Tuple(Of Double, Byte()) = Nothing
        Dim lookup As Byte()

        If _toneTables.TryGetValue(stepName, cached) AndAlso cached.Item1 = parameter Then
            lookup = cached.Item2
        Else
            lookup = New Byte(255) {}

            ' Example: a contrast slider of 10 gives contrast 51 and a factor of about 1.494, so
            ' v=200 maps to about 1.494*72+128, which rounds to 236.
            Dim contrast As Double = SL_Contrast.Value * 5.1
            Dim contrastFactor As Double = (259 * (contrast + 255)) / (255 * (259 - contrast))
            ' A gamma slider of 0 gives exponent 1, which is an identity curve. Positive values
            ' darken midtones and negative values lighten them. For example, -30 gives about
            ' 0.501, which lifts 64 to about 128.
            Dim gamma As Double = 10 ^ (SL_Gamma.Value / 100.0)

            For v As Integer = 0 To 255
                Dim sample As Double = v

                ' A step name with no case here leaves the sample at v, so its table is the
                ' identity.
                Select Case stepName
                    Case "CB_Brightness_Priority"
                        sample += SL_Brightness.Value
                    Case "CB_Gamma_Priority"
                        sample = 255 * ((v / 255.0) ^ gamma)
                    Case "CB_Contrast_Priority"
                        sample = contrastFactor * (v - 128) + 128
                End Select

                ' Math.Round uses round-half-to-even, and results outside 0 through 255 are
                ' clamped.
                lookup(v) = ClampByte(CInt(Math.Round(sample)))
            Next

            _toneTables(stepName) = Tuple.Create(parameter, lookup)
        End If

        ' The same table remaps all three channels.
        For i As Integer = 0 To WorkR.Length - 1
            WorkR(i) = lookup(WorkR(i))
            WorkG(i) = lookup(WorkG(i))
            WorkB(i) = lookup(WorkB(i))
        Next
    End Sub

    ''' <summary>
    ''' Applies contrast limited adaptive histogram equalization to each working band using
    ''' up to eight by eight tiles and a clip limit of three.
    ''' </summary>
    Private Sub ApplyWorkingClahe()
        ' Capping tiles at the image size keeps every tile at least one pixel wide and tall on
        ' tiny previews.
        Dim tilesX As Integer = Math.Min(8, PreviewOriginalWidth)
        Dim tilesY As Integer = Math.Min(8, PreviewOriginalHeight)

        ' Each channel is equalized on its own, using its own per-tile lookup tables.
        Dim lutsR As Byte(,,) = ComputeClaheChannelLuts(WorkR, PreviewOriginalWidth, PreviewOriginalHeight, tilesX, tilesY, 3.0)
        Dim lutsG As Byte(,,) = ComputeClaheChannelLuts(WorkG, PreviewOriginalWidth, PreviewOriginalHeight, tilesX, tilesY, 3.0)
        Dim lutsB As Byte(,,) = ComputeClaheChannelLuts(WorkB, PreviewOriginalWidth, PreviewOriginalHeight, tilesX, tilesY, 3.0)

        For i As Integer = 0 To WorkR.Length - 1
            ' The index is row-major, so the column is the remainder and the row is the quotient
            ' of dividing by the width.
            Dim pixelX As Integer = i Mod PreviewOriginalWidth
            Dim pixelY As Integer = i \ PreviewOriginalWidth

            WorkR(i) = ApplyClaheInterpolated(lutsR, pixelX, pixelY, PreviewOriginalWidth, PreviewOriginalHeight, tilesX, tilesY, WorkR(i))
            WorkG(i) = ApplyClaheInterpolated(lutsG, pixelX, pixelY, PreviewOriginalWidth, PreviewOriginalHeight, tilesX, tilesY, WorkG(i))
            WorkB(i) = ApplyClaheInterpolated(lutsB, pixelX, pixelY, PreviewOriginalWidth, PreviewOriginalHeight, tilesX, tilesY, WorkB(i))
        Next
    End Sub

    ''' <summary>
    ''' Scales each working pixel away from or toward its luma by the saturation slider factor.
    ''' </summary>
    Private Sub ApplyWorkingSaturation()
        Dim count As Integer = WorkR.Length
        ' A slider of -50 gives factor 0, which is full grayscale, and 50 gives factor 2.
        Dim factor As Double = 1 + SL_Saturation.Value / 50.0

        ' Factor 1 would leave every pixel unchanged, so the pass is skipped.
        If factor = 1 Then Return

        For i As Integer = 0 To count - 1
            Dim sourceR As Integer = WorkR(i)
            Dim sourceG As Integer = WorkG(i)
            Dim sourceB As Integer = WorkB(i)
            ' Example: (200,100,50) has luma 124.2. Factor 2 gives 275.8, 75.8 and -24.2, which
            ' become 255, 76 and 0 after clamping.
            Dim luma As Double = 0.299 * sourceR + 0.587 * sourceG + 0.114 * sourceB

            WorkR(i) = ClampByte(CInt(Math.Round(luma + (sourceR - luma) * factor)))
            WorkG(i) = ClampByte(CInt(Math.Round(luma + (sourceG - luma) * factor)))
            WorkB(i) = ClampByte(CInt(Math.Round(luma + (sourceB - luma) * factor)))
        Next
    End Sub

    ''' <summary>
    ''' Removes noise while keeping edges by filtering three by three neighborhoods with local
    ''' color difference weights read from a lazily filled 195076 entry lookup table for the working image.
    ''' </summary>
    Private Sub ApplyBilateralFilter()
        Dim width As Integer = PreviewOriginalWidth
        Dim height As Integer = PreviewOriginalHeight

        ' Both tables are built together on first use. The spatial weights are fixed, and the
        ' range table is filled entry by entry as differences appear.
        If _bilateralSpatial Is Nothing Then
            _bilateralSpatial = New Double(2, 2) {}
            _bilateralRange = New Double(195075) {} '195076 possible sums of squared channel differences

            For dy As Integer = -1 To 1
                For dx As Integer = -1 To 1
                    ' The divisor 2.88 is 2*1.2*1.2. The center weight is 1, edge neighbors get
                    ' about 0.707, and corners about 0.499.
                    _bilateralSpatial(dx + 1, dy + 1) = Math.Exp(-(CDbl(dx * dx + dy * dy)) / 2.88)
                Next
            Next
        End If

        Dim X As Integer
        Dim Y As Integer
        Dim index As Integer
        Dim filteredValueR As Integer
        Dim filteredValueG As Integer
        Dim filteredValueB As Integer
        Dim filterWeight As Double
        Dim numeratorR As Double
        Dim numeratorG As Double
        Dim numeratorB As Double
        Dim denominator As Double
        Dim offsetX As Integer
        Dim offsetY As Integer
        Dim neighborX As Integer
        Dim neighborY As Integer
        Dim neighborValueR As Integer
        Dim neighborValueG As Integer
        Dim neighborValueB As Integer
        Dim deltaR As Integer
        Dim deltaG As Integer
        Dim deltaB As Integer
        Dim squaredDiff As Integer
        Dim rangeBinWeight As Double
        Dim euclideanDistance As Double

        ' Neighbors are read from WorkR, WorkG and WorkB, which stay unchanged during the loop.
        ' Results go to the scratch planes, so every pixel is filtered against the original
        ' values.
        For Y = 0 To height - 1
            For X = 0 To width - 1
                index = (Y * width) + X
                filteredValueR = WorkR(index)
                filteredValueG = WorkG(index)
                filteredValueB = WorkB(index)
                numeratorR = 0
                numeratorG = 0
                numeratorB = 0
                denominator = 0

                For offsetY = -1 To 1
                    neighborY = Y + offsetY
                    If neighborY < 0 OrElse neighborY >= height Then Continue For

                    For offsetX = -1 To 1
                        neighborX = X + offsetX
                        If neighborX < 0 OrElse neighborX >= width Then Continue For

                        neighborValueR = WorkR(neighborY * width + neighborX)
                        neighborValueG = WorkG(neighborY * width + neighborX)
                        neighborValueB = WorkB(neighborY * width + neighborX)

                        deltaR = neighborValueR - filteredValueR
                        deltaG = neighborValueG - filteredValueG
                        deltaB = neighborValueB - filteredValueB

                        ' The maximum is 3*255*255 = 195075, so the sum always fits the table's
                        ' last index.
                        squaredDiff = deltaR * deltaR + deltaG * deltaG + deltaB * deltaB

                        ' A zero entry marks an uncomputed slot. Computed weights are positive, so
                        ' they are never mistaken for empty.
                        If _bilateralRange(squaredDiff) = 0 Then
                            euclideanDistance = Math.Sqrt(squaredDiff)
                            ' Squaring the square root gives back squaredDiff, so the weight is
                            ' exp(-squaredDiff/1250). Example: a difference of (10,10,10) sums to
                            ' 300 and weighs about 0.787.
                            _bilateralRange(squaredDiff) = Math.Exp(-(euclideanDistance * euclideanDistance) / (2 * 25 * 25))
                        End If

                        rangeBinWeight = _bilateralRange(squaredDiff)

                        filterWeight = _bilateralSpatial(offsetX + 1, offsetY + 1) * rangeBinWeight

                        numeratorR += neighborValueR * filterWeight
                        numeratorG += neighborValueG * filterWeight
                        numeratorB += neighborValueB * filterWeight
                        denominator += filterWeight
                    Next
                Next

                ' The center pixel always contributes weight 1, so the denominator is at least 1
                ' here.
                If denominator > 0 Then
                    ScratchR(index) = ClampByte(CInt(Math.Round(numeratorR / denominator)))
                    ScratchG(index) = ClampByte(CInt(Math.Round(numeratorG / denominator)))
                    ScratchB(index) = ClampByte(CInt(Math.Round(numeratorB / denominator)))
                Else
                    ScratchR(index) = WorkR(index)
                    ScratchG(index) = WorkG(index)
                    ScratchB(index) = WorkB(index)
                End If
            Next
        Next

        ' The filtered result replaces the working planes only after every pixel has been
        ' computed.
        Array.Copy(ScratchR, WorkR, WorkR.Length)
        Array.Copy(ScratchG, WorkG, WorkG.Length)
        Array.Copy(ScratchB, WorkB, WorkB.Length)
    End Sub

    ''' <summary>
    ''' Sharpens the working image by subtracting a cached three by three blurred companion from the
    ''' current working bands and amplifying the resulting detail by the requested sharpening amount.
    ''' </summary>
    Private Sub ApplyUnsharpMask(amount As Double)
        Dim width As Integer = PreviewOriginalWidth
        Dim height As Integer = PreviewOriginalHeight

        ' The blur depends only on this stage's input, so changing only the amount reuses it. A
        ' new input snapshot, or no blur yet, forces a rebuild.
        If Not ReferenceEquals(_blurInput, _stageInput) OrElse _blurR Is Nothing Then
            For Y As Integer = 0 To height - 1
                For X As Integer = 0 To width - 1

                    Dim index As Integer = Y * width + X
                    Dim rTotal As Integer = 0
                    Dim gTotal As Integer = 0
                    Dim bTotal As Integer = 0
                    Dim count As Integer = 0

                    For offsetY As Integer = -1 To 1
                        Dim neighborY As Integer = Y + offsetY

                        If neighborY < 0 OrElse neighborY >= height Then Continue For

                        For offsetX As Integer = -1 To 1
                            Dim neighborX As Integer = X + offsetX

                            If neighborX < 0 OrElse neighborX >= width Then Continue For

                            Dim neighborIndex As Integer = neighborY * width + neighborX

                            rTotal += WorkR(neighborIndex)
                            gTotal += WorkG(neighborIndex)
                            bTotal += WorkB(neighborIndex)
                            count += 1
                        Next
                    Next

                    ' Integer division truncates the average. The count is 4 at corners, 6 on
                    ' edges and 9 inside.
                    ScratchR(index) = CByte(rTotal \ count)
                    ScratchG(index) = CByte(gTotal \ count)
                    ScratchB(index) = CByte(bTotal \ count)
                Next
            Next

            ' Clones are kept because the scratch planes are overwritten by other filters.
            _blurR = CType(ScratchR.Clone(), Byte())
            _blurG = CType(ScratchG.Clone(), Byte())
            _blurB = CType(ScratchB.Clone(), Byte())
            _blurInput = _stageInput
        End If

        For i As Integer = 0 To width * height - 1
            Dim sourceR As Integer = WorkR(i)
            Dim sourceG As Integer = WorkG(i)
            Dim sourceB As Integer = WorkB(i)

            Dim blurR As Integer = _blurR(i)
            Dim blurG As Integer = _blurG(i)
            Dim blurB As Integer = _blurB(i)

            ' Example: amount 1, source 150 and blur 130 give 150+20 = 170. The result is clamped
            ' to 0 through 255.
            WorkR(i) = ClampByte(CInt(Math.Round(sourceR + amount * (sourceR - blurR))))
            WorkG(i) = ClampByte(CInt(Math.Round(sourceG + amount * (sourceG - blurG))))
            WorkB(i) = ClampByte(CInt(Math.Round(sourceB + amount * (sourceB - blurB))))
        Next
    End Sub

    ''' <summary>
    ''' Builds the 256-entry table that converts sRGB component values into linear light.
    ''' </summary>
    Private Shared Function BuildLinearRgbTable() As Double()
        Dim table(255) As Double

        For v As Integer = 0 To 255
            Dim normalized As Double = v / 255.0
            ' This is the sRGB transfer curve: a linear segment below 0.04045 and a 2.4 power
            ' above it. Example: v=10 gives 0.0392/12.92, about 0.00304.
            table(v) = If(normalized <= 0.04045, normalized / 12.92, ((normalized + 0.055) / 1.055) ^ 2.4)
        Next

        Return table
    End Function

    ''' <summary>
    ''' Converts one RGB888 triple into Oklab lightness and opponent color components.
    ''' </summary>
    Private Shared Function ToOklab(r As Integer, g As Integer, b As Integer) As PerceptualColor
        ' The linear inputs are non-negative and each row of coefficients is positive, so the cube
        ' roots are taken of non-negative values.
        Dim linearR As Double = LinearRgb(Math.Max(0, Math.Min(255, r)))
        Dim linearG As Double = LinearRgb(Math.Max(0, Math.Min(255, g)))
        Dim linearB As Double = LinearRgb(Math.Max(0, Math.Min(255, b)))

        Dim lRoot As Double = Math.Pow(0.4122214708 * linearR + 0.5363325363 * linearG + 0.0514459929 * linearB, 1.0 / 3.0)
        Dim mRoot As Double = Math.Pow(0.2119034982 * linearR + 0.6806995451 * linearG + 0.1073969566 * linearB, 1.0 / 3.0)
        Dim sRoot As Double = Math.Pow(0.0883024619 * linearR + 0.2817188376 * linearG + 0.6299787005 * linearB, 1.0 / 3.0)

        ' Lightness is about 0 for black and about 1 for white. A and B are near zero for grays.
        Return New PerceptualColor With {
            .Lightness = 0.2104542553 * lRoot + 0.793617785 * mRoot - 0.0040720468 * sRoot,
            .A = 1.9779984951 * lRoot - 2.428592205 * mRoot + 0.4505937099 * sRoot,
            .B = 0.0259040371 * lRoot + 0.7827717662 * mRoot - 0.808675766 * sRoot
        }
    End Function

#End Region

#Region "Dithering Support"

    ''' <summary>
    ''' Reports whether the named ditherer processes pixels in sequence rather than by a threshold matrix.
    ''' </summary>
    Private Function IsSequentialDither(ditherType As String) As Boolean
        Select Case ditherType
            ' Any name not listed, such as Bayer, is treated as matrix based.
            Case "Floyd Steinberg", "Atkinson", "Jarvis Judice Ninke", "Burkes", "Stucki", "Sierra",
                 "Two-Row Sierra", "Sierra Lite", "Riemersma", "Ostromoukhov", "Dot Diffusion", "Direct Binary Search"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns the multiplier applied to the full dithering strength slider for the named ditherer.
    ''' </summary>
    Private Function GetDitheringStrengthMaxMultiplier(ditherType As String) As Double
        ' Riemersma and Dot Diffusion are sequential but fall to Case Else, so they get 2.0.
        Select Case ditherType
            Case "Floyd Steinberg", "Jarvis Judice Ninke", "Burkes", "Stucki", "Sierra",
                 "Two-Row Sierra", "Sierra Lite", "Ostromoukhov", "Direct Binary Search"
                Return 1.0
            Case "Atkinson"
                Return 1.7
            Case "Bayer"
                Return 2.0
            Case Else
                Return 2.0
        End Select
    End Function

    ''' <summary>
    ''' Returns the effective dithering strength for the named ditherer.
    ''' </summary>
    Private Function GetDitheringStrengthFraction(ditherType As String) As Double
        ' Example: a slider of 50 with Atkinson gives 0.5*1.7 = 0.85.
        Return SL_DitheringStrenght.Value / 100.0 * GetDitheringStrengthMaxMultiplier(ditherType)
    End Function

    ''' <summary>
    ''' Limits an accumulated diffusion value to the range -1024 through 1536.
    ''' </summary>
    Private Function ClampDiffusion(v As Double) As Double
        ' The bounds are asymmetric, allowing more positive than negative accumulated error.
        Return Math.Max(-1024, Math.Min(1536, v))
    End Function

    ''' <summary>
    ''' Returns the cached eight by eight ordered dithering matrix.
    ''' </summary>
    Private Function GetBayerMatrix() As Integer(,)
        ' The matrix is built once and then shared by every caller.
        If _bayerMatrix IsNot Nothing Then Return _bayerMatrix

        Dim matrix(7, 7) As Integer
        Dim values As Integer() = {
            0, 32, 8, 40, 2, 34, 10, 42,
            48, 16, 56, 24, 50, 18, 58, 26,
            12, 44, 4, 36, 14, 46, 6, 38,
            60, 28, 52, 20, 62, 30, 54, 22,
            3, 35, 11, 43, 1, 33, 9, 41,
            51, 19, 59, 27, 49, 17, 57, 25,
            15, 47, 7, 39, 13, 45, 5, 37,
            63, 31, 55, 23, 61, 29, 53, 21}

        For row As Integer = 0 To 7
            For column As Integer = 0 To 7
                ' Values are listed row by row but stored as matrix(column, row), so the first
                ' index is x. Each value from 0 through 63 appears exactly once.
                matrix(column, row) = values(row * 8 + column)
            Next
        Next

        _bayerMatrix = matrix
        Return matrix
    End Function

    ''' <summary>
    ''' Returns the cached eight by eight clustered-dot matrix, ranking cells by distance from the center.
    ''' </summary>
    Private Function GetHalftoneMatrix() As Integer(,)
        If _halftoneMatrix IsNot Nothing Then Return _halftoneMatrix

        Dim matrix(7, 7) As Integer
        ' The center 3.5 lies between the four middle cells, so the matrix is symmetric in
        ' distance.
        Dim centerX As Double = 3.5
        Dim centerY As Double = 3.5
        Dim cells As New List(Of Tuple(Of Double, Integer, Integer))

        For row As Integer = 0 To 7
            For column As Integer = 0 To 7
                Dim distance As Double = Math.Sqrt((column - centerX) * (column - centerX) + (row - centerY) * (row - centerY))
                cells.Add(Tuple.Create(distance, column, row))
            Next
        Next

        ' Cells at equal distance get consecutive ranks in whatever order the sort leaves them.
        ' The four middle cells, at about 0.707, get ranks 0 through 3, and the corners, at about
        ' 4.95, get 60 through 63.
        cells.Sort(Function(first, second) first.Item1.CompareTo(second.Item1))

        For rank As Integer = 0 To cells.Count - 1
            ' Rank order makes dots grow outward from the center as the threshold rises.
            matrix(cells(rank).Item2, cells(rank).Item3) = rank
        Next

        _halftoneMatrix = matrix
        Return matrix
    End Function

    ''' <summary>
    ''' Returns the cached eight by eight noise matrix built from a fixed-seed shuffle of 0 through 63.
    ''' </summary>
    Private Function GetBlueNoiseMatrix() As Integer(,)
        If _blueNoiseCache IsNot Nothing Then Return _blueNoiseCache

        Dim matrix(7, 7) As Integer
        ' The fixed seed makes the shuffle, and so the matrix, the same each time it is built.
        Dim generator As New Random(12345)
        Dim values As New List(Of Integer)
        Dim position As Integer

        For v As Integer = 0 To 63
            values.Add(v)
        Next

        ' This is a Fisher-Yates shuffle: each position from the end swaps with a random earlier
        ' or equal one, so the result is still a permutation of 0 through 63.
        For i As Integer = values.Count - 1 To 1 Step -1
            Dim j As Integer = generator.Next(i + 1)
            Dim temp As Integer = values(i)
            values(i) = values(j)
            values(j) = temp
        Next

        position = 0

        For row As Integer = 0 To 7
            For column As Integer = 0 To 7
                ' The matrix is filled row by row and stored as matrix(column, row), the same
                ' layout as the Bayer matrix.
                matrix(column, row) = values(position)
                position += 1
            Next
        Next

        _blueNoiseCache = matrix
        Return matrix
    End Function

#End Region
End Class
