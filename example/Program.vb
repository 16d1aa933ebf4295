' Adds one GuidTest row per name given on the command line, saves them, then lists every row.
Imports MicroFour.StrataFrame.DataAccess
Imports RowGuidSample

Module Program

	Sub Main(ByVal args As String())
		DataSource.Factory = Npgsql.NpgsqlFactory.Instance
		DataSource.ConnectionString = Environment.GetEnvironmentVariable("ROWGUIDSAMPLE_DB")

		Dim bo As New GuidTestBO()
		For Each name As String In args
			bo.Add()
			bo.my_Name = name
		Next
		bo.Save()

		bo.FillAll()
		For i As Integer = 0 To bo.Count - 1
			bo.CurrentRowIndex = i
			Console.WriteLine("{0}  {1}", bo.my_pk, bo.my_Name)
		Next
	End Sub

End Module
