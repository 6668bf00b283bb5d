Option Explicit On
Option Strict On


Public Class Clipboard

    ''' <summary>
    ''' Pairs what was cut or copied with the kind of operation; both are fixed when it is
    ''' constructed and can only be read afterwards.
    ''' </summary>
    Public Class ClipboardOperation

        ' ----------------------------------------------------------------
        Public Enum ClipboardOperationType
            [Cut]
            [Copy]
        End Enum

        Protected _Type As ClipboardOperationType
        Protected _InnerObject As Object = Nothing

        ' ----------------------------------------------------------------
        Public Sub New(ByVal type As ClipboardOperationType, ByVal [object] As Object)
            MyBase.New()
            _Type = type
            _InnerObject = [object]
        End Sub

        ' ----------------------------------------------------------------
        Public ReadOnly Property Type() As ClipboardOperationType
            Get
                Return _Type
            End Get
        End Property

        ' ----------------------------------------------------------------
        Public ReadOnly Property InnerObject() As Object
            Get
                Return _InnerObject
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One shared slot for the whole application, so at most one operation is pending at a time.
    ''' </summary>
    Protected Shared _CurrentOperation As ClipboardOperation = Nothing

    ' ----------------------------------------------------------------
    Public Shared Sub BeginOperation(ByVal clipboardOperation As ClipboardOperation)
        ' Any earlier pending operation is dropped without being committed.
        _CurrentOperation = clipboardOperation
    End Sub

    ' ----------------------------------------------------------------
    Public Shared Function GetOperation() As ClipboardOperation
        Return _CurrentOperation
    End Function

    ' ----------------------------------------------------------------
    Public Shared Sub CommitOperation()
        ' Expects BeginOperation to have run first, since it reads the pending operation's Type. A
        ' committed Cut is cleared, so GetOperation then returns Nothing; a Copy stays pending and
        ' can be committed again.
        If _CurrentOperation.Type = ClipboardOperation.ClipboardOperationType.Cut Then
            _CurrentOperation = Nothing
        End If
    End Sub

End Class
