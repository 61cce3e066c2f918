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
