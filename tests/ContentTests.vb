' Building a record and converting values: no database is involved.
Public Class ContentTests

	<Fact>
	Public Sub CreateContentObject_UpperCasesNamesAndAddsGuid()
		Dim objContent As New Content()
		' Names become upper-case and are looked up ignoring case. Values are turned into strings,
		' so 12 gives "12". The string flag comes from the third array.
		Assert.True(objContent.CreateContentObject("S1", "custaddr", "Customer_ID", "C1", _
			New Object() {"Customer_ID", "Street"}, New Object() {"C1", 12}, New Object() {True, False}, Nothing))

		Assert.Equal("CUSTADDR", objContent.TableName)
		Assert.Equal("STREET", objContent("street").FieldName)
		Assert.Equal("12", objContent.Fields("Street").FieldValue)
		Assert.False(objContent("STREET").IsStringField)
		' A GUID field with a fresh GUID is added because the key field here is not GUID.
		Assert.True(Guid.TryParse(objContent("guid").FieldValue, Nothing))
		Assert.Null(objContent("SERVER_OID"))
	End Sub

	<Fact>
	Public Sub CreateContentObject_ProductGetsOidFieldsAndGuidKeyGetsNoGuid()
		Dim objContent As New Content()
		objContent.CreateContentObject("S1", "Product", "GUID", "G1", New Object() {"Name"}, New Object() {"N"}, New Object() {True}, Nothing)

		' With GUID as the key, no GUID field is added. PRODUCT gets empty OID and SERVER_OID
		' fields and an ID field flagged as a string.
		Assert.Null(objContent("GUID"))
		Assert.Equal("", objContent("SERVER_OID").FieldValue)
		Assert.Equal("", objContent("OID").FieldValue)
		Assert.True(objContent("ID").IsStringField)
	End Sub

	<Fact>
	Public Sub CreateContentObject_RefusesMissingArrayAndRepeatedName()
		' A missing values array gives False. Names differing only in case throw, because both
		' become the same upper-case name.
		Assert.False(New Content().CreateContentObject("S1", "T", "A", "1", New Object() {"A"}, Nothing, New Object() {True}, Nothing))
		Assert.ThrowsAny(Of ArgumentException)(Function() New Content().CreateContentObject("S1", "T", "A", "1", _
			New Object() {"A", "a"}, New Object() {"1", "2"}, New Object() {True, True}, Nothing))
	End Sub

	<Fact>
	Public Sub GetValueStringAndFieldValue_FollowTheEmptyRules()
		Assert.Equal("NULL", LiveServerADO.GetValueString(Nothing))
		Assert.Equal("NULL", LiveServerADO.GetValueString(DBNull.Value))
		' GetValueString trims before quoting, so blank text gives an empty literal and " O'Neil "
		' gives 'O''Neil'. FieldValue keeps the spaces and turns DBNull into "".
		Assert.Equal("''", LiveServerADO.GetValueString("  "))
		Assert.Equal("'O''Neil'", LiveServerADO.GetValueString(" O'Neil "))
		Assert.Equal("", LiveServerADO.FieldValue(DBNull.Value))
		Assert.Equal(" 7 ", LiveServerADO.FieldValue(" 7 "))
	End Sub

	<Fact>
	Public Sub LiveDtoSAndLiveStoD_RoundTrip()
		Dim datValue As New DateTime(2026, 3, 4, 17, 5, 9)
		' Dates are written as yyyyMMddHHmmss: 2026-03-04 17:05:09 gives 20260304170509.
		Assert.Equal("20260304170509", LiveServerADO.LiveDtoS(datValue))
		Assert.Equal(datValue, LiveServerADO.LiveStoD("20260304170509"))
		' A culture that writes the day first reads the text the same way.
		Dim objCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
		Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
		Assert.Equal(datValue, LiveServerADO.LiveStoD("20260304170509"))
		' The thread's culture is put back so later tests on this thread see the one they started
		' with.
		Threading.Thread.CurrentThread.CurrentCulture = objCulture
	End Sub

End Class
