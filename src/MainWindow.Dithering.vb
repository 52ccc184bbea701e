' Turns the working color buffers into the preview planes PreviewBwPlane, PreviewRyPlane and
' PreviewRyMask with several dithering methods. Each method walks the pixels in its own order and
' passes a target color to QuantizePixel. The ordered and random methods add a threshold offset to
' DiffR/G/B but leave those buffers unchanged. Error diffusion, Ostromoukhov, dot diffusion and
' the neighbourhood-mean variant push the quantization error, scaled by strength, into DiffR/G/B
' of pixels not yet visited, so those buffers are changed as the walk proceeds. Riemersma reads
' WorkR/G/B instead and keeps its error in a local ring buffer along a Hilbert curve. Threshold
' matrices and kernels are built on first use and kept in fields.
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Void-and-Cluster State"
    ' Void-and-cluster working state: the dots placed so far and the energy their kernel spreads
    ' over the tile, which repeats on both axes.
    Private Class DitherState
        ''' <summary>
        ''' Taps as (dx, dy, weight). GetVoidClusterMatrix fills this with a 9x9 Gaussian whose
        ''' offsets run from -4 to 4, and SpreadError depends on that range to wrap with a single
        ''' addition.
        ''' </summary>
        Public Kernel As List(Of Tuple(Of Integer, Integer, Double))
        ''' <summary>
        ''' Energy per cell, indexed (x, y): the sum of kernel weights from every occupied cell, so
        ''' it is high inside clusters and low in voids. Its dimensions define the tile size that
        ''' SpreadError wraps on.
        ''' </summary>
        Public ErrorGrid As Double(,)
        ''' <summary>
        ''' Must have the same dimensions as ErrorGrid, because FindExtreme scans this array and
        ''' reads ErrorGrid at the same index.
        ''' </summary>
        Public Occupied As Boolean(,)

        ''' <summary>
        ''' Callers pass +1 when placing a dot and -1 when removing one, which keeps ErrorGrid equal
        ''' to the energy of the current Occupied pattern. Example on a 32 tile: x = 0 with tap dx =
        ''' -4 lands on (0 - 4 + 32) Mod 32 = 28.
        ''' </summary>
        Public Sub SpreadError(x As Integer, y As Integer, amount As Double)
            Dim width As Integer = ErrorGrid.GetLength(0)
            Dim height As Integer = ErrorGrid.GetLength(1)
            For Each tap In Kernel
                ' Adding the size before Mod wraps -1 to the last cell; offsets stay within one
                ' tile, so one addition is enough.
                ErrorGrid((x + tap.Item1 + width) Mod width, (y + tap.Item2 + height) Mod height) += amount * tap.Item3
            Next
        End Sub

        ' The tightest cluster: the occupied cell with the highest energy.
        Public Function FindTightestCluster() As Tuple(Of Integer, Integer)
            Return FindExtreme(True)
        End Function

        ' The largest void: the free cell with the lowest energy.
        Public Function FindLargestVoid() As Tuple(Of Integer, Integer)
            Return FindExtreme(False)
        End Function

        ''' <summary>
        ''' Returns Nothing when no cell has the wanted state, such as a void search on a full tile.
        ''' The loops in GetVoidClusterMatrix stop before the tile is empty or full, so they never
        ''' get Nothing back.
        ''' </summary>
        Private Function FindExtreme(wantOccupied As Boolean) As Tuple(Of Integer, Integer)
            Dim best As Tuple(Of Integer, Integer) = Nothing
            Dim bestEnergy As Double
            ' Row by row, and only a strictly better energy replaces the best, so a tie goes to
            ' the first cell in scan order and the result is the same on every run.
            For y As Integer = 0 To Occupied.GetLength(1) - 1
                For x As Integer = 0 To Occupied.GetLength(0) - 1
                    If Occupied(x, y) <> wantOccupied Then Continue For
                    Dim energy As Double = ErrorGrid(x, y)
                    ' The Nothing check makes the first matching cell the starting best, so the
                    ' default zero in bestEnergy is never compared.
                    If best Is Nothing OrElse If(wantOccupied, energy > bestEnergy, energy < bestEnergy) Then
                        best = Tuple.Create(x, y)
                        bestEnergy = energy
                    End If
                Next
            Next
            Return best
        End Function
    End Class
#End Region

#Region "Ordered Dither Methods"
    ' ===============================================================================
    '  GENERATE VOID-AND-CLUSTER MATRIX (32x32 Blue Noise Threshold Map)
    '  Adapted from Ulichney's Void-and-Cluster algorithm for EPD use.
    '
    '  KEY DESIGN CHOICES:
    '   Gaussian sigma = 1.5 (vs 1.9 for printing): compressed profile better
    '           distinguishes clusters from voids when grayscale levels are separate
    '           by a full 85 steps in distance space.
    '   Sparse initial seed (10% of pixels), placed from a shuffled index list.
    '  32x32 tile (1024 entries) for finer threshold levels and 
    '           better blue-noise characteristics.
    ' ===============================================================================

    Private Function GetVoidClusterMatrix() As Integer(,)
        ' Cached after the first call. Every caller receives the same array instance, so none of
        ' them may modify it, and the constant Random seed makes the contents identical on every
        ' run.
        If _voidClusterCache IsNot Nothing Then Return _voidClusterCache

        Dim state As New DitherState()

        ' Gaussian energy kernel (9x9)
        state.Kernel = New List(Of Tuple(Of Integer, Integer, Double))
        ' exp(-d²/4.5) is a Gaussian with 2σ² = 4.5, that is σ = 1.5. The centre tap weighs 1, an
        ' axis neighbour at distance 1 weighs about 0.80, and the corner (4, 4) weighs about
        ' 0.0008.
        For ky As Integer = -4 To 4
            For kx As Integer = -4 To 4
                Dim distSq As Double = kx * kx + ky * ky
                state.Kernel.Add(Tuple.Create(kx, ky, Math.Exp(-distSq / 4.5)))
            Next
        Next

        ' A 32x32 tile indexed (x, y), with both bounds 0..31.
        state.ErrorGrid = New Double(31, 31) {}
        state.Occupied = New Boolean(31, 31) {}

        ' A constant seed makes the shuffle, and so the finished matrix, the same on every run.
        Dim rng As New Random(20260915)
        ' About 10% of the 1024 cells. The ranking below relies on exactly this many dots being in
        ' the relaxed pattern, and relaxation moves dots without changing their count.
        Dim seedCount As Integer = 102

        ' Shuffle all tile indices to pick the initial seed positions
        Dim indices As New List(Of Integer)
        For i As Integer = 0 To 1023
            indices.Add(i)
        Next
        ' Fisher–Yates shuffle: each position i is swapped with a random j in 0..i. The first
        ' seedCount entries are therefore distinct cells.
        For i As Integer = indices.Count - 1 To 1 Step -1
            Dim j As Integer = rng.Next(i + 1)
            Dim tmp As Integer = indices(i)
            indices(i) = indices(j)
            indices(j) = tmp
        Next

        ' Index to cell: x = index Mod 32 and y = index \ 32, so index 70 becomes (6, 2).
        For i As Integer = 0 To seedCount - 1
            Dim sx As Integer = indices(i) Mod 32
            Dim sy As Integer = indices(i) \ 32
            state.Occupied(sx, sy) = True
            state.SpreadError(sx, sy, 1.0)
        Next

        ' Relax the seed pattern: move the tightest cluster into the largest void
        For iter As Integer = 1 To 4096
            ' Each step lifts the highest-energy dot and places it on the lowest-energy free cell,
            ' which evens out the spacing of the seeds.
            Dim cluster = state.FindTightestCluster()
            state.Occupied(cluster.Item1, cluster.Item2) = False
            state.SpreadError(cluster.Item1, cluster.Item2, -1.0)
            ' The void is searched with the cluster dot removed. When it is that same cell, the
            ' dot goes back and the pattern has settled; 4096 only caps the loop if it never does.
            Dim voidPt = state.FindLargestVoid()
            If cluster.Item1 = voidPt.Item1 AndAlso cluster.Item2 = voidPt.Item2 Then
                state.Occupied(cluster.Item1, cluster.Item2) = True
                state.SpreadError(cluster.Item1, cluster.Item2, 1.0)
                Exit For
            End If

            ' Cluster and void differ here, so moving the dot keeps the count at seedCount.
            state.Occupied(voidPt.Item1, voidPt.Item2) = True
            state.SpreadError(voidPt.Item1, voidPt.Item2, 1.0)
        Next

        ' Each rank 0..1023 appears exactly once: the seeds take 1023 down to 922, and the other
        ' 922 cells take 0 up to 921.
        Dim result As Integer(,) = New Integer(31, 31) {}
        ' The relaxed seed pattern is kept so the fill phase starts from it again instead of from
        ' an empty tile, where it would rank the seed cells a second time.
        Dim seedPattern = CType(state.Occupied.Clone(), Boolean(,))
        Dim seedEnergy = CType(state.ErrorGrid.Clone(), Double(,))

        ' Rank the seeds from the top down by removing the tightest clusters
        Dim rankDown As Integer = 1023
        ' Removing the tightest dot each time and giving it the current top rank gives the
        ' closest-packed seeds the highest thresholds. The pattern is restored afterwards.
        For i As Integer = 1 To seedCount
            Dim pt = state.FindTightestCluster()
            result(pt.Item1, pt.Item2) = rankDown
            state.Occupied(pt.Item1, pt.Item2) = False
            state.SpreadError(pt.Item1, pt.Item2, -1.0)
            rankDown -= 1
        Next
        ' Occupied and ErrorGrid are restored together, because restoring only one would leave the
        ' energy out of step with the dots.
        state.Occupied = seedPattern
        state.ErrorGrid = seedEnergy

        ' Rank the remaining entries from the bottom up by filling the largest voids
        Dim rankUp As Integer = 0
        ' Each step puts a dot in the emptiest cell and ranks it, so consecutive low ranks are
        ' spread as far apart as the energy allows. After 922 steps the tile is full.
        For i As Integer = 1 To 1024 - seedCount
            Dim pt = state.FindLargestVoid()
            result(pt.Item1, pt.Item2) = rankUp
            state.Occupied(pt.Item1, pt.Item2) = True
            state.SpreadError(pt.Item1, pt.Item2, 1.0)
            rankUp += 1
        Next

        ' Stored so that later calls skip the whole generation.
        _voidClusterCache = result
        Return result
    End Function

    ''' <summary>
    ''' matrix must be at least tileSize by tileSize. Pixel i maps to x = i Mod w and y = i \ w; for
    ''' example, w = 100 and i = 250 give (50, 2). The thresholds repeat every tileSize pixels on
    ''' both axes, and DiffR/G/B are only read, so each pixel is decided on its own.
    ''' </summary>
    Private Sub RunOrderedDither(ByVal matrix(,) As Integer, ByVal tileSize As Integer,
                                ByVal n As Integer, ByVal w As Integer,
                                ByVal epdType As String, ByVal bwPct As Double, ByVal ryPct As Double, ByVal strength As Double)

        ' The number of threshold levels, which is 1024 for the 32x32 matrix whose entries are
        ' ranks 0..1023.
        Dim matrixArea = tileSize * tileSize

        For i As Integer = 0 To n - 1
            Dim x As Integer = i Mod w
            Dim y As Integer = i \ w

            ' Get the threshold for this specific tile location
            Dim threshold As Integer = matrix(x Mod tileSize, y Mod tileSize)

            ' Normalize, Center Bias & Apply EPD Contrast Scalar
            Dim offset As Double = ((threshold + 0.5) / matrixArea - 0.5) * 64.0 * strength

            ' With area 1024 and strength 1, threshold 0 gives (0.5/1024 - 0.5) * 64 ≈ -31.97 and
            ' threshold 1023 gives ≈ +31.97. The offset is symmetric around zero, spans 64 levels
            ' times strength, and is added equally to all three channels. CInt rounds halves to
            ' even.
            Dim testR As Integer = CInt(DiffR(i) + offset)
            Dim testG As Integer = CInt(DiffG(i) + offset)
            Dim testB As Integer = CInt(DiffB(i) + offset)

            Dim outB, outR As Byte
            Dim quantR, quantG, quantB As Integer
            ' QuantizePixel returns the plane values in outB and outR. The quantized color is
            ' ignored here because no error is carried between pixels.
            QuantizePixel(testR, testG, testB, epdType, bwPct, ryPct, outB, outR, quantR, quantG, quantB, i)

            PreviewBwPlane(i) = outB
            PreviewRyPlane(i) = outR
            ' The mask is True only where outR is exactly 1.
            PreviewRyMask(i) = outR = 1
        Next
    End Sub

    ''' <summary>
    ''' Offsets are uniform in [-32, 32) times strength. There is one draw per pixel, shared by all
    ''' three channels, and DiffR/G/B are only read.
    ''' </summary>
    Private Sub RunRandomDither(ByVal n As Integer, ByVal w As Integer,
                                               ByVal epdType As String, ByVal bwPct As Double, ByVal ryPct As Double, ByVal strength As Double)
        ' A new generator per call with a constant seed repeats the same noise, so the same input
        ' always gives the same preview.
        Dim rnd As New Random(12345) ' Fixed seed for deterministic results

        For i As Integer = 0 To n - 1
            ' Generate scalar offset, Center Bias & Apply EPD Contrast Scalar
            Dim offset As Double = (rnd.NextDouble() - 0.5) * 64.0 * strength

            Dim testR As Integer = CInt(DiffR(i) + offset)
            Dim testG As Integer = CInt(DiffG(i) + offset)
            Dim testB As Integer = CInt(DiffB(i) + offset)

            Dim outB, outR As Byte
            Dim quantR, quantG, quantB As Integer
            QuantizePixel(testR, testG, testB, epdType, bwPct, ryPct, outB, outR, quantR, quantG, quantB, i)

            PreviewBwPlane(i) = outB
            PreviewRyPlane(i) = outR
            PreviewRyMask(i) = outR = 1
        Next
    End Sub
#End Region

#Region "Error Diffusion Methods"
    ' ===============================================================================
    '  ERROR DIFFUSION KERNELS LIST
    ' ===============================================================================

    Private Function GetDitherKernel(ByVal name As String) As List(Of Tuple(Of Integer, Integer, Double))
        ' Kernels are cached by name. A name matching no Case caches and returns an empty list,
        ' and RunErrorDiffusionDither then quantizes without spreading any error.
        If _kernelCache.ContainsKey(name) Then Return _kernelCache(name)

        ' Each tap is (dx, dy, weight) for a left-to-right scan. dy is never negative and every dy
        ' = 0 tap has dx > 0, so every tap lands on a pixel not yet quantized.
        Dim taps As New List(Of Tuple(Of Integer, Integer, Double))
        Select Case name
            ' The weights sum to 1 in every kernel except Atkinson, where 6/8 = 0.75 drops a
            ' quarter of the error. For example, Sierra's numerators 5+3+2+4+5+4+2+2+3+2 add up to
            ' 32 over 32.
            Case "Floyd Steinberg"
                taps.Add(Tuple.Create(1, 0, 7.0 / 16))
                taps.Add(Tuple.Create(-1, 1, 3.0 / 16))
                taps.Add(Tuple.Create(0, 1, 5.0 / 16))
                taps.Add(Tuple.Create(1, 1, 1.0 / 16))
            Case "Atkinson"
                taps.Add(Tuple.Create(1, 0, 1.0 / 8))
                taps.Add(Tuple.Create(2, 0, 1.0 / 8))
                taps.Add(Tuple.Create(-1, 1, 1.0 / 8))
                taps.Add(Tuple.Create(0, 1, 1.0 / 8))
                taps.Add(Tuple.Create(1, 1, 1.0 / 8))
                taps.Add(Tuple.Create(0, 2, 1.0 / 8))
            Case "Jarvis Judice Ninke"
                taps.Add(Tuple.Create(1, 0, 7.0 / 48))
                taps.Add(Tuple.Create(2, 0, 5.0 / 48))
                taps.Add(Tuple.Create(-2, 1, 3.0 / 48))
                taps.Add(Tuple.Create(-1, 1, 5.0 / 48))
                taps.Add(Tuple.Create(0, 1, 7.0 / 48))
                taps.Add(Tuple.Create(1, 1, 5.0 / 48))
                taps.Add(Tuple.Create(2, 1, 3.0 / 48))
                taps.Add(Tuple.Create(-2, 2, 1.0 / 48))
                taps.Add(Tuple.Create(-1, 2, 3.0 / 48))
                taps.Add(Tuple.Create(0, 2, 5.0 / 48))
                taps.Add(Tuple.Create(1, 2, 3.0 / 48))
                taps.Add(Tuple.Create(2, 2, 1.0 / 48))
            Case "Burkes"
                taps.Add(Tuple.Create(1, 0, 8.0 / 32))
                taps.Add(Tuple.Create(2, 0, 4.0 / 32))
                taps.Add(Tuple.Create(-2, 1, 2.0 / 32))
                taps.Add(Tuple.Create(-1, 1, 4.0 / 32))
                taps.Add(Tuple.Create(0, 1, 8.0 / 32))
                taps.Add(Tuple.Create(1, 1, 4.0 / 32))
                taps.Add(Tuple.Create(2, 1, 2.0 / 32))
            Case "Stucki"
                taps.Add(Tuple.Create(1, 0, 8.0 / 42))
                taps.Add(Tuple.Create(2, 0, 4.0 / 42))
                taps.Add(Tuple.Create(-2, 1, 2.0 / 42))
                taps.Add(Tuple.Create(-1, 1, 4.0 / 42))
                taps.Add(Tuple.Create(0, 1, 8.0 / 42))
                taps.Add(Tuple.Create(1, 1, 4.0 / 42))
                taps.Add(Tuple.Create(2, 1, 2.0 / 42))
                taps.Add(Tuple.Create(-2, 2, 1.0 / 42))
                taps.Add(Tuple.Create(-1, 2, 2.0 / 42))
                taps.Add(Tuple.Create(0, 2, 4.0 / 42))
                taps.Add(Tuple.Create(1, 2, 2.0 / 42))
                taps.Add(Tuple.Create(2, 2, 1.0 / 42))
            Case "Sierra"
                taps.Add(Tuple.Create(1, 0, 5.0 / 32))
                taps.Add(Tuple.Create(2, 0, 3.0 / 32))
                taps.Add(Tuple.Create(-2, 1, 2.0 / 32))
                taps.Add(Tuple.Create(-1, 1, 4.0 / 32))
                taps.Add(Tuple.Create(0, 1, 5.0 / 32))
                taps.Add(Tuple.Create(1, 1, 4.0 / 32))
                taps.Add(Tuple.Create(2, 1, 2.0 / 32))
                taps.Add(Tuple.Create(-1, 2, 2.0 / 32))
                taps.Add(Tuple.Create(0, 2, 3.0 / 32))
                taps.Add(Tuple.Create(1, 2, 2.0 / 32))
            Case "Two-Row Sierra"
                taps.Add(Tuple.Create(1, 0, 4.0 / 16))
                taps.Add(Tuple.Create(2, 0, 3.0 / 16))
                taps.Add(Tuple.Create(-2, 1, 1.0 / 16))
                taps.Add(Tuple.Create(-1, 1, 2.0 / 16))
                taps.Add(Tuple.Create(0, 1, 3.0 / 16))
                taps.Add(Tuple.Create(1, 1, 2.0 / 16))
                taps.Add(Tuple.Create(2, 1, 1.0 / 16))
            Case "Sierra Lite"
                taps.Add(Tuple.Create(1, 0, 2.0 / 4))
                taps.Add(Tuple.Create(-1, 1, 1.0 / 4))
                taps.Add(Tuple.Create(0, 1, 1.0 / 4))
        End Select

        _kernelCache(name) = taps
        Return taps
    End Function

    ''' <summary>
    ''' Serpentine scan: even rows run left to right, odd rows run right to left, and tap dx is
    ''' mirrored on odd rows so the error still goes ahead of the scan. DiffR/G/B hold the target
    ''' colors on entry and are modified in place.
    ''' </summary>
    Private Sub RunErrorDiffusionDither(ByVal ditherType As String, ByVal w As Integer, ByVal h As Integer,
                                       ByVal epdType As String, ByVal bwPct As Double, ByVal ryPct As Double, ByVal strength As Double)

        Dim taps = GetDitherKernel(ditherType)

        For y As Integer = 0 To h - 1
            ' On row 0, x goes from 0 up to w-1 and stops at w. On row 1, it goes from w-1 down to
            ' 0 and stops at -1.
            Dim forward As Boolean = (y Mod 2 = 0)
            Dim startX As Integer = If(forward, 0, w - 1)
            Dim endBound As Integer = If(forward, w, -1)
            Dim stepX As Integer = If(forward, 1, -1)

            Dim x As Integer = startX
            While x <> endBound
                Dim pixelIdx As Integer = (y * w) + x

                Dim outB, outR As Byte
                Dim quantR, quantG, quantB As Integer
                ' The pixel's value already includes error pushed from earlier pixels, and CInt
                ' rounds it for QuantizePixel.
                QuantizePixel(CInt(DiffR(pixelIdx)), CInt(DiffG(pixelIdx)), CInt(DiffB(pixelIdx)), epdType, bwPct, ryPct, outB, outR, quantR, quantG, quantB, pixelIdx)

                PreviewBwPlane(pixelIdx) = outB
                PreviewRyPlane(pixelIdx) = outR
                PreviewRyMask(pixelIdx) = outR = 1

                ' Apply Contrast Scalar to the spreading error
                Dim errR As Double = (DiffR(pixelIdx) - quantR) * strength
                Dim errG As Double = (DiffG(pixelIdx) - quantG) * strength
                Dim errB As Double = (DiffB(pixelIdx) - quantB) * strength

                ' The error uses the unrounded value, scaled by strength. For example, a value of
                ' 140 quantized to 255 with strength 1 gives -115, and Floyd Steinberg sends -115
                ' * 7/16 ≈ -50.3 to the next pixel in scan direction.
                For Each tap In taps
                    Dim dx = If(forward, tap.Item1, -tap.Item1)
                    Dim dy = tap.Item2

                    Dim nx = x + dx
                    Dim ny = y + dy

                    ' Taps past the image edge are skipped, so that share of the error is lost
                    ' rather than redistributed. ClampDiffusion bounds every accumulated value.
                    If nx >= 0 AndAlso nx < w AndAlso ny >= 0 AndAlso ny < h Then
                        Dim nIdx = (ny * w) + nx
                        DiffR(nIdx) = ClampDiffusion(DiffR(nIdx) + (errR * tap.Item3))
                        DiffG(nIdx) = ClampDiffusion(DiffG(nIdx) + (errG * tap.Item3))
                        DiffB(nIdx) = ClampDiffusion(DiffB(nIdx) + (errB * tap.Item3))
                    End If
                Next

                x += stepX
            End While
        Next
    End Sub
#End Region

#Region "Ostromoukhov Methods"
    ' ===============================================================================
    '  OSTROMOUKHOV VARIABLE ERROR DIFFUSION
    ' ===============================================================================

    Private Function GetOstromoukhovTaps(ByVal sum As Integer) As List(Of Tuple(Of Integer, Integer, Double))
        ' One slot per possible sum 0..765 of three byte channels; ReDim with upper bound 765
        ' gives 766 slots. A sum outside that range would index out of bounds.
        If _ostromoukhovTaps Is Nothing Then ReDim _ostromoukhovTaps(765)
        If _ostromoukhovTaps(sum) IsNot Nothing Then Return _ostromoukhovTaps(sum)

        ' Distance of the brightness from mid-gray, normalized to 0..1
        Dim pctMid As Double = Math.Abs((sum / 3.0) - 128.0) / 128.0

        ' Interpolate specific weights based on brightness curve
        Dim a As Double = Lerp(7.0 / 16.0, 0.85, pctMid)
        Dim b As Double = Lerp(3.0 / 16.0, 0.05, pctMid)
        Dim c As Double = Lerp(5.0 / 16.0, 0.08, pctMid)
        Dim d As Double = Lerp(1.0 / 16.0, 0.02, pctMid)

        ' Mid-gray (sum 384) gives pctMid 0 and the Floyd Steinberg weights. Sum 0 gives 1 and the
        ' weights 0.85, 0.05, 0.08, 0.02. Sum 192 (average 64) gives 0.5 and a ≈ 0.644, b ≈ 0.119,
        ' c ≈ 0.196, d ≈ 0.041. Both endpoint sets already sum to 1, so normSum stays at 1 up to
        ' rounding. Sum 765 reaches only pctMid = 127/128.
        Dim normSum As Double = (a + b + c + d)

        ' Normalize the discrete weights back to exactly 1.0
        a /= normSum : b /= normSum : c /= normSum : d /= normSum

        ' The same layout as Floyd Steinberg: right, down-left, down, down-right. The caller
        ' mirrors dx on reverse rows.
        Dim taps As New List(Of Tuple(Of Integer, Integer, Double)) From {
        Tuple.Create(1, 0, a), Tuple.Create(-1, 1, b),
        Tuple.Create(0, 1, c), Tuple.Create(1, 1, d)
    }

        ' The cached list is shared by every pixel with this sum and must not be changed.
        _ostromoukhovTaps(sum) = taps
        Return taps
    End Function

    ''' <summary>
    ''' Uses the same serpentine walk and edge handling as RunErrorDiffusionDither; only the tap
    ''' weights change from pixel to pixel.
    ''' </summary>
    Private Sub RunOstromoukhovDither(ByVal w As Integer, ByVal h As Integer,
                                ByVal epdType As String, ByVal bwPct As Double, ByVal ryPct As Double, ByVal strength As Double)

        For y As Integer = 0 To h - 1
            Dim forward As Boolean = (y Mod 2 = 0)
            Dim startX As Integer = If(forward, 0, w - 1)
            Dim endBound As Integer = If(forward, w, -1)
            Dim stepX As Integer = If(forward, 1, -1)

            Dim x As Integer = startX
            While x <> endBound
                Dim pixelIdx As Integer = (y * w) + x

                Dim outB, outR As Byte
                Dim quantR, quantG, quantB As Integer
                QuantizePixel(CInt(DiffR(pixelIdx)), CInt(DiffG(pixelIdx)), CInt(DiffB(pixelIdx)), epdType, bwPct, ryPct, outB, outR, quantR, quantG, quantB, pixelIdx)

                ' The taps further down are chosen from this pixel's accumulated color. Each
                ' channel goes through ClampByte before summing, so the sum can index the 766-slot
                ' cache.
                PreviewBwPlane(pixelIdx) = outB
                PreviewRyPlane(pixelIdx) = outR
                PreviewRyMask(pixelIdx) = outR = 1

                ' Calculate instantaneous pixel brightness
                Dim currSum As Integer = CInt(ClampByte(CInt(DiffR(pixelIdx)))) + CInt(ClampByte(CInt(DiffG(pixelIdx)))) + CInt(ClampByte(CInt(DiffB(pixelIdx))))

                ' Dynamically pull the matching coupling weights for this value
                Dim taps = GetOstromoukhovTaps(currSum)

                ' Apply Contrast Scalar to the spreading error
                Dim errR As Double = (DiffR(pixelIdx) - quantR) * strength
                Dim errG As Double = (DiffG(pixelIdx) - quantG) * strength
                Dim errB As Double = (DiffB(pixelIdx) - quantB) * strength

                ' Near black, for example, 85% of the error goes straight to the next pixel in the
                ' row.
                For Each tap In taps
                    Dim dx = If(forward, tap.Item1, -tap.Item1)
                    Dim dy = tap.Item2

                    Dim nx = x + dx
                    Dim ny = y + dy

                    If nx >= 0 AndAlso nx < w AndAlso ny >= 0 AndAlso ny < h Then
                        Dim nIdx = (ny * w) + nx
                        DiffR(nIdx) = ClampDiffusion(DiffR(nIdx) + (errR * tap.Item3))
                        DiffG(nIdx) = ClampDiffusion(DiffG(nIdx) + (errG * tap.Item3))
                        DiffB(nIdx) = ClampDiffusion(DiffB(nIdx) + (errB * tap.Item3))
                    End If
                Next

                x += stepX
            End While
        Next
    End Sub

    ' Helper to smoothly blend weights
    Private Function Lerp(ByVal a As Double, ByVal b As Double, ByVal t As Double) As Double
        ' t is clamped to 0..1, so any t outside that range returns a or b exactly.
        Return a + (b - a) * Math.Max(0.0, Math.Min(1.0, t))
    End Function
#End Region

#Region "Dot Diffusion Methods"
    ' ===============================================================================
    '  DOT DIFFUSION DITHER (8x8 Class Partitioning)
    ' ===============================================================================

    Private Function GetDotDiffusionClassMatrix() As Integer(,)
        ' Built once and cached; callers share the array.
        If _dotDiffusionClassCache IsNot Nothing Then Return _dotDiffusionClassCache

        Dim matrix As Integer(,) = New Integer(7, 7) {}
        Dim coords As New List(Of Tuple(Of Integer, Integer, Integer))

        ' Standard diagonal zig-zag scan for 8x8 (15 diagonals)
        For d As Integer = 0 To 14
            Dim diagCoords As New List(Of Tuple(Of Integer, Integer))
            For x As Integer = 0 To 7
                Dim y As Integer = d - x
                If y >= 0 AndAlso y <= 7 Then
                    diagCoords.Add(Tuple.Create(x, y))
                End If
            Next
            If d Mod 2 = 1 Then diagCoords.Reverse()
            For Each c In diagCoords
                ' coords.Count before the Add is the running rank, so the 64 cells receive the
                ' classes 0..63 once each.
                coords.Add(Tuple.Create(coords.Count, c.Item1, c.Item2))
            Next
        Next

        For Each entry In coords
            ' Indexed matrix(x, y), the same way callers read classMatrix(x Mod 8, y Mod 8).
            matrix(entry.Item2, entry.Item3) = entry.Item1
        Next

        _dotDiffusionClassCache = matrix
        Return matrix
    End Function

    ''' <summary>
    ''' Each pixel is quantized once, in class order: every class-0 pixel across the image, then
    ''' class 1, and so on. Each pass scans all n pixels, so the method costs 64 full scans. Pixel i
    ''' maps to x = i Mod w and y = i \ w.
    ''' </summary>
    Private Sub RunDotDiffusionDither(ByVal w As Integer, ByVal h As Integer, ByVal n As Integer,
                                         ByVal epdType As String, ByVal bwPct As Double, ByVal ryPct As Double, ByVal strength As Double)
        Dim classMatrix As Integer(,) = GetDotDiffusionClassMatrix()

        ' Process pixels class by class to prevent cross-contamination in a single pass
        For c As Integer = 0 To 63
            For i As Integer = 0 To n - 1
                Dim x As Integer = i Mod w
                Dim y As Integer = i \ w

                If classMatrix(x Mod 8, y Mod 8) = c Then

                    Dim outB, outR As Byte
                    Dim quantR, quantG, quantB As Integer
                    QuantizePixel(CInt(DiffR(i)), CInt(DiffG(i)), CInt(DiffB(i)), epdType, bwPct, ryPct, outB, outR, quantR, quantG, quantB, i)

                    PreviewBwPlane(i) = outB
                    PreviewRyPlane(i) = outR
                    PreviewRyMask(i) = outR = 1

                    ' Apply Contrast Scalar to the spreading error
                    Dim errR As Double = (DiffR(i) - quantR) * strength
                    Dim errG As Double = (DiffG(i) - quantG) * strength
                    Dim errB As Double = (DiffB(i) - quantB) * strength

                    ' Error goes only to the 4-neighbours with a higher class, which are the ones
                    ' not yet quantized. Classes come from the repeating 8x8 tile, so a neighbour
                    ' across a tile border uses the next tile's entry.
                    Dim downstreamIndices As New List(Of Integer)
                    Dim neighbors As Tuple(Of Integer, Integer)() = {
                        Tuple.Create(1, 0), Tuple.Create(-1, 0), Tuple.Create(0, 1), Tuple.Create(0, -1)
                    }
                    For Each delta In neighbors
                        Dim nx = x + delta.Item1
                        Dim ny = y + delta.Item2
                        If nx >= 0 AndAlso nx < w AndAlso ny >= 0 AndAlso ny < h Then
                            If classMatrix(nx Mod 8, ny Mod 8) > c Then
                                downstreamIndices.Add((ny * w) + nx)
                            End If
                        End If
                    Next

                    ' The error is split equally, so two downstream neighbours get half each. With
                    ' no downstream neighbour the error is discarded; that always happens at class
                    ' 63, whose neighbours all have lower classes.
                    If downstreamIndices.Count > 0 Then
                        Dim pct = 1.0 / downstreamIndices.Count
                        For Each idx In downstreamIndices
                            DiffR(idx) = ClampDiffusion(DiffR(idx) + (errR * pct))
                            DiffG(idx) = ClampDiffusion(DiffG(idx) + (errG * pct))
                            DiffB(idx) = ClampDiffusion(DiffB(idx) + (errB * pct))
                        Next
                    End If
                End If
            Next
        Next
    End Sub
#End Region

#Region "Direct Binary Search Methods"
    ' ===============================================================================
    '  DIRECT BINARY SEARCH (Pragmatic Local Minimum Weighted Squared Error)
    '  Quantizes the in-bounds 3x3 neighborhood mean of each pixel and diffuses
    '  the remaining error to downstream scan neighbors.
    ' ===============================================================================
    Private Sub RunDirectBinarySearchDither(ByVal w As Integer, ByVal h As Integer,
                                          ByVal epdType As String, ByVal bwPct As Double, ByVal ryPct As Double, ByVal strength As Double)
        ' Uses the same serpentine order and taps as Floyd Steinberg in RunErrorDiffusionDither.
        ' The difference is that the value quantized is a neighbourhood mean.
        For y As Integer = 0 To h - 1
            Dim forward As Boolean = (y Mod 2 = 0)
            Dim startX As Integer = If(forward, 0, w - 1)
            Dim endBound As Integer = If(forward, w, -1)
            Dim stepX As Integer = If(forward, 1, -1)

            Dim x As Integer = startX
            While x <> endBound
                Dim pixelIdx As Integer = (y * w) + x

                ' --- STEP 1: Neighborhood Smoothing ---
                ' Average the 3x3 neighborhood, counting only pixels inside the canvas.
                Dim smoothR As Double = 0.0, smoothG As Double = 0.0, smoothB As Double = 0.0
                ' The centre pixel is always inside, so validCount is at least 1 and the divisions
                ' below never divide by zero. Interior pixels average 9 values, edge pixels 6 and
                ' corner pixels 4.
                Dim validCount As Integer = 0

                For dy As Integer = -1 To 1
                    For dx As Integer = -1 To 1
                        Dim nx As Integer = x + dx
                        Dim ny As Integer = y + dy

                        ' Skip neighbors outside the canvas boundaries
                        If nx >= 0 AndAlso nx < w AndAlso ny >= 0 AndAlso ny < h Then
                            Dim nIdx As Integer = (ny * w) + nx

                            ' Use current diffused color for the initial neighborhood mean estimation
                            smoothR += DiffR(nIdx)
                            smoothG += DiffG(nIdx)
                            smoothB += DiffB(nIdx)
                            validCount += 1
                        End If
                    Next
                Next

                smoothR /= validCount
                smoothG /= validCount
                smoothB /= validCount

                ' --- STEP 2: Weighted Least Squared Minimization ---
                Dim outB, outR As Byte
                Dim bestR, bestG, bestB As Integer
                ' Only the mean is quantized. The error further down is measured against the
                ' pixel's own value instead.
                QuantizePixel(CInt(smoothR), CInt(smoothG), CInt(smoothB), epdType, bwPct, ryPct, outB, outR, bestR, bestG, bestB, pixelIdx)
                PreviewBwPlane(pixelIdx) = outB
                PreviewRyPlane(pixelIdx) = outR
                PreviewRyMask(pixelIdx) = (outR = 1)

                ' Apply Contrast Scalar to the spreading error
                Dim errR As Double = (DiffR(pixelIdx) - bestR) * strength
                Dim errG As Double = (DiffG(pixelIdx) - bestG) * strength
                Dim errB As Double = (DiffB(pixelIdx) - bestB) * strength

                ' --- STEP 3: Sub-optimal Local Diffusion ---
                ' Distribute minimized error symmetrically to downstream scan neighbors to 
                ' stabilize long-range structural correlation (worm prevention)
                Dim neighbors As New List(Of Tuple(Of Integer, Integer, Double)) From {
                    Tuple.Create(1, 0, 7.0 / 16.0),
                    Tuple.Create(-1, 1, 3.0 / 16.0),
                    Tuple.Create(0, 1, 5.0 / 16.0),
                    Tuple.Create(1, 1, 1.0 / 16.0)
                }

                ' The error is the pixel's own accumulated value minus the color chosen for the
                ' mean, scaled by strength. The tap list is rebuilt for every pixel but has the
                ' same contents each time.
                For Each tap In neighbors
                    Dim tx As Integer = If(forward, tap.Item1, -tap.Item1)
                    Dim ty As Integer = tap.Item2

                    Dim nx As Integer = x + tx
                    Dim ny As Integer = y + ty

                    ' Taps outside the image are dropped, as in the other diffusion loops.
                    If nx >= 0 AndAlso nx < w AndAlso ny >= 0 AndAlso ny < h Then
                        Dim nIdx As Integer = (ny * w) + nx
                        DiffR(nIdx) = ClampDiffusion(DiffR(nIdx) + (errR * tap.Item3))
                        DiffG(nIdx) = ClampDiffusion(DiffG(nIdx) + (errG * tap.Item3))
                        DiffB(nIdx) = ClampDiffusion(DiffB(nIdx) + (errB * tap.Item3))
                    End If
                Next

                x += stepX
            End While
        Next
    End Sub
#End Region

#Region "Space Filling Curve Methods"
    ' Extract a working power-of-two image bounding limit reliably
    Private Function NextPowerOfTwo(ByVal v As Integer) As Integer
        ' Returns the smallest power of two not below v: 300 gives 512, and any v up to 1 gives 1.
        ' Inputs above 2^30 have no Integer result.
        Dim p As Integer = 1
        While p < v : p *= 2 : End While
        Return p
    End Function

    ' Core Hilbert Curve Coordinate Mapper (Order is log2 of width)
    Private Sub HilbertD2XY(ByVal order As Integer, ByVal d As Integer, ByRef x As Integer, ByRef y As Integer)
        ' Converts a distance d along the curve to the cell (x, y) in a 2^order square, using two
        ' bits of d per level while s doubles from 1. Order 1 visits (0,0), (0,1), (1,1), (1,0)
        ' for d = 0..3, and consecutive d are adjacent cells.
        Dim rx, ry As Integer
        Dim t As Integer = d
        x = 0 : y = 0
        Dim s As Integer = 1
        While s < (1 << order)
            rx = 1 And (t \ 2)
            ry = 1 And (t Xor rx)
            ' In the ry = 0 quadrants the sub-square is mirrored when rx = 1 and then transposed,
            ' so its path joins the neighbouring quadrants.
            If ry = 0 Then
                If rx = 1 Then
                    x = s - 1 - x : y = s - 1 - y
                End If
                Dim swap As Integer = x : x = y : y = swap
            End If
            ' Adds the quadrant offset, then drops the two bits of d just used.
            x += s * rx : y += s * ry
            t \= 4
            s *= 2
        End While
    End Sub

    ' Riemersma Dither Implementation
    Private Sub RunRiemersmaDither(ByVal w As Integer, ByVal h As Integer,
                                     ByVal epdType As String, ByVal bwPct As Double, ByVal ryPct As Double, ByVal strength As Double)

        ' The curve covers a square whose side is a power of two at least max(w, h). For example,
        ' a 300 x 200 image uses 512, walking 262,144 steps, of which 60,000 fall inside the
        ' image.
        Dim workW As Integer = NextPowerOfTwo(Math.Max(w, h))
        ' Math.Log returns a Double and CInt rounds it, so 512 gives 9 even if the logarithm is
        ' slightly off.
        Dim order As Integer = CInt(Math.Log(workW, 2))
        Dim numPixels As Integer = workW * workW

        ' Classic history buffer parameters (Ring buffer fixed at focus length = 16)
        Dim histLen As Integer = 16
        Dim bufR(histLen - 1), bufG(histLen - 1), bufB(histLen - 1) As Double
        Dim bufIdx As Integer = 0

        ' Weights halve every 8 entries back: weights(0) ≈ 0.917, weights(7) = 0.5 and weights(15)
        ' = 0.25, so recent error counts most.
        Dim weights(histLen - 1) As Double
        Dim sumWeights As Double = 0.0
        For i As Integer = 0 To histLen - 1
            weights(i) = Math.Pow(0.5, (i + 1) / CDbl(histLen / 2))
            sumWeights += weights(i)
        Next

        ' Cells outside the image are skipped without touching the buffer, so error carries across
        ' those jumps to the next pixel inside the image. The buffer starts at zero, so the first
        ' pixels get no correction.
        For d As Integer = 0 To numPixels - 1
            Dim px, py As Integer
            HilbertD2XY(order, d, px, py)

            ' If the Hilbert step falls within the active image rect area, process it
            If px < w AndAlso py < h Then
                Dim i As Integer = (py * w) + px

                ' 1. Determine local smoothed weighted error from visited pixels
                Dim smoothR As Double = 0.0, smoothG As Double = 0.0, smoothB As Double = 0.0

                For hIdx As Integer = 0 To histLen - 1
                    ' Adding 32 keeps the operand non-negative, because bufIdx - 1 - hIdx is at
                    ' least -16. With bufIdx = 3, hIdx 0 reads slot 2 (the last written) and hIdx
                    ' 5 reads slot 13.
                    Dim readIdx As Integer = (bufIdx - 1 - hIdx + 32) Mod histLen
                    smoothR += bufR(readIdx) * weights(hIdx)
                    smoothG += bufG(readIdx) * weights(hIdx)
                    smoothB += bufB(readIdx) * weights(hIdx)
                Next

                ' Dividing by the weight sum turns the correction into a weighted mean of the last
                ' 16 errors rather than their sum.
                smoothR /= sumWeights : smoothG /= sumWeights : smoothB /= sumWeights

                ' 2. Process current active target pixel color
                Dim targetR As Integer = CInt(WorkR(i) + (smoothR * strength))
                Dim targetG As Integer = CInt(WorkG(i) + (smoothG * strength))
                Dim targetB As Integer = CInt(WorkB(i) + (smoothB * strength))

                ' The target is the WorkR/G/B value plus the mean error times strength; this
                ' method never reads or writes DiffR/G/B.
                Dim outB, outR As Byte
                Dim bestR, bestG, bestB As Integer
                QuantizePixel(targetR, targetG, targetB, epdType, bwPct, ryPct, outB, outR, bestR, bestG, bestB, i)

                PreviewBwPlane(i) = outB
                PreviewRyPlane(i) = outR
                PreviewRyMask(i) = (outR = 1)

                ' Update history ring buffer tracking variables
                bufR(bufIdx) = WorkR(i) - bestR
                bufG(bufIdx) = WorkG(i) - bestG
                bufB(bufIdx) = WorkB(i) - bestB

                ' The stored error is the Work value minus the quantized color, without the
                ' correction that was added to the target. Advancing bufIdx after the write makes
                ' this slot the newest one read at the next pixel.
                bufIdx = (bufIdx + 1) Mod histLen
            End If
        Next
    End Sub
#End Region


End Class
