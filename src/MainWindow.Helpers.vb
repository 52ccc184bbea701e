' Sets up the main window and supplies the helpers behind its image pipeline. On load it enforces
' a single running instance through a named mutex, fills every option combo box and refreshes the
' slider labels. A 16bpp BMP is read into the preview pixel and plane buffers, whose dimensions
' later size the RGB work buffers, and those buffers are what stage snapshots capture and restore.
' CLAHE per-tile lookup tables are built and then blended per pixel. Each output plane becomes a
' mode byte followed by packed bitmap or run-length bytes, and the byte list is finally written
' out as comma-separated hex text.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.IO
Imports System.Text

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Runs once when the window loads, and checks for another instance before any control is
    ''' filled.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' check for another instance for this program
        objMutex = New System.Threading.Mutex(False, "EPD2HexCompress")
        ' WaitOne(0) tests the named mutex without blocking, and the mutex was created unowned, so
        ' this process owns it only if the wait succeeds. On failure the handle is closed, a
        ' message is shown and End stops the whole process.
        If Not objMutex.WaitOne(0, False) Then
            objMutex.Close()
            objMutex = Nothing
            ShowGlassMessage("ANOTHER INSTANCE IS ALREADY OPEN!", "Positron Pixel Foundry", MessageBoxImage.Information)
            End
        End If

        ' Force US culture for parsing
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

        ' Items are added in a fixed order, and SelectedIndex 0 makes BW the starting panel type.
        CB_Type.Items.Add("BW")
        CB_Type.Items.Add("BWR")
        CB_Type.Items.Add("BWY")
        CB_Type.SelectedIndex = 0

        ' The list starts with "N/A", which index 0 selects as the default dither type below.
        CB_Dither_Type.Items.Add("N/A")
        CB_Dither_Type.Items.Add("Bayer")
        CB_Dither_Type.Items.Add("Blue noise")
        CB_Dither_Type.Items.Add("Void-and-Cluster")
        CB_Dither_Type.Items.Add("Riemersma")
        CB_Dither_Type.Items.Add("Random")
        CB_Dither_Type.Items.Add("Halftone")
        CB_Dither_Type.Items.Add("Dot Diffusion")
        CB_Dither_Type.Items.Add("Floyd Steinberg")
        CB_Dither_Type.Items.Add("Atkinson")
        CB_Dither_Type.Items.Add("Jarvis Judice Ninke")
        CB_Dither_Type.Items.Add("Burkes")
        CB_Dither_Type.Items.Add("Stucki")
        CB_Dither_Type.Items.Add("Sierra")
        CB_Dither_Type.Items.Add("Two-Row Sierra")
        CB_Dither_Type.Items.Add("Sierra Lite")
        CB_Dither_Type.Items.Add("Ostromoukhov")
        CB_Dither_Type.Items.Add("Direct Binary Search")

        CB_Dither_Type.SelectedIndex = 0

        ' Display sizes read "W × H" with the multiplication sign, which DisplaySizeChanged splits
        ' on.
        For Each choices In {
            Tuple.Create(CB_SizingMode, {"Fit", "Fill / crop", "Stretch", "Original size"}),
            Tuple.Create(CB_ResizeMethod, {"Nearest neighbour", "Bilinear", "Bicubic", "Lanczos", "Area"}),
            Tuple.Create(CB_DisplaySize, {"Custom", "200 × 200", "250 × 122", "296 × 128", "400 × 300", "600 × 448", "640 × 384", "800 × 480"}),
            Tuple.Create(CB_PanelProfile, {"Generic BW", "Generic BWR", "Generic BWY", "Custom"}),
            Tuple.Create(CB_DitherPlanes, {"Both planes", "Black / white only", "Accent only"}),
            Tuple.Create(CB_RemoveIsolatedPixels, {"Off", "Light", "Medium", "Strong"}),
            Tuple.Create(CB_CleanupTarget, {"All colors", "Black / white", "Accent only"}),
            Tuple.Create(CB_ImagePreset, {"Custom", "Photograph", "Portrait", "Text", "Line Art", "Pixel Art"})}
            ' Each tuple pairs a combo box with its item texts, and every box then starts on its
            ' first entry, for example "Fit", "Nearest neighbour" and "Custom".
            For Each item In choices.Item2
                choices.Item1.Items.Add(item)
            Next
            choices.Item1.SelectedIndex = 0
        Next

        ' The slider labels are refreshed last so they show the values left by the initialisation
        ' steps above.
        InitializeDefaultProcessingSequence()

        CBox_Auto_Levels.IsChecked = True
        InitializeExtendedControls()
        ' If RB_Bitmap and RB_RLE are both left unchecked, AppendBestPlane takes its branch that
        ' builds both encodings and keeps the smaller one.
        RB_Auto.IsChecked = True

        UpdateSliderValueLabels()
    End Sub

    ''' <summary>
    ''' Sets the closing flag before stopping the resize timer and closing any open preview window.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        _windowClosing = True
        _resizeTimer.Stop()
        If CurrentPreviewWindow IsNot Nothing Then
            CurrentPreviewWindow.Close()
        End If
    End Sub

    ''' <summary>
    ''' CInt rounds half to even, so a threshold of 49.5 shows as 50% and 50.5 also shows as 50%.
    ''' </summary>
    Private Sub UpdateSliderValueLabels()
        Lbl_BW_Current.Content = "BW Threshold " & CInt(SL_BlackWhite_Threshold.Value).ToString() & "%"
        Lbl_RY_Current.Content = "R/Y Threshold " & CInt(SL_Red_Yellow_Threshold.Value).ToString() & "%"
        Lbl_Dithering.Content = "Dithering " & CInt(SL_DitheringStrenght.Value).ToString() & "%"
        Lbl_Contrast.Content = "Contrast " & FormatSigned(SL_Contrast.Value)
        Lbl_Brightness.Content = "Brightness " & FormatSigned(SL_Brightness.Value)
        Lbl_Gamma.Content = "Gamma " & FormatSigned(SL_Gamma.Value)
        Lbl_Saturation.Content = "Saturation " & FormatSigned(SL_Saturation.Value)
        Lbl_Sharpening.Content = "Sharpening " & FormatSigned(SL_Sharpening.Value)
        Lbl_Shadows.Content = "Shadows " & FormatSigned(SL_Shadows.Value)
        Lbl_Highlights.Content = "Highlights " & FormatSigned(SL_Highlights.Value)
    End Sub

    ''' <summary>
    ''' Zero gets a plus sign ("+0"). For example, -3.6 rounds to -4 and prints "-4", while 2.5
    ''' rounds to 2 and prints "+2".
    ''' </summary>
    Private Function FormatSigned(value As Double) As String
        Dim v As Integer = CInt(value)
        Return If(v >= 0, "+" & v.ToString(), v.ToString())
    End Function

    ''' <summary>
    ''' Each wheel notch moves the slider by exactly one unit, whatever the size of Delta, and the
    ''' result is clamped to the slider's range. For example, 99.5 scrolled up with a maximum of 100
    ''' gives 100.
    ''' </summary>
    Private Sub Slider_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles SL_BlackWhite_Threshold.PreviewMouseWheel, SL_Red_Yellow_Threshold.PreviewMouseWheel, SL_DitheringStrenght.PreviewMouseWheel, SL_Brightness.PreviewMouseWheel, SL_Gamma.PreviewMouseWheel, SL_Contrast.PreviewMouseWheel, SL_Shadows.PreviewMouseWheel, SL_Highlights.PreviewMouseWheel, SL_Saturation.PreviewMouseWheel, SL_Sharpening.PreviewMouseWheel

        Dim activeSlider As Slider = DirectCast(sender, Slider)

        Dim change As Double = If(e.Delta > 0, 1, -1)

        Dim newValue As Double = activeSlider.Value + change

        newValue = Math.Max(activeSlider.Minimum, Math.Min(activeSlider.Maximum, newValue))

        activeSlider.Value = newValue

        ' Marking the event handled stops the slider's own wheel handling and any parent
        ' ScrollViewer from also acting on it.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Returns True only when a file was chosen and LoadSource did not throw. A cancelled dialog
    ''' returns False without showing any message.
    ''' </summary>
    Private Function PromptForInputFile() As Boolean
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Title = "Select source image"
        }

        If dialog.ShowDialog() <> True Then Return False

        Try
            LoadSource(dialog.FileName)
            Return True
        Catch ex As Exception
            ShowGlassMessage("Could not load the image:" & vbCrLf & ex.Message, "Error", MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only an emptied input box clears FileAddress and the output box; any other text change does
    ''' nothing here.
    ''' </summary>
    Private Sub TextBoxInput_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxInput.TextChanged
        If String.IsNullOrEmpty(TextBoxInput.Text) Then
            FileAddress = ""
            TextBoxOutput.Text = ""
        End If
    End Sub


    ' Parse a color from a hex code and return its R, G, B components as Integer values
    Private Sub ParseColorToRgb(hexColor As String, ByRef r As Integer, ByRef g As Integer, ByRef b As Integer)
        ' Remove the '#' symbol and convert to RGB components
        Dim colorCode As String = hexColor.TrimStart("#"c)
        ' TrimStart removes every leading '#', and only the next six hex digits are read. For
        ' example, "#FF8000" gives 255, 128 and 0. A shorter string makes Substring throw, and
        ' non-hex digits make Convert throw.
        r = Convert.ToInt32(colorCode.Substring(0, 2), 16)
        g = Convert.ToInt32(colorCode.Substring(2, 2), 16)
        b = Convert.ToInt32(colorCode.Substring(4, 2), 16)
    End Sub


    ''' <summary>
    ''' CreateDirectory does nothing if TEMP already exists. FileNameNoExtension must already be
    ''' set, because it forms the output name "&lt;name&gt;_processed.bmp".
    ''' </summary>
    Public Sub BuildPictureCli()
        ' Create a temp directory under the executable folder.
        Dim tempDirectory As String = Path.Combine(AppContext.BaseDirectory(), "TEMP")
        Directory.CreateDirectory(tempDirectory)

        FilePathOutHex = Path.Combine(tempDirectory, FileNameNoExtension + "_processed.bmp")
    End Sub


    ' Emulates the doevents in vb6...lets you process your message queue.
    Private Sub DoEvents()
        ' Pushes a nested message loop on the calling thread's dispatcher. The queued
        ' Background-priority callback runs only after higher-priority pending work such as input
        ' and rendering, and then ends the loop.
        Dim frame = New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrames), frame)
        Dispatcher.PushFrame(frame)
    End Sub
    ''' <summary>
    ''' Setting Continue to False makes PushFrame return, which ends the nested loop.
    ''' </summary>
    Private Function ExitFrames(frame As Object) As Object
        CType(frame, DispatcherFrame).Continue = False

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs ffprobe from the executable folder to read the first video stream's size in the form
    ''' "WxH". ArgumentList passes a path containing spaces without manual quoting.
    ''' </summary>
    Private Function GetDimensions(inputFile As String) As (width As Integer, height As Integer)
        Using ffprobe As New Process()
            ffprobe.StartInfo.FileName = Path.Combine(AppContext.BaseDirectory(), "ffprobe.exe")
            For Each argument As String In {"-v", "error", "-select_streams", "v:0", "-show_entries", "stream=width,height", "-of", "csv=p=0:s=x", inputFile}
                ffprobe.StartInfo.ArgumentList.Add(argument)
            Next
            ffprobe.StartInfo.RedirectStandardOutput = True
            ffprobe.StartInfo.RedirectStandardError = True
            ffprobe.StartInfo.UseShellExecute = False
            ffprobe.StartInfo.CreateNoWindow = True
            ffprobe.Start()

            ' Both pipes are read asynchronously before waiting, so a full stdout or stderr buffer
            ' cannot stall the child process while it is being waited on.
            Dim outputTask = ffprobe.StandardOutput.ReadToEndAsync()
            Dim errorTask = ffprobe.StandardError.ReadToEndAsync()
            ' The timeout is 30000 ms. On expiry the process is killed and an IOException is
            ' raised instead of returning a size.
            If Not ffprobe.WaitForExit(30000) Then
                ffprobe.Kill()
                Throw New IOException("ffprobe timed out while reading the source image.")
            End If

            Dim output As String = outputTask.GetAwaiter().GetResult().Trim()
            Dim errorOutput As String = errorTask.GetAwaiter().GetResult()
            ' The pattern is anchored only at the start. For example, "640x480" gives groups 640
            ' and 480, and any text after the digits is ignored.
            Dim dimensionMatch As Match = Regex.Match(output, "^(\d+)x(\d+)")

            ' A non-zero exit code or output that does not match both raise an IOException that
            ' carries ffprobe's stderr text.
            If ffprobe.ExitCode <> 0 OrElse Not dimensionMatch.Success Then
                Throw New IOException("Could not read image dimensions. " & errorOutput)
            End If

            Dim width As Integer = Integer.Parse(dimensionMatch.Groups(1).Value)
            Dim height As Integer = Integer.Parse(dimensionMatch.Groups(2).Value)
            ' A zero width or height is rejected even if ffprobe reports it.
            If width < 1 OrElse height < 1 Then Throw New IOException("The source has invalid dimensions.")

            Return (width, height)
        End Using
    End Function


    ''' <summary>
    ''' Writes one mode byte, plus data unless the plane is uniform. The uniform tests use the exact
    ''' values 0 and 1, so a plane of 255s is not treated as all ones. The loop exits as soon as
    ''' both flags are False.
    ''' </summary>
    Private Sub AppendBestPlane(ByRef outBytes As List(Of Byte), plane() As Byte, BmpWidth As Integer, BmpHeight As Integer)
        If plane Is Nothing OrElse plane.Length = 0 Then
            Throw New Exception("Plane is empty.")
        End If

        ' Detect all-zero / all-one planes
        Dim allZeros As Boolean = True
        Dim allOnes As Boolean = True
        For i As Integer = 0 To plane.Length - 1
            If plane(i) <> 0 Then allZeros = False
            If plane(i) <> 1 Then allOnes = False
            If Not allZeros AndAlso Not allOnes Then Exit For
        Next

        If allZeros Then
            ' Mode 2 => entire plane is 0
            outBytes.Add(PLANE_ALL_ZERO)
            Return
        ElseIf allOnes Then
            ' Mode 3 => entire plane is 1
            outBytes.Add(PLANE_ALL_ONE)
            Return
        End If

        ' Otherwise, build both the bitmap version and the RLE version:
        Dim bitmapData As New List(Of Byte)
        Dim rleData As New List(Of Byte)

        Dim wantsRawBitmap As Boolean
        ' IsChecked is a nullable Boolean, so the comparison with True treats an unset state as
        ' unchecked.
        If RB_Bitmap.IsChecked = True Then
            AppendBitmapPlaneData(bitmapData, plane, BmpWidth, BmpHeight)
            wantsRawBitmap = True
        ElseIf RB_RLE.IsChecked = True Then
            AppendRlePlaneData(rleData, plane)
            wantsRawBitmap = False
        Else
            AppendBitmapPlaneData(bitmapData, plane, BmpWidth, BmpHeight)
            AppendRlePlaneData(rleData, plane)
            ' In auto mode a tie goes to the bitmap. For example, an 8×1 plane of 0,1,0,1,… packs
            ' into one bitmap byte (0x55), while its RLE needs 9 bytes, so the bitmap is chosen.
            wantsRawBitmap = (bitmapData.Count <= rleData.Count)
        End If

        If wantsRawBitmap Then
            outBytes.Add(PLANE_BITMAP)
            outBytes.AddRange(bitmapData)
        Else
            outBytes.Add(PLANE_RLE)
            outBytes.AddRange(rleData)
        End If
    End Sub


    ''' <summary>
    ''' Packs rows MSB-first, and each row is padded to whole bytes. For example, a width of 10
    ''' gives a stride of 2, and pixels 8 and 9 sit in bits 7 and 6 of the second byte. Any non-zero
    ''' pixel counts as 1, and plane must hold at least BmpWidth × BmpHeight entries.
    ''' </summary>
    Private Sub AppendBitmapPlaneData(ByRef outBytes As List(Of Byte), plane() As Byte, BmpWidth As Integer, BmpHeight As Integer)
        Dim rowStride As Integer = (BmpWidth + 7) \ 8
        ' For each row:
        For y As Integer = 0 To BmpHeight - 1
            For bx As Integer = 0 To rowStride - 1
                Dim bitsByte As Byte = 0
                For bit As Integer = 0 To 7
                    Dim x As Integer = bx * 8 + bit
                    If x < BmpWidth Then
                        Dim idx = y * BmpWidth + x
                        Dim val As Integer = If(plane(idx) <> 0, 1, 0)
                        If val = 1 Then bitsByte = bitsByte Or (1 << (7 - bit))
                    End If
                Next
                outBytes.Add(bitsByte)
            Next
        Next
    End Sub


    ''' <summary>
    ''' Writes the raw value of plane(0) and then only run lengths, so the values of later runs are
    ''' not stored. For example, 0,0,0,1,1 gives bytes 0, 3, 2. The plane must not be empty.
    ''' </summary>
    Private Sub AppendRlePlaneData(ByRef outBytes As List(Of Byte), plane() As Byte)
        ' First byte = first pixel's value
        Dim current As Byte = plane(0)
        outBytes.Add(current)
        Dim runLength As Integer = 1

        For i As Integer = 1 To plane.Length - 1
            If plane(i) = current Then
                runLength += 1
            Else
                EmitRunLength(outBytes, runLength)
                current = plane(i)
                runLength = 1
            End If
        Next
        EmitRunLength(outBytes, runLength)
    End Sub

    ''' <summary>
    ''' Runs longer than 255 are split into chunks of 255, each followed by a 0 byte. For example,
    ''' 600 gives 255,0,255,0,90, and exactly 255 gives a single 255.
    ''' </summary>
    Private Sub EmitRunLength(ByRef outBytes As List(Of Byte), runLength As Integer)
        If runLength <= 0 Then
            Throw New Exception("RLE run length cannot be zero.")
        End If

        ' While runLength > 255, insert (255, 0) as separator
        While runLength > 255
            outBytes.Add(255)
            outBytes.Add(0)
            ' Since a real run is never zero, the 0 byte can only mean that the same run
            ' continues.
            runLength -= 255
        End While
        ' Then final chunk (1..255)
        outBytes.Add(CByte(runLength))
    End Sub


    ''' <summary>
    ''' Formats each byte as "0xAB" with commas between bytes but none after the last. The capacity
    ''' estimate is six characters per byte. An empty list returns an empty string.
    ''' </summary>
    Private Function BytesToHexString(outBytes As List(Of Byte)) As String
        Dim sb As New StringBuilder(outBytes.Count * 6)
        Dim col As Integer = 0

        For i As Integer = 0 To outBytes.Count - 1
            sb.Append("0x")
            sb.Append(outBytes(i).ToString("X2"))
            If i < outBytes.Count - 1 Then
                sb.Append(",")
            End If

            col += 1
            ' After every 24 bytes, except when the last byte has just been written, the line ends
            ' with "_" and a newline, so a 25-byte list gives two lines.
            If col = 24 AndAlso i < outBytes.Count - 1 Then
                sb.AppendLine("_")
                col = 0
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copying is skipped when there is no output text. A clipboard failure, for example while
    ''' another process holds the clipboard, is reported instead of thrown.
    ''' </summary>
    Private Sub Bt_Copy_Click(sender As Object, e As RoutedEventArgs) Handles Bt_Copy.Click
        If Not String.IsNullOrEmpty(TB_Output.Text) Then
            Try
                Clipboard.SetText(TB_Output.Text)
            Catch ex As Exception
                ShowGlassMessage("Could not copy to clipboard." & vbCrLf & ex.Message, "Error", MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The saved hex color seeds the WinForms dialog, with black as the fallback. Alpha is dropped
    ''' in both directions, and a cancelled dialog leaves GlobalColor, the button and the sizing
    ''' unchanged.
    ''' </summary>
    Private Sub BtnPickColor_Click(sender As Object, e As RoutedEventArgs) Handles BtnPickColor.Click
        Using cd = New System.Windows.Forms.ColorDialog()
            ' Set the initial color based on the global color variable
            Dim initialColor = ReadSavedColor(GlobalColor, Colors.Black)
            cd.Color = System.Drawing.Color.FromArgb(initialColor.R, initialColor.G, initialColor.B)
            cd.FullOpen = True

            ' Show the color dialog and wait for user action
            If cd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' Get the selected color and update the global color variable
                Dim selectedColor = System.Windows.Media.Color.FromRgb(cd.Color.R, cd.Color.G, cd.Color.B)
                ' The color is stored as hex text through ColorHex, and ReadSavedColor reads it
                ' back the next time the dialog opens.
                GlobalColor = ColorHex(selectedColor)

                ' Update the button background to the selected color
                BtnPickColor.Background = New SolidColorBrush(selectedColor)

                ' Recalculate sizing
                InvalidateSizing()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Retries only on IOException, for example a file still locked by the process writing it.
    ''' Other exceptions escape at once. Every failed attempt sleeps, including the last, so the
    ''' defaults wait about 500 ms before the last IOException is rethrown. maxAttempts must be at
    ''' least 1 so that lastEx is set.
    ''' </summary>
    Private Function ReadAllBytesWithRetry(ByVal filePath As String,
                                           Optional ByVal maxAttempts As Integer = 5,
                                           Optional ByVal delayMs As Integer = 100) As Byte()
        Dim lastEx As Exception = Nothing
        For attempt As Integer = 1 To maxAttempts
            Try
                Return File.ReadAllBytes(filePath)
            Catch ex As IOException
                lastEx = ex
                Thread.Sleep(delayMs)
            End Try
        Next
        Throw lastEx
    End Function

    ''' <summary>
    ''' Reads the standard BMP header fields: pixel data offset at 10, width at 18, height at 22 and
    ''' bit depth at 28. Only the 16bpp depth is checked, and pixels are stored as raw 16-bit
    ''' values.
    ''' </summary>
    Private Sub LoadOriginalRgb565Bmp(bmpPath As String)
        Dim bmpBytes() As Byte = ReadAllBytesWithRetry(bmpPath, 5, 100)

        Dim w As Integer = BitConverter.ToInt32(bmpBytes, 18)
        Dim hRaw As Integer = BitConverter.ToInt32(bmpBytes, 22)
        Dim offBits As Integer = BitConverter.ToInt32(bmpBytes, 10)
        Dim bpp As Short = BitConverter.ToInt16(bmpBytes, 28)

        If bpp <> 16 Then
            Throw New Exception("BMP is not 16bpp.")
        End If

        Dim h As Integer = Math.Abs(hRaw)
        Dim topDown As Boolean = (hRaw < 0)
        ' Rows are padded to 4 bytes. For example, a width of 3 needs 6 bytes and is stored in 8.
        Dim rowSize As Integer = ((w * 2 + 3) \ 4) * 4

        Dim srcPixels(w * h - 1) As UShort
        For y As Integer = 0 To h - 1
            ' A negative height marks a top-down file. Bottom-up rows are flipped so that
            ' srcPixels always holds the top row first.
            Dim srcRow As Integer = If(topDown, y, (h - 1 - y))
            Dim rowStart As Integer = offBits + srcRow * rowSize

            For x As Integer = 0 To w - 1
                srcPixels(y * w + x) = BitConverter.ToUInt16(bmpBytes, rowStart + x * 2)
            Next
        Next

        ' Set preview original
        PreviewOriginalWidth = w
        ' The new preview planes and mask are sized to match the pixel count and start zeroed and
        ' False, replacing any earlier buffers.
        PreviewOriginalHeight = h
        PreviewOriginalPixels = srcPixels

        ' ------------------ allocate preview buffers that start empty ------------------
        PreviewBwPlane = New Byte(srcPixels.Length - 1) {}
        PreviewRyPlane = New Byte(srcPixels.Length - 1) {}
        PreviewRyMask = New Boolean(srcPixels.Length - 1) {}
    End Sub

    Private Function ClampByte(v As Integer) As Byte
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return CByte(v)
    End Function

    ''' <summary>
    ''' Splits the value as 5 bits red (high), 6 bits green and 5 bits blue, then scales each to
    ''' 0–255 with rounding. For example, r5=16 gives (4080+15)\31=132, and r5=31 gives 255.
    ''' </summary>
    Private Sub ExpandRgb565To8(ByVal rgb565 As UShort, ByRef r As Byte, ByRef g As Byte, ByRef b As Byte)
        Dim r5 As Integer = (rgb565 >> 11) And &H1F
        Dim g6 As Integer = (rgb565 >> 5) And &H3F
        Dim b5 As Integer = rgb565 And &H1F

        r = CByte((r5 * 255 + 15) \ 31)
        g = CByte((g6 * 255 + 31) \ 63)
        b = CByte((b5 * 255 + 15) \ 31)
    End Sub

    ''' <summary>
    ''' Only WorkR's length is checked, so all six arrays are reallocated together. ReDim without
    ''' Preserve zeroes them. PreviewOriginalWidth and PreviewOriginalHeight must already be set, as
    ''' LoadOriginalRgb565Bmp does.
    ''' </summary>
    Private Sub EnsureWorkBuffers()
        Dim n As Integer = PreviewOriginalWidth * PreviewOriginalHeight
        If WorkR Is Nothing OrElse WorkR.Length <> n Then
            ReDim WorkR(n - 1)
            ReDim WorkG(n - 1)
            ReDim WorkB(n - 1)
            ReDim ScratchR(n - 1)
            ReDim ScratchG(n - 1)
            ReDim ScratchB(n - 1)
        End If
    End Sub

    ''' <summary>
    ''' Builds one equalisation table per tile, indexed as (tx, ty, value). Tile edges are floored
    ''' and the last tile runs to the image edge. For example, a width of 10 with 3 tiles gives
    ''' columns 0–3, 3–6 and 6–10. A tile with no pixels gets an identity table.
    ''' </summary>
    Private Function ComputeClaheChannelLuts(channel() As Byte, width As Integer, height As Integer, tilesX As Integer, tilesY As Integer, clipFactor As Double) As Byte(,,)
        Dim luts(tilesX - 1, tilesY - 1, 255) As Byte
        Dim tileWidth As Double = width / tilesX
        Dim tileHeight As Double = height / tilesY

        For ty As Integer = 0 To tilesY - 1
            For tx As Integer = 0 To tilesX - 1
                Dim x0 As Integer = CInt(Math.Floor(tx * tileWidth))
                Dim x1 As Integer = If(tx = tilesX - 1, width, CInt(Math.Floor((tx + 1) * tileWidth)))
                Dim y0 As Integer = CInt(Math.Floor(ty * tileHeight))
                Dim y1 As Integer = If(ty = tilesY - 1, height, CInt(Math.Floor((ty + 1) * tileHeight)))

                Dim hist(255) As Integer
                Dim total As Integer = 0

                For y As Integer = y0 To y1 - 1
                    For x As Integer = x0 To x1 - 1
                        hist(channel(y * width + x)) += 1
                        total += 1
                    Next
                Next

                If total = 0 Then
                    For n As Integer = 0 To 255
                        luts(tx, ty, n) = CByte(n)
                    Next
                    Continue For
                End If

                ' The clip limit is at least 1. For example, 100 pixels with a clipFactor of 4
                ' gives 1.5625, which CInt rounds to 2.
                Dim limit As Integer = Math.Max(1, CInt(total / 256.0 * clipFactor))
                Dim redistribute As Integer = 0
                For n As Integer = 0 To 255
                    If hist(n) > limit Then
                        redistribute += hist(n) - limit
                        hist(n) = limit
                    End If
                Next

                ' Clipped counts are spread evenly, and the leftover goes one each to the lowest
                ' bins. For example, 300 excess adds 1 to every bin and 1 more to bins 0–43, so
                ' the histogram still sums to total.
                Dim addToAll As Integer = redistribute \ 256
                Dim remainder As Integer = redistribute Mod 256
                For n As Integer = 0 To 255
                    hist(n) += addToAll
                Next
                For n As Integer = 0 To remainder - 1
                    hist(n) += 1
                Next

                Dim cumulative As Integer = 0
                For n As Integer = 0 To 255
                    cumulative += hist(n)
                    ' Because the counts sum to total, the table reaches exactly 255 at value 255.
                    luts(tx, ty, n) = ClampByte(CInt(Math.Round(cumulative * 255.0 / total)))
                Next
            Next
        Next

        Return luts
    End Function

    ''' <summary>
    ''' Treats each tile's centre as a grid point and blends the four surrounding tiles' table
    ''' outputs bilinearly. Near the borders the indices are clamped onto one tile. For example,
    ''' with width 100 and 4 tiles, x=0 gives gx=-0.48, and both columns clamp to tile 0. x=37 gives
    ''' gx=1.0 and uses tile 1 alone.
    ''' </summary>
    Private Function ApplyClaheInterpolated(tileLuts(,,) As Byte, x As Integer, y As Integer, width As Integer, height As Integer, tilesX As Integer, tilesY As Integer, value As Byte) As Byte
        Dim tileWidth As Double = width / tilesX
        Dim tileHeight As Double = height / tilesY
        Dim gx As Double = ((x + 0.5) / tileWidth) - 0.5
        Dim gy As Double = ((y + 0.5) / tileHeight) - 0.5

        Dim tx0 As Integer = CInt(Math.Floor(gx))
        Dim ty0 As Integer = CInt(Math.Floor(gy))
        Dim tx1 As Integer = tx0 + 1
        Dim ty1 As Integer = ty0 + 1
        Dim wx As Double = gx - tx0
        Dim wy As Double = gy - ty0
        tx0 = Math.Max(0, Math.Min(tilesX - 1, tx0))
        tx1 = Math.Max(0, Math.Min(tilesX - 1, tx1))
        ty0 = Math.Max(0, Math.Min(tilesY - 1, ty0))
        ty1 = Math.Max(0, Math.Min(tilesY - 1, ty1))
        Dim v00 As Double = tileLuts(tx0, ty0, value)
        Dim v10 As Double = tileLuts(tx1, ty0, value)
        Dim v01 As Double = tileLuts(tx0, ty1, value)
        Dim v11 As Double = tileLuts(tx1, ty1, value)
        Dim top As Double = v00 * (1.0 - wx) + v10 * wx
        Dim bottom As Double = v01 * (1.0 - wx) + v11 * wx

        Return ClampByte(CInt(Math.Round(top * (1.0 - wy) + bottom * wy)))
    End Function

    ''' <summary>
    ''' Drops every cached stage result and key so the next run recomputes from the source. The
    ''' snapshot list and the OKLab cache are cleared in place, while the two revision fields are
    ''' set to -1.
    ''' </summary>
    Private Sub ResetProcessingCaches()
        _stageSnapshots.Clear()
        _cachedSource = Nothing
        _sourceSnapshot = Nothing
        _classificationKey = Nothing
        _cleanupKey = Nothing
        _uncleanBw = Nothing
        _uncleanRy = Nothing
        _beforePixels = Nothing
        _afterPixels = Nothing
        _beforeWindow = Nothing
        _afterWindow = Nothing
        _stageInput = Nothing
        _blurInput = Nothing
        _blurR = Nothing
        _blurG = Nothing
        _blurB = Nothing
        _displayRevision = -1
        _compressionRevision = -1
        _oklabCache.Clear()
    End Sub

    ''' <summary>
    ''' Clone copies the byte values, so later edits to the work buffers leave the snapshot
    ''' unchanged.
    ''' </summary>
    Private Function SnapshotWorking(key As String) As RgbStageSnapshot
        Return New RgbStageSnapshot() With {.Key = key, .RedChannel = CType(WorkR.Clone(), Byte()), .GreenChannel = CType(WorkG.Clone(), Byte()), .BlueChannel = CType(WorkB.Clone(), Byte())}
    End Function

    ''' <summary>
    ''' Copies WorkR.Length elements into the existing buffers, so the snapshot must be at least
    ''' that long. A snapshot taken before EnsureWorkBuffers resized to a larger image would make
    ''' Array.Copy throw.
    ''' </summary>
    Private Sub RestoreWorking(snapshot As RgbStageSnapshot)
        Array.Copy(snapshot.RedChannel, WorkR, WorkR.Length)
        Array.Copy(snapshot.GreenChannel, WorkG, WorkG.Length)
        Array.Copy(snapshot.BlueChannel, WorkB, WorkB.Length)
    End Sub

    ''' <summary>
    ''' Maps a stage name to its current control value: checkboxes give 1.0 or 0.0, and sliders give
    ''' their raw value. The "_Priority" names still return slider values, and an unknown name
    ''' throws instead of defaulting.
    ''' </summary>
    Private Function StageParameter(name As String) As Double
        Select Case name
            Case "CBox_Edge_Preservation_Priority"
                Return If(CBox_Edge_Preservation.IsChecked = True, 1.0, 0.0)
            Case "CBox_Auto_Levels_Priority"
                Return If(CBox_Auto_Levels.IsChecked = True, 1.0, 0.0)
            Case "CB_Brightness_Priority"
                Return SL_Brightness.Value
            Case "CB_Gamma_Priority"
                Return SL_Gamma.Value
            Case "CB_Contrast_Priority"
                Return SL_Contrast.Value
            Case "CB_Shadows_Priority"
                Return SL_Shadows.Value
            Case "CB_Highlights_Priority"
                Return SL_Highlights.Value
            Case "CB_Saturation_Priority"
                Return SL_Saturation.Value
            Case "CB_Sharpening_Priority"
                Return SL_Sharpening.Value
            Case "Invert"
                Return If(CBox_Invert.IsChecked = True, 1.0, 0.0)
            Case Else
                Throw New InvalidOperationException("Unknown processing stage: " & name)
        End Select
    End Function

End Class
