''' <summary>
''' Checks how errors are recorded. A field lookup on a document with no fields fails inside the
''' class and adds one entry with type, number and module instead of throwing. FDFDocErrorsStr
''' formats the entries as plain text, or with True as HTML using &lt;br&gt; breaks. ResetErrors
''' then empties the list, leaving only the header.
''' </summary>
Public Class Job13_ErrorTests

    <Fact>
    Public Sub AFailingCallIsRecordedReportedAndReset()
        Dim doc As New FDFDoc_Class()
        Assert.False(doc.FDFHasErrors())

        ' A document with no fields: the lookup fails inside its Try and is recorded, not thrown.
        Dim slots = doc.FDFGetFields("Name")
        Assert.Single(slots)
        Assert.True(doc.FDFHasErrors())
        Dim err = doc.FDFDocErrors.Err_Array.Single()
        Assert.Equal("FDFErcFieldNotFound", err.FDFError_Type)
        Assert.Equal(5, err.FDFError_Number)
        Assert.Equal("FDFDoc.FDFGetFields", err.FDFError_Module)

        Dim text = doc.FDFDocErrorsStr()
        Assert.StartsWith(vbCrLf & "FDFDoc Errors:", text)
        Assert.Contains(vbTab & "Module: " & err.FDFError_Module & vbCrLf, text)
        Assert.Contains("<br>" & vbTab & "Error: FDFErcFieldNotFound<br>", doc.FDFDocErrorsStr(True))

        doc.ResetErrors()
        Assert.False(doc.FDFHasErrors())
        Assert.Equal(vbCrLf & "FDFDoc Errors:", doc.FDFDocErrorsStr())
    End Sub

End Class
