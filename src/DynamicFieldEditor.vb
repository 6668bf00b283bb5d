''' <summary>
''' Dialog form that edits one DynamicField against the pages of a Template. The caller sets
''' Template and DynamicField, and optionally HeaderText, before calling ExecuteDialog.
''' InitializeDialog then fills the page and type combos and copies the field's values into the
''' controls, and DialogAccepted writes the controls back onto that same field object. The type
''' combo and the multiline check are kept consistent with each other: a link field is never
''' multiline. The field is only written to when the dialog is accepted.
''' </summary>
Public Class DynamicFieldEditor
    Inherits System.Windows.Forms.Form


#Region " Fields "

    Protected _Template As Template

    Protected _DynamicField As DynamicField = Nothing

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.new()

        ' We handle the dialog entirely in this form, so 
        ' we inherit the superclass behavior here.  
        Me._CommonDialog = New CommonDialog(Me)
        Me.DialogResult = Windows.Forms.DialogResult.OK

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Track the form.
        FormTracker.Track(Me)

        ' And localize it.
        Me.LocalizeForm()
    End Sub

#End Region

#Region " Localization "

    Protected Sub LocalizeForm()
        Me._CommonDialog.HeaderText = ResourceManager.GetString("DynamicFieldEditor.HeaderText")
        Me.PageLabel.Text = ResourceManager.GetString("DynamicFieldEditor.PageLabel.Text")
        Me.TypeLabel.Text = ResourceManager.GetString("DynamicFieldEditor.TypeLabel.Text")
        Me.CaptionLabel.Text = ResourceManager.GetString("DynamicFieldEditor.CaptionLabel.Text")
        Me.MultilineCheck.Text = ResourceManager.GetString("DynamicFieldEditor.MultilineCheck.Text")
        Me.ProtectedCheck.Text = ResourceManager.GetString("DynamicFieldEditor.ProtectedCheck.Text")
    End Sub

#End Region

#Region " Properties "

    Property HeaderText() As String
        Get
            Return Me._CommonDialog.HeaderText
        End Get
        Set(ByVal Value As String)
            Me._CommonDialog.HeaderText = Value
        End Set
    End Property

    Property Template() As Template
        Get
            Return Me._Template
        End Get
        Set(ByVal Value As Template)
            Me._Template = Value
        End Set
    End Property

    Property DynamicField() As DynamicField
        Get
            Return Me._DynamicField
        End Get
        Set(ByVal Value As DynamicField)
            Me._DynamicField = Value
        End Set
    End Property

#End Region

#Region " Framework code "

    ''' <summary>
    ''' Index 1 is the link entry, the second item added in InitializeDialog. Choosing it clears
    ''' Multiline, so a link field stays single-line.
    ''' </summary>
    Protected Sub TypeCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TypeCombo.SelectedIndexChanged
        If Me.TypeCombo.SelectedIndex = 1 Then
            Me.MultilineCheck.Checked = False
        End If
    End Sub

    Protected Sub PageCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles PageCombo.SelectedIndexChanged
        ' A dynamic field always sits on a page of the template. When the combo loses its
        ' selection, the first page (where a new field starts) is selected, so DialogAccepted
        ' never writes Nothing as the field's page.
        If Me.PageCombo.SelectedIndex = -1 AndAlso Me.PageCombo.Items.Count > 0 Then
            Me.PageCombo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Checking Multiline forces index 0, the text entry. Setting Checked in code does not raise
    ''' Click, so this handler and the type handler cannot trigger each other in a loop.
    ''' </summary>
    Protected Sub MultilineCheck_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MultilineCheck.Click
        If Me.MultilineCheck.Checked Then
            Me.TypeCombo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The result is whatever the common dialog reports. CardEditor treats False as a cancel and
    ''' discards the field.
    ''' </summary>
    Public Function ExecuteDialog(ByVal owner As Form) As Boolean
        Return Me._CommonDialog.ExecuteDialog(owner)
    End Function

    ''' <summary>
    ''' Template and DynamicField are both dereferenced here, so they must be set before
    ''' ExecuteDialog runs.
    ''' </summary>
    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Show()
        Me.PageCombo.DisplayMember = "Title"
        Me.PageCombo.ValueMember = "Name"
        ' DisplayMember and ValueMember are set before binding, so SelectedValue is a page Name,
        ' which is the same key that DynamicField.Page stores.
        Me.PageCombo.DataSource = New ArrayList(Me._Template.Pages)

        Me.TypeCombo.Items.Add(ResourceManager.GetString("UI.0013"))
        Me.TypeCombo.Items.Add(ResourceManager.GetString("UI.0014"))

        ' A type other than Text or Link leaves the combo unselected. DialogAccepted then keeps
        ' the field's existing type.
        Select Case Me._DynamicField.Type
            Case DynamicField.DynamicFieldType.Text
                Me.TypeCombo.SelectedIndex = 0
            Case DynamicField.DynamicFieldType.Link
                Me.TypeCombo.SelectedIndex = 1
        End Select

        Me.PageCombo.SelectedValue = Me._DynamicField.Page
        Me.CaptionText.Text = Me._DynamicField.Caption
        ' This is applied after the type, and because setting Checked raises no Click, a stored
        ' combination is shown exactly as loaded.
        Me.MultilineCheck.Checked = Me._DynamicField.Multiline
        Me.ProtectedCheck.Checked = Me._DynamicField.Protected

        ' Set the focus to the first item in the dialog.
        Me.CaptionText.Focus()

    End Sub

    ''' <summary>
    ''' Everything is written into the object the caller passed in; CardEditor adds that same object
    ''' to the card afterwards.
    ''' </summary>
    Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
        Select Case Me.TypeCombo.SelectedIndex
            Case 0
                Me._DynamicField.Type = DynamicField.DynamicFieldType.Text
            Case 1
                Me._DynamicField.Type = DynamicField.DynamicFieldType.Link
        End Select
        Me._DynamicField.Page = CType(Me.PageCombo.SelectedValue, String)
        Me._DynamicField.Caption = Me.CaptionText.Text
        Me._DynamicField.Multiline = Me.MultilineCheck.Checked
        Me._DynamicField.Protected = Me.ProtectedCheck.Checked
    End Sub

#End Region

End Class
