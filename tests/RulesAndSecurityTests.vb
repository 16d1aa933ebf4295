' Broken rules and field security through GuidTestBO; Save runs against ROWGUIDSAMPLE_DB.
Imports RowGuidSample
Imports RowGuidSample.GuidTestBO
Imports Xunit

''' <summary>
''' Checks that broken rules stop Save from writing and that CheckFieldSecurity handlers decide a
''' field's permission. RuledBO breaks one rule per field on every checked row, once by enum with a
''' message and once by name with a key. The security test needs no database, since
''' GetFieldPermission hands a PermissionInfo to the handlers and returns it as they leave it.
''' </summary>
Public Class RulesAndSecurityTests

	''' <summary>
	''' A GuidTestBO whose own rules handler breaks a rule on each field.
	''' </summary>
	Private Class RuledBO
		Inherits GuidTestBO

		Public Sub New()
			' Save raises this with each new or changed row current, so AddBrokenRule records that
			' row.
			AddHandler CheckRulesOnCurrentRow, AddressOf CheckRules
		End Sub

		Private Sub CheckRules(ByVal e As MicroFour.StrataFrame.Business.CheckRulesEventArgs)
			AddBrokenRule(GuidTestBOFieldNames.my_Name, "A name is needed.")
			AddBrokenRuleByKey("my_pk", "KeyRule")
		End Sub
	End Class

	<Fact>
	Public Sub BrokenRuleMakesSaveWriteNothing()
		GuidTestBOTests.UseDatabase()
		Dim bo As New RuledBO()
		bo.Add()
		Dim key As Guid = bo.my_pk

		Assert.False(bo.Save())
		' Each Save starts from no broken rules.
		Assert.False(bo.Save())
		' Two, not four: Save clears BrokenRules before checking, so the second failure does not
		' add to the first.
		Assert.Equal(2, bo.BrokenRules.Count)
		Assert.Equal("my_Name", bo.BrokenRules(0).FieldName)
		Assert.Equal("A name is needed.", bo.BrokenRules(0).ErrorMessage)
		Assert.Equal("my_pk", bo.BrokenRules(1).FieldName)
		Assert.Equal("KeyRule", bo.BrokenRules(1).ErrorMessageKey)
		' Save restores CurrentRowIndex after checking, and the one row checked is the current
		' row.
		Assert.Same(bo.CurrentRow, bo.BrokenRules(1).Row)
		' A failed Save returns before writing and before AcceptChanges, so the row stays Added.
		Assert.Equal(DataRowState.Added, bo.CurrentRow.RowState)

		Assert.DoesNotContain(key, GuidTestBOTests.ReadTable().Keys)
	End Sub

	<Fact>
	Public Sub CheckFieldSecurityHandlerDecidesThePermission()
		Dim bo As New GuidTestBO()
		Dim seen As New List(Of GuidTestBOFieldNames)
		AddHandler bo.CheckFieldSecurity, _
			Sub(sender As Object, e As MicroFour.StrataFrame.Business.CheckFieldSecurityEventArgs(Of GuidTestBOFieldNames))
				seen.Add(e.Field)
				If e.Field = GuidTestBOFieldNames.my_Name Then e.Permission.Allowed = False
			End Sub

		' The handler overrides whatever Allowed the permission key gave my_Name; it leaves my_pk
		' as its key set it.
		Assert.False(bo.GetFieldPermission("my_Name").Allowed)
		Assert.True(bo.GetFieldPermission("my_pk").Allowed)
		' Each GetFieldPermission call reaches the handler with its own field, so seen holds the
		' fields in call order.
		Assert.Equal(GuidTestBOFieldNames.my_Name, seen(0))
		Assert.Equal(GuidTestBOFieldNames.my_pk, seen(1))
	End Sub

End Class
