' Builds the index of available templates from the application folder, then sorts it. Load opens
' every file with the template extension through Template.Open, reports each failing file by name,
' and goes on to the next file.
Imports Jalmetra
Imports System.IO
Imports System.Text

Public Class TemplateBuffer

  Protected _TemplateIndex As New TemplateIndex

  Public ReadOnly Property TemplateIndex() As TemplateIndex
    Get
      Return _TemplateIndex
    End Get
  End Property

  Public Sub Load()

    Dim folder As DirectoryInfo

    Try
      ' If the folder cannot be described, Load returns silently and leaves the index unchanged.
      folder = New DirectoryInfo(Application.ApplicationFolder)
    Catch
      Exit Sub
    End Try

    Dim templateFile As FileInfo

    For Each templateFile In folder.GetFiles("*." & Application.TEMPLATE_EXTENSION)

      Try

        Dim loadedTemplate As Template = Template.Open(templateFile.FullName)
        ' The index is not cleared first, so calling Load again adds each template a second time.
        _TemplateIndex.Add(loadedTemplate)

      Catch ex As TemplateVersionException

        Application.ShowErrorMessage(ResourceManager.GetString("Message.0023", templateFile.Name))

      Catch ex As InvalidTemplateException

        Application.ShowErrorMessage(ResourceManager.GetString("Message.0024", templateFile.Name))

      Catch ex As Exception

        Application.ShowErrorMessage(ResourceManager.GetString("Message.0024", templateFile.Name))

      End Try

    Next

    _TemplateIndex.Sort()

  End Sub

End Class
