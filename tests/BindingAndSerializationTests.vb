' Data binding and serialization of GuidTestBO; the serialized copy is saved to ROWGUIDSAMPLE_DB.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports RowGuidSample
Imports Xunit

''' <summary>
''' Checks that data binding and binary serialization of GuidTestBO both act on the current row. The
''' first test reaches my_pk and my_Name only through the descriptors that TypeDescriptor returns.
''' The second copies two unsaved rows through BinaryFormatter and then saves the copy, so it needs
''' GuidTestBOTests.UseDatabase and ROWGUIDSAMPLE_DB.
''' </summary>
Public Class BindingAndSerializationTests

	<Fact>
	Public Sub DataBindingGoesThroughTheTypedProperties()
		Dim bo As New GuidTestBO()
		bo.Add()
		bo.Add()
		Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(bo)
		' BusinessLayer implements ICustomTypeDescriptor, so GetProperties yields just the entries
		' of PropertyDescriptors and none of the component's own properties.
		Assert.Equal({"my_pk", "my_Name"}, properties.Cast(Of PropertyDescriptor)().Select(Function(p) p.Name))

		properties("my_Name").SetValue(bo, "bound")
		Assert.Equal("bound", bo.my_Name)
		Assert.Equal("bound", properties("my_Name").GetValue(bo))
		bo.CurrentRowIndex = 0
		' Row 0 was added before the bound value went to row 1, and Add fills string columns with
		' String.Empty.
		Assert.Equal("", properties("my_Name").GetValue(bo))
		Assert.Throws(Of InvalidCastException)(Sub() properties("my_pk").SetValue(bo, "not a guid"))
	End Sub

	<Fact>
	Public Sub SerializedCopyKeepsRowsAndCurrentRow()
		Dim bo As New GuidTestBO()
		bo.Add()
		bo.my_Name = "first"
		bo.Add()
		bo.my_Name = "second"
		bo.CurrentRowIndex = 0

		Dim stream As New MemoryStream()
		Dim formatter As New BinaryFormatter()
		formatter.Serialize(stream, bo)
		stream.Position = 0
		Dim copy As GuidTestBO = CType(formatter.Deserialize(stream), GuidTestBO)

		Assert.Equal(0, copy.CurrentRowIndex)
		Assert.Equal(bo.my_pk, copy.my_pk)
		Assert.Equal("first", copy.my_Name)
		' GetObjectData stores the DataTable itself, so row states survive the copy and Save will
		' insert these rows.
		Assert.Equal(DataRowState.Added, copy.CurrentRow.RowState)
		copy.CurrentRowIndex = 1
		bo.CurrentRowIndex = 1
		Assert.Equal(bo.my_pk, copy.my_pk)
		Assert.Equal("second", copy.my_Name)

		copy.Add()
		Assert.NotEqual(Guid.Empty, copy.my_pk)
		Assert.NotEqual(bo.my_pk, copy.my_pk)
		Dim added As Guid = copy.my_pk

		GuidTestBOTests.UseDatabase()
		Assert.True(copy.Save())
		Dim keys As ICollection(Of Guid) = GuidTestBOTests.ReadTable().Keys
		Assert.Contains(added, keys)
		' Both copied rows were still Added, so the copy's one Save inserted them under bo's keys.
		Assert.Contains(bo.my_pk, keys)
	End Sub

End Class
