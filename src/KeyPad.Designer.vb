Partial Class KeyPad
Inherits System.Windows.Forms.Control

#Region "Dispose"
Protected Overrides Sub Dispose(ByVal disposing As Boolean)
  ' do not allow double disposal
  If Not (Me._Disposed) Then     
    If disposing Then      
      Me._ButtonForeBrush.Dispose()
      Me._ButtonBackBrush.Dispose()         
    End If
    
    Me._Disposed = True        
    MyBase.Dispose(disposing)
  End If
End Sub
#End Region

End Class
