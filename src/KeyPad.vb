' Paints a grid of icon buttons, filling Columns cells per row for up to Rows rows, and raises
' ButtonClick when the left mouse button is released over one. OnPaint computes each button's
' rectangle and stores it on the button. OnMouseUp hit-tests against those stored rectangles, so
' clicks register only after a paint has laid the buttons out. Layout and color setters call
' Invalidate so the grid is redrawn. The color setters also replace the cached brushes used for
' drawing.
Imports System.ComponentModel

Imports System.Collections

Imports System.Drawing

Public Class KeyPad


#Region "KeyPadButton"
''' <summary>
''' One pad button. Value is an optional string the click handler can read, and ButtonRect is the
''' area assigned by the last paint.
''' </summary>
Public Class KeyPadButton

  Protected _Icon      As Icon   = Nothing
  Protected _Value     As String = Nothing
  ''' <summary>
  ''' Stays an empty Rectangle until OnPaint places the button, and until then the button cannot be
  ''' hit.
  ''' </summary>
  Protected _ButtonRect As Rectangle

  Public Sub New(ByVal icon As Icon)
    Me._Icon = icon
  End Sub

  Public Sub New(ByVal icon As Icon, ByVal value As String)
    Me._Icon = icon
    Me._Value = value
  End Sub

  Public Property Icon() As Icon
    Get
      Return Me._Icon
    End Get
    Set(ByVal Value As Icon)
      Me._Icon = Value
    End Set
  End Property

  Public Property Value() As String
    Get
      Return Me._Value
    End Get
    Set(ByVal Value As String)
      Me._Value = Value
    End Set
  End Property

  Public Property ButtonRect() As Rectangle
    Get
      Return Me._ButtonRect
    End Get
    Set(ByVal Value As Rectangle)
      Me._ButtonRect = Value
    End Set
  End Property

End Class
#End Region

#Region "KeyPadButtonCollection"
Public Class KeyPadButtonCollection
Inherits CollectionBase

  Public Sub Add(ByVal keyPadButton As KeyPadButton)
    Me.InnerList.Add(keyPadButton)
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Int32) As KeyPadButton
    Get
      Return CType(Me.InnerList(index), KeyPadButton)
    End Get
  End Property

End Class
#End Region

#Region "ButtonClickEventArgs"
Public Class ButtonClickEventArgs
Inherits EventArgs

  Protected _Button As KeyPadButton

  Public Sub New(ByVal button As KeyPadButton)
    Me._Button = button
  End Sub
  
  Public ReadOnly Property Button() As KeyPadButton
    Get
      Return Me._Button
    End Get
  End Property

End Class
#End Region

#Region "ButtonClickEventHandler"
Public Delegate Sub ButtonClickEventHandler(ByVal sender As Object, ByVal e As ButtonClickEventArgs)
#End Region

#Region "Properties"
  ''' <summary>
  ''' Each cell is inset by this width on every side, leaving a two-pixel gap between neighbouring
  ''' buttons where the background shows.
  ''' </summary>
  Protected Const BUTTON_BORDER_WIDTH As Int32 = 1
  ''' <summary>
  ''' Columns and Rows start at zero and must be set to positive values before the first paint,
  ''' because OnPaint divides the client size by them.
  ''' </summary>
  Protected _Columns         As Int32               = 0
  Protected _Rows            As Int32               = 0
  Protected _Buttons         As New KeyPadButtonCollection()
  Protected _ButtonForeColor As Color               = ApplicationStyleSheet.KeyPadButtonForeColor
  Protected _ButtonBackColor As Color               = ApplicationStyleSheet.KeyPadButtonBackColor
  Protected _ButtonFont      As Font                = ApplicationStyleSheet.KeyPadButtonFont
  ''' <summary>
  ''' These brushes are kept in step with the button colors by the setters, so painting needs no new
  ''' brush each time.
  ''' </summary>
  Protected _ButtonForeBrush As SolidBrush
  Protected _ButtonBackBrush As SolidBrush

  Private _Disposed          As Boolean             = False

#End Region

#Region "Events"
Public Event ButtonClick As ButtonClickEventHandler
#End Region

#Region "Constructor"
Sub New()
  MyBase.BackColor = ApplicationStyleSheet.KeyPadBackColor
  Me._ButtonForeBrush = New SolidBrush(Me._ButtonForeColor)
  Me._ButtonBackBrush = New SolidBrush(Me._ButtonBackColor)
End Sub
#End Region

#Region "Accessors"
Public Property Columns() As Int32
  Get
    Return Me._Columns
  End Get
  Set(ByVal Value As Int32)
    Me._Columns = Value
    Me.Invalidate()
  End Set
End Property

Public Property Rows() As Int32
  Get
    Return Me._Rows
  End Get
  Set(ByVal Value As Int32)
    Me._Rows = Value
    Me.Invalidate()
  End Set
End Property

Public ReadOnly Property Buttons() As KeyPadButtonCollection
  Get
    Return Me._Buttons
  End Get
End Property

Overrides Public Property BackColor() As Color
  Get
    Return MyBase.BackColor
  End Get
  Set(ByVal Value As Color)
    MyBase.BackColor = Value
    Me.Invalidate()
  End Set
End Property

Public Property ButtonForeColor() As Color
  Get
    Return Me._ButtonForeColor
  End Get
  Set(ByVal Value As Color)
    Me._ButtonForeColor = Value
    ' The old brush is disposed before it is replaced so its GDI handle is released.
    Me._ButtonForeBrush.Dispose()    
    Me._ButtonForeBrush = New SolidBrush(Me._ButtonForeColor)      
    Me.Invalidate()
  End Set
End Property

Public Property ButtonBackColor() As Color
  Get
    Return Me._ButtonBackColor
  End Get
  Set(ByVal Value As Color)
    Me._ButtonBackColor = Value
    Me._ButtonBackBrush.Dispose()    
    Me._ButtonBackBrush = New SolidBrush(Me._ButtonBackColor)      
    Me.Invalidate()
  End Set
End Property

Public Property ButtonFont() As Font
  Get
    Return Me._ButtonFont
  End Get
  Set(ByVal Value As Font)
    Me._ButtonFont = Value
    Me.Invalidate()
  End Set
End Property
#End Region

#Region "Event handlers"
''' <summary>
''' The first button whose last-painted rectangle contains the release point wins. Mouse capture is
''' released before the event is raised.
''' </summary>
Protected Overloads Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
  MyBase.OnMouseUp(e)
  
  Select Case e.Button
    Case Windows.Forms.MouseButtons.Left            
      For Each button As KeyPadButton In Me._Buttons
        Dim rect As Rectangle = button.ButtonRect
        If rect.Contains(e.X, e.Y) Then
          Capture = False
          Me.OnButtonClick(New ButtonClickEventArgs(button))
          Exit For
        End If
      Next
  End Select  
End Sub

Protected Overloads Overrides Sub OnResize(ByVal e As EventArgs)
  MyBase.OnResize(e)
  Me.Invalidate()
End Sub

''' <summary>
''' Each cell takes a whole-number share of the client area, and leftover pixels at the right and
''' bottom stay background. For example, at 200×120 with 4 columns and 3 rows, each cell is 50×40,
''' and button index 5 sits in column 1, row 1 at (51, 41, 48, 38).
''' </summary>
Protected Overloads Overrides Sub OnPaint(ByVal e As PaintEventArgs)  
  e.Graphics.Clear(MyBase.BackColor)
    
  Dim buttonWidth As Int32 = Me.ClientSize.Width \ Me._Columns
  Dim buttonSize As New Size(buttonWidth, Me.ClientSize.Height \ Me._Rows)
  Dim row As Int32 = 0
  Dim column As Int32 = 0
  
  For Each padButton As KeyPadButton In Me._Buttons
    Dim buttonRect As New Rectangle(column * buttonSize.Width + BUTTON_BORDER_WIDTH, row * buttonSize.Height + BUTTON_BORDER_WIDTH, _
    buttonSize.Width - BUTTON_BORDER_WIDTH * 2, buttonSize.Height - BUTTON_BORDER_WIDTH * 2)  
    padButton.ButtonRect = buttonRect  
    e.Graphics.FillRectangle(Me._ButtonBackBrush, buttonRect)    
    ' The icon is centred in its rectangle. An icon larger than the rectangle gets a negative
    ' offset and overhangs it.
    e.Graphics.DrawIcon(padButton.Icon, buttonRect.X + (buttonRect.Width - padButton.Icon.Width) \ 2, _
    buttonRect.Y + (buttonRect.Height - padButton.Icon.Height) \ 2)    
    
    column += 1
    If column = Me._Columns Then              
      column = 0
      row += 1        
      ' Drawing stops once Rows rows are full. Any further buttons are not drawn, and their
      ' ButtonRect keeps its old value.
      If row = Me.Rows Then
        Exit For          
      End If      
    End If
  Next         
End Sub

''' <summary>
''' Public, so code outside the pad can also raise ButtonClick for a given button.
''' </summary>
Public Sub OnButtonClick(ByVal e As ButtonClickEventArgs)
  RaiseEvent ButtonClick(Me, e)
End Sub
#End Region


End Class
