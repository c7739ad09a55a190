''' <summary>
''' New Class to create a token with.
''' </summary>
''' <remarks></remarks>
Namespace Classes.Core
Public NotInheritable Class SubscriptionToken
	Public Sub New()
		' Each token gets a new Guid, so two tokens never share an Id.
		Id = System.Guid.NewGuid()
	End Sub

	Friend ReadOnly Id As Guid
End Class

''' <summary>
''' Represents a placeholder type that substitutes Null.
''' </summary>
Public Structure Unit
	''' <summary>
	''' One shared instance, used wherever a value is required but there is none.
	''' </summary>
	Public Shared ReadOnly Value As New Unit()
End Structure

Public MustInherit Class EventBase

End Class
End Namespace
