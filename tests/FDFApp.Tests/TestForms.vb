Imports iTextSharp.text
Imports iTextSharp.text.pdf

' iTextSharp's first use sets up shared state; the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Builds small one-page AcroForm PDFs for the tests.</summary>
Friend Module TestForms

    ''' <summary>A page with one text field per name, stacked from the top.</summary>
    Function FormBytes(ParamArray fieldNames As String()) As Byte()
        Using ms As New MemoryStream()
            Dim doc As New Document(PageSize.A4)
            Dim writer = PdfWriter.GetInstance(doc, ms)
            doc.Open()
            doc.Add(New Paragraph("Test form"))
            Dim y As Single = 700
            For Each name In fieldNames
                Dim tf As New TextField(writer, New Rectangle(100, y, 300, y + 20), name)
                writer.AddAnnotation(tf.GetTextField())
                y -= 40
            Next
            doc.Close()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Writes the form to a new temp file and returns its path.</summary>
    Function FormFile(ParamArray fieldNames As String()) As String
        Dim path = TempPath(".pdf")
        File.WriteAllBytes(path, FormBytes(fieldNames))
        Return path
    End Function

    ''' <summary>
    ''' A page whose AcroForm has no fields, only an XFA packet: a template with form1/Name and
    ''' datasets holding Name = "old".
    ''' </summary>
    Function XfaFormFile() As String
        Dim xdp = "<?xml version=""1.0"" encoding=""UTF-8""?><xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/"">" &
            "<template xmlns=""http://www.xfa.org/schema/xfa-template/2.5/""><subform name=""form1""><field name=""Name""/></subform></template>" &
            "<xfa:datasets xmlns:xfa=""http://www.xfa.org/schema/xfa-data/1.0/""><xfa:data><form1><Name>old</Name></form1></xfa:data></xfa:datasets></xdp:xdp>"
        Dim reader As New PdfReader(FormBytes())
        Dim path = TempPath(".pdf")
        Using fs As New FileStream(path, FileMode.Create)
            Dim stamper As New PdfStamper(reader, fs)
            Dim xfaRef = stamper.Writer.AddToBody(New PdfStream(System.Text.Encoding.UTF8.GetBytes(xdp))).IndirectReference
            Dim acroForm As New PdfDictionary()
            acroForm.Put(PdfName.Fields, New PdfArray())
            acroForm.Put(New PdfName("XFA"), xfaRef)
            reader.Catalog.Put(PdfName.Acroform, acroForm)
            stamper.Close()
        End Using
        Return path
    End Function

    ''' <summary>The text of a node of the XFA data of a PDF, by its path under xfa:data.</summary>
    Function XfaValue(pdf As Byte(), dataPath As String) As String
        Dim xfa As New XfaForm(New PdfReader(pdf))
        Dim node = xfa.DatasetsNode.SelectSingleNode("*[local-name()='data']/" & dataPath)
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

    ''' <summary>A page with a text field Name and a push button Send that submits to oldUrl.</summary>
    Function SubmitFormFile(oldUrl As String) As String
        Using ms As New MemoryStream()
            Dim doc As New Document(PageSize.A4)
            Dim writer = PdfWriter.GetInstance(doc, ms)
            doc.Open()
            doc.Add(New Paragraph("Submit form"))
            writer.AddAnnotation(New TextField(writer, New Rectangle(100, 700, 300, 720), "Name").GetTextField())
            Dim button = New PushbuttonField(writer, New Rectangle(100, 650, 200, 670), "Send").Field
            button.Action = PdfAction.CreateSubmitForm(oldUrl, Nothing, 0)
            writer.AddAnnotation(button)
            doc.Close()
            Dim path = TempPath(".pdf")
            File.WriteAllBytes(path, ms.ToArray())
            Return path
        End Using
    End Function

    ''' <summary>The URL the first widget of a submit button posts to.</summary>
    Function SubmitUrl(pdf As Byte(), buttonName As String) As String
        Dim reader As New PdfReader(pdf)
        Dim widget = reader.AcroFields.GetFieldItem(buttonName).GetWidget(0)
        Dim target = PdfReader.GetPdfObject(widget.GetAsDict(PdfName.A).Get(PdfName.F))
        If target.IsDictionary() Then target = CType(target, PdfDictionary).Get(PdfName.F)
        Return target.ToString()
    End Function

    Function TempPath(ext As String) As String
        Return Path.Combine(Path.GetTempPath(), "fdfapp_" & Guid.NewGuid().ToString("N") & ext)
    End Function

    ''' <summary>The value of each field of a PDF, read back with iTextSharp.</summary>
    Function FieldValue(pdf As Byte(), name As String) As String
        Dim reader As New PdfReader(pdf)
        Return reader.AcroFields.GetField(name)
    End Function

    Function FieldCount(pdf As Byte()) As Integer
        Return New PdfReader(pdf).AcroFields.Fields.Count
    End Function

End Module
