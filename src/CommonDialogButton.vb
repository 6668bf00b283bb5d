''' <summary>
''' Holds one header button's state: style, enabled and visible flags, normal and pushed icons, the
''' pushed flag and the rectangle it was last drawn in. Setters for Style, Enabled, Icon, PushedIcon
''' and Pushed raise ButtonUpdated, which the owning dialog turns into a repaint; setting Visible or
''' Rect raises nothing. Rect is written by the dialog's paint pass and read by its click handling.
''' The collection raises its events from the CollectionBase hooks, so the dialog attaches to and
''' detaches from each button as it enters or leaves.
''' </summary>
Public Class CommonDialogButton
    Event ButtonUpdated(ByVal button As CommonDialogButton)
    Enum ButtonStyle
        PushButton
        ToggleButton
    End Enum

    Protected _Style As ButtonStyle = ButtonStyle.PushButton
    Property Style() As ButtonStyle
        Get
            Return Me._Style
        End Get
        Set(ByVal Value As ButtonStyle)
            Me._Style = Value
            RaiseEvent ButtonUpdated(Me)
        End Set
    End Property

    Protected _Enabled As Boolean = True
    Property Enabled() As Boolean
        Get
            Return Me._Enabled
        End Get
        Set(ByVal Value As Boolean)
            Me._Enabled = Value
            RaiseEvent ButtonUpdated(Me)
        End Set
    End Property

    Protected _Visible As Boolean = True
    Property Visible() As Boolean
        Get
            Return Me._Visible
        End Get
        Set(ByVal Value As Boolean)
            Me._Visible = Value
        End Set
    End Property

    Protected _Icon As Icon = Nothing
    Property Icon() As Icon
        Get
            Return Me._Icon
        End Get
        Set(ByVal Value As Icon)
            Me._Icon = Value
            RaiseEvent ButtonUpdated(Me)
        End Set
    End Property

    Protected _PushedIcon As Icon = Nothing
    Property PushedIcon() As Icon
        Get
            Return Me._PushedIcon
        End Get
        Set(ByVal Value As Icon)
            Me._PushedIcon = Value
            RaiseEvent ButtonUpdated(Me)
        End Set
    End Property

    ''' <summary>
    ''' Drawing consults this flag only when Style is ToggleButton.
    ''' </summary>
    Protected _Pushed As Boolean = False
    Property Pushed() As Boolean
        Get
            Return Me._Pushed
        End Get
        Set(ByVal Value As Boolean)
            Me._Pushed = Value
            RaiseEvent ButtonUpdated(Me)
        End Set
    End Property

    ''' <summary>
    ''' Empty until the first paint, so the button cannot be clicked before then.
    ''' </summary>
    Protected _Rect As Rectangle
    Property Rect() As Rectangle
        Get
            Return Me._Rect
        End Get
        Set(ByVal Value As Rectangle)
            Me._Rect = Value
        End Set
    End Property

End Class

''' <summary>
''' The header buttons of a CommonDialog. ButtonAdded and ButtonRemoved let the dialog follow each
''' button's changes while it is in the collection.
''' </summary>
Public Class CommonDialogButtonCollection
    Inherits CollectionBase

    Event ButtonAdded(ByVal button As CommonDialogButton)
    Event ButtonRemoved(ByVal button As CommonDialogButton)

    Public Function Add(ByVal button As CommonDialogButton) As Integer
        Return Me.List.Add(button)
    End Function

    Public Function IndexOf(ByVal button As CommonDialogButton) As Integer
        Return Me.List.IndexOf(button)
    End Function

    ''' <summary>
    ''' Runs after the button is in the list, for Add and for inserts through the IList interface.
    ''' </summary>
    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ButtonAdded(CType(value, CommonDialogButton))
    End Sub

    ''' <summary>
    ''' CollectionBase.Clear does not come through here, so clearing raises no ButtonRemoved.
    ''' </summary>
    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ButtonRemoved(CType(value, CommonDialogButton))
    End Sub

End Class
