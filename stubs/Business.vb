' Stand-in for the business-object framework that GuidTestBO is written against: the small types that
' a business object names.
Imports System.ComponentModel
Imports MicroFour.StrataFrame.Security

Namespace MicroFour.StrataFrame.Business

	Public Class RequiredFieldsCollection
		Inherits System.Collections.ObjectModel.Collection(Of String)
	End Class

	Public Interface IBusinessParentRelationship
	End Interface

	''' <summary>
	''' Maps each field name to its value in the business object's field enum.
	''' </summary>
	Public Class BusinessLayerFieldEnumDictionary
		Inherits Dictionary(Of String, System.Enum)

		Public Sub New(ByVal capacity As Integer)
			MyBase.New(capacity)
		End Sub

	End Class

	''' <summary>
	''' Maps each field name to the descriptor that data binding uses for it.
	''' </summary>
	Public Class PropertyDescriptorDictionary
		Inherits Dictionary(Of String, PropertyDescriptor)

		Public Sub New(ByVal capacity As Integer)
			MyBase.New(capacity)
		End Sub

	End Class

	''' <summary>
	''' A writable property descriptor over one field, with nothing to reset or serialize.
	''' </summary>
	Public MustInherit Class FieldPropertyDescriptor
		Inherits PropertyDescriptor

		Protected Sub New(ByVal FieldName As String)
			MyBase.New(FieldName, Nothing)
		End Sub

		Public Overrides ReadOnly Property IsReadOnly() As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
			Return False
		End Function

		Public Overrides Sub ResetValue(ByVal component As Object)
		End Sub

		Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
			Return False
		End Function

	End Class

	''' <summary>
	''' A rule broken by one field of one row; a rule added by key keeps its key in place of a message.
	''' </summary>
	Public Class BrokenRule

		Public Sub New(ByVal Row As DataRow, ByVal FieldName As String, ByVal ErrorMessage As String, ByVal ErrorMessageKey As String)
			Me.Row = Row
			Me.FieldName = FieldName
			Me.ErrorMessage = ErrorMessage
			Me.ErrorMessageKey = ErrorMessageKey
		End Sub

		Public ReadOnly Property Row As DataRow
		Public ReadOnly Property FieldName As String
		Public ReadOnly Property ErrorMessage As String
		Public ReadOnly Property ErrorMessageKey As String

	End Class

	Public Class CheckRulesEventArgs
		Inherits EventArgs
	End Class

	''' <summary>
	''' The arguments of a field security check: the field and the permission that the handlers may change.
	''' </summary>
	Public MustInherit Class CheckFieldSecurityEventArgsBase
		Inherits EventArgs

		Protected Sub New(ByVal Field As System.Enum, ByVal CustomField As String, ByVal PermissionKey As String, ByVal Perm As PermissionInfo)
			Me.Field = Field
			Me.Permission = Perm
		End Sub

		Public ReadOnly Property Field As System.Enum

		Public Property Permission As PermissionInfo

	End Class

	''' <summary>
	''' The field security arguments with the field typed as the business object's field enum.
	''' </summary>
	Public Class CheckFieldSecurityEventArgs(Of T)
		Inherits CheckFieldSecurityEventArgsBase

		Public Sub New(ByVal Field As System.Enum, ByVal CustomField As String, ByVal PermissionKey As String, ByVal Perm As PermissionInfo)
			MyBase.New(Field, CustomField, PermissionKey, Perm)
		End Sub

		Public Shadows ReadOnly Property Field As T
			Get
				Return DirectCast(CObj(MyBase.Field), T)
			End Get
		End Property

	End Class

End Namespace
