''' <summary>
''' Shows and hides the soft input panel. The panel has one system-wide state, so every form's
''' InputPanel sees the change and lays itself out again.
''' </summary>
Public Class SIP

    Protected Shared _InputPanel As New Microsoft.WindowsCE.Forms.InputPanel

    Public Shared Sub Show()
        _InputPanel.Enabled = True
    End Sub

    Public Shared Sub Hide()
        _InputPanel.Enabled = False
    End Sub

End Class
