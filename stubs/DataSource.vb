' Stand-in for the data access of the business-object framework that GuidTestBO is written against.
Imports System.Data.Common

Namespace MicroFour.StrataFrame.DataAccess

	''' <summary>
	''' The one shared place where a caller sets the database that every business object uses.
	''' </summary>
	Public NotInheritable Class DataSource

		Public Shared Property Factory As DbProviderFactory

		Public Shared Property ConnectionString As String

		Friend Shared Function OpenConnection() As DbConnection
			Dim cn As DbConnection = Factory.CreateConnection()
			cn.ConnectionString = ConnectionString
			cn.Open()
			Return cn
		End Function

	End Class

End Namespace
