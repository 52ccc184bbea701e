Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

#Region " Left Block "

    ''' <summary>
    ''' WithEvents lets methods in any part of this partial class attach to these controls with
    ''' Handles. Assigning another control to one of these fields moves those handlers off the old
    ''' control and onto the new one.
    ''' </summary>
    Friend WithEvents Bt_SaveBmp As Button
    ''' <summary>
    ''' Friend makes these fields reachable from other code in the same assembly. Renaming one
    ''' breaks those references as well as any Handles clauses naming it.
    ''' </summary>
    Friend WithEvents CB_DisplaySize As ComboBox
    Friend WithEvents Lbl_Width As Label
    Friend WithEvents TextBoxWidth As TextBox
    Friend WithEvents Lbl_Height As Label
    Friend WithEvents TextBoxHeight As TextBox
    Friend WithEvents CBox_LockAspectRatio As Controls.CheckBox
    Friend WithEvents CB_SizingMode As ComboBox
    Friend WithEvents CB_ResizeMethod As ComboBox
    Friend WithEvents Lbl_Alpha As Label
    Friend WithEvents BtnPickColor As Button
    Friend WithEvents Lbl_Panel_Type As Label
    Friend WithEvents CB_Type As ComboBox
    Friend WithEvents CB_PanelProfile As ComboBox
    Friend WithEvents Bt_EditPanelProfile As Button
    Friend WithEvents Lbl_BW_Current As Label
    Friend WithEvents SL_BlackWhite_Threshold As Slider
    Friend WithEvents Lbl_RY_Current As Label
    Friend WithEvents SL_Red_Yellow_Threshold As Slider
    Friend WithEvents CB_Dither_Type As ComboBox
    Friend WithEvents Lbl_Dithering As Label
    Friend WithEvents SL_DitheringStrenght As Slider
    Friend WithEvents CB_DitherPlanes As ComboBox
    Friend WithEvents Lbl_Invert As Label
    Friend WithEvents CBox_Invert As Controls.CheckBox
    Friend WithEvents CB_ImagePreset As ComboBox
    Friend WithEvents Bt_ApplyImagePreset As Button
    Friend WithEvents CBox_Edge_Preservation_Priority As ComboBox
    Friend WithEvents Lbl_Edge_Preservation As Label
    Friend WithEvents CBox_Edge_Preservation As Controls.CheckBox
    Friend WithEvents CBox_Auto_Levels_Priority As ComboBox
    Friend WithEvents Lbl_Auto_Levels As Label
    Friend WithEvents CBox_Auto_Levels As Controls.CheckBox
    Friend WithEvents CB_Brightness_Priority As ComboBox
    Friend WithEvents Lbl_Brightness As Label
    Friend WithEvents SL_Brightness As Slider
    Friend WithEvents CB_Gamma_Priority As ComboBox
    Friend WithEvents Lbl_Gamma As Label
    Friend WithEvents SL_Gamma As Slider
    Friend WithEvents CB_Contrast_Priority As ComboBox
    Friend WithEvents Lbl_Contrast As Label

#End Region

End Class
