Imports iTextSharp.text.pdf

Public Class Job08_FlattenAndUsageRightsTests

    <Fact>
    Public Sub FlattensAllOrOnlyTheListedFields()
        Dim pdf = TestForms.FormBytes("Name", "City")
        Dim doc As New FDFDoc_Class()

        ' With no list of names, every field is flattened.
        Assert.Equal(0, TestForms.FieldCount(doc.PDFFlatten2Buf(pdf)))
        ' A list of names flattens only those fields: Name goes, and City stays as the only field.
        Dim partly = doc.PDFFlatten2Buf(pdf, New String() {"Name"})
        Dim fields = New PdfReader(partly).AcroFields.Fields.Keys
        Assert.Equal(New String() {"City"}, fields.ToArray())

        Dim outFile = TestForms.TempPath(".pdf")
        Assert.True(doc.PDFFlatten2File(pdf, outFile))
        Assert.Equal(0, TestForms.FieldCount(File.ReadAllBytes(outFile)))
        Dim stream = doc.PDFFlatten2Stream(pdf, New String() {"City"})
        Dim ms As New MemoryStream()
        ' The test rewinds the stream itself, because CopyTo copies from the current position.
        stream.Position = 0
        stream.CopyTo(ms)
        Assert.Equal(New String() {"Name"}, New PdfReader(ms.ToArray()).AcroFields.Fields.Keys.ToArray())
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub TellsAndRemovesUsageRights()
        ' Builds a copy whose catalog holds a Perms dictionary with a UR3 entry, which is the
        ' marker HasUsageRights_PDF is expected to find.
        Dim reader As New PdfReader(TestForms.FormBytes("Name"))
        Dim withRights As Byte()
        Using ms As New MemoryStream()
            Dim stamper As New PdfStamper(reader, ms)
            Dim perms As New PdfDictionary()
            perms.Put(New PdfName("UR3"), New PdfDictionary())
            ' The catalog is changed through the reader before stamper.Close, and Close writes
            ' that change into ms.
            reader.Catalog.Put(PdfName.Perms, perms)
            stamper.Close()
            withRights = ms.ToArray()
        End Using
        Dim doc As New FDFDoc_Class()

        Assert.True(doc.HasUsageRights_PDF(withRights))
        Assert.False(doc.HasUsageRights_PDF(TestForms.FormBytes("Name")))
        Dim removed = doc.RemoveUsageRights_PDF(withRights)
        Assert.False(doc.HasUsageRights_PDF(removed))
        ' Removing the usage rights keeps the form's single field.
        Assert.Equal(1, TestForms.FieldCount(removed))
    End Sub

End Class
