''' <summary>
''' Lets the user pick the template for a new card from a list view showing the title and icon of
''' every template in the application's template index. Display and acceptance run through a
''' CommonDialog. On initialize it hides the SIP, fills the list and focuses it. While accepting, it
''' refuses when nothing is selected. Once accepted, it stores the chosen template. SelectedTemplate
''' is read after ExecuteDialog returns and stays Nothing until a dialog has been accepted.
''' </summary>
Public Class CreateCardDialog

#Region "TemplateItem"
	''' <summary>
	''' Keeps the Template object with its list row, so a selected row maps straight back to its
	''' template without a lookup by title.
	''' </summary>
	Protected Class TemplateItem
		Inherits ListViewItem

		Public Sub New(ByVal template As Template, ByVal imageIndex As Integer)
			MyBase.New()
			Text = template.Title
			Me.ImageIndex = imageIndex
			_InnerTemplate = template
		End Sub

		Protected _InnerTemplate As Template

		Public ReadOnly Property InnerTemplate() As Template
			Get
				Return _InnerTemplate
			End Get
		End Property
	End Class
#End Region

#Region "Members"
	Protected WithEvents _CommonDialog As New CommonDialog(Me)

	Protected _SelectedTemplate As Template
#End Region

#Region "Public methods"
	Public Sub New()
		MyBase.New()

		DialogResult = DialogResult.OK
		InitializeComponent()
		FormTracker.Track(Me)
		LocalizeForm()

		' With one-click activation, a single tap raises ItemActivate, which sets DialogResult to
		' OK.
		ListView.Activation = ItemActivation.OneClick
	End Sub

	Protected Sub LocalizeForm()
		_CommonDialog.HeaderText = ResourceManager.GetString("CreateCardDialog.HeaderText")
	End Sub

	Public ReadOnly Property SelectedTemplate() As Template
		Get
			Return _SelectedTemplate
		End Get
	End Property

	Public Function ExecuteDialog(ByVal owner As Form) As Boolean
		Return _CommonDialog.ExecuteDialog(owner)
	End Function
#End Region

#Region "Protected methods"
	Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
		SIP.Hide()
		PopulateListView()
		ListView.Focus()
	End Sub

	Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog
		If (ListView.SelectedIndices.Count = 0) Then
			Application.ShowErrorMessage(ResourceManager.GetString("Message.0018"))
			e.Accept = False
		End If
	End Sub

	Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
		' Relies on AcceptingDialog having rejected an empty selection. When several rows are
		' selected, only the first is used.
		Dim SelectedItem As TemplateItem = CType(ListView.Items(ListView.SelectedIndices(0)), TemplateItem)
		_SelectedTemplate = SelectedItem.InnerTemplate
	End Sub

	Protected Sub PopulateListView()
		' Icons are added in the same order as the items, so each item's image index is the last
		' index in the list at that moment. For example, the third template gets index 2.
		Dim ListViewIcons As New ImageList
		ListView.BeginUpdate()

		ListView.Items.Clear()
		For Each Template As Template In Application.TemplateBuffer.TemplateIndex
			ListViewIcons.Images.Add(Template.Icon)

			Dim Item As New TemplateItem(Template, ListViewIcons.Images.Count - 1)
			ListView.Items.Add(Item)
		Next
		' The image list from an earlier population is released before being replaced, so repeated
		' initializations do not pile up icon lists.
		If ListView.SmallImageList IsNot Nothing Then ListView.SmallImageList.Dispose()
		ListView.SmallImageList = ListViewIcons
		ListView.EndUpdate()
	End Sub

	Protected Sub ListView_ItemActivate(ByVal sender As Object, ByVal e As EventArgs) Handles ListView.ItemActivate
		DialogResult = DialogResult.OK
	End Sub
#End Region
End Class
