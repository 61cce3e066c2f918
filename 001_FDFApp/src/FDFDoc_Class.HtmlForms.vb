' Fills the current FDF document's fields from the first row of a DataSet, reads an Excel sheet or
' named range into a DataSet through the Jet OLE DB provider, and renders HTML forms from either
' the fields of every loaded FDF document or the columns of one DataRow. The DataSet from
' GetDataFromExcel can be passed to FDFSetValuesFromDataSet, which updates or adds fields and then
' saves the document as FDF text. Both HTML builders escape names and values through the shared
' HtmlText helper. They emit table rows of text inputs, textareas or selects, then end with submit
' and reset buttons. Every public method catches its exceptions, records an internal error through
' _FDFErrors and returns Nothing instead of throwing.
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class FDFDoc_Class
    Implements IDisposable

    ''' <summary>
    ''' Reads only row 0 of table 0. Each column name is matched against the fields of the document
    ''' at index _CurFDFDoc. A matching field gets its first value replaced and is enabled. An
    ''' unmatched column is added as a new field. In both cases the field becomes an option field if
    ''' its name is in OptionNames, or a text field if not. The result is the document saved as FDF
    ''' text, which is also stored in FDFData. A table with no rows makes Rows(0) throw, so the call
    ''' ends in the error path and returns Nothing.
    ''' </summary>
    Public Function FDFSetValuesFromDataSet(ByVal Ds As DataSet, Optional ByVal OptionNames As String() = Nothing) As String
        Dim FoundOption As Boolean
        Dim ReturnStr As String
        Dim ColumnValue As String
        Dim DataType As String
        Dim FieldEnabled As Boolean
        Dim I As Integer
        Dim S As String
        Dim column As DataColumn
        Dim ColumnName As String

        ReturnStr = ""
        Try
            For Each column In Ds.Tables(0).Columns
                FoundField = False
                ColumnName = column.ColumnName & ""
                'Assume that only one row from a dataset is being passed with a known column name
                'Given that assumption, if column isn't found then just add it

                If Not IsDBNull(Ds.Tables(0).Rows(0)(ColumnName)) Then
                    ColumnValue = CStr(Ds.Tables(0).Rows(0)(ColumnName)) & ""
                Else
                    ColumnValue = ""
                End If
                ' Each column appends one line of the form name;value;type. For example, an Int32
                ' column Qty holding 3 gives "Qty;3;System.Int32".
                If Not IsNothing(column.DataType) Then
                    DataType = column.DataType.ToString & ""
                    ReturnStr &= ColumnName & ";" & ColumnValue & ";" & DataType & vbCrLf
                Else
                    DataType = "UNKNOWN"
                    ReturnStr &= ColumnName & ";" & ColumnValue & ";" & DataType & vbCrLf
                End If

                FieldEnabled = True
                If Not IsNothing(_FDF(_CurFDFDoc).struc_FDFFields) Then
                    ' This is a linear search where the first field with the same name wins
                    ' because of Exit For. Only FieldValue(0) is overwritten, so a matched field
                    ' needs a value array with at least one element. Otherwise the index fails and
                    ' the whole call returns Nothing.
                    For I = 0 To _FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                        If _FDF(_CurFDFDoc).struc_FDFFields(I).FieldName = ColumnName Then
                            _FDF(_CurFDFDoc).struc_FDFFields(I).FieldValue(0) = ColumnValue
                            _FDF(_CurFDFDoc).struc_FDFFields(I).FieldEnabled = FieldEnabled
                            ' A column counts as an option when its name equals any entry of
                            ' OptionNames. Duplicate entries change nothing.
                            If Not IsNothing(OptionNames) Then
                                For Each S In OptionNames
                                    If S = ColumnName Then
                                        FoundOption = True
                                    End If
                                Next
                            End If
                            If FoundOption = True Then
                                _FDF(_CurFDFDoc).struc_FDFFields(I).FieldType = FieldType.FldOption
                                ' The flag is cleared right after use so it does not carry over to
                                ' the next column.
                                FoundOption = False
                            Else
                                _FDF(_CurFDFDoc).struc_FDFFields(I).FieldType = FieldType.FldTextual
                            End If
                            FoundField = True
                            Exit For
                        Else
                            FoundOption = False
                        End If
                        ' FoundField is cleared after each non-matching field. The matching branch
                        ' leaves through Exit For before reaching this line, so after the loop
                        ' FoundField is True only when some field matched.
                        FoundField = False
                    Next
                End If
                ' A column with no matching field, or any column when the document has no field
                ' array yet, is appended through FDFAddField. The same option-or-text rule
                ' applies.
                If FoundField = False Then
                    If Not IsNothing(OptionNames) Then
                        For Each S In OptionNames
                            If S = ColumnName Then
                                FoundOption = True
                            End If
                        Next
                    End If
                    If FoundOption = True Then
                        FDFAddField(ColumnName, ColumnValue, FieldType.FldOption, FieldEnabled, True)
                        FoundOption = False
                    Else
                        FDFAddField(ColumnName, ColumnValue, FieldType.FldTextual, FieldEnabled, True)
                    End If
                End If
            Next
            ' Saving comes only after every column has been applied, so the returned text reflects
            ' all updated and added fields together.
            FDFData = Me.FDFSavetoStr(FDFType.FDF, True)
            Return FDFData
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetValuesFromDataSet", 1)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the workbook, selects every cell of the named sheet or range into a new DataSet, and
    ''' closes the connection. The filled table is index 0, which is the table
    ''' FDFSetValuesFromDataSet reads.
    ''' </summary>
    Public Function GetDataFromExcel(ByVal FileName As String, ByVal RangeName As String) As DataSet
        Dim ConnectionString As String
        Dim Connection As OleDb.OleDbConnection
        Dim Command As System.Data.OleDb.OleDbCommand
        Dim Adapter As System.Data.OleDb.OleDbDataAdapter
        Dim MyDataSet As DataSet

        Try
            ' The Jet 4.0 provider with Excel 8.0 extended properties reads the older binary
            ' workbook format. That provider is available only to 32-bit processes.
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & FileName & "; Extended Properties=Excel 8.0;"
            Connection = New OleDb.OleDbConnection(ConnectionString)
            Connection.Open()
            ' With Jet, a whole sheet is addressed as its name followed by a dollar sign, for
            ' example Sheet1$. A workbook-level named range is addressed by its name alone. The
            ' brackets let names with spaces or a dollar sign pass as one identifier.
            Command = New OleDb.OleDbCommand("SELECT * FROM [" & RangeName & "]", Connection) 'Put brackets around the range name
            Adapter = New OleDb.OleDbDataAdapter()
            Adapter.SelectCommand = Command
            MyDataSet = New DataSet
            ' Fill creates the result table itself, under the default name Table, because the
            ' DataSet starts empty.
            Adapter.Fill(MyDataSet)

            Connection.Close()
            Return MyDataSet

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.GetDataFromExcel", 1)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks every document in _FDF, not just the current one, so fields from all loaded documents
    ''' end up in one form. Fields with display lists become selects, and all other fields become
    ''' text inputs or textareas. The runat value is copied onto the form and every control.
    ''' </summary>
    Public Function FDFCreateHTMLFormFromFDF(Optional ByVal method As String = "POST", Optional ByVal action As String = "", Optional ByVal target As String = "_self", Optional ByVal runat As String = "server") As String
        Dim HTML As String
        Dim ColumnName As String
        Dim ColumnValue As String
        Dim ColumnField As FDFField
        Dim I As Integer
        Dim J As Integer

        HTML = ""

        Try
            HTML = "<form name=""fdfappnet"" id=""fdfappnet"" method=""" & method & """ action=""" & action & """ target=""" & target & """ runat=""" & runat & """>"
            HTML &= "<table>"

            For I = 0 To _FDF.Length - 1
                If Not IsNothing(_FDF(I).struc_FDFFields) Then
                    For Each ColumnField In _FDF(I).struc_FDFFields
                        FoundField = False
                        ColumnName = HtmlText(ColumnField.FieldName & "")
                        'Output a drop down field
                        If Not IsNothing(ColumnField.DisplayName) Or Not IsNothing(ColumnField.DisplayValue) And IsNothing(ColumnField.FieldValue) Then
                            If ColumnField.DisplayName(0).Length > 0 Then
                                HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td>"
                                HTML &= vbLf & "<select id=""" & ColumnName & """ name=""" & ColumnName & """ runat=""" & runat & """>"
                                ' With two or more display names, option values come from
                                ' DisplayValue if its length matches. Failing that, they come from
                                ' FieldValue if its length matches, and otherwise from the names
                                ' themselves. For example, names {"Yes","No"} with DisplayValue
                                ' {"Y","N"} give option value Y shown as Yes. A single display
                                ' name produces a select with no options.
                                If ColumnField.DisplayName.Length > 1 Then
                                    If ColumnField.DisplayName.Length = ColumnField.DisplayValue.Length Then
                                        'Multiple names and values
                                        For J = 0 To ColumnField.DisplayName.Length - 1
                                            HTML &= vbLf & "<option value=""" & HtmlText(ColumnField.DisplayValue(J)) & """>" & HtmlText(ColumnField.DisplayName(J)) & "</option>"
                                        Next
                                    ElseIf ColumnField.DisplayName.Length = ColumnField.FieldValue.Length Then
                                        'First name then values
                                        For J = 0 To ColumnField.DisplayName.Length - 1
                                            HTML &= vbLf & "<option value=""" & HtmlText(ColumnField.FieldValue(J)) & """>" & HtmlText(ColumnField.DisplayName(J)) & "</option>"
                                        Next
                                    ElseIf ColumnField.DisplayName.Length > 1 And (ColumnField.DisplayValue.Length <= 1 Or ColumnField.FieldValue.Length <= 1) Then
                                        'Only multiple names are present
                                        For J = 0 To ColumnField.DisplayName.Length - 1
                                            HTML &= vbLf & "<option value=""" & HtmlText(ColumnField.DisplayName(J)) & """>" & HtmlText(ColumnField.DisplayName(J)) & "</option>"
                                        Next
                                    End If
                                End If
                            Else
                                ' This branch runs when the first display name is empty. Several
                                ' field values become options, using the same length-matching
                                ' order as above. A single value falls through to the text-field
                                ' output.
                                If ColumnField.FieldValue.Length > 1 Then
                                    If ColumnField.DisplayName.Length = ColumnField.DisplayValue.Length Then
                                        'Multiple values and display values (select by value, display by display value)
                                        For J = 0 To ColumnField.DisplayName.Length - 1
                                            HTML &= vbLf & "<option value=""" & HtmlText(ColumnField.DisplayValue(J)) & """>" & HtmlText(ColumnField.DisplayName(J)) & "</option>"
                                        Next
                                    ElseIf ColumnField.DisplayName.Length = ColumnField.FieldValue.Length Then
                                        'Multiple values
                                        For J = 0 To ColumnField.DisplayName.Length - 1
                                            HTML &= vbLf & "<option value=""" & HtmlText(ColumnField.FieldValue(J)) & """>" & HtmlText(ColumnField.DisplayName(J)) & "</option>"
                                        Next
                                    ElseIf ColumnField.FieldValue.Length > 1 And (ColumnField.DisplayName.Length <= 1 Or ColumnField.DisplayValue.Length <= 1) Then
                                        'Only values are present
                                        For J = 0 To ColumnField.DisplayName.Length - 1
                                            HTML &= vbLf & "<option value=""" & HtmlText(ColumnField.FieldValue(J)) & """>" & HtmlText(ColumnField.FieldValue(J)) & "</option>"
                                        Next
                                    End If
                                Else
                                    'Output a text field
                                    If Not IsDBNull(ColumnField.FieldValue(0)) Then
                                        ColumnValue = FDFCheckCharReverse(ColumnField.FieldValue(0) & "")
                                    Else
                                        ColumnValue = ""
                                    End If
                                    ' Values longer than 255 characters use a 10-row, 50-column
                                    ' textarea. For example, a 300-character value gets a textarea
                                    ' instead of a single-line input.
                                    If ColumnValue.Length > 255 Then
                                        HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><textarea id=""" & ColumnName & """ rows=""10"" cols=""50"" name=""" & ColumnName & """ runat=""" & runat & """>" & HtmlText(ColumnValue) & "</textarea></td></tr>"
                                    Else
                                        'If contains \n or \r then use textarea
                                        If InStr(ColumnValue & "", vbLf) Or InStr(ColumnValue & "", vbCr) Or InStr(ColumnValue & "", vbCrLf) Or InStr(ColumnValue & "", Chr(13) & Chr(10)) Then
                                            HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><textarea id=""" & ColumnName & """ rows=""10"" cols=""50"" name=""" & ColumnName & """ runat=""" & runat & """>" & HtmlText(ColumnValue) & "</textarea></td></tr>"
                                        Else
                                            HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><input type=""text"" id=""" & ColumnName & """ name=""" & ColumnName & """ value=""" & HtmlText(ColumnValue) & """ runat=""" & runat & """></td></tr>"
                                        End If
                                    End If
                                End If
                            End If
                            ' Every path inside the drop-down branch, including the text-field
                            ' fallback, is followed by this closing select tag and row end.
                            HTML &= vbLf & "</select></td></tr>"
                        Else
                            'Output a text field
                            If Not IsNothing(ColumnField.FieldValue) Then
                                ColumnValue = FDFCheckCharReverse(ColumnField.FieldValue(0) & "")
                            Else
                                ColumnValue = ""
                            End If
                            ' Fields without a name produce no row at all.
                            If Not IsNothing(ColumnField.FieldName) Then
                                If ColumnValue.Length > 255 Then
                                    HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><textarea id=""" & ColumnName & """ rows=""10"" cols=""50"" name=""" & ColumnName & """ runat=""" & runat & """>" & HtmlText(ColumnValue) & "</textarea></td></tr>"
                                Else
                                    'If contains \n or \r then use textarea
                                    If InStr(ColumnValue & "", vbLf) Or InStr(ColumnValue & "", vbCr) Or InStr(ColumnValue & "", vbCrLf) Or InStr(ColumnValue & "", Chr(13) & Chr(10)) Then
                                        HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><textarea id=""" & ColumnName & """ rows=""10"" cols=""50"" name=""" & ColumnName & """ runat=""" & runat & """>" & HtmlText(ColumnValue) & "</textarea></td></tr>"
                                    Else
                                        HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><input type=""text"" id=""" & ColumnName & """ name=""" & ColumnName & """ value=""" & HtmlText(ColumnValue) & """ runat=""" & runat & """></td></tr>"
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            ' Submit and reset buttons are appended after all fields, whichever branches ran,
            ' followed by the closing table and form tags.
            HTML &= vbLf & "<tr colspan=2><td><input type=""submit"" id=""submit"" name=""submit"" value=""Submit"" runat=""" & runat & """>   <input type=""reset"" id=""reset"" name=""reset"" value=""Reset"" runat=""" & runat & """></td></tr>"
            HTML &= vbLf & "</table>"
            HTML &= vbLf & "</form>"
            Return HTML

        Catch ex As Exception

            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetValuesFromDataSet", 1)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one form row per column of the row's table. The control is chosen from the column's
    ''' data type and MaxLength, and the value comes from this row. Unlike the FDF builder, no FDF
    ''' fields are read or changed.
    ''' </summary>
    Public Function FDFCreateHTMLFormFromDataRow(ByVal Dr As DataRow, Optional ByVal method As String = "POST", Optional ByVal action As String = "", Optional ByVal target As String = "_self", Optional ByVal runat As String = "server") As String
        Dim HTML As String
        Dim column As DataColumn
        Dim ColumnName As String
        Dim ColumnValue As String
        Dim DataType As String
        HTML = ""

        Try

            HTML = "<form name=""fdfappnet"" id=""fdfappnet"" method=""" & method & """ action=""" & action & """ target=""" & target & """ runat=""" & runat & """>"
            HTML &= "<table>"

            For Each column In Dr.Table.Columns

                FoundField = False
                ColumnName = column.ColumnName & ""
                'Assume that only one row from a dataset is being passed with a known column name
                'Given that assumption, if column isn't found then just add it
                If Not IsDBNull(Dr(ColumnName)) Then
                    ' DBNull becomes an empty string. Other values are converted with CStr, so
                    ' dates and numbers appear in current-culture format.
                    ColumnValue = CStr(Dr(ColumnName)) & ""
                Else
                    ColumnValue = ""
                End If
                ' Name and value are escaped once here. Every branch below inserts them as they
                ' are, with no second escaping.
                ColumnName = HtmlText(ColumnName)
                ColumnValue = HtmlText(ColumnValue)
                ' The comparison key is the lowercased full type name. For example, a String
                ' column gives "system.string" and a Boolean column gives "system.boolean".
                DataType = column.DataType.ToString.ToLower()
                Select Case DataType
                    Case Is = "system.string"
                        ' A DataColumn's MaxLength is -1 when no limit is set. Unlimited string
                        ' columns therefore get a single-line input, while a column limited to,
                        ' say, 1000 characters gets a 20-row, 70-column textarea.
                        If column.MaxLength > 255 Then 'Use text area
                            HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><textarea id=""" & ColumnName & """ rows=""20"" cols=""70"" name=""" & ColumnName & """ runat=""" & runat & """>" & ColumnValue & "</textarea></td></tr>"
                        Else 'Use an input text field  
                            HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><input type=""text"" id=""" & ColumnName & """ name=""" & ColumnName & """ value=""" & ColumnValue & """ runat=""" & runat & """></td></tr>"
                        End If
                    Case Is = "system.char"
                        'Use an input text field  
                        HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><input type=""text"" id=""" & ColumnName & """ name=""" & ColumnName & """ value=""" & ColumnValue & """ runat=""" & runat & """></td></tr>"
                    ' CStr of True gives "True", so a true value marks the True option as
                    ' selected. An empty or DBNull value selects False. The options have no value
                    ' attributes, so the browser submits their text.
                    Case Is = "system.boolean"
                        'Use an option field with true and false options, select current value
                        HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><select id=""" & ColumnName & """ name=""" & ColumnName & """ runat=""" & runat & """>" & IIf(ColumnValue.ToLower() = "true", "<option SELECTED>True</option><option>False</option>", "<option>True</option><option SELECTED>False</option>") & "</select>" & "</td></tr>"
                    Case Is = "system.integer", "system.int16", "system.int32", "system.int64", "system.long", "system.single", "system.byte", "system.bit", "system.short", "system.decimal", "system.double"
                        'Use an input text field  
                        HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><input type=""text"" id=""" & ColumnName & """ name=""" & ColumnName & """ value=""" & ColumnValue & """ runat=""" & runat & """></td></tr>"
                    ' A file input cannot be given a value, so the current contents of the column
                    ' are not shown.
                    Case Is = "system.binary"
                        'Create a file upload field
                        HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><input type=""file"" id=""" & ColumnName & """ name=""" & ColumnName & """ runat=""" & runat & """></td></tr>"
                    ' Date and time values appear as plain text inputs holding the
                    ' culture-formatted CStr output.
                    Case Is = "system.datetime", "system.date", "system.time"
                        'Create datetime, date or time input fields
                        HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><input type=""text"" id=""" & ColumnName & """ name=""" & ColumnName & """ value=""" & ColumnValue & """ runat=""" & runat & """></td></tr>"
                    ' Any type not listed above follows the same MaxLength rule as strings.
                    Case Else
                        'Use an input text field with value
                        If column.MaxLength > 255 Then 'Use text area
                            HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><textarea id=""" & ColumnName & """ rows=""20"" cols=""70"" name=""" & ColumnName & """ runat=""" & runat & """>" & ColumnValue & "</textarea></td></tr>"
                        Else 'Use an input text field  
                            HTML &= vbLf & "<tr><td>" & ColumnName & "</td><td><input type=""text"" id=""" & ColumnName & """ name=""" & ColumnName & """ value=""" & ColumnValue & """ runat=""" & runat & """></td></tr>"
                        End If
                End Select
            Next
            HTML &= vbLf & "<tr colspan=2><td><input type=""submit"" id=""submit"" name=""submit"" value=""Submit"" runat=""" & runat & """>   <input type=""reset"" id=""reset"" name=""reset"" value=""Reset"" runat=""" & runat & """></td></tr>"
            HTML &= vbLf & "</table>"
            HTML &= vbLf & "</form>"
            Return HTML
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetValuesFromDataSet", 1)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Shared by both HTML builders for text placed between tags and inside double-quoted
    ''' attributes. The single quote is escaped as well, so the output also fits single-quoted
    ''' attributes.
    ''' </summary>
    Private Shared Function HtmlText(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        ' The ampersand is replaced first so the entities added by the later replacements are not
        ' escaped twice; for example "<a&b>" becomes "&lt;a&amp;b&gt;". Nothing gives an empty
        ' string.
        Return Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
    End Function

End Class
