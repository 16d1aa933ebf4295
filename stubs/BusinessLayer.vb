' Stand-in for the business-object framework that GuidTestBO is written against: the base class of a
' business object.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports MicroFour.StrataFrame.DataAccess
Imports MicroFour.StrataFrame.Security

Namespace MicroFour.StrataFrame.Business

	''' <summary>
	''' Holds the rows of one table, one of them current, and loads and saves them through DataSource.
	''' </summary>
	<Serializable()> _
	Public MustInherit Class BusinessLayer
		Inherits Component
		Implements ISerializable, ICustomTypeDescriptor

		Private _Table As DataTable

		''' <summary>
		''' Raised by Add with the new row current.
		''' </summary>
		Public Event SetDefaultValues()

		''' <summary>
		''' Raised by Save for each new or changed row, with that row current.
		''' </summary>
		Public Event CheckRulesOnCurrentRow(ByVal e As CheckRulesEventArgs)

		Public Sub New()
		End Sub

		''' <summary>
		''' Reads back the rows, with their states, and the current row that GetObjectData wrote.
		''' </summary>
		Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			_Table = CType(info.GetValue("Table", GetType(DataTable)), DataTable)
			CurrentRowIndex = info.GetInt32("CurrentRowIndex")
		End Sub

		Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
			info.AddValue("Table", _Table)
			info.AddValue("CurrentRowIndex", CurrentRowIndex)
		End Sub

#Region " Table description "

		Public Property PrimaryKeyIsAutoIncremented As Boolean = True

		Public Overridable Property RequiredFields As RequiredFieldsCollection

		Public Overridable Property ParentRelationship As IBusinessParentRelationship

		Protected MustOverride ReadOnly Property AllFieldNames() As String
		Public MustOverride ReadOnly Property Database() As String
		Public MustOverride ReadOnly Property PrimaryKeyFields() As String()
		Public MustOverride ReadOnly Property TableName() As String
		Public MustOverride ReadOnly Property TableSchema() As String
		Protected MustOverride Function CreateTableSchema() As DataColumn()
		Public MustOverride ReadOnly Property AllFieldsList() As List(Of String)
		Public MustOverride ReadOnly Property FieldDbTypes() As Dictionary(Of String, DbType)
		Public MustOverride ReadOnly Property FieldEnums() As BusinessLayerFieldEnumDictionary
		Public MustOverride ReadOnly Property FieldLengths() As Dictionary(Of String, Integer)
		Public MustOverride ReadOnly Property FieldNativeDbTypes() As Dictionary(Of String, Integer)
		Public MustOverride ReadOnly Property FieldPermissionKeys() As Dictionary(Of String, String)
		Public MustOverride Function GetFieldEnumType() As Type
		Protected MustOverride Function CreateNewFieldSecurityEventArgs(ByVal Field As System.Enum, ByVal CustomField As String, _
			ByVal PermissionKey As String, ByVal Perm As PermissionInfo) As CheckFieldSecurityEventArgsBase
		Protected MustOverride Sub OnCheckFieldSecurity(ByVal e As CheckFieldSecurityEventArgsBase)
		Protected MustOverride ReadOnly Property AreCustomDescriptorsEvaluated() As Boolean
		Protected MustOverride ReadOnly Property PropertyDescriptors() As PropertyDescriptorDictionary

#End Region

#Region " Rows "

		''' <summary>
		''' The index of the current row, or -1 when there is none.
		''' </summary>
		Public Property CurrentRowIndex As Integer = -1

		Public ReadOnly Property CurrentRow() As DataRow
			Get
				Return _Table.Rows(CurrentRowIndex)
			End Get
		End Property

		Public ReadOnly Property Count() As Integer
			Get
				If _Table Is Nothing Then Return 0
				Return _Table.Rows.Count
			End Get
		End Property

		''' <summary>
		''' Replaces the rows with those that the query returns; the first becomes current.
		''' </summary>
		Protected Sub FillDataTable(ByVal CommandText As String)
			Dim table As DataTable = NewTable()
			Using cn As DbConnection = DataSource.OpenConnection(), cmd As DbCommand = cn.CreateCommand()
				cmd.CommandText = CommandText
				Using reader As DbDataReader = cmd.ExecuteReader()
					table.Load(reader)
				End Using
			End Using
			_Table = table
			CurrentRowIndex = If(table.Rows.Count > 0, 0, -1)
		End Sub

		Private Function NewTable() As DataTable
			Dim table As New DataTable(TableName)
			table.Columns.AddRange(CreateTableSchema())
			Return table
		End Function

		''' <summary>
		''' Appends a row whose fields hold their type's empty value, makes it current and raises
		''' SetDefaultValues.
		''' </summary>
		Public Sub Add()
			If _Table Is Nothing Then _Table = NewTable()
			Dim row As DataRow = _Table.NewRow()
			For Each column As DataColumn In _Table.Columns
				row(column) = If(column.DataType Is GetType(String), String.Empty, Activator.CreateInstance(column.DataType))
			Next
			_Table.Rows.Add(row)
			CurrentRowIndex = _Table.Rows.Count - 1
			RaiseEvent SetDefaultValues()
		End Sub

		''' <summary>
		''' Checks the rules of each new or changed row, then inserts the new rows and updates the changed
		''' ones by their primary key. Returns False, and writes nothing, when any rule is broken.
		''' </summary>
		Public Function Save() As Boolean
			If _Table Is Nothing Then Return True
			Dim rows As DataRow() = _Table.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
			Dim current As Integer = CurrentRowIndex
			BrokenRules.Clear()
			For Each row As DataRow In rows
				CurrentRowIndex = _Table.Rows.IndexOf(row)
				RaiseEvent CheckRulesOnCurrentRow(New CheckRulesEventArgs())
			Next
			CurrentRowIndex = current
			If BrokenRules.Count > 0 Then Return False

			Using cn As DbConnection = DataSource.OpenConnection()
				For Each row As DataRow In rows
					Using cmd As DbCommand = cn.CreateCommand()
						cmd.CommandText = BuildSaveCommand(cmd, row)
						cmd.ExecuteNonQuery()
					End Using
				Next
			End Using
			_Table.AcceptChanges()
			Return True
		End Function

		Private Function BuildSaveCommand(ByVal cmd As DbCommand, ByVal row As DataRow) As String
			Dim fields As New List(Of String)
			For Each field As String In AllFieldsList
				If Not (PrimaryKeyIsAutoIncremented AndAlso PrimaryKeyFields.Contains(field)) Then fields.Add(field)
			Next
			Dim isNew As Boolean = row.RowState = DataRowState.Added
			For Each field As String In If(isNew, fields, fields.Union(PrimaryKeyFields))
				Dim parameter As DbParameter = cmd.CreateParameter()
				parameter.ParameterName = field
				parameter.DbType = FieldDbTypes(field)
				parameter.Size = FieldLengths(field)
				parameter.Value = row(field)
				cmd.Parameters.Add(parameter)
			Next
			If isNew Then
				Return String.Format("INSERT INTO {0} ({1}) VALUES (@{2})", TableName, String.Join(",", fields), String.Join(",@", fields))
			End If
			Return String.Format("UPDATE {0} SET {1} WHERE {2}", TableName, _
				String.Join(",", fields.Select(Function(f) f & "=@" & f)), _
				String.Join(" AND ", PrimaryKeyFields.Select(Function(f) f & "=@" & f)))
		End Function

#End Region

#Region " Broken rules "

		''' <summary>
		''' The rules broken by the rows that the last Save checked.
		''' </summary>
		Public ReadOnly Property BrokenRules As New List(Of BrokenRule)

		Protected Sub AddBrokenRule(ByVal Field As System.Enum, ByVal ErrorMessage As String)
			AddBrokenRule(Field.ToString(), ErrorMessage)
		End Sub

		Protected Sub AddBrokenRule(ByVal FieldName As String, ByVal ErrorMessage As String)
			BrokenRules.Add(New BrokenRule(CurrentRow, FieldName, ErrorMessage, Nothing))
		End Sub

		Protected Sub AddBrokenRuleByKey(ByVal Field As System.Enum, ByVal ErrorMessageKey As String)
			AddBrokenRuleByKey(Field.ToString(), ErrorMessageKey)
		End Sub

		Protected Sub AddBrokenRuleByKey(ByVal FieldName As String, ByVal ErrorMessageKey As String)
			BrokenRules.Add(New BrokenRule(CurrentRow, FieldName, Nothing, ErrorMessageKey))
		End Sub

#End Region

#Region " Field security "

		''' <summary>
		''' Asks the CheckFieldSecurity handlers about one field and returns the permission as they leave
		''' it. A field with no permission key is granted; with no one signed in, one with a key is not.
		''' </summary>
		Public Function GetFieldPermission(ByVal FieldName As String) As PermissionInfo
			Dim key As String = Nothing
			FieldPermissionKeys.TryGetValue(FieldName, key)
			Dim e As CheckFieldSecurityEventArgsBase = CreateNewFieldSecurityEventArgs(FieldEnums(FieldName), Nothing, key, New PermissionInfo(key Is Nothing))
			OnCheckFieldSecurity(e)
			Return e.Permission
		End Function

#End Region

#Region " Data binding "

		' Data binding sees the descriptors in PropertyDescriptors as the object's properties; all else
		' is what TypeDescriptor finds by reflection.

		Private Function GetDescriptors() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
			Return New PropertyDescriptorCollection(PropertyDescriptors.Values.ToArray())
		End Function

		Private Function GetDescriptors(ByVal attributes As Attribute()) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
			Return GetDescriptors()
		End Function

		Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
			Return Me
		End Function

		Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
			Return TypeDescriptor.GetAttributes(Me, True)
		End Function

		Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
			Return TypeDescriptor.GetClassName(Me, True)
		End Function

		Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
			Return TypeDescriptor.GetComponentName(Me, True)
		End Function

		Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
			Return TypeDescriptor.GetConverter(Me, True)
		End Function

		Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
			Return TypeDescriptor.GetDefaultEvent(Me, True)
		End Function

		Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
			Return TypeDescriptor.GetDefaultProperty(Me, True)
		End Function

		Private Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
			Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
		End Function

		Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
			Return TypeDescriptor.GetEvents(Me, True)
		End Function

		Private Function GetEvents(ByVal attributes As Attribute()) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
			Return TypeDescriptor.GetEvents(Me, attributes, True)
		End Function

#End Region

	End Class

End Namespace
