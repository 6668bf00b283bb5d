' Checks an online XML feed for a newer release and for news when the dialog opens, and shows the
' results in two labels. The constructor ties a CommonDialog to this form, and that dialog's
' InitializeDialog event runs CheckForUpdateOrNews. CheckForUpdateOrNews downloads the document
' and walks it with the imported navigation calls. It picks a version message by comparing the
' running version with the published one, then renders the dated announcements it collected as
' plain text.
Imports Jalmetra.CryptoCard.Xml

Partial Public Class CheckForUpdatesDialog
  Inherits System.Windows.Forms.Form

  Protected WithEvents _CommonDialog As CommonDialog

  Public Sub New()
    MyBase.New()

    _CommonDialog = New CommonDialog(Me)
    Me.DialogResult = DialogResult.OK

    InitializeComponent()
    FormTracker.Track(Me)
    ' This runs after InitializeComponent because it writes to labels which that call creates.
    LocalizeForm()
  End Sub

  Protected Sub LocalizeForm()

    _CommonDialog.HeaderText = ResourceManager.GetString("CheckForUpdatesDialog.HeaderText")
    Me.VersionCheckingLabel.Text = ResourceManager.GetString("CheckForUpdatesDialog.VersionCheckingLabel.Text")
    Me.NewsLabel.Text = ResourceManager.GetString("CheckForUpdatesDialog.NewsLabel.Text")

  End Sub

  Public Overloads Function ExecuteDialog(ByVal owner As Form) As Boolean

    Return _CommonDialog.ExecuteDialog(owner)

  End Function

  Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog

    SIP.Hide()
    ' The check below is a synchronous network request on the UI thread, so the wait cursor covers
    ' the whole download and parse.
    Cursor.Current = Cursors.WaitCursor
    CheckForUpdateOrNews()
    Cursor.Current = Cursors.Default

  End Sub

  Protected Sub CheckForUpdateOrNews()

    ' The list is declared outside the Try, so announcements read before a failure are still
    ' rendered after the Catch.
    Dim announcementList As New Announcements

    Try

      Dim request As System.Net.WebRequest
      request = System.Net.WebRequest.Create(Application.JalmetraOnLineURL)
      Dim response As System.Net.WebResponse = request.GetResponse()
      Dim reader As New System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)

      Dim document As New Xml.XmlDocument
      document.LoadXml(reader.ReadToEnd())
      document.LocateRoot()

      ' Each failed lookup throws a plain ApplicationException only to reach the Catch, which
      ' replaces the version text with the error message.
      If document.LocateNode("JalmetraOnLine") = False Then Throw New ApplicationException

      If document.LocateNode("v1") = False Then Throw New ApplicationException

      ' get latest version number

      document.BeginSearch()

      If document.LocateNode("applications") = False Then Throw New ApplicationException
      If document.LocateNode("application", "name", "CryptoCard") = False Then Throw New ApplicationException

      Dim applicationNode As System.Xml.XmlNode = document.CurrentNode

      Dim currentVersion As New Version(Application.Version)
      Dim latestVersion As New Version(applicationNode.Attributes("currentVersion").Value)

      ' Only a running version strictly older than the published one selects the first message; an
      ' equal or newer one gets the second. For example, 1.2 against 1.10 compares the minor parts
      ' as numbers, 2 < 10, so it counts as older. A malformed version string throws and lands in
      ' the Catch.
      If currentVersion.CompareTo(latestVersion) = -1 Then
        Me.VersionLabel.Text = ResourceManager.GetString("Message.0047")
      Else
        Me.VersionLabel.Text = ResourceManager.GetString("Message.0048")
      End If

      document.EndSearch()

      ' get announcements

      If document.LocateNode("announcements") = False Then Throw New ApplicationException

      ' Do...Loop While handles the first located announcement before asking LocateNext for the
      ' rest, and an announcements node without children leaves the list empty.
      If document.LocateNode("announcement") Then

        Do

          Dim newAnnouncement As New Announcement
          ' The date attribute must be exactly eight digits: year, then month, then day. Any other
          ' form throws and ends the loop through the Catch.
          newAnnouncement.Date = DateTime.ParseExact(document.CurrentNode.Attributes("date").Value, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
          newAnnouncement.Text = document.CurrentNode.InnerText
          announcementList.Add(newAnnouncement)

        Loop While document.LocateNext("announcement")

      End If

      reader.Close()
      response.Close()

    Catch ex As Exception

      Me.VersionLabel.Text = ResourceManager.GetString("Message.0049")

    End Try

    ' load announcements

    Dim newsBuilder As New Text.StringBuilder
    Dim newsWriter As New IO.StringWriter(newsBuilder)
    For Each item As Announcement In announcementList
      ' Each entry becomes the date in the current culture's short date pattern, a dash, the text,
      ' then a blank line.
      newsWriter.Write(item.Date.ToString("d", System.Globalization.CultureInfo.CurrentCulture))
      newsWriter.Write(" - ")
      newsWriter.Write(item.Text)
      newsWriter.WriteLine()
      newsWriter.WriteLine()
    Next
    newsWriter.Close()

    Me.NewsText.Text = newsBuilder.ToString()

  End Sub

  Public Class Announcement
    Protected _Date As DateTime
    Protected _Text As String

    Public Property [Date]() As DateTime
      Get
        Return _Date
      End Get
      Set(ByVal value As DateTime)
        _Date = value
      End Set
    End Property

    Public Property Text() As String
      Get
        Return _Text
      End Get
      Set(ByVal value As String)
        _Text = value
      End Set
    End Property

  End Class

  Public Class Announcements
    Inherits CollectionBase

    Public Sub Add(ByVal announcement As Announcement)

      MyBase.InnerList.Add(announcement)

    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Announcement
      Get
        Return DirectCast(MyBase.InnerList.Item(index), Announcement)
      End Get
    End Property

  End Class

End Class
