' Manages the user-chosen order of the nine image-adjustment stages and resets the adjustment
' sliders. It also declares the window's shared state: file paths, preview buffers, per-stage
' snapshots, caches and revision counters. Each adjustment has a priority combo box.
' SetProcessingPriorities keeps the ranks unique and rebuilds every box's item list.
' GetProcessingOrder turns the ranks into a stage sequence. Any user change to a rank, or a reset
' of ranks or sliders, ends with one FullPipelineRebuild call.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    Private FileAddress As String
    Private FileNameNoExtension As String
    Private FileNameIn As String
    Private FileNameOut As String
    Private FilePathIn As String
    Private FilePathOut As String
    Private FilePathOutHex As String
    Private Cli As String
    Private ffmpegpath As String
    Private _isConverting As Boolean = False
    ''' <summary>
    ''' Upper bound on image pixel count: 16,000,000, for example 4000 × 4000.
    ''' </summary>
    Private Const MaximumImagePixels As Long = 16000000L

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Code behind (Local variables, comboboxes and sliders)"
    'Code behind codes

    Private Sub InitializeDefaultProcessingSequence()
        ' The position of each box in this array is its index in every priorities array, and it
        ' sets the order of unranked stages.
        _priorityControls = {CBox_Edge_Preservation_Priority, CBox_Auto_Levels_Priority, CB_Brightness_Priority, CB_Gamma_Priority,
            CB_Contrast_Priority, CB_Shadows_Priority, CB_Highlights_Priority, CB_Saturation_Priority, CB_Sharpening_Priority}
        ' Handlers are attached before the first SetProcessingPriorities call; the
        ' _updatingPriorities flag keeps the programmatic SelectedItem changes from re-entering
        ' the handler.
        For Each priorityControl In _priorityControls
            AddHandler priorityControl.SelectionChanged, AddressOf ProcessingPriorityChanged
        Next
        ' Starts with each stage ranked by its array position, 1 through 9.
        SetProcessingPriorities({1, 2, 3, 4, 5, 6, 7, 8, 9})
    End Sub

    Private Function GetProcessingPriorities() As Integer()
        Dim priorities(_priorityControls.Length - 1) As Integer
        For index = 0 To priorities.Length - 1
            ' A "-" entry or a non-string item fails to parse, and TryParse leaves 0, which means
            ' unranked.
            Integer.TryParse(TryCast(_priorityControls(index).SelectedItem, String), priorities(index))
        Next
        Return priorities
    End Function

    ''' <summary>
    ''' Modifies the passed array in place: a value outside 1..N, or a repeat of an earlier value,
    ''' becomes 0. For example, {3,3,12,...} becomes {3,0,0,...}. Because OrElse short-circuits,
    ''' only in-range values are added to the used set.
    ''' </summary>
    Private Sub SetProcessingPriorities(priorities() As Integer)
        _updatingPriorities = True
        Try
            Dim used As New HashSet(Of Integer)()
            For index = 0 To priorities.Length - 1
                Dim value = priorities(index)
                If value < 1 OrElse value > _priorityControls.Length OrElse Not used.Add(value) Then priorities(index) = 0
            Next
            ' Each box offers "-", the ranks no other box holds and its own rank, so the user
            ' can't pick a duplicate. With ranks {1,0,2,...}, the second box can't offer 1 or 2.
            For index = 0 To _priorityControls.Length - 1
                Dim combo = _priorityControls(index)
                combo.Items.Clear()
                combo.Items.Add("-")
                For value = 1 To _priorityControls.Length
                    If Not used.Contains(value) OrElse priorities(index) = value Then combo.Items.Add(value.ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                combo.SelectedItem = If(priorities(index) = 0, "-", priorities(index).ToString(Globalization.CultureInfo.InvariantCulture))
            Next
        Finally
            ' Cleared in Finally so a failure while filling the lists can't leave every later
            ' selection change ignored.
            _updatingPriorities = False
        End Try
    End Sub

    Private Sub ProcessingPriorityChanged(sender As Object, e As SelectionChangedEventArgs)
        ' _priorityControls is Nothing until InitializeDefaultProcessingSequence runs, and the
        ' flag is set while the boxes are being refilled.
        If _updatingPriorities OrElse _priorityControls Is Nothing Then Return
        ' Re-normalises the ranks and refreshes every box's choices after the user's pick, then
        ' rebuilds once.
        SetProcessingPriorities(GetProcessingPriorities())
        FullPipelineRebuild()
    End Sub

    ''' <summary>
    ''' Ranked stages come first in ascending rank, then unranked ones in array order. If only
    ''' Sharpening is 1 and Brightness is 2, the order starts Sharpening, Brightness, then Edge
    ''' Preservation, Auto Levels, Gamma and the rest as declared.
    ''' </summary>
    Private Function GetProcessingOrder() As List(Of ComboBox)
        Dim order As New List(Of ComboBox)
        Dim priorities = GetProcessingPriorities()
        For rank = 1 To _priorityControls.Length
            For controlIndex = 0 To priorities.Length - 1
                If priorities(controlIndex) = rank Then order.Add(_priorityControls(controlIndex))
            Next
        Next
        For controlIndex = 0 To priorities.Length - 1
            If priorities(controlIndex) = 0 Then order.Add(_priorityControls(controlIndex))
        Next
        Return order
    End Function

    Private Sub Bt_ResetPriority_Click(sender As Object, e As RoutedEventArgs) Handles Bt_ResetPriority.Click
        ' A fresh all-zero array shows "-" in every box, so the processing order falls back to the
        ' array order.
        SetProcessingPriorities(New Integer(_priorityControls.Length - 1) {})
        FullPipelineRebuild()
    End Sub

    Private Sub ResetSliderValues()
        ' The two thresholds reset to 50; every other slider resets to 0.
        SL_BlackWhite_Threshold.Value = 50
        SL_Red_Yellow_Threshold.Value = 50
        SL_DitheringStrenght.Value = 0
        SL_Contrast.Value = 0
        SL_Brightness.Value = 0
        SL_Gamma.Value = 0
        SL_Saturation.Value = 0
        SL_Sharpening.Value = 0
        SL_Shadows.Value = 0
        SL_Highlights.Value = 0
    End Sub

    Private Sub Bt_ResetControls_Click(sender As Object, e As RoutedEventArgs) Handles Bt_ResetControls.Click
        ' Raised while the sliders are reset, then lowered in Finally. The labels are updated and
        ' a single rebuild follows.
        _suppressPipelineRebuild = True
        Try
            ResetSliderValues()
        Finally
            _suppressPipelineRebuild = False
        End Try
        UpdateSliderValueLabels()
        FullPipelineRebuild()
    End Sub

    'Local variables
    Private globalcounter As Integer
    Private totalDuration As Double
    Private framerate As Double
    Private i As Integer
    Private BtHexClickedBW As Integer
    Private GlobalColor As String = "#000000"
    Dim objMutex As Mutex
    ''' <summary>
    ''' Four distinct tag bytes, 0 to 3, naming the encoding choices for a plane.
    ''' </summary>
    Private Const PLANE_BITMAP As Byte = 0
    Private Const PLANE_RLE As Byte = 1
    Private Const PLANE_ALL_ZERO As Byte = 2
    Private Const PLANE_ALL_ONE As Byte = 3
    Private PreviewOriginalWidth As Integer
    Private PreviewOriginalHeight As Integer
    Private PreviewOriginalPixels() As UShort
    Private CurrentPreviewWindow As PreviewWindow
    Private PreviewIsValid As Boolean = False
    Private PreviewSourceFileName As String = ""
    Private _sourceDigest As String = ""
    Private _windowClosing As Boolean
    Private _priorityControls() As ComboBox
    Private _updatingPriorities As Boolean
    Private WorkR() As Byte
    Private WorkG() As Byte
    Private WorkB() As Byte
    Private ScratchR() As Byte
    Private ScratchG() As Byte
    Private ScratchB() As Byte
    Private DiffR() As Double
    Private DiffG() As Double
    Private DiffB() As Double
    Private _blueNoiseCache As Integer(,)
    Private _voidClusterCache As Integer(,)
    Private ReadOnly _stageSnapshots As New List(Of RgbStageSnapshot)
    Private _cachedSource() As UShort
    Private _sourceSnapshot As RgbStageSnapshot
    Private _workingRevision As Long
    Private _classificationKey As String
    Private _cleanupKey As String
    Private _uncleanBw() As Byte
    Private _uncleanRy() As Byte
    Private _beforePixels() As UInteger
    Private _afterPixels() As UInteger
    Private _beforeWindow As PreviewWindow
    Private _afterWindow As PreviewWindow
    Private PreviewBwPlane() As Byte
    Private PreviewRyPlane() As Byte
    Private PreviewRyMask() As Boolean
    Private _planesRevision As Long
    ''' <summary>
    ''' Starts at -1 so it differs from _planesRevision, whose default is 0, at startup.
    ''' </summary>
    Private _displayRevision As Long = -1
    ''' <summary>
    ''' Also starts at -1, unlike _planesRevision's default 0.
    ''' </summary>
    Private _compressionRevision As Long = -1
    Private _compressionPending As Boolean
    Private _autoBytes As Integer
    Private _bitmapBytes As Integer
    Private _rleBytes As Integer
    Private _paletteKey As String = ""
    Private _quantParameterKey As String = ""
    Private _quantThreshold As Double
    Private _quantBias As Double
    Private _quantAccentMultiplier As Double
    Private ReadOnly _toneTables As New Dictionary(Of String, Tuple(Of Double, Byte()))
    Private ReadOnly _kernelCache As New Dictionary(Of String, List(Of Tuple(Of Integer, Integer, Double)))
    Private _bayerMatrix As Integer(,)
    Private _halftoneMatrix As Integer(,)
    Private _bilateralSpatial As Double(,)
    Private _bilateralRange() As Double
    Private _ostromoukhovTaps As List(Of Tuple(Of Integer, Integer, Double))()
    Private _stageInput As RgbStageSnapshot
    Private _blurInput As RgbStageSnapshot
    Private _blurR() As Byte
    Private _blurG() As Byte
    Private _blurB() As Byte
    Private ReadOnly _oklabCache As New Dictionary(Of Integer, PerceptualColor)
    Private Const ClassificationChromaWeight As Double = 4.0R
    ''' <summary>
    ''' Shared initializers run in textual order, so LinearRgb is built before the two palette
    ''' colours are computed through ToOklab.
    ''' </summary>
    Private Shared ReadOnly LinearRgb() As Double = BuildLinearRgbTable()
    Private Shared ReadOnly PaletteRed As PerceptualColor = ToOklab(255, 0, 0)
    Private Shared ReadOnly PaletteYellow As PerceptualColor = ToOklab(255, 255, 0)
    Private _dotDiffusionClassCache As Integer(,)
    Private _suppressPipelineRebuild As Boolean = False
    Private _ready As Boolean
    Private _geometryDirty As Boolean = True
    Private _changingSettings As Boolean
    Private _lockedRatio As Double = 1
    Private ReadOnly _orientation As New List(Of String)
    ''' <summary>
    ''' An initial and maximum count of 1 lets only one holder through at a time.
    ''' </summary>
    Private ReadOnly _previewGate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Ticks every 450 ms once started.
    ''' </summary>
    Private ReadOnly _resizeTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(450)}
    Private _customBlack As Color = Colors.Black
    Private _customWhite As Color = Colors.White
    Private _customAccent As Color = Colors.Red
    ''' <summary>
    ''' Defaults match the _customBlack, _customWhite and _customAccent values.
    ''' </summary>
    Private _paletteColors As Color() = {Colors.Black, Colors.White, Colors.Red}
    Private _paletteLab As PerceptualColor()
    Private _baseBw() As Byte
    Private _baseRy() As Byte
    ''' <summary>
    ''' Default dithering-plane selection text.
    ''' </summary>
    Private _activeDitherPlanes As String = "Both planes"
#End Region

End Class
