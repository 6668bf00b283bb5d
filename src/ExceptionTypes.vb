''' <summary>
''' Exception types the program throws and catches to tell failure cases apart; all but one carry no
''' data of their own. TemplateNotAvailableException keeps the name of the missing template so a
''' caller can put it in a message.
''' </summary>
Public Class TemplateVersionException
	Inherits System.ApplicationException
End Class

Public Class InvalidTemplateException
	Inherits System.ApplicationException
End Class

Public Class KeyCardRequiredException
	Inherits System.ApplicationException
End Class

Public Class InvalidKeyCardException
	Inherits System.ApplicationException
End Class

Public Class TemplateNotAvailableException
	Inherits System.ApplicationException

	Protected _TemplateName As String

	Public Sub New(ByVal templateName As String)
		_TemplateName = templateName
	End Sub

	Public ReadOnly Property TemplateName() As String
		Get
			TemplateName = _TemplateName
		End Get
	End Property

End Class

Public Class ErrorSavingCardException
	Inherits System.ApplicationException
End Class

Public Class KeyCardAlreadyExistsException
	Inherits System.ApplicationException
End Class

Public Class CryptoException
	Inherits System.ApplicationException
End Class
