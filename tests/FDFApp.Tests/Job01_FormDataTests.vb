''' <summary>
''' Builds FDF form data in memory with FDFDoc_Class and reads it back: single and multiple values,
''' option fields with display names, field order, lookups that ignore case, and the rules for
''' replacing a field. Each test starts from a new document, so the tests share no state.
''' </summary>
Public Class Job01_FormDataTests

    <Fact>
    Public Sub BuildsEditsAndReadsBackFormData()
        Dim doc = New FDFApp_Class().FDFCreate()
        ' "Name" is set here and again at 224. The later call changes the existing field instead
        ' of adding a new one, which is why the count at 237 is 5.
        doc.FDFSetValue("Name", "Ann", False, True)
        doc.FDFAddField("City", "Fargo (West)")
        doc.FDFSetValues("Grains", New String() {"Wheat", "Corn", "Oats"})
        doc.FDFAddOptField("Agree", "Yes")
        doc.FDFSetOpt("Size", "L", "Large")
        doc.FDFSetValue("Name", "Bob", False, True)

        Assert.Equal("Bob", doc.FDFGetValue("Name"))
        ' FDFGetValues trims the value's outer brackets in what it returns, not in the field.
        Assert.Equal(New String() {"Fargo (West"}, doc.FDFGetValues("City"))
        ' A lookup by "city" in lower case finds "City". FDFGetValue returns the stored text with
        ' both brackets, unlike FDFGetValues above.
        Assert.Equal("Fargo (West)", doc.FDFGetValue("city"))
        Assert.Equal(New String() {"Wheat", "Corn", "Oats"}, doc.FDFGetValues("Grains"))
        Assert.Equal(New String() {"Wheat", "Corn", "Oats"}, doc.FDFGetFields("Grains")(0).FieldValue)
        Assert.Equal("Yes", doc.FDFGetFields("Agree")(0).DisplayValue(0))
        Assert.Equal("Large", doc.FDFGetFields("Size")(0).DisplayName(0))
        ' An empty name returns every field, in the order the fields were first added.
        Assert.Equal(New String() {"Name", "City", "Grains", "Agree", "Size"}, doc.FDFGetFields("").Select(Function(f) f.FieldName).ToArray())
        Assert.Equal("City", doc.FDFNextFieldName("Name"))
        ' The last field has no next field, so an empty string comes back.
        Assert.Equal("", doc.FDFNextFieldName("Size"))
        Assert.Equal(5, doc.FDFFieldCount())
        Assert.False(doc.FDFHasErrors())
    End Sub

    <Fact>
    Public Sub SetValueUpdatesFirstMatchOnlyAndAddFieldReplacesIgnoringCase()
        Dim doc As New FDFDoc_Class()
        doc.FDFAddField("Lot", "1")
        doc.FDFAddField("Lot", "2", FDFDoc_Class.FieldType.FldTextual, True, False)
        Assert.Equal(1, doc.FDFGetFields("").Length)

        ' A name that differs only in case replaces the value of "Lot". It does not add a field,
        ' so the count stays at one.
        doc.FDFAddField("LOT", "3")
        Assert.Equal(New String() {"3"}, doc.FDFGetValues("Lot"))
        Assert.Equal(1, doc.FDFGetFields("").Length)

        Dim fields = doc.FDFGetFields("")
        ' The array from FDFGetFields is grown to two entries and assigned back. This gives the
        ' document two fields with the same name, which the add methods never produce.
        ReDim Preserve fields(1)
        fields(1).FieldName = "Lot"
        fields(1).FieldValue = New String() {"x"}
        fields(1).FieldType = FDFDoc_Class.FieldType.FldTextual
        doc.FDFFields = fields
        ' With duplicate names, FDFSetValue changes only the first match at index 0 and leaves the
        ' second field at "x".
        doc.FDFSetValue("Lot", "9")
        Assert.Equal("9", doc.FDFFields(0).FieldValue(0))
        Assert.Equal("x", doc.FDFFields(1).FieldValue(0))
    End Sub

    <Fact>
    Public Sub OptionsSetOnAFieldWithoutChoicesUpdateThatField()
        Dim doc As New FDFDoc_Class()
        doc.FDFAddField("Grade", "")
        ' "Grade" already exists with an empty value and no choices, so the options are attached
        ' to it instead of creating a second field.
        doc.FDFSetOpt("Grade", New String() {"1", "2"}, New String() {"One", "Two"})

        Assert.Equal(1, doc.FDFGetFields("").Length)
        Assert.Equal(New String() {"One", "Two"}, doc.FDFGetFields("Grade")(0).DisplayName)
    End Sub

End Class
