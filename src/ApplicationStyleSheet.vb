' Central set of fonts and colors for the user interface, grouped by the kind of control or screen
' area they dress, plus ApplyStyle, which pushes the matching subset onto one control according to
' its runtime type. The values are Shared ReadOnly fields, so each Font and Color is created once
' when the class is first used, and the same Font object goes to every control styled with it.
' ApplyStyle covers eight standard control types; the dialog, tab, card and keypad values are not
' used by ApplyStyle.
Option Explicit On 
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Public Class ApplicationStyleSheet

#Region "CommonDialog"

    Public Shared ReadOnly CommonDialogFont As Font = New Font("Tahoma", 8, FontStyle.Bold)
    Public Shared ReadOnly CommonDialogBackColor As Color = Color.WhiteSmoke
    ''' <summary>
    ''' The header pairs a SteelBlue background with White text, the same pairing as the keypad
    ''' buttons below.
    ''' </summary>
    Public Shared ReadOnly CommonDialogHeaderBackColor As Color = Color.SteelBlue
    Public Shared ReadOnly CommonDialogHeaderForeColor As Color = Color.White

#End Region

#Region "TreeView"

    Public Shared ReadOnly TreeFont As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Public Shared ReadOnly TreeForeColor As Color = Color.Black

#End Region

#Region "ListView"

    Public Shared ReadOnly ViewFont As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Public Shared ReadOnly ViewForeColor As Color = Color.Black

#End Region

#Region "TabPage"

    Public Shared ReadOnly PageBackColor As Color = Color.WhiteSmoke

#End Region

#Region "Label"

    Public Shared ReadOnly LabelFont As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Public Shared ReadOnly LabelBackColor As Color = Color.WhiteSmoke
    Public Shared ReadOnly LabelForeColor As Color = Color.Black

#End Region

#Region "TextBox"

    Public Shared ReadOnly TextBoxFont As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Public Shared ReadOnly TextBoxBackColor As Color = Color.White
    Public Shared ReadOnly TextBoxForeColor As Color = Color.Black

#End Region

#Region "Button"

    ''' <summary>
    ''' Buttons get an underlined font with blue text on white, the same look as CardLinkFont and
    ''' CardLinkForeColor below.
    ''' </summary>
    Public Shared ReadOnly ButtonFont As Font = New Font("Tahoma", 8, FontStyle.Underline)
    Public Shared ReadOnly ButtonBackColor As Color = Color.White
    Public Shared ReadOnly ButtonForeColor As Color = Color.Blue

#End Region

#Region "Application TabPage"

    Public Shared ReadOnly TabHeaderFont As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Public Shared ReadOnly TabHeaderForeColor As Color = Color.Black
    Public Shared ReadOnly TabHeaderBackColor As Color = Color.LightGray

    ''' <summary>
    ''' The highlight colors invert the header scheme, white text on dark gray against black text on
    ''' light gray, while the font stays the same.
    ''' </summary>
    Public Shared ReadOnly TabHighlightFont As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Public Shared ReadOnly TabHighlightForeColor As Color = Color.White
    Public Shared ReadOnly TabHighlightBackColor As Color = Color.DimGray

#End Region

#Region "Application Card"

    Public Shared ReadOnly CardLabelFont As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Public Shared ReadOnly CardFieldFont As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Public Shared ReadOnly CardLinkFont As Font = New Font("Tahoma", 8, FontStyle.Underline)
    Public Shared ReadOnly CardLabelForeColor As Color = Color.Black
    Public Shared ReadOnly CardFieldForeColor As Color = Color.Black
    Public Shared ReadOnly CardLinkForeColor As Color = Color.Blue
    Public Shared ReadOnly CardFieldBorderColor As Color = Color.Gray
    Public Shared ReadOnly CardBackColor As Color = Color.WhiteSmoke
    Public Shared ReadOnly CardHighlightColor As Color = Color.White

#End Region

#Region "KeyPad"

    Public Shared ReadOnly KeyPadBackColor As Color = Color.WhiteSmoke
    ''' <summary>
    ''' Keypad buttons use 10 points, the only size here above 8.
    ''' </summary>
    Public Shared ReadOnly KeyPadButtonFont As Font = New Font("Tahoma", 10, FontStyle.Bold)
    Public Shared ReadOnly KeyPadButtonBackColor As Color = Color.SteelBlue
    Public Shared ReadOnly KeyPadButtonForeColor As Color = Color.White

#End Region

    ''' <summary>
    ''' Each check is a separate If rather than ElseIf, so the control is tested against all eight
    ''' types, and a control matching none, such as a Panel, is left untouched. Only the properties
    ''' named in a branch change, so a TreeView or ListView keeps its own BackColor and a TabPage
    ''' keeps its font and text color.
    ''' </summary>
    Public Shared Sub ApplyStyle(ByVal control As Windows.Forms.Control)
        If TypeOf control Is TreeView Then
            control.Font = ApplicationStyleSheet.TreeFont
            control.ForeColor = ApplicationStyleSheet.TreeForeColor
        End If
        If TypeOf control Is ListView Then
            control.Font = ApplicationStyleSheet.ViewFont
            control.ForeColor = ApplicationStyleSheet.ViewForeColor
        End If
        If TypeOf control Is TabPage Then
            control.BackColor = ApplicationStyleSheet.PageBackColor
        End If
        If TypeOf control Is Label Then
            control.Font = ApplicationStyleSheet.LabelFont
            control.ForeColor = ApplicationStyleSheet.LabelForeColor
            control.BackColor = ApplicationStyleSheet.LabelBackColor
        End If
        If TypeOf control Is TextBox Then
            control.Font = ApplicationStyleSheet.TextBoxFont
            control.ForeColor = ApplicationStyleSheet.TextBoxForeColor
            control.BackColor = ApplicationStyleSheet.TextBoxBackColor
        End If
        ' TypeOf also matches subclasses, so a control derived from Button gets the button style;
        ' CheckBox and RadioButton derive from ButtonBase rather than Button, so they fall to
        ' their own branches below.
        If TypeOf control Is Button Then
            control.Font = ApplicationStyleSheet.ButtonFont
            control.ForeColor = ApplicationStyleSheet.ButtonForeColor
            control.BackColor = ApplicationStyleSheet.ButtonBackColor
        End If
        ' CheckBox and RadioButton reuse the Label values, so their text matches plain labels on a
        ' WhiteSmoke background.
        If TypeOf control Is CheckBox Then
            control.Font = ApplicationStyleSheet.LabelFont
            control.ForeColor = ApplicationStyleSheet.LabelForeColor
            control.BackColor = ApplicationStyleSheet.LabelBackColor
        End If
        If TypeOf control Is RadioButton Then
            control.Font = ApplicationStyleSheet.LabelFont
            control.ForeColor = ApplicationStyleSheet.LabelForeColor
            control.BackColor = ApplicationStyleSheet.LabelBackColor
        End If
    End Sub

End Class
