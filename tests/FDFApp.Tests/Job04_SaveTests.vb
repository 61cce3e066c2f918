Imports FDFType = FDFApp.FDFDoc_Class.FDFType

''' <summary>
''' Fills one document once, then checks that FDF, XFDF, XML and XDP output agree across the string,
''' buffer, stream and file routes, and that Determine_Type names each result.
''' </summary>
Public Class Job04_SaveTests

    Private Const PathValue = "C:\x (y) 'z'" & vbCrLf & "b"

    <Fact>
    Public Sub SavesEachFormatToStringBytesStreamAndFileAndTellsItsType()
        Dim d As New FDFDoc_Class()
        d.FDFSetValue("Name", "Ann", False, True)
        d.FDFSetValue("City", "Fargo", False, True)
        d.FDFSetValue("Path", PathValue, False, True)
        d.FDFSetValue("Lot", "O'Brien lot (re-grade) & Co", False, True)
        d.FDFSetValues("Grades", New String() {"No. 1", "No. 2", "Sample"})
        ' Each format is saved to a string once, and the later buffer, stream and file outputs are
        ' compared with these strings.
        Dim fdf = d.FDFSavetoStr(FDFType.FDF, False)
        Dim xfdf = d.FDFSavetoStr(FDFType.XFDF)
        Dim xml = d.FDFSavetoStr(FDFType.XML)
        Dim xdp = d.FDFSavetoStr(FDFType.XDP)

        Assert.Contains("<< /T (City) /V (Fargo)", fdf)
        ' FDF escapes backslashes, parentheses, quotes and line breaks; reading gives the plain text.
        Assert.Contains("/V (C:\\x \(y\) \'z\'\rb)", fdf)
        ' Reading back undoes the escaping, so callers get the text exactly as it was set.
        Assert.Equal(PathValue, d.FDFGetValue("Path"))
        Assert.Contains("<field name=""Name""><value>Ann</value></field>", xfdf)
        Assert.Contains("Fargo", xml)
        ' The value is stored escaped for FDF; XFDF, XML and XDP carry its plain text.
        Assert.Contains("<field name=""Lot""><value>O&apos;Brien lot (re-grade) &amp; Co</value></field>", xfdf)
        Assert.Contains("<field name=""Grades""><value>No. 1</value><value>No. 2</value><value>Sample</value></field>", xfdf)
        ' Parsing with XmlDocument instead of matching substrings shows that the XML output is
        ' well formed and that its escapes decode to the plain text.
        Dim xmlDoc As New System.Xml.XmlDocument()
        xmlDoc.LoadXml(xml)
        Assert.Equal("O'Brien lot (re-grade) & Co", xmlDoc.SelectSingleNode("/fields/form1/Lot").InnerText)
        xmlDoc.LoadXml(xdp)
        ' local-name() finds the data element whatever namespace prefix the XDP gives it.
        Assert.Equal("O'Brien lot (re-grade) & Co", xmlDoc.SelectSingleNode("//*[local-name()='data']/form1/Lot").InnerText)
        Assert.Equal(FDFType.FDF, d.Determine_Type(fdf))
        ' VB names are case-insensitive, so xFDF and XFDF are the same enum member.
        Assert.Equal(FDFType.xFDF, d.Determine_Type(xfdf))
        Assert.Equal(FDFType.XML, d.Determine_Type(xml))
        Assert.Equal(FDFType.XDP, d.Determine_Type(xdp))

        ' The UTF-8 decoding of the buffer must equal the string, so the buffer adds no extra
        ' bytes, such as a byte-order mark.
        Assert.Equal(fdf, System.Text.Encoding.UTF8.GetString(d.FDFSavetoBuf(FDFType.FDF, False)))
        ' ReadToEnd returns the whole XFDF only if the stream is returned positioned at its start.
        Using reader As New StreamReader(d.FDFSavetoStream(FDFType.XFDF))
            Assert.Equal(xfdf, reader.ReadToEnd())
        End Using
        Dim path1 = TestForms.TempPath(".xfdf")
        Assert.True(d.FDFSavetoFile(path1, FDFType.XFDF))
        Assert.Equal(xfdf, File.ReadAllText(path1))
        Dim path2 = TestForms.TempPath(".fdf")
        Assert.True(d.FDFSave(path2, FDFType.FDF, False))
        Assert.Equal(FDFType.FDF, d.Determine_Type(path2))
        ' iTextSharp's FdfReader parses the file on its own, separately from the class that wrote
        ' it.
        Dim saved As New iTextSharp.text.pdf.FdfReader(path2)
        Assert.Equal("Ann", saved.GetFieldValue("Name"))
        ' FdfReader turns the escaped \r back into a lone CR, so the CR LF comes back as CR only.
        Assert.Equal("C:\x (y) 'z'" & vbCr & "b", saved.GetFieldValue("Path"))
        ' A backslash followed by r or n must come back as literal text from a set and get, not be
        ' read as an escape.
        d.FDFSetValue("Folder", "C:\reports\new", False, True)
        Assert.Equal("C:\reports\new", d.FDFGetValue("Folder"))
        Assert.False(d.FDFHasErrors(), d.FDFDocErrorsStr())

        ' Loaded PDF data is saved byte for byte in the document's encoding.
        Dim p As New FDFDoc_Class()
        ' ISO-8859-1 gives every byte value from 0 to 255 its own character, so binary PDF bytes
        ' pass through this encoding unchanged.
        p.DefaultEncoding = System.Text.Encoding.GetEncoding("iso-8859-1")
        p.PDFData = TestForms.FormBytes("Name")
        p.FDFData = TestForms.FormFile("Name")
        Dim path3 = TestForms.TempPath(".pdf")
        Assert.True(p.FDFSave(path3))
        Assert.Equal(p.PDFData, File.ReadAllBytes(path3))
    End Sub

    <Fact>
    Public Sub DetermineTypeGoesByPrefixesAndRecordsUnknownData()
        Dim d As New FDFDoc_Class()
        Dim pdf = TestForms.FormBytes("Name")
        ' PDF detection works from a byte array and from a file path alike.
        Assert.Equal(FDFType.PDF, d.Determine_Type(pdf))
        Assert.Equal(FDFType.PDF, d.Determine_Type(TestForms.FormFile("Name")))
        ' %FDF counts only at the start.
        Assert.Equal(0, CInt(d.Determine_Type(" %FDF-1.2")))
        Assert.True(d.FDFHasErrors())
        ' The number is cast to FDFErc so that the assertion compares enum values.
        Assert.Equal(FDFErrors.FDFErc.FDFErcBadFDF, CType(d.FDFDocErrors.Err_Array(0).FDFError_Number, FDFErrors.FDFErc))
    End Sub

End Class
