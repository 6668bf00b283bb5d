' Stand-in for the handheld's soft input panel (Microsoft.WindowsCE.Forms.InputPanel): one system-wide keyboard whose state every instance shares and reports.

Namespace Microsoft.WindowsCE.Forms

    ''' <summary>
    ''' The soft keyboard. Enabled is a single system-wide state; changing it raises
    ''' EnabledChanged on every instance that has not been disposed.
    ''' </summary>
    Public Class InputPanel
        Inherits System.ComponentModel.Component

#Region "Constants"
        Protected Const PANEL_WIDTH As Integer = 240
        Protected Const PANEL_HEIGHT As Integer = 80
#End Region

#Region "Shared state"
        Protected Shared _Enabled As Boolean = False
        Protected Shared _Instances As New List(Of WeakReference)
        Protected Shared ReadOnly _Lock As New Object
#End Region

        Public Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs)

        Protected _Disposed As Boolean = False

        Public Sub New()
            MyBase.New()
            SyncLock _Lock
                _Instances.RemoveAll(Function(reference) reference.Target Is Nothing)
                _Instances.Add(New WeakReference(Me))
            End SyncLock
        End Sub

#Region "Properties"

        Public Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                Dim listeners As New List(Of InputPanel)
                SyncLock _Lock
                    If _Enabled = value Then Return
                    _Enabled = value
                    For Each reference As WeakReference In _Instances
                        Dim panel As InputPanel = reference.Target
                        If panel IsNot Nothing Then listeners.Add(panel)
                    Next
                End SyncLock
                ' Raised outside the lock, so a handler may read or set Enabled again.
                For Each panel As InputPanel In listeners
                    panel.OnEnabledChanged(EventArgs.Empty)
                Next
            End Set
        End Property

        ''' <summary>
        ''' The keyboard's rectangle: full keyboard width, at the bottom of the primary
        ''' screen's working area.
        ''' </summary>
        Public ReadOnly Property Bounds() As Rectangle
            Get
                Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
                Return New Rectangle(area.Left, area.Bottom - PANEL_HEIGHT, PANEL_WIDTH, PANEL_HEIGHT)
            End Get
        End Property

#End Region

        Protected Overridable Sub OnEnabledChanged(ByVal e As EventArgs)
            If Not _Disposed Then RaiseEvent EnabledChanged(Me, e)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not _Disposed Then
                _Disposed = True
                SyncLock _Lock
                    _Instances.RemoveAll(Function(reference) reference.Target Is Nothing OrElse reference.Target Is Me)
                End SyncLock
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
