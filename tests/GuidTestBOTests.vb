' Runs GuidTestBO against the PostgreSQL server that ROWGUIDSAMPLE_DB names.
Imports MicroFour.StrataFrame.DataAccess
Imports Npgsql
Imports RowGuidSample
Imports Xunit

''' <summary>
''' Runs GuidTestBO against the PostgreSQL database that ROWGUIDSAMPLE_DB names and compares what it
''' loads and saves with rows read directly through Npgsql. xUnit builds a new instance for each
''' test, so the constructor sets DataSource before every test here. The other test classes call
''' UseDatabase and ReadTable for the same purpose.
''' </summary>
Public Class GuidTestBOTests

	''' <summary>
	''' Read once and shared by UseDatabase, ReadTable and the direct insert below.
	''' </summary>
	Private Shared ReadOnly ConnectionString As String = Environment.GetEnvironmentVariable("ROWGUIDSAMPLE_DB")

	Public Sub New()
		UseDatabase()
	End Sub

	''' <summary>
	''' Points every business object at the test database.
	''' </summary>
	Friend Shared Sub UseDatabase()
		' DataSource keeps these in shared properties, so this setting reaches every business
		' object in the process.
		DataSource.Factory = NpgsqlFactory.Instance
		DataSource.ConnectionString = ConnectionString
	End Sub

	''' <summary>
	''' Reads every row of GuidTest straight from the database.
	''' </summary>
	Friend Shared Function ReadTable() As Dictionary(Of Guid, String)
		Dim rows As New Dictionary(Of Guid, String)
		Using cn As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand("SELECT my_pk, my_Name FROM GuidTest", cn)
			cn.Open()
			Using reader As NpgsqlDataReader = cmd.ExecuteReader()
				While reader.Read()
					' Column 0 is read as a Guid and column 1 as a string, in the order of the
					' SELECT.
					rows.Add(reader.GetGuid(0), reader.GetString(1))
				End While
			End Using
		End Using
		Return rows
	End Function

	<Fact>
	Public Sub FillAllHoldsEveryRow()
		Dim key As Guid = Guid.NewGuid()
		' The row is written outside GuidTestBO, so FillAll has to read it back from the database.
		Using cn As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand("INSERT INTO GuidTest VALUES (@key, 'loaded')", cn)
			cmd.Parameters.AddWithValue("key", key)
			cn.Open()
			cmd.ExecuteNonQuery()
		End Using

		Dim bo As New GuidTestBO()
		bo.FillAll()
		Dim rows As New Dictionary(Of Guid, String)
		For i As Integer = 0 To bo.Count - 1
			bo.CurrentRowIndex = i
			rows.Add(bo.my_pk, bo.my_Name)
		Next
		' The object must hold exactly the rows the table holds, including rows that other tests
		' wrote.
		Assert.Equal(ReadTable(), rows)
		Assert.Equal("loaded", rows(key))
	End Sub

	<Fact>
	Public Sub AddGivesEachNewRowItsOwnKey()
		Dim bo As New GuidTestBO()
		bo.Add()
		Dim first As Guid = bo.my_pk
		Assert.Equal("", bo.my_Name)

		' FillAll replaces the table and drops the first unsaved row, which is why its key was
		' kept in first.
		bo.FillAll()
		bo.Add()
		' Add appends after the loaded rows and makes the new row current.
		Assert.Equal(bo.Count - 1, bo.CurrentRowIndex)
		Assert.NotEqual(Guid.Empty, first)
		Assert.NotEqual(Guid.Empty, bo.my_pk)
		Assert.NotEqual(first, bo.my_pk)
	End Sub

	<Fact>
	Public Sub SaveInsertsNewRowsOnceAndUpdatesChangedRows()
		Dim bo As New GuidTestBO()
		bo.Add()
		bo.my_Name = "new"
		' Save calls AcceptChanges after writing, so the row moves from Added to Unchanged and the
		' next Save selects no rows.
		Assert.True(bo.Save())
		' The saved row was accepted: a second insert would break the primary key.
		Assert.True(bo.Save())
		Assert.Equal("new", ReadTable()(bo.my_pk))

		' The change makes the row Modified, so Save builds an UPDATE keyed by the primary key
		' fields.
		bo.my_Name = "changed"
		Assert.True(bo.Save())
		Assert.Equal("changed", ReadTable()(bo.my_pk))
	End Sub

End Class
