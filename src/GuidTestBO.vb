Option Explicit On
Option Strict On

Imports System
Imports System.Data
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports MicroFour.StrataFrame.Business
Imports MicroFour.StrataFrame.Configuration
Imports MicroFour.StrataFrame.DataAccess

''' <summary>
''' The type is marked serializable, so the protected constructor taking SerializationInfo must stay
''' in step with the base class.
''' </summary>
<Serializable()> _
Public Class GuidTestBO
	Inherits BusinessLayer

#Region " Windows Form Designer generated code "

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Owned components are released only on an explicit Dispose; the finalizer path leaves
		' managed objects alone.
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		' The base class is disposed on both paths, whether or not components were created.
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub InitializeComponent()
		Me.PrimaryKeyIsAutoIncremented = False
	End Sub

#End Region

	''' <summary>
	''' Gets or sets the required fields collection.
	''' </summary>
	''' <value></value>
	''' <remarks>This property will hide the base property from the designer.
	''' It should never be called in your code, or used to set values.</remarks>
	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
	Public Overrides Property RequiredFields() As RequiredFieldsCollection
		Get
			Return MyBase.RequiredFields
		End Get
		Set(ByVal Value As RequiredFieldsCollection)
			MyBase.RequiredFields = Value
		End Set
	End Property

	''' <summary>
	''' Gets or sets the parent relationship information.
	''' </summary>
	''' <value></value>
	''' <remarks>This property will hide the base property from the designer.
	''' It should never be called in your code, or used to set values.</remarks>
	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
	Public Overrides Property ParentRelationship() As IBusinessParentRelationship
		Get
			Return MyBase.ParentRelationship
		End Get
		Set(ByVal Value As IBusinessParentRelationship)
			MyBase.ParentRelationship = Value
		End Set
	End Property

#Region " Property Declarations "

#Region " Private Member Variables "

	''' <summary>
	''' This is the only key column. It must match the first column in CreateTableSchema and the
	''' my_pk enum member.
	''' </summary>
	Private Shared _PrimaryKeyFields As String() = New String() {"my_pk"}

#End Region

	''' <summary>
	''' Stores the names of all fields, comma separated with brackets around each name.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Protected Overrides ReadOnly Property AllFieldNames() As String
		Get
			' This lists the same columns in the same order as CreateTableSchema and
			' _AllFieldsList. A column added in one place needs adding in all of them.
			Return "[my_pk],[my_Name]"
		End Get
	End Property

	''' <summary>
	''' Stores the name of the database that this table is located in.
	''' </summary>
	''' <value></value>
	''' <remarks>The database name is stored without any brackets around the name.</remarks>
	Public Overrides ReadOnly Property Database() As String
		Get
			Return "GuidTest"
		End Get
	End Property

	''' <summary>
	''' Stores an array of the field names that comprise the table's primary key.
	''' </summary>
	''' <value></value>
	''' <remarks>The array is ordered as it was defined in the table. This order
	''' is needed in the stored procedures and data access methods.</remarks>
	Public Overrides ReadOnly Property PrimaryKeyFields() As String()
		Get
			Return _PrimaryKeyFields
		End Get
	End Property

	''' <summary>
	''' Stores the name of the table.
	''' </summary>
	''' <value></value>
	''' <remarks>The table name is stored without any brackets around the name.</remarks>
	Public Overrides ReadOnly Property TableName() As String
		Get
			Return "GuidTest"
		End Get
	End Property

	''' <summary>
	''' Stores the name of the table schema that owns the table.
	''' </summary>
	''' <value></value>
	''' <remarks>The schema name is stored without any brackets around the name.</remarks>
	Public Overrides ReadOnly Property TableSchema() As String
		Get
			Return "dbo"
		End Get
	End Property

	''' <summary>
	''' Creates the table schema based on the database structure.
	''' </summary>
	''' <returns>The table schema for the database table.</returns>
	''' <remarks>This function should not be called in user code. It is used
	''' internally to retrieve table schema information from the database.</remarks>
	Protected Overrides Function CreateTableSchema() As DataColumn()
		' VB array bounds are upper bounds, so (1) gives two elements, indexes 0 and 1.
		Dim tmpTable(1) As DataColumn

		' The column type must agree with DbType.Guid in _FieldDbTypes and with the my_pk property
		' type.
		tmpTable(0) = New DataColumn("my_pk", GetType(System.Guid))
		tmpTable(1) = New DataColumn("my_Name", GetType(System.String))

		Return tmpTable
	End Function

	''' <summary>
	''' Adds a new broken rule to the current row.
	''' </summary>
	''' <param name="Field">The field to which the rule applies.</param>
	''' <param name="ErrorMessage">The error message to display for the rule.</param>
	''' <remarks></remarks>
	Protected  Overloads Sub AddBrokenRule(ByVal Field As GuidTestBOFieldNames, ByVal ErrorMessage As String)
		MyBase.AddBrokenRule(Field, ErrorMessage)
	End Sub

	''' <summary>
	''' Adds a new broken rule to the current row.
	''' </summary>
	''' <param name="FieldName">The field to which the rule applies.</param>
	''' <param name="ErrorMessage">The error message to display for the rule.</param>
	''' <remarks></remarks>
	Protected  Overloads Sub AddBrokenRule(ByVal FieldName As String, ByVal ErrorMessage As String)
		MyBase.AddBrokenRule(FieldName, ErrorMessage)
	End Sub


	''' <summary>
	''' Adds a new broken rule to the current row.
	''' </summary>
	''' <param name="Field">The field to which the rule applies.</param>
	''' <param name="ErrorMessageKey">The error message key to display for the rule.</param>
	''' <remarks></remarks>
	Protected  Overloads Sub AddBrokenRuleByKey(ByVal Field As GuidTestBOFieldNames, ByVal ErrorMessageKey As String)
		MyBase.AddBrokenRuleByKey(Field, ErrorMessageKey)
	End Sub

	''' <summary>
	''' Adds a new broken rule to the current row.
	''' </summary>
	''' <param name="FieldName">The field to which the rule applies.</param>
	''' <param name="ErrorMessageKey">The error message key to display for the rule.</param>
	''' <remarks></remarks>
	Protected  Overloads Sub AddBrokenRuleByKey(ByVal FieldName As String, ByVal ErrorMessageKey As String)
		MyBase.AddBrokenRuleByKey(FieldName, ErrorMessageKey)
	End Sub


	''' <summary>
	''' These maps are shared by every instance and filled once by the shared constructor. The
	''' properties below hand out the same instances.
	''' </summary>
	Private Shared _AllFieldsList As List(Of String)
	Private Shared _FieldDbTypes As Dictionary(Of String, DbType)
	Private Shared _FieldEnums As BusinessLayerFieldEnumDictionary
	Private Shared _FieldLengths As Dictionary(Of String, Integer)
	Private Shared _FieldNativeDbTypes As Dictionary(Of String, Integer)
	Private Shared _FieldPermissionKeys As Dictionary(Of String, String)

	Public Overrides ReadOnly Property AllFieldsList() As List(Of String)
		Get
			Return _AllFieldsList
		End Get
	End Property	
	Public Overrides ReadOnly Property FieldDbTypes() As Dictionary(Of String, DbType)
		Get
			Return _FieldDbTypes
		End Get
	End Property
	Public Overrides ReadOnly Property FieldEnums() As BusinessLayerFieldEnumDictionary
		Get
			Return _FieldEnums
		End Get
	End Property
	Public Overrides ReadOnly Property FieldLengths() As Dictionary(Of String, Integer)
		Get
			Return _FieldLengths
		End Get
	End Property
	Public Overrides ReadOnly Property FieldNativeDbTypes() As Dictionary(Of String, Integer)
		Get
			Return _FieldNativeDbTypes
		End Get
	End Property
	Public Overrides ReadOnly Property FieldPermissionKeys() As Dictionary(Of String, String)
		Get
			Return _FieldPermissionKeys
		End Get
	End Property

<System.ComponentModel.Browsable(False), _
		 MicroFour.StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor()> _
	  <System.ComponentModel.Description("Primary Key"), _
		 System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public Property my_pk() As System.Guid
		Get
			' Column names index CurrentRow, so a renamed column must be renamed here, in the
			' descriptors and in the shared maps.
			Dim val As Object = Me.CurrentRow("my_pk")
			If val Is Nothing Then
				Return Nothing
			Else
				Return CType(val, Guid)
			End If
		End Get
		Set(ByVal Value As System.Guid)
			Me.CurrentRow("my_pk") = Value
		End Set
	End Property
<System.ComponentModel.Description("Testing"), _
		  System.ComponentModel.Browsable(False), _
		  System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), _
		  MicroFour.StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor()> _
Public Property my_Name() As String
		Get
			Return CType(Me.CurrentRow("my_Name"), String)
		End Get
		Set(ByVal Value As String)
			Me.CurrentRow("my_Name") = Value
		End Set
	End Property

	''' <summary>
	''' Returns the type of the enum containing all the fields in the table. One
	''' entry for each field.
	''' </summary>
	''' <returns>A type object that represents the enum with all the table fields;
	''' otherwise, Nothing if no enum exists.</returns>
	''' <remarks>The enumerated list in the type will also include the CUSTOM_FIELD
	''' value. The names of each field will not have any brackets. The names of each
	''' field match the database names for each field. </remarks>
	Public Overrides Function GetFieldEnumType() As Type
		Return GetType(GuidTestBOFieldNames)
	End Function

	''' <summary>
	''' Create a new instance of the appropriate field security event args object
	''' for the business object.
	''' </summary>
	''' <param name="Field">The current field value, or CUSTOM_FIELD otherwise.</param>
	''' <param name="CustomField">The name of any custom field.</param>
	''' <param name="PermissionKey">The permission key associated with the field, if
	''' relevant.</param>
	''' <param name="Perm">A PermissionInfo object that contains the state of
	''' permissions related to the currently logged in user.</param>
	''' <returns>A new instance of the field security event args object.</returns>
	''' <remarks>This method is called when the security for the field needs to be
	''' checked.</remarks>
	Protected Overrides Function CreateNewFieldSecurityEventArgs( _
			ByVal Field As System.Enum, ByVal CustomField As String, ByVal PermissionKey As String, _
			ByVal Perm As MicroFour.StrataFrame.Security.PermissionInfo) _
			As CheckFieldSecurityEventArgsBase
		' The generic argument ties the event args to this enum. OnCheckFieldSecurity casts back
		' to exactly this type.
		Return New CheckFieldSecurityEventArgs(Of GuidTestBOFieldNames) _
			(Field, CustomField, PermissionKey, Perm)
	End Function

	''' <summary>
	''' Defines the field values used for the field security permissions.
	''' </summary>
	''' <remarks>
	''' The names of each field match the database names for each field. 
	''' </remarks>
	Public Enum GuidTestBOFieldNames
		''' <summary>
		''' Member names must equal the database column names, because _FieldEnums maps column names
		''' to these values.
		''' </summary>
		my_pk
		my_Name
		''' <summary>
		''' CUSTOM_FIELD is not a column. It appears only in _FieldEnums, which therefore holds one
		''' more entry than the other maps.
		''' </summary>
		CUSTOM_FIELD
	End Enum

	''' <summary>
	''' Defines the type of the event handler associated with the CheckFieldSecurity event.
	''' </summary>
	''' <param name="sender">A reference to this business object.</param>
	''' <param name="e">The arguments object for the event.</param>
	''' <remarks>
	''' The names of each field match the database names for each field. 
	''' </remarks>
	Public Delegate Sub CheckFieldSecurityEventHandler( _
			ByVal sender As Object, _
			ByVal e As CheckFieldSecurityEventArgs(Of GuidTestBOFieldNames))

	''' <summary>
	''' Defines the event raised when the security for a field needs to be checked.
	''' </summary>
	''' <remarks>When the event handler gets called, the event args are passed in
	''' in its strongly typed form.
	''' The names of each field match the database names for each field. 
	''' </remarks>
	Public Event CheckFieldSecurity As CheckFieldSecurityEventHandler

	''' <summary>
	''' Raises the CheckFieldSecurity event.
	''' </summary>
	''' <param name="e">The arguments to pass to the event.</param>
	''' <remarks></remarks>
	Protected Overrides Sub OnCheckFieldSecurity(ByVal e As CheckFieldSecurityEventArgsBase)
		' The cast throws InvalidCastException unless e came from CreateNewFieldSecurityEventArgs,
		' so the two must change together.
		RaiseEvent CheckFieldSecurity(Me, CType(e, CheckFieldSecurityEventArgs(Of GuidTestBOFieldNames)))
	End Sub

	Shared Sub New()
		' Shared field initializers run before this body. _ComponentType is therefore already set
		' when the descriptors are built.
		_PropertyDescriptors = New PropertyDescriptorDictionary(7)
		_PropertyDescriptors.Add("my_pk", New Field_my_pk_Descriptor())
		_PropertyDescriptors.Add("my_Name", New Field_my_Name_Descriptor())

		_AllFieldsList = New List(Of String)(2)
		_AllFieldsList.Add("my_pk")
		_AllFieldsList.Add("my_Name")

		' AnsiString marks my_Name as non-Unicode character data.
		_FieldDbTypes = New Dictionary(Of String, DbType)(2)
		_FieldDbTypes.Add("my_pk", DbType.Guid)
		_FieldDbTypes.Add("my_Name", DbType.AnsiString)

		' The capacity is 3 because CUSTOM_FIELD is added alongside the two columns.
		_FieldEnums = New BusinessLayerFieldEnumDictionary(3)
		_FieldEnums.Add("my_pk", GuidTestBOFieldNames.my_pk)
		_FieldEnums.Add("my_Name", GuidTestBOFieldNames.my_Name)
		_FieldEnums.Add("CUSTOM_FIELD", GuidTestBOFieldNames.CUSTOM_FIELD)

		_FieldLengths = New Dictionary(Of String, Integer)(2)
		' 16 is the size in bytes of a Guid. 250 is the maximum length of my_Name.
		_FieldLengths.Add("my_pk", 16)
		_FieldLengths.Add("my_Name", 250)

		_FieldNativeDbTypes = New Dictionary(Of String, Integer)(2)
		_FieldNativeDbTypes.Add("my_pk", SqlDbType.UniqueIdentifier)
		_FieldNativeDbTypes.Add("my_Name", SqlDbType.VarChar)


		' The map is left empty, so no field carries a permission key.
		_FieldPermissionKeys = New Dictionary(Of String, String)(2)

	End Sub

	''' <summary>
	''' This flag is shared, so it is evaluated once per type, not per instance.
	''' </summary>
	Private Shared _AreCustomDescriptorsEvaluated As Boolean = False

	Protected Overrides ReadOnly Property AreCustomDescriptorsEvaluated() As Boolean
		Get
			' The getter returns the previous value and then latches the flag. The first call
			' anywhere returns False and every later call returns True.
			Dim result As Boolean = _AreCustomDescriptorsEvaluated
			_AreCustomDescriptorsEvaluated = True
			Return result
		End Get
	End Property

	''' <summary>
	''' The shared constructor assigns this field, not an initializer.
	''' </summary>
	Private Shared _PropertyDescriptors As PropertyDescriptorDictionary
	Private Shared _ComponentType As Type = GetType(GuidTestBO)

	Protected Overrides ReadOnly Property PropertyDescriptors() As PropertyDescriptorDictionary
		Get
			Return _PropertyDescriptors
		End Get
	End Property

	''' <summary>
	''' These descriptors expose each column to data binding through the typed property, not through
	''' reflection. There is one shared instance per column.
	''' </summary>
	Private Class Field_my_pk_Descriptor
		Inherits FieldPropertyDescriptor
		Private _PropertyType As Type = GetType(System.Guid)
		Public Sub New()
			MyBase.New("my_pk")
		End Sub
		Public Overrides Function GetValue(ByVal component As Object) As Object
			Return CType(component, GuidTestBO).my_pk
		End Function
		Public Overrides Sub SetValue(ByVal component As Object, ByVal Value As Object)
			' CType from Object throws InvalidCastException when Value is not a boxed Guid.
			CType(component, GuidTestBO).my_pk = CType(Value, System.Guid)
		End Sub
		Public Overrides ReadOnly Property PropertyType() As System.Type
			Get
				Return _PropertyType
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentType() As System.Type
			Get
				' Both descriptors return the outer shared _ComponentType, so they report
				' GuidTestBO as their component.
				Return _ComponentType
			End Get
		End Property
	End Class

	Private Class Field_my_Name_Descriptor
		Inherits FieldPropertyDescriptor
		Private _PropertyType As Type = GetType(System.String)
		Public Sub New()
			MyBase.New("my_Name")
		End Sub
		Public Overrides Function GetValue(ByVal component As Object) As Object
			Return CType(component, GuidTestBO).my_Name
		End Function
		Public Overrides Sub SetValue(ByVal component As Object, ByVal Value As Object)
			' CType from Object to String throws InvalidCastException when Value is not a string.
			CType(component, GuidTestBO).my_Name = CType(Value, System.String)
		End Sub
		Public Overrides ReadOnly Property PropertyType() As System.Type
			Get
				Return _PropertyType
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentType() As System.Type
			Get
				Return _ComponentType
			End Get
		End Property
	End Class
#End Region

	''' <summary>
	''' Public constructor for the business object.
	''' </summary>
	''' <remarks>This constructor should be used to create new instances of
	''' the business object.
	''' AddHandlers() is called to connect events to any custom event handlers.
	''' </remarks>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Public Sub New()
		' InitializeComponent must run after the base constructor, because it sets a base-class
		' property.
		MyBase.New()
		InitializeComponent()
		' Every constructor path calls AddHandlers exactly once, so deserialized and
		' designer-created instances get the handlers too. A second call would attach each handler
		' twice.
		AddHandlers()
	End Sub

	''' <summary>
	''' Alternate public constructor for the business object.
	''' </summary>
	''' <param name="Container">An IContainer object.</param>
	''' <remarks>This constructor should be used if the business object
	''' is created on a designer surface.
	''' AddHandlers() is called to connect events to any custom event handlers.</remarks>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Public Sub New(ByVal Container As System.ComponentModel.IContainer)

		' Container.Add must follow MyBase.New, because the instance has to be constructed before
		' it is registered.
		MyBase.New()

		'Required for Windows.Forms Class Composition Designer support
		Container.Add(Me)

		InitializeComponent()
		AddHandlers()
	End Sub

	''' <summary>
	''' Protected constructor for the business object.
	''' </summary>
	''' <param name="info">The serialization information object.</param>
	''' <param name="context">The streaming context.</param>
	''' <remarks>This constructor is used by the .NET serialization engine.
	''' AddHandlers() is called to connect events to any custom event handlers.</remarks>
	Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
			ByVal context As System.Runtime.Serialization.StreamingContext)

		' The base class restores the serialized state before the handlers are attached.
		MyBase.New(info, context)

		InitializeComponent()
		AddHandlers()
	End Sub

	''' <summary>
	''' Implements any handlers needed to connect events to the appropriate event handler.
	''' </summary>
	''' <remarks>This method is called by the constructors.</remarks>
	Private Sub AddHandlers()
		' The handlers are attached by AddHandler rather than Handles, so only AddHandlers wires
		' them. Removing this call silently disables key generation.
		AddHandler CheckRulesOnCurrentRow, AddressOf GuidTestBO_CheckRulesOnCurrentRow
		AddHandler SetDefaultValues, AddressOf GuidTestBO_SetDefaultValues
	End Sub

#Region " Database Access Methods "

	''' <summary>
	''' Populates the GuidTest data table with all data from the GuidTest table.
	''' </summary>
	''' <remarks>The data table is always populated using typed data access methods.
	''' Each row is set so that no fields are dirty.</remarks>
	Public Sub FillAll()
		' The table name is written into the query and must match TableName.
		FillDataTable("SELECT * FROM GuidTest")
	End Sub

#End Region

#Region " Business Rules "

	''' <summary>
	''' This handler adds no broken rules, so it never fails a row.
	''' </summary>
	Private Sub GuidTestBO_CheckRulesOnCurrentRow(ByVal e As MicroFour.StrataFrame.Business.CheckRulesEventArgs)

	End Sub

#End Region

	''' <summary>
	''' PrimaryKeyIsAutoIncremented is False, so the database supplies no key. Each new row gets its
	''' key here, on the client.
	''' </summary>
	Private Sub GuidTestBO_SetDefaultValues()
		' Guid.NewGuid returns a new value on each call, so every new row receives a distinct key
		' before it is saved.
		Me.my_pk = Guid.NewGuid
	End Sub

End Class
