' Stand-in for the security and user-interface parts of the business-object framework that GuidTestBO
' is written against: no sign-in, no users and no stored permissions.

Namespace MicroFour.StrataFrame.Security

	''' <summary>
	''' The permission that a field security check hands to its handlers and returns.
	''' </summary>
	Public Class PermissionInfo

		Public Sub New(ByVal Allowed As Boolean)
			Me.Allowed = Allowed
		End Sub

		Public Property Allowed As Boolean

	End Class

End Namespace

Namespace MicroFour.StrataFrame.UI.Windows.Forms

	''' <summary>
	''' Marks a property that the business object editors show.
	''' </summary>
	<AttributeUsage(AttributeTargets.Property)> _
	Public Class BusinessFieldDisplayInEditorAttribute
		Inherits Attribute
	End Class

End Namespace
