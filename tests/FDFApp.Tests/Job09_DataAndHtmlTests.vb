Imports System.Data

Public Class Job09_DataAndHtmlTests

    Public Sub New()
        ' The DataSet's numbers are read and written under the current culture: pin it.
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    ''' <summary>
    ''' One row with a String Name and an Integer Weight of 60, shared by two tests.
    ''' </summary>
    Private Shared Function LotTable() As DataSet
        Dim table As New DataTable("Lots")
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Weight", GetType(Integer))
        table.Rows.Add("Ann", 60)
        Dim ds As New DataSet()
        ds.Tables.Add(table)
        Return ds
    End Function

    <Fact>
    Public Sub MovesValuesBetweenDataSetsRowsAndFormData()
        Dim ds = LotTable()
        Dim doc As New FDFDoc_Class()
        ' Name is already a field: it takes the column's value, and the next column is still set.
        doc.FDFSetValue("Name", "Bob", False, True)
        ' Returns FDF-style text with a /T /V pair for each column; the Integer 60 appears as
        ' (60).
        Dim summary = doc.FDFSetValuesFromDataSet(ds)
        Assert.Contains("/T (Weight) /V (60)", summary)
        ' The column's value replaces the Bob set earlier.
        Assert.Equal("Ann", doc.FDFGetValue("Name"))

        doc.FDFSetValue("Weight", "61", False, True)
        ' In the other direction, the field text "61" is converted into the Integer column and
        ' compared as the Integer 61.
        doc.FDFSetDataSetFromValues(ds)
        Assert.Equal(61, ds.Tables(0).Rows(0)("Weight"))

        Dim other As New FDFDoc_Class()
        ' Filling an empty document from a row creates the field and stores the value as the text
        ' "61".
        other.FDFSetValuesFromDataRow(ds.Tables(0).Rows(0))
        Assert.Equal("61", other.FDFGetValue("Weight"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
        Assert.False(other.FDFHasErrors(), other.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub EachColumnTypeTakesItsFieldsValueAndTheLaterColumnsAreStillSet()
        Dim table As New DataTable("Lots")
        ' One column per type, so each conversion is checked on its own; Name comes last to show
        ' that later columns are still set after a failure.
        For Each column In {("Level", GetType(SByte)), ("Total", GetType(Long)), ("Fee", GetType(Decimal)),
                            ("Paid", GetType(Boolean)), ("Shipped", GetType(Date)), ("Name", GetType(String))}
            table.Columns.Add(column.Item1, column.Item2)
        Next
        ' NewRow leaves every column DBNull until it is filled.
        table.Rows.Add(table.NewRow())
        Dim ds As New DataSet()
        ds.Tables.Add(table)
        Dim doc As New FDFDoc_Class()
        ' "-5" fits SByte, "5000000000" is too large for Integer and needs Long, "12.75" parses as
        ' Decimal under the invariant culture, and "" and "soon" cannot become Boolean or Date.
        For Each field In {("Level", "-5"), ("Total", "5000000000"), ("Fee", "12.75"), ("Paid", ""), ("Shipped", "soon"), ("Name", "Ann")}
            doc.FDFSetValue(field.Item1, field.Item2, False, True)
        Next

        doc.FDFSetDataSetFromValues(ds)

        Dim row = ds.Tables(0).Rows(0)
        Assert.Equal(CSByte(-5), row("Level"))
        Assert.Equal(5000000000L, row("Total"))
        Assert.Equal(12.75D, row("Fee"))
        ' Text that cannot be converted leaves the column DBNull instead of throwing.
        Assert.Equal(DBNull.Value, row("Paid"))
        Assert.Equal(DBNull.Value, row("Shipped"))
        Assert.Equal("Ann", row("Name"))
    End Sub

    <Fact>
    Public Sub WritesHtmlFormsAndReadsPostedForms()
        Dim doc As New FDFDoc_Class()
        doc.FDFSetValue("Name", "O'Brien & Bob (2)", False, True)
        Dim html = doc.FDFCreateHTMLFormFromFDF("POST", "save.aspx")
        Assert.Contains("action=""save.aspx""", html)
        Assert.Contains("name=""Name""", html)
        Assert.Contains("value=""O&#39;Brien &amp; Bob (2)""", html)
        Dim rowHtml = doc.FDFCreateHTMLFormFromDataRow(LotTable().Tables(0).Rows(0))
        Assert.Contains("60", rowHtml)

        ' TestWorkerRequest posts this URL-encoded body to a new page.
        Dim posted = New TestWorkerRequest("Name=Cy&City=Fargo&submit=Save").NewPage()
        Dim fromPost As New FDFDoc_Class()
        Assert.True(fromPost.FDFCreateFDFFromHTMLForm(posted), fromPost.FDFDocErrorsStr())
        Assert.Equal("Fargo", fromPost.FDFGetValue("City"))
        ' The posted submit button does not become a field.
        Assert.Null(fromPost.FDFGetValue("submit"))

        Dim xdp As New FDFDoc_Class()
        ' form1 names the XDP form that receives the posted values.
        Assert.True(xdp.FDFCreateXDPFromHTMLForm(New TestWorkerRequest("Name=Cy").NewPage(), Nothing, "form1"), xdp.FDFDocErrorsStr())
        Assert.Equal("Cy", xdp.XDPGetValue("Name", "form1"))
    End Sub

End Class
