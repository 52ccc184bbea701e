' Handles the main window's command buttons: loading an INI profile, exporting the preview as a
' 16-bit RGB565 bitmap, reacting to the resize timer and orientation requests, and writing a HEX
' table text file. Each handler awaits EnsurePreviewForRow to rebuild the preview. The save and
' HEX commands go on only when it returns True, and then read PreviewBwPlane, PreviewRyPlane and
' PreviewOriginalWidth/Height. Profile settings and the BMP's sidecar INI share
' CaptureSettings/RestoreSettings and a SHA-256 digest from FileDigest.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

    Private Async Sub Bt_LoadProfile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Bt_LoadProfile.Click
        Dim dlg As New OpenFileDialog With {.Filter = "INI settings (*.ini)|*.ini"}
        If Not dlg.ShowDialog() Then Return
        Try
            Dim values = ReadSettings(dlg.FileName)
            ' The resize timer is stopped so a pending tick does not fire while settings are being
            ' replaced.
            _resizeTimer.Stop()

            ' The source is loaded only if the file exists and, when the profile stores a digest,
            ' that digest matches ignoring case. Otherwise a warning is shown, and the settings
            ' are still applied to whatever image is current.
            If values.ContainsKey("SourcePath") Then
                Dim sourcePath = values("SourcePath")
                Dim sourceWarning As String = Nothing
                Try
                    If Not File.Exists(sourcePath) Then
                        sourceWarning = "The saved source image was not found:"
                    ElseIf values.ContainsKey("SourceSHA256") AndAlso
                           Not String.Equals(FileDigest(sourcePath), values("SourceSHA256"),
                                             StringComparison.OrdinalIgnoreCase) Then
                        sourceWarning = "The saved source image has changed and no longer matches this profile:"
                    Else
                        LoadSource(sourcePath)
                    End If
                Catch ex As Exception
                    sourceWarning = "The saved source image could not be opened:" & vbCrLf & ex.Message
                End Try

                If sourceWarning IsNot Nothing Then
                    Dim appliesText = If(File.Exists(FilePathIn),
                        "The profile settings will be applied to the currently loaded image:" & vbCrLf & FilePathIn,
                        "No source image is currently loaded. The profile settings will still be loaded.")
                    ShowGlassMessage(sourceWarning & vbCrLf & sourcePath & vbCrLf & vbCrLf & appliesText,
                                     "Profile source warning", MessageBoxImage.Warning)
                End If
            End If

            ' Settings are restored whether or not the saved source loaded; the preview is
            ' refreshed only when an input file exists.
            RestoreSettings(values)
            If File.Exists(FilePathIn) Then
                Await EnsurePreviewForRow(True)
            End If
        Catch ex As Exception
            ShowGlassMessage("Could not load profile:" & vbCrLf & ex.Message, "Error", MessageBoxImage.Error)
        End Try
    End Sub

    Private Async Sub Bt_SaveBmp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Bt_SaveBmp.Click
        If Not Await EnsurePreviewForRow(False) Then Return

        Dim dlg As New SaveFileDialog With {
            .Filter = "Bitmap Image (*.bmp)|*.bmp",
            .FileName = FileNameNoExtension & "_processed.bmp"
        }
        If Not dlg.ShowDialog() Then Return
        Try
            ' Full paths are compared ignoring case, so a relative or differently cased name for
            ' the source still counts as the same file and cannot overwrite it.
            If String.Equals(Path.GetFullPath(dlg.FileName), Path.GetFullPath(FilePathIn),
                             StringComparison.OrdinalIgnoreCase) Then
                ShowGlassMessage("Choose a different filename to preserve the original source image.",
                                 "Positron Pixel Foundry", MessageBoxImage.Information)
                Return
            End If

            Dim imageWidth = PreviewOriginalWidth
            Dim imageHeight = PreviewOriginalHeight
            ' Palette entries 0, 1 and 2 serve as black, white and red and are packed by Color565.
            Dim blackColor = Color565(_paletteColors(0))
            Dim whiteColor = Color565(_paletteColors(1))
            Dim redColor = Color565(_paletteColors(2))

            ' Each pixel takes 2 bytes and rows are padded to a multiple of 4. For example, width
            ' 5 gives 10 bytes, so (10+3)\4*4 = 12.
            Dim rowStride = ((imageWidth * 2 + 3) \ 4) * 4
            Dim pixelDataSize = rowStride * imageHeight
            ' The header is the 14-byte file header, the 40-byte info header and 12 bytes for
            ' three colour masks, 66 bytes in all.
            Dim headerSize = 2 + 4 + 2 + 2 + 4 + 40 + 12
            Dim bmp(headerSize + pixelDataSize - 1) As Byte
            bmp(0) = Asc("B")
            bmp(1) = Asc("M")
            BitConverter.GetBytes(headerSize + pixelDataSize).CopyTo(bmp, 2)
            BitConverter.GetBytes(headerSize).CopyTo(bmp, 10)
            BitConverter.GetBytes(40).CopyTo(bmp, 14)
            BitConverter.GetBytes(imageWidth).CopyTo(bmp, 18)
            ' A positive height marks the bitmap as bottom-up, so the first stored row is the
            ' bottom of the image.
            BitConverter.GetBytes(imageHeight).CopyTo(bmp, 22)
            BitConverter.GetBytes(CShort(1)).CopyTo(bmp, 26)
            BitConverter.GetBytes(CShort(16)).CopyTo(bmp, 28)
            ' Compression 3 (BI_BITFIELDS) makes readers use the masks at offsets 54, 58 and 62:
            ' 0xF800 red, 0x07E0 green and 0x001F blue.
            BitConverter.GetBytes(3).CopyTo(bmp, 30)
            BitConverter.GetBytes(pixelDataSize).CopyTo(bmp, 34)
            BitConverter.GetBytes(CUInt(63488)).CopyTo(bmp, 54)
            BitConverter.GetBytes(CUInt(2016)).CopyTo(bmp, 58)
            BitConverter.GetBytes(CUInt(31)).CopyTo(bmp, 62)
            For y = 0 To imageHeight - 1
                ' Plane row y goes to file row height-1-y. With height 3, y=0 is stored last,
                ' which displays it at the top.
                Dim displayRow = imageHeight - 1 - y
                Dim rowOffset = headerSize + displayRow * rowStride
                For x = 0 To imageWidth - 1
                    Dim planeIndex = (y * imageWidth) + x
                    ' A 0 in the BW plane gives black whatever the RY plane holds; otherwise RY
                    ' value 1 gives red and anything else white.
                    Dim fillValue = If(PreviewBwPlane(planeIndex) = 0,
                                       blackColor,
                                       If(PreviewRyPlane(planeIndex) = 1, redColor, whiteColor))
                    BitConverter.GetBytes(fillValue).CopyTo(bmp, rowOffset + x * 2)
                Next
            Next

            File.WriteAllBytes(dlg.FileName, bmp)
            FilePathOut = Path.GetFullPath(dlg.FileName)
            TextBoxOutput.Text = FilePathOut
            TextBoxOutput.ScrollToHome()

            ' The sidecar is named after the BMP plus ".ini" and records the written file's
            ' digest. A failure here is only informational, because the BMP is already on disk.
            If CBox_SaveSettingsWithBmp.IsChecked Then
                Try
                    Dim iniLines = CaptureSettings(True)
                    iniLines.Add("OutputSHA256=" & FileDigest(dlg.FileName))
                    File.WriteAllLines(dlg.FileName & ".ini", iniLines, Encoding.UTF8)
                Catch ex As Exception
                    ShowGlassMessage("The BMP was saved, but its settings file could not be saved: " & ex.Message,
                                     "Positron Pixel Foundry", MessageBoxImage.Information)
                End Try
            ElseIf File.Exists(dlg.FileName & ".ini") Then
                ShowGlassMessage("BMP saved. Its existing settings file was not updated because Settings with BMP is off.",
                                 "Positron Pixel Foundry", MessageBoxImage.Information)
            End If
        Catch ex As Exception
            ShowGlassMessage("Could not save the BMP: " & ex.Message, "Error", MessageBoxImage.Error)
        End Try
    End Sub

    Private Async Sub ResizeTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        ' Stopping the timer makes each debounce fire once. When ReadTargetDimensions throws
        ' ArgumentException, no preview is built and no message is shown.
        _resizeTimer.Stop()
        Try
            ReadTargetDimensions()
        Catch ex As ArgumentException
            Return
        End Try
        Await EnsurePreviewForRow(False)
    End Sub

    Private Async Sub PreviewOrientationRequested(ByVal operation As String)
        ' Ignored during a conversion or when no input file exists. Each operation is appended to
        ' _orientation.
        If _isConverting OrElse Not File.Exists(FilePathIn) Then Return
        Try
            Dim newDimensions = ReadTargetDimensions()
            _orientation.Add(operation)
            ' Rotations and "T" swap the target size, so 200x100 becomes 100x200.
            If operation = "90" OrElse operation = "-90" OrElse operation = "T" Then
                SetDimensions(newDimensions.Item2, newDimensions.Item1)
            End If
            ' _changingSettings brackets the switch to "Custom", marking the change as made by
            ' code. _geometryDirty and PreviewIsValid then force a rebuild.
            _changingSettings = True
            SelectChoice(CB_DisplaySize, "Custom")
            _changingSettings = False
            _geometryDirty = True
            PreviewIsValid = False
            Await EnsurePreviewForRow(True)
        Catch ex As Exception
            ShowGlassMessage("Could not change orientation: " & ex.Message, "Error", MessageBoxImage.Error)
        End Try
    End Sub

    Private Async Sub BtToHex_BW_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BtToHex_BW.Click
        ' An alias is required because it becomes the variable name in the generated Dim line.
        If String.IsNullOrWhiteSpace(TextBoxAlias.Text) Then
            ShowGlassMessage("Enter an alias for the HEX table.", "Positron Pixel Foundry", MessageBoxImage.Information)
            Return
        End If
        If Await EnsurePreviewForRow(True) Then
            Try
                BuildPictureCli()
                Dim hexText As String = BuildHexStringFromPlanes(PreviewOriginalWidth, PreviewOriginalHeight, PreviewBwPlane, PreviewRyPlane)
                ' The text starts with a comment line giving the size, then a Dim declaration
                ' ending in "=_" so the hex rows continue it. It is saved as ASCII next to
                ' FilePathOutHex with a .txt extension.
                hexText = "' " & PreviewOriginalWidth.ToString() & "x" & PreviewOriginalHeight.ToString() & ControlChars.CrLf & "Dim " & TextBoxAlias.Text & " As Flash8 =_" & ControlChars.CrLf & hexText
                File.WriteAllText(Path.ChangeExtension(FilePathOutHex, ".txt"), hexText, Encoding.ASCII)
                TB_Output.Text = hexText
            Catch ex As Exception
                ShowGlassMessage("HEX generation failed:" & vbCrLf & ex.Message, "Error", MessageBoxImage.Error)
            End Try
        End If
    End Sub

End Class
