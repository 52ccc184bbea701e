' Converts the loaded source image into a temporary BMP with a bundled FFmpeg, loads that BMP as
' the preview's original pixels and shows a preview window. A cached preview is reused instead
' when the source file's digest is unchanged and the geometry is not dirty. EnsurePreviewForRow
' runs one call at a time through _previewGate and disables the windows while it works. Its
' Finally block re-enables them, releases the gate and deletes the temporary file on every exit
' path. The Preview button just awaits it.
Imports System.IO
Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

    ' Per-stage RGB cache entry: the three pixel channels of one stage.
    Private Class RgbStageSnapshot
        Public Key As String
        Public RedChannel As Byte()
        Public GreenChannel As Byte()
        Public BlueChannel As Byte()
    End Class

    ''' <summary>
    ''' Returns a tuple of success (exit code zero) and every line FFmpeg wrote to standard error,
    ''' which becomes the message shown when a conversion fails.
    ''' </summary>
    Private Async Function RunFfmpegProcess(cli As String) As Task(Of Tuple(Of Boolean, String))
        ' Overwrites the shared ffmpegpath field on every call with ffmpeg.exe next to the
        ' application's base directory.
        ffmpegpath = Path.Combine(System.AppContext.BaseDirectory, "ffmpeg.exe")
        Dim combinedOutput As New Text.StringBuilder()

        Using process As New Process()
            process.StartInfo.FileName = ffmpegpath
            process.StartInfo.Arguments = cli
            process.StartInfo.RedirectStandardOutput = True
            process.StartInfo.RedirectStandardError = True
            process.StartInfo.UseShellExecute = False
            process.StartInfo.CreateNoWindow = True

            ' Standard output is read but discarded, so its redirected pipe keeps being emptied
            ' while FFmpeg runs.
            AddHandler process.OutputDataReceived, Sub(s As Object, eventArgs As DataReceivedEventArgs)
            End Sub
            AddHandler process.ErrorDataReceived, Sub(s As Object, eventArgs As DataReceivedEventArgs)
                                                      If eventArgs.Data IsNot Nothing Then
                                                          combinedOutput.AppendLine(eventArgs.Data)
                                                      End If
                                                  End Sub

            process.Start()
            process.BeginOutputReadLine()
            process.BeginErrorReadLine()

            ' Waiting on a pool thread keeps the UI thread free while FFmpeg runs.
            Await Task.Run(Sub() process.WaitForExit())

            process.CancelOutputRead()
            process.CancelErrorRead()

            Return New Tuple(Of Boolean, String)(process.ExitCode = 0, combinedOutput.ToString())
        End Using
    End Function

    Private Async Function EnsurePreviewForRow(Optional showWindow As Boolean = True) As Task(Of Boolean)
        ' Acquired before Try, so the Finally block can always pair this with one Release, even on
        ' the early Return False.
        Await _previewGate.WaitAsync()
        Dim tmpPath As String = Nothing
        Try
            If Not File.Exists(FilePathIn) Then
                Throw New IOException("Load an existing source image first.")
            End If

            _resizeTimer.Stop()
            _isConverting = True
            Me.IsEnabled = False
            If CurrentPreviewWindow IsNot Nothing Then
                CurrentPreviewWindow.IsEnabled = False
            End If

            ' Skip the FFmpeg roundtrip if we already have a valid preview of
            ' the current source.
            Dim digest As String = FileDigest(FilePathIn)
            ' All four conditions must hold to skip FFmpeg; for example, a matching digest with
            ' _geometryDirty set still forces a new conversion.
            If Not _geometryDirty AndAlso PreviewIsValid AndAlso _
               PreviewOriginalPixels IsNot Nothing AndAlso _
               digest = _sourceDigest Then
                ' Reuse the cached preview.
            Else
                tmpPath = Path.Combine(Path.GetTempPath(), "pixel-foundry-" & Guid.NewGuid().ToString("N") & ".bmp")
                BuildPreviewCli(tmpPath)

                Dim result = Await RunFfmpegProcess(Cli)
                If Not result.Item1 Then
                    Throw New IOException("FFmpeg conversion failed:" & vbCrLf & result.Item2)
                End If
                ' If the window began closing during conversion, nothing is loaded, and Finally
                ' still re-enables the windows and cleans up.
                If _windowClosing Then
                    Return False
                End If
                ' The digest is taken again after conversion; a mismatch means the BMP may not
                ' match the stored digest, so nothing is cached.
                If Not digest = FileDigest(FilePathIn) Then
                    Throw New IOException("The source image changed during conversion. Please try Preview again.")
                End If

                ' The digest and dimensions are recorded only after the BMP loads, so a failed
                ' load leaves the previous digest in place.
                LoadOriginalRgb565Bmp(tmpPath)
                _sourceDigest = digest
                SetDimensions(PreviewOriginalWidth, PreviewOriginalHeight)
                _geometryDirty = False
                PreviewIsValid = True
                PreviewSourceFileName = FilePathIn
            End If

            ' The window is created once; its Closed handler clears the references, so the next
            ' call builds a fresh one.
            If showWindow AndAlso CurrentPreviewWindow Is Nothing Then
                CurrentPreviewWindow = New PreviewWindow() With {.Owner = Me}
                AddHandler CurrentPreviewWindow.OrientationRequested, AddressOf PreviewOrientationRequested
                AddHandler CurrentPreviewWindow.Closed, Sub()
                                                            CurrentPreviewWindow = Nothing
                                                            _beforeWindow = Nothing
                                                            _afterWindow = Nothing
                                                        End Sub
                CurrentPreviewWindow.Show()
            End If

            ' Runs on both the reuse path and the fresh-conversion path.
            FullPipelineRebuild()
            Return True
        Catch ex As Exception
            ' Marking the preview invalid and the geometry dirty makes the next call reconvert
            ' instead of reusing the cache.
            PreviewIsValid = False
            _geometryDirty = True
            ClearStatistics()
            If CurrentPreviewWindow IsNot Nothing Then
                CurrentPreviewWindow.SetBaseTitle("Preview out of date — conversion failed")
            End If
            ShowGlassMessage("Could not prepare the image:" & vbCrLf & ex.Message,
                             "Error", MessageBoxImage.Error)
            Return False
        Finally
            _isConverting = False
            Me.IsEnabled = True
            If CurrentPreviewWindow IsNot Nothing Then
                CurrentPreviewWindow.IsEnabled = True
            End If
            UpdateExtendedEnabledState()
            _previewGate.Release()
            ' Deletion happens after the gate is released; an IOException here is swallowed,
            ' leaving the file in the temp folder.
            If tmpPath IsNot Nothing AndAlso File.Exists(tmpPath) Then
                Try
                    File.Delete(tmpPath)
                Catch ioEx As IOException
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' EnsurePreviewForRow reports its own errors, so this handler ignores the returned flag.
    ''' </summary>
    Private Async Sub Bt_Preview_Click(sender As Object, e As RoutedEventArgs) Handles Bt_Preview.Click
        Await EnsurePreviewForRow()
    End Sub

End Class
