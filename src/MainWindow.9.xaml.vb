Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Each field name must match an x:Name in MainWindow.xaml. WithEvents lets Handles clauses
    ''' attach to these controls. SL_Contrast runs 0 to 10 and starts at 1.
    ''' </summary>
    Friend WithEvents SL_Contrast As Slider
    ''' <summary>
    ''' Shadows and highlights pick among Sh, Hg and Co; saturation and sharpening pick among
    ''' De, Sh and Co.
    ''' </summary>
    Friend WithEvents CB_Shadows_Priority As ComboBox
    Friend WithEvents Lbl_Shadows As Label
    Friend WithEvents SL_Shadows As Slider
    Friend WithEvents CB_Highlights_Priority As ComboBox
    Friend WithEvents Lbl_Highlights As Label
    Friend WithEvents SL_Highlights As Slider
    Friend WithEvents CB_Saturation_Priority As ComboBox
    Friend WithEvents Lbl_Saturation As Label
    ''' <summary>
    ''' Saturation and sharpening run from -1 to 1, while shadows and highlights run from 0 to
    ''' 1.
    ''' </summary>
    Friend WithEvents SL_Saturation As Slider
    Friend WithEvents CB_Sharpening_Priority As ComboBox
    Friend WithEvents Lbl_Sharpening As Label
    Friend WithEvents SL_Sharpening As Slider
    Friend WithEvents Bt_ResetControls As Button
    Friend WithEvents Bt_ResetPriority As Button
    ''' <summary>
    ''' Indices 0 to 5 go from None to Very high.
    ''' </summary>
    Friend WithEvents CB_RemoveIsolatedPixels As ComboBox
    ''' <summary>
    ''' Index 0 is red, 1 is black (the default), and 2 is both.
    ''' </summary>
    Friend WithEvents CB_CleanupTarget As ComboBox
    Friend WithEvents Lbl_Alias As Label
    Friend WithEvents TextBoxAlias As TextBox
    Friend WithEvents BtToHex_BW As Button
    Friend WithEvents RB_Auto As RadioButton
    Friend WithEvents RB_Bitmap As RadioButton
    Friend WithEvents RB_RLE As RadioButton
    Friend WithEvents Bt_Copy As Button
    Friend WithEvents Bt_LoadProfile As Button
    Friend WithEvents Bt_SaveProfile As Button
    Friend WithEvents Rect_B As Rectangle
    Friend WithEvents Lbl_BlackPixels As Label
    Friend WithEvents Rect_W As Rectangle
    Friend WithEvents Lbl_WhitePixels As Label
    Friend WithEvents Rect_RY As Rectangle
    Friend WithEvents Lbl_RedYellowPixels As Label
    Friend WithEvents TB_Output As TextBox
    Friend WithEvents Lbl_AutoHexBytes As Label
    Friend WithEvents Lbl_BitmapHexBytes As Label
    Friend WithEvents Lbl_RleHexBytes As Label
    Friend WithEvents Lbl_Compression As Label
    Friend WithEvents Lbl_CompressionMath As Label
    Friend WithEvents CBox_SaveSettingsWithBmp As CheckBox

End Class
