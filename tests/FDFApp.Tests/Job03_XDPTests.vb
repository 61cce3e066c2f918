''' <summary>
''' Tests the XDP side of FDFDoc_Class: forms and nested subforms, fields placed by form name or by
''' a parent path, value lookups, base64 image fields, and the XML that FDFSavetoStr writes. The
''' saved text is loaded into an XmlDocument and read with XPath, so these tests check element
''' nesting rather than exact spacing. Form levels are slash-joined paths such as "form1/lot".
''' </summary>
Public Class Job03_XDPTests

    <Fact>
    Public Sub BuildsTheXfaFormModelWithSubformsFieldsValuesAndImages()
        Dim doc As New FDFDoc_Class()
        doc.XDPAddForm("form1", "form.pdf")
        doc.XDPAddField("Name", "Ann", "form1")
        doc.XDPAddField("City", "Fargo", "form1")
        ' The parent path {"form1"} places "lot" under form1, and 348 checks the resulting level
        ' "form1/lot".
        doc.XDPAddSubForm(New String() {"form1"}, "lot", "form.pdf")
        doc.XDPAddField("Weight", "60", "lot")
        ' The ampersand and apostrophe must be escaped when written as XML. An unescaped ampersand
        ' would make LoadXml at 355 throw, and 358 checks that the text survives the round trip.
        doc.XDPSetValue("Name", "O'Brien & Co", "form1")
        ' Adding "City" again replaces its value instead of adding a second field, as the
        ' lower-case lookup at 345 shows.
        doc.XDPAddField("City", "No. 1 (heavy)", "form1")
        doc.XDPSetValue("Weight", "61", "lot")
        Dim png = New Byte() {137, 80, 78, 71, 13, 10, 26, 10, 1, 2, 3}
        doc.XDP_Add_ImageField("Logo", "form1", FDFDoc_Class.ImageFieldMime.PNG, png)

        Assert.Equal("O'Brien & Co", doc.XDPGetValue("Name", "form1"))
        Assert.Equal("No. 1 (heavy)", doc.XDPGetValue("city", "form1"))
        Assert.Equal("61", doc.XDPGetValue("Weight", "lot"))
        ' The path {"form1","lot"} resolves to form index 1, the subform, because form1 is index
        ' 0.
        Assert.Equal(1, doc.XDPFormNumber(New String() {"form1", "lot"}))
        Assert.Equal("form1/lot", doc.XDPForm("lot").FormLevel)
        Assert.Contains("Weight", doc.XDPGetFields("lot").Select(Function(f) f.FieldName))
        ' The image is stored as the base64 of the given bytes, so the test compares against
        ' Convert.ToBase64String of the same array.
        Assert.Equal(Convert.ToBase64String(png), doc.XDP_GetImageBase64("Logo", "form1"))
        Assert.Equal(FDFDoc_Class.ImageFieldMime.PNG, doc.XDP_GetImageMime("Logo", "form1"))

        Dim xdp = doc.FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False)
        Dim xml As New System.Xml.XmlDocument()
        xml.LoadXml(xdp)
        Dim ns As New System.Xml.XmlNamespaceManager(xml.NameTable)
        ' The data element lives in the XFA data namespace, so XPath needs this prefix. The form
        ' elements beneath it have no namespace.
        ns.AddNamespace("xfa", "http://www.xfa.org/schema/xfa-data/1.0/")
        Assert.Equal("O'Brien & Co", xml.SelectSingleNode("//xfa:data/form1/Name", ns).InnerText)
        Assert.Equal("No. 1 (heavy)", xml.SelectSingleNode("//xfa:data/form1/City", ns).InnerText)
        Assert.Equal("61", xml.SelectSingleNode("//xfa:data/form1/lot/Weight", ns).InnerText)
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub SubformsAddedByNameNestUnderTheCurrentFormAndAreFoundByFormName()
        Dim doc As New FDFDoc_Class()
        doc.XDPAddForm("form1", "form.pdf")

        ' A subform added by name alone nests under the form added just before it. "lot" gets
        ' index 1, then "bag" gets index 2 under "lot", which gives level "lot/bag".
        Assert.Equal(1, doc.XDPAddSubForm("lot", "form.pdf"))
        Assert.Equal(2, doc.XDPAddSubForm("bag", "form.pdf"))
        Assert.Equal("lot/bag", doc.XDPForm(2).FormLevel)
        ' Form names are matched without regard to case.
        Assert.Equal(1, doc.XDPFormNumber("LOT"))
        ' A form name that is not there sets the field in the first form, the one searched.
        doc.XDPSetValue("Weight", "60", "nope")
        Assert.Equal("60", doc.XDPGetValue("Weight", "form1"))
        Assert.Equal("60", doc.FDFGetFields("Weight")(0).FieldValue(0))
        ' The XDP text is made for the XDP data, whether or not the FDF text was made first.
        Dim fdf = doc.FDFData
        Assert.Contains("<form1>", doc.XDPData)
    End Sub

    <Fact>
    Public Sub AFieldThatCannotBeAddedLeavesTheFormsOtherFields()
        Dim doc As New FDFDoc_Class()
        doc.XDPAddForm("form1", "form.pdf")
        doc.XDPAddField("Name", "Ann", "form1")
        Dim missing As String = Nothing
        ' Passing Nothing as a multi-select value leaves the field unadded and records an error
        ' (checked at 395). The other fields of form1 and lot keep their values.
        doc.XDPAddField("Grades", missing, "form1", FDFDoc_Class.FieldType.FldMultiSelect)
        doc.XDPAddSubForm(New String() {"form1"}, "lot", "form.pdf")
        doc.XDPAddField("Weight", "60", "lot")
        doc.XDPAddField("Grades", missing, "lot", New String() {"form1"}, FDFDoc_Class.FieldType.FldMultiSelect)

        Assert.Equal("Ann", doc.XDPGetValue("Name", "form1"))
        Assert.Equal("60", doc.XDPGetValue("Weight", "lot"))
        Assert.True(doc.FDFHasErrors())
    End Sub

    <Fact>
    Public Sub ALoneFieldAndASubformAddedBeforeItsParentAreWrittenInTheirPlace()
        Dim one As New FDFDoc_Class()
        ' No form is given and none has been added, so the field is written under form1. This
        ' holds in both the XDP output and the plain XML output, whose root element is fields.
        one.XDPAddField("Name", "Ann & Bob", "")
        Dim xml As New System.Xml.XmlDocument()
        xml.LoadXml(one.FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False))
        Assert.Equal("Ann & Bob", xml.SelectSingleNode("//*[local-name()='data']/form1/Name").InnerText)
        xml.LoadXml(one.FDFSavetoStr(FDFDoc_Class.FDFType.XML, False))
        Assert.Equal("Ann & Bob", xml.SelectSingleNode("/fields/form1/Name").InnerText)

        Dim doc As New FDFDoc_Class()
        doc.XDPAddForm("form1", "form.pdf")
        doc.XDPAddField("Name", "Ann", "form1")
        ' This three-level path creates "bag" before "lot" has been added on its own. "lot" is
        ' added at 413, and the saved XML still nests bag inside lot inside form1.
        doc.XDPAddSubForm(New String() {"form1", "lot", "bag"}, "form.pdf")
        doc.XDPAddField("Weight", "60", "bag", New String() {"form1", "lot"})
        doc.XDPAddSubForm(New String() {"form1", "lot"}, "form.pdf")
        doc.XDPAddField("Lot", "7", "lot", New String() {"form1"})
        xml.LoadXml(doc.FDFSavetoStr(FDFDoc_Class.FDFType.XDP, False))
        Assert.Equal("60", xml.SelectSingleNode("//*[local-name()='data']/form1/lot/bag/Weight").InnerText)
        ' Without a form name, fields are looked up in every form.
        Assert.Equal("Ann", doc.XDPGetFields("", "Name")(0).FieldValue(0))
    End Sub

End Class
