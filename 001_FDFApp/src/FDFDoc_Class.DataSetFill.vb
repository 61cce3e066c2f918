' Two members of the FDF document class move data between form fields and other structures, and
' both work on the document that _CurFDFDoc selects in _FDF. FDFSetOpt makes a named field into an
' option field with paired values and display names. When it finds no match, or skips the search,
' it passes the data to FDFAddOptField. FDFSetDataSetFromValues goes the other way: it reads each
' field's text through FDFGetValue, converts it to the column's type and writes it into one row of
' the DataSet's first table. Both catch every exception and record it through
' _FDFErrors.FDFAddError.
#Region "Imports statements"
Option Strict Off
Option Explicit On
Imports System
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Runtime.InteropServices
#End Region 'Imports statements

Partial Public Class FDFDoc_Class



#Region "Fieldsetting"

    ''' <summary>
    ''' Set search field properties to OptionsField.
    ''' If the field is not found, the new
    ''' OptionsField will be created.
    ''' </summary>
    ''' <param name="FieldName">Field name.</param>
    ''' <param name="DisplayName">Values to display in control.</param>
    ''' <param name="FieldEnabled">To set field enable or disable(enable default)</param>
    Public Sub FDFSetOpt(ByVal FieldName As String, Optional ByVal FieldValue() As String = Nothing, Optional ByVal DisplayName() As String = Nothing, Optional ByVal FieldEnabled As Boolean = True)

        'Declaration
        Dim i As Integer
        ' Only a successful match sets this, and that path leaves the Sub at once, so the check
        ' below sees False whenever it runs.
        Dim LV_FoundField As Boolean = False
        Try
            'Check for exist data
            If DisplayName Is Nothing Or FieldValue Is Nothing Then Exit Sub
            ' A Nothing FieldName throws here, and the Catch logs it instead of adding a field. An
            ' empty name falls back to the first display name, so FDFSetOpt("", {"1"}, {"One"})
            ' looks for a field named One.
            If FieldName.Length > 0 Then
                FieldName = FieldName & ""
            Else
                ' An empty DisplayName array throws here and ends in the Catch.
                FieldName = DisplayName(0) & ""
            End If
            If FieldValue Is Nothing And FieldName = "" Then Exit Sub
            'Get Field Value
            If _FDF(_CurFDFDoc).struc_FDFActions Is Nothing And Not (_FDF(_CurFDFDoc).struc_FDFFields Is Nothing) Then
                ' The loop runs only when the document has no actions and does have a fields
                ' array. Otherwise control drops straight to FDFAddOptField, even if a field of
                ' that name exists.
                For i = 0 To _FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    ' Names are compared with =, which is case-sensitive under the default Option
                    ' Compare Binary.
                    If _FDF(_CurFDFDoc).struc_FDFFields(i).FieldName = FieldName Then
                        ' The first matching field is updated, whether or not it already holds
                        ' choices.
                        ' Values and names must pair one to one. A length mismatch leaves the
                        ' field unchanged and logs no error.
                        If FieldValue.Length <> DisplayName.Length Then Exit Sub
                        ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(i).DisplayValue(DisplayName.Length - 1)
                        ReDim Preserve _FDF(_CurFDFDoc).struc_FDFFields(i).DisplayName(DisplayName.Length - 1)
                        ' These assignments replace the arrays that were just resized, so the
                        ' field now refers to the caller's FieldValue and DisplayName arrays.
                        ' Later changes the caller makes to those arrays show up in the field.
                        _FDF(_CurFDFDoc).struc_FDFFields(i).DisplayValue = FieldValue
                        _FDF(_CurFDFDoc).struc_FDFFields(i).DisplayName = DisplayName
                        _FDF(_CurFDFDoc).struc_FDFFields(i).FieldEnabled = FieldEnabled
                        ' Setting the type to FldOption turns an existing field of any earlier
                        ' type into an option field.
                        _FDF(_CurFDFDoc).struc_FDFFields(i).FieldType = FieldType.FldOption
                        LV_FoundField = True
                        Exit Sub
                    End If
                Next
            End If
            'Field is not found
            If LV_FoundField = False Then
                ' This is reached when no matching field was found or the search was skipped.
                FDFAddOptField(FieldName, FieldValue, DisplayName, FieldEnabled)
            End If
        Catch ex As Exception
            ' Every exception here is logged with the field-not-found code and the source label
            ' FDFDoc.FDFSetValue, whatever actually failed.
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " & ex.Message, "FDFDoc.FDFSetValue", 1)
        End Try

    End Sub

#End Region

    ' Install FDF record set to Dse From pdf form
    '--------------------------------------------------------------------
    Public Function FDFSetDataSetFromValues(ByVal Ds As DataSet, Optional ByVal Row_Number As Integer = 0) As DataSet
        ' Fills one existing row of Ds.Tables(0) in place from the current document's field
        ' values. The caller must create the row at Row_Number beforehand, because nothing here
        ' adds rows.
        Try


            Dim LV_Type As String
            Dim LV_ColName As String
            Dim eColumn As DataColumn
            Dim LV_Fld() As FDFField
            Dim LV_Bool As Boolean

            ' Columns are matched to fields by column name. A column with no matching field, or
            ' whose first match is disabled, is left untouched.
            For Each eColumn In Ds.Tables(0).Columns
                FoundField = False
                LV_ColName = eColumn.ColumnName & ""


                ' Auto-increment columns are skipped, so generated keys are never overwritten by
                ' form text.
                If (Not _FDF(_CurFDFDoc).struc_FDFFields Is Nothing) And Not (eColumn.AutoIncrement) Then
                    ' A negative Row_Number passes this test, fails on the row lookup and ends the
                    ' whole loop through the Catch. A number at or past the row count leaves every
                    ' column unchanged.
                    If (Not eColumn.DataType Is Nothing) And Row_Number < Ds.Tables(0).Rows.Count Then

                        ' Only the first returned field's FieldEnabled decides whether the column
                        ' is filled. Each later read of the text calls FDFGetValue again.
                        LV_Fld = FDFGetFields(LV_ColName)
                        If Not (LV_Fld Is Nothing) AndAlso LV_Fld(0).FieldEnabled Then

                            ' The type name is lowercased so that plain string comparison works;
                            ' an Int32 column gives system.int32. A type that matches no branch,
                            ' such as System.Guid, leaves the cell as it was.
                            LV_Type = LCase(eColumn.DataType.ToString & "")
                            If LV_Type = "system.dbnull" Then
                                Ds.Tables(0).Rows(Row_Number)(LV_ColName) = FDFGetValue(LV_ColName, False) & ""
                            ElseIf LV_Type = "system.sbyte" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' Non-numeric text stores 0, not null. Values outside -128 to 127
                                    ' overflow CSByte and end the loop through the Catch.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CSByte(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0) + 0)
                                End If
                            ElseIf LV_Type = "system.empty" Then
                                Ds.Tables(0).Rows(Row_Number)(LV_ColName) = FDFGetValue(LV_ColName, False) & ""
                            ElseIf LV_Type = "system.object" Then
                                ' Unlike the string branches, this stores the returned value as
                                ' is, without appending an empty string.
                                Ds.Tables(0).Rows(Row_Number)(LV_ColName) = FDFGetValue(LV_ColName, False)
                            ElseIf LV_Type = "system.string" Then
                                ' Appending an empty string turns a Nothing result into an empty
                                ' string, so a blank field gives an empty value here rather than
                                ' null.
                                Ds.Tables(0).Rows(Row_Number)(LV_ColName) = FDFGetValue(LV_ColName, False) & ""
                            ElseIf LV_Type = "system.char" Then
                                Ds.Tables(0).Rows(Row_Number)(LV_ColName) = FDFGetValue(LV_ColName, False) & ""
                            ElseIf LV_Type = "system.character" Then
                                Ds.Tables(0).Rows(Row_Number)(LV_ColName) = FDFGetValue(LV_ColName, False) & ""
                            ElseIf LV_Type = "system.boolean" Then
                                ' Empty text stores null and other non-Boolean text stores False.
                                ' Adding 0 turns True into -1 and False into 0 before the cell
                                ' stores it.
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                ElseIf Boolean.TryParse(FDFGetValue(LV_ColName, False), LV_Bool) Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = LV_Bool + 0
                                Else
                                    ' Numeric text goes through CBool, so "5" stores -1 and "0"
                                    ' stores 0.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CBool(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0)) + 0
                                End If
                            ElseIf LV_Type = "system.datetime" Then
                                ' This branch tests with IsDate, so any text that is not a date
                                ' stores null, not only empty text.
                                If Not IsDate(FDFGetValue(LV_ColName, False)) Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CDate(IIf(IsDate(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0))
                                End If
                            ElseIf LV_Type = "system.date" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CDate(IIf(IsDate(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0))
                                End If
                            ElseIf LV_Type = "system.time" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CDate(IIf(IsDate(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0))
                                End If
                            ElseIf LV_Type = "system.single" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' IIf returns an Object. With Option Strict Off, adding 0 to
                                    ' numeric text makes it a Double, which CSng then narrows.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CSng(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0) + 0)
                                End If
                            ElseIf LV_Type = "system.byte" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' Text such as "-1" or "300" overflows CByte and ends the loop
                                    ' through the Catch. Halves round to even, so "2.5" stores 2.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CByte(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0) + 0)
                                End If
                            ElseIf LV_Type = "system.double" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CDbl(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0) + 0)
                                End If
                            ElseIf LV_Type = "system.int16" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' CInt rounds halves to even, so "12.5" gives 12 and "13.5"
                                    ' gives 14 before the value reaches the Int16 column.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CInt(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0) + 0)
                                End If
                            ElseIf LV_Type = "system.int32" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' Text beyond the Int32 range overflows CInt and ends the loop
                                    ' through the Catch. "12.75" stores 13.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CInt(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0) + 0)
                                End If

                            ElseIf LV_Type = "system.int64" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' CLng limits this column to the Int64 range. Larger values
                                    ' overflow and end the loop through the Catch.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CLng(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0))
                                End If
                            ElseIf LV_Type = "system.uint16" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' UInt16 columns also go through CInt, so negative text is not
                                    ' rejected by the conversion itself.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CInt(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0) + 0)
                                End If
                            ElseIf LV_Type = "system.uint32" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' Negative text overflows CUInt and ends the loop through the
                                    ' Catch. Fractional text is rounded to even, so "7.5" stores
                                    ' 8.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CUInt(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0))
                                End If
                            ElseIf LV_Type = "system.uint64" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' Negative text, or text above the UInt64 range, overflows
                                    ' CULng and ends the loop through the Catch.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CULng(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0))
                                End If
                            ElseIf LV_Type = "system.decimal" Then
                                If FDFGetValue(LV_ColName, False) = "" Then
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = System.DBNull.Value
                                Else
                                    ' The value keeps its fractional part, so "12.75" stores
                                    ' 12.75.
                                    Ds.Tables(0).Rows(Row_Number)(LV_ColName) = CDec(IIf(IsNumeric(FDFGetValue(LV_ColName, False)), FDFGetValue(LV_ColName, False), 0))
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The returned object is Ds itself, changed in place.
            Return Ds
        Catch ex As Exception
            ' A failure partway through keeps the cells already written and leaves later columns
            ' unset. It is logged under the internal-error code.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetValuesFromDataSet", 1)
            ' Ds is returned on failure too, so only the error list tells a partial fill apart
            ' from a complete one.
            Return Ds
        End Try

    End Function


End Class 'FDF
