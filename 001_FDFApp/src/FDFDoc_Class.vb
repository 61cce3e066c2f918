' Fills the AcroForm fields of PDF templates with this class's field data using iTextSharp, and
' writes each result to a file or returns it as a memory stream. The batch method works row by row
' through a DataSet table. For each row it loads the row into a fresh FDFDoc_Class, reads that
' object's fields back and sets the matching template fields on a PdfStamper. It then saves one
' file per row, named from chosen columns. The single-document merges find the template from an
' argument or from _FDF(0).FileName, can open it with an owner password and can strip usage
' rights. They pass the reader and stamper to Set_PDF_Fields_Merge, then flatten if asked and
' close the stamper with CloseStream off, so the MemoryStream stays readable and its bytes can be
' stored in PDFData. Most failures are logged to _FDFErrors and reported by return value rather
' than thrown.
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Net.Mail

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml

Partial Public Class FDFDoc_Class
    Implements System.IDisposable

    Private _PDF As PDFDoc
    Private xField As FDFField
    Private FoundField As Boolean
    Private _FDFFieldCntr As Integer


#Region " IDisposable Support "
#End Region

    Private Sub ResetActions()
        Dim I As Integer
        ' Each list is checked for Nothing first, because reading .Length on an absent array would
        ' throw. The five blocks are independent, and their order does not matter.
        If Not _FDF(_CurFDFDoc).struc_FDFActions Is Nothing Then
            For I = 0 To _FDF(_CurFDFDoc).struc_FDFActions.Length - 1
                _FDF(_CurFDFDoc).struc_FDFActions(I).Exported = False
            Next I
        End If
        If Not _FDF(_CurFDFDoc).struc_HideActions Is Nothing Then
            For I = 0 To _FDF(_CurFDFDoc).struc_HideActions.Length - 1
                _FDF(_CurFDFDoc).struc_HideActions(I).Exported = False
            Next I
        End If
        If Not _FDF(_CurFDFDoc).struc_ImportDataAction Is Nothing Then
            For I = 0 To _FDF(_CurFDFDoc).struc_ImportDataAction.Length - 1
                _FDF(_CurFDFDoc).struc_ImportDataAction(I).Exported = False
            Next I
        End If
        If Not _FDF(_CurFDFDoc).struc_NamedActions Is Nothing Then
            For I = 0 To _FDF(_CurFDFDoc).struc_NamedActions.Length - 1
                _FDF(_CurFDFDoc).struc_NamedActions(I).Exported = False
            Next I
        End If
        If Not _FDF(_CurFDFDoc).struc_XDPActions Is Nothing Then
            For I = 0 To _FDF(_CurFDFDoc).struc_XDPActions.Length - 1
                _FDF(_CurFDFDoc).struc_XDPActions(I).Exported = False
            Next I
        End If
    End Sub

    ''' <summary>
    ''' Produces one PDF file per row of a DataSet table. The template is read fresh for every row,
    ''' the row's values become fields through a new FDFDoc_Class, matching form fields are set, and
    ''' the result is written under a name built from the FileName_FieldNames columns. With
    ''' DataTableName empty the first table is used, otherwise the named one. Both branches run the
    ''' same per-row steps, and Flatten applies to every output.
    ''' </summary>
    Public Function PDFBatchMergeDataset2PDFFiles(ByVal dsData As DataSet, ByVal FileName_FieldNames() As String, ByVal BlankPDFFormPath As String _
                , Optional ByVal DataTableName As String = "", Optional ByVal Flatten As Boolean = False) As Boolean
        Dim oRow As DataRow

        ' Template path used for every row. When it is blank, it is replaced inside the loop by
        ' _FDF(0).FileName. So for a table with no rows the method returns True even if no
        ' template is known.
        Dim newPDFFile As String = BlankPDFFormPath
        Dim newPDFMemoryStream As MemoryStream
        Dim FileNameStr As String

        If DataTableName = "" Then
            Try
                ' Failures outside the per-row Try land in the outer Catch, which logs them and
                ' ends the whole batch, so later rows are not processed. These include a name
                ' column that is missing or holds DBNull for CStr, or a template that PdfReader
                ' cannot open.
                For Each oRow In dsData.Tables(0).Rows
                    ' Once newPDFFile has been filled from _FDF(0).FileName on the first row, this
                    ' test is false on later rows and the same path is reused.
                    If newPDFFile = "" Then
                        If _FDF(0).FileName = "" Then
                            Return False
                        Else
                            newPDFFile = _FDF(0).FileName & ""
                        End If
                    End If

                    ' The output name is rebuilt from scratch for each row. Each listed column
                    ' adds "_" followed by its text, in the order the names are given.
                    FileNameStr = ""
                    For Each nameColumn In FileName_FieldNames
                        FileNameStr &= "_" & CStr(oRow.Item(nameColumn))
                    Next nameColumn

                    ' Example: columns {"Last","First"} holding "Smith" and "Ann" give
                    ' "_Smith_Ann". That is trimmed to "Smith_Ann" and, after FileNameCheck,
                    ' becomes "Smith_Ann.pdf". Only outer underscores go, so an empty middle value
                    ' leaves a doubled "__", while an empty last value is simply dropped.
                    FileNameStr = FileNameStr.TrimStart("_").TrimEnd("_")
                    FileNameStr = FileNameCheck(FileNameStr)
                    FileNameStr &= ".pdf"

                    ' A new reader is built per row because a PdfStamper takes over the reader it
                    ' is given, and each row's output must start from the unfilled template.
                    Dim reader As New PdfReader( _
                        newPDFFile)
                    newPDFMemoryStream = New MemoryStream

                    Try
                        Dim Stamper_Class As PdfStamper = New PdfStamper(reader, newPDFMemoryStream)
                        Dim PDFAcroFields_Class As AcroFields = Stamper_Class.AcroFields
                        ' A new FDFDoc_Class per row keeps field values from one row from carrying
                        ' into the next. FDFGetFields("") then returns the fields just loaded from
                        ' this row.
                        Dim FDF_Class As FDFDoc_Class = New FDFDoc_Class

                        FDF_Class.FDFSetValuesFromDataRow(oRow, Nothing)
                        ' First, Try to set the field's value based upon FDF data for the specified field name
                        Dim FDFFields() As FDFApp.FDFDoc_Class.FDFField = FDF_Class.FDFGetFields("")

                        Dim dataFields As AcroFields.Item

                        ' Only FDF fields whose names exist in the template's AcroForm are
                        ' written. GetFieldItem returns Nothing for unknown names, and those
                        ' fields are skipped without any error being logged.
                        For Each AcroFormField In FDFFields
                            dataFields = PDFAcroFields_Class.GetFieldItem(AcroFormField.FieldName)
                            If dataFields Is Nothing = False Then
                                If AcroFormField.FieldName Is Nothing = False Then
                                    If AcroFormField.FieldValue Is Nothing = False Then
                                        ' When display names come without display values,
                                        ' FieldValue supplies the option export values and
                                        ' DisplayName the option texts, provided both arrays have
                                        ' the same length. This case replaces the list options but
                                        ' does not call SetField, so no value is selected.
                                        If AcroFormField.FieldValue Is Nothing = False And _
                                            AcroFormField.DisplayValue Is Nothing And _
                                            AcroFormField.DisplayName Is Nothing = False Then

                                            If AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length Then
                                                PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                            End If
                                        ElseIf AcroFormField.DisplayValue Is Nothing = False And _
                                            AcroFormField.DisplayName Is Nothing = False Then

                                            ' With equal counts of display names and display
                                            ' values, list and combo fields get their options from
                                            ' DisplayValue and DisplayName, and then the first
                                            ' FieldValue is selected. Example: a combo with
                                            ' FieldValue {"CA","NY"}, DisplayName
                                            ' {"California","New York"} and DisplayValue
                                            ' {"CA","NY"} passes every count check. It gets two
                                            ' options and the value "CA".
                                            If AcroFormField.DisplayName.Length = AcroFormField.DisplayValue.Length Then
                                                ' The option list is replaced only for list and
                                                ' combo fields, and only when FieldValue has at
                                                ' least one entry and as many entries as
                                                ' DisplayName. Text and button fields just receive
                                                ' the value below.
                                                If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                    PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.DisplayValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                End If
                                                ' Only FieldValue(0) is written, so a field carrying
                                                ' several values shows just the first one.
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                            ElseIf AcroFormField.FieldValue Is Nothing = False Then
                                                ' Here the counts of display names and display
                                                ' values differ, so options are not taken from
                                                ' DisplayValue. A single value is written directly.
                                                If AcroFormField.FieldValue.Length = 1 Then
                                                    PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0) & ""))
                                                ElseIf AcroFormField.FieldValue.Length > 0 Then
                                                    ' For several values on a list or combo field,
                                                    ' FieldValue and DisplayName serve as the option
                                                    ' pairs when their counts agree, before the first
                                                    ' value is selected.
                                                    If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                        PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                    End If
                                                    PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                                End If
                                            End If
                                        ElseIf AcroFormField.FieldValue Is Nothing = False And _
                                            AcroFormField.DisplayValue Is Nothing And _
                                            AcroFormField.DisplayName Is Nothing = False Then

                                            If AcroFormField.FieldValue.Length = AcroFormField.DisplayValue.Length Then
                                                If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                    PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                End If
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                            End If
                                        ElseIf AcroFormField.FieldValue Is Nothing = False Then
                                            ' Fallback for values that arrive without display
                                            ' names. A single value is written as is, and & ""
                                            ' turns a Nothing element into an empty string.
                                            If AcroFormField.FieldValue.Length = 1 Then
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0) & ""))
                                            ElseIf AcroFormField.FieldValue.Length > 0 Then
                                                If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                    PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                End If
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                            End If
                                        End If
                                    ElseIf AcroFormField.DisplayValue Is Nothing = False And _
                                        AcroFormField.DisplayName Is Nothing = False Then

                                        If AcroFormField.FieldValue Is Nothing = False AndAlso AcroFormField.DisplayName.Length = AcroFormField.DisplayValue.Length Then
                                            If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.DisplayValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                            End If
                                            PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                        ElseIf AcroFormField.FieldValue Is Nothing = False Then
                                            If AcroFormField.FieldValue.Length = 1 Then
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0) & ""))
                                            ElseIf AcroFormField.FieldValue.Length > 0 Then
                                                If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                    PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                End If
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        ' Flattening is set before Close because the stamper applies it while
                        ' writing the document out. True leaves the fields as fixed page content
                        ' that can no longer be edited.
                        Stamper_Class.FormFlattening = Flatten
                        ' CloseStream = False keeps newPDFMemoryStream open after the stamper
                        ' closes, so its bytes can still be read for the file write below.
                        Stamper_Class.Writer.CloseStream = False
                        Stamper_Class.Close()

                        If Not newPDFMemoryStream Is Nothing Then
                            ' FileNameStr has no folder part, so the file is created in the
                            ' process's current directory. FileMode.Create overwrites an existing
                            ' file, so two rows with the same name values leave only the later
                            ' row's output.
                            With New FileStream(FileNameStr, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                                Dim usedBytes() As Byte = GetUsedBytesOnly(newPDFMemoryStream)
                                .Write(usedBytes, 0, usedBytes.Length)
                                .Close()
                            End With
                        End If

                    Catch exc As Exception
                        ' A failure inside one row, whether in stamping, field setting or file
                        ' writing, is logged with Alert severity, and the loop moves on to the
                        ' next row.
                        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & exc.Message, "FDFDoc.PDFBatchMergeDataset2PDFFiles", FDFErrorSeverity.Alert)
                    End Try

                Next
            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFBatchMergeDataset2PDFFiles", FDFErrorSeverity.Alert)
            End Try
        Else
            Try
                ' DataTableCollection returns Nothing for an unknown table name, so reading Rows
                ' throws. The outer Catch then logs the error and ends the batch, and the method
                ' still returns True.
                For Each oRow In dsData.Tables(DataTableName).Rows
                    If newPDFFile = "" Then
                        If _FDF(0).FileName = "" Then
                            Return False
                        Else
                            newPDFFile = _FDF(0).FileName & ""
                        End If
                    End If

                    FileNameStr = ""
                    For Each nameColumn In FileName_FieldNames
                        FileNameStr &= "_" & CStr(oRow.Item(nameColumn))
                    Next nameColumn

                    FileNameStr = FileNameStr.TrimStart("_").TrimEnd("_")
                    FileNameStr = FileNameCheck(FileNameStr)
                    FileNameStr &= ".pdf"

                    Dim reader As New PdfReader( _
                        newPDFFile)
                    newPDFMemoryStream = New MemoryStream
                    Try
                        Dim Stamper_Class As PdfStamper = New PdfStamper(reader, newPDFMemoryStream)
                        Dim PDFAcroFields_Class As AcroFields = Stamper_Class.AcroFields
                        Dim FDF_Class As FDFDoc_Class = New FDFDoc_Class

                        FDF_Class.FDFSetValuesFromDataRow(oRow, Nothing)
                        ' First, Try to set the field's value based upon FDF data for the specified field name
                        Dim FDFFields() As FDFApp.FDFDoc_Class.FDFField = FDF_Class.FDFGetFields("")

                        Dim dataFields As AcroFields.Item

                        ' This field loop mirrors the first-table branch line for line, so any
                        ' change to how values and options are set must be made in both places.
                        For Each AcroFormField In FDFFields
                            dataFields = PDFAcroFields_Class.GetFieldItem(AcroFormField.FieldName)
                            If dataFields Is Nothing = False Then
                                If AcroFormField.FieldName Is Nothing = False Then
                                    If AcroFormField.FieldValue Is Nothing = False Then
                                        If AcroFormField.FieldValue Is Nothing = False And _
                                            AcroFormField.DisplayValue Is Nothing And _
                                            AcroFormField.DisplayName Is Nothing = False Then

                                            If AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length Then
                                                PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                            End If
                                        ElseIf AcroFormField.DisplayValue Is Nothing = False And _
                                            AcroFormField.DisplayName Is Nothing = False Then

                                            If AcroFormField.DisplayName.Length = AcroFormField.DisplayValue.Length Then
                                                If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                    PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.DisplayValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                End If
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                            ElseIf AcroFormField.FieldValue Is Nothing = False Then
                                                If AcroFormField.FieldValue.Length = 1 Then
                                                    PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0) & ""))
                                                ElseIf AcroFormField.FieldValue.Length > 0 Then
                                                    If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                        PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                    End If
                                                    PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                                End If
                                            End If
                                        ElseIf AcroFormField.FieldValue Is Nothing = False And _
                                            AcroFormField.DisplayValue Is Nothing And _
                                            AcroFormField.DisplayName Is Nothing = False Then

                                            If AcroFormField.FieldValue.Length = AcroFormField.DisplayValue.Length Then
                                                If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                    PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                End If
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                            End If
                                        ElseIf AcroFormField.FieldValue Is Nothing = False Then
                                            If AcroFormField.FieldValue.Length = 1 Then
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0) & ""))
                                            ElseIf AcroFormField.FieldValue.Length > 0 Then
                                                If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                    PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                End If
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                            End If
                                        End If
                                    ElseIf AcroFormField.DisplayValue Is Nothing = False And _
                                        AcroFormField.DisplayName Is Nothing = False Then

                                        If AcroFormField.FieldValue Is Nothing = False AndAlso AcroFormField.DisplayName.Length = AcroFormField.DisplayValue.Length Then
                                            If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.DisplayValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                            End If
                                            PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                        ElseIf AcroFormField.FieldValue Is Nothing = False Then
                                            If AcroFormField.FieldValue.Length = 1 Then
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0) & ""))
                                            ElseIf AcroFormField.FieldValue.Length > 0 Then
                                                If (PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_LIST Or PDFAcroFields_Class.GetFieldType(AcroFormField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And AcroFormField.FieldValue.Length = AcroFormField.DisplayName.Length And AcroFormField.FieldValue.Length >= 1 Then
                                                    PDFAcroFields_Class.SetListOption(AcroFormField.FieldName & "", FDFCheckCharReverse2(AcroFormField.FieldValue), FDFCheckCharReverse2(AcroFormField.DisplayName))
                                                End If
                                                PDFAcroFields_Class.SetField(AcroFormField.FieldName & "", FDFCheckCharReverse(AcroFormField.FieldValue(0)))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        Stamper_Class.FormFlattening = Flatten
                        Stamper_Class.Writer.CloseStream = False
                        ' After Close the output is complete in newPDFMemoryStream, and only the
                        ' bytes returned by GetUsedBytesOnly reach the file.
                        Stamper_Class.Close()

                        If Not newPDFMemoryStream Is Nothing Then
                            With New FileStream(FileNameStr, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                                Dim usedBytes() As Byte = GetUsedBytesOnly(newPDFMemoryStream)
                                .Write(usedBytes, 0, usedBytes.Length)
                                .Close()
                            End With
                        End If

                    Catch exc As Exception
                        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & exc.Message, "FDFDoc.PDFBatchMergeDataset2PDFFiles", FDFErrorSeverity.Alert)
                    End Try
                Next
            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFBatchMergeDataset2PDFFiles", FDFErrorSeverity.Alert)
            End Try
        End If
        ' Errors are recorded in _FDFErrors; only a missing template returns False.
        Return True
    End Function

    '===============================================================================
    'Supply both the Blank_Pdf_Form and the newPDFFile then merge the data from the FDF into a copy of the blank PDF and 
    'make the newPDFFile
    Public Function PDFMergeFDF2File(ByVal newPDFFile As String _
            , Optional ByVal OriginalSourcePDFFormPath As String = "" _
            , Optional ByVal Flatten As Boolean = False _
        , Optional ByVal ownerPassword As String = "") As Boolean
        ' The template comes from OriginalSourcePDFFormPath, or from _FDF(0).FileName when that is
        ' empty. False is returned before anything is opened when neither is set.
        Dim BlankPDFFileLocation As String = OriginalSourcePDFFormPath
        If BlankPDFFileLocation = "" Then
            If _FDF(0).FileName = "" Then
                Return False
            Else
                BlankPDFFileLocation = _FDF(0).FileName & ""
            End If
        End If

        Dim tmpStreamPDF As MemoryStream

        Dim reader As PdfReader
        ' With an owner password, its bytes in DefaultEncoding are passed to PdfReader so an
        ' encrypted template can be opened for changes. The reader is built outside the Try, so a
        ' template that cannot be opened raises to the caller instead of being logged.
        If String_IsNullOrEmpty(ownerPassword) Then
            reader = New PdfReader(BlankPDFFileLocation)
        Else
            reader = New PdfReader( _
                BlankPDFFileLocation _
                , DefaultEncoding.GetBytes(ownerPassword) _
                )
        End If
        tmpStreamPDF = New MemoryStream
        Try
            If Not reader Is Nothing Then
                ' RemoveUsageRights is a class-level setting. When it is on, the template's usage
                ' rights are stripped before the stamper alters the document.
                If RemoveUsageRights Then
                    reader.RemoveUsageRights()
                End If
            End If
            Dim Stamper_Class As PdfStamper = New PdfStamper(reader, tmpStreamPDF)

            ' Set_PDF_Fields_Merge gets both the reader and the stamper. It must run before
            ' FormFlattening and Close, because nothing done to the stamper after Close reaches
            ' the output.
            Set_PDF_Fields_Merge(reader, Stamper_Class)

            Stamper_Class.FormFlattening = Flatten
            Stamper_Class.Writer.CloseStream = False
            ' Setting Stamper_Class to Nothing drops the reference after Close. The memory stream
            ' itself stays open because CloseStream was turned off.
            Stamper_Class.Close() : Stamper_Class = Nothing

            If Not tmpStreamPDF Is Nothing Then
                ' FileShare.None keeps other processes from opening the target while it is
                ' written, and FileMode.Create truncates any existing file of that name.
                Dim newPDFFileStream As FileStream = New FileStream(newPDFFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                Try
                    ' The stream is rewound before its bytes are taken, because the stamper leaves
                    ' the position at the end. Only the written bytes are kept, not the whole buffer.
                    If tmpStreamPDF.CanSeek() Then tmpStreamPDF.Position = 0
                    ' PDFData keeps the resulting PDF bytes after the call, so a caller can use
                    ' the output without reopening the file.
                    PDFData = GetUsedBytesOnly(tmpStreamPDF)
                    With newPDFFileStream
                        .Write(PDFData, 0, PDFData.Length)
                    End With
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FileWrite", FDFErrorSeverity.Alert)
                    ' The Return inside the Try still runs the Finally, so the file handle is
                    ' closed on both success and failure.
                    Return False
                Finally
                    If Not newPDFFileStream Is Nothing Then
                        With newPDFFileStream
                            .Close()
                            .Dispose()
                        End With
                    End If
                End Try

                ' True means the bytes were written. A stamping error before this point is logged
                ' under "FDFDoc.PDFMergeFDF2File" and gives False.
                Return True
            End If
            Return False

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2File", FDFErrorSeverity.Alert)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Merges the class's field data into a PDF read from PDFStream and returns the result as a
    ''' MemoryStream positioned at 0. When PDFStream is Nothing, the template named by
    ''' _FDF(0).FileName is used, and Nothing is returned if that name is empty too. The returned
    ''' stream belongs to the caller.
    ''' </summary>
    Public Function PDFMergeFDF2Stream(ByVal PDFStream As Stream _
            , Optional ByVal Flatten As Boolean = False _
        , Optional ByVal ownerPassword As String = "") As Stream
        Dim BlankPDFFileLocation As String = ""


        ' BlankPDFFileLocation starts empty, so this block always runs. It only gets a value when
        ' the template is taken from _FDF(0).FileName.
        If BlankPDFFileLocation = "" Then
            Dim reader As PdfReader = Nothing
            ' A supplied stream takes precedence over the stored file name. A given password is
            ' applied the same way in both cases.
            If Not PDFStream Is Nothing Then
                If String_IsNullOrEmpty(ownerPassword) Then
                    reader = New PdfReader(PDFStream)
                Else
                    reader = New PdfReader( _
                        PDFStream _
                        , DefaultEncoding.GetBytes(ownerPassword) _
                        )
                End If
            Else
                If _FDF(0).FileName = "" Then
                    Return Nothing
                Else
                    BlankPDFFileLocation = _FDF(0).FileName & ""
                    If String_IsNullOrEmpty(ownerPassword) Then
                        reader = New PdfReader(BlankPDFFileLocation)
                    Else
                        reader = New PdfReader( _
                            BlankPDFFileLocation _
                            , DefaultEncoding.GetBytes(ownerPassword) _
                            )
                    End If
                End If
            End If

            ' Output buffer. Unlike in the file variant, it is handed back to the caller rather
            ' than copied to disk.
            Dim tmpStreamPDF As New MemoryStream
            Try
                If Not reader Is Nothing Then
                    If RemoveUsageRights Then
                        reader.RemoveUsageRights()
                    End If
                End If
                Dim Stamper_Class As PdfStamper = New PdfStamper(reader, tmpStreamPDF)

                Set_PDF_Fields_Merge(reader, Stamper_Class)

                Stamper_Class.FormFlattening = Flatten
                Stamper_Class.Writer.CloseStream = False
                Stamper_Class.Close()
                If Not tmpStreamPDF Is Nothing Then

                    ' PDFData receives the output bytes before the stream is rewound. Rewinding to
                    ' 0 lets a caller read the whole document from the start without seeking
                    ' first.
                    PDFData = GetUsedBytesOnly(tmpStreamPDF)
                    tmpStreamPDF.Position = 0
                    Return tmpStreamPDF
                End If
                Return Nothing
            Catch ex As Exception
                ' Errors are logged and Nothing is returned, so callers must test the result for
                ' Nothing rather than rely on an exception.
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Stream", FDFErrorSeverity.Alert)
                Return Nothing
            End Try

        End If
    End Function

    ''' <summary>
    ''' Path-based variant. The template is read from PDFFormPath, or from _FDF(0).FileName when
    ''' that is empty, and the filled PDF comes back as a MemoryStream at position 0, with its bytes
    ''' also kept in PDFData. Nothing is returned when no template path is known or stamping fails.
    ''' </summary>
    Public Function PDFMergeFDF2Stream(Optional ByVal PDFFormPath As String = "" _
            , Optional ByVal Flatten As Boolean = False _
        , Optional ByVal ownerPassword As String = "") As Stream
        Dim BlankPDFFileLocation As String = PDFFormPath

        If BlankPDFFileLocation = "" Then
            If _FDF(0).FileName = "" Then
                Return Nothing
            Else
                BlankPDFFileLocation = _FDF(0).FileName & ""
            End If
        End If

        ' As in the other variants, the reader is opened before the Try, so a failure to open the
        ' template is raised rather than recorded in _FDFErrors.
        Dim reader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            reader = New PdfReader(BlankPDFFileLocation)
        Else
            reader = New PdfReader( _
                BlankPDFFileLocation _
                , DefaultEncoding.GetBytes(ownerPassword) _
                )
        End If

        Dim tmpStreamPDF As New MemoryStream
        Try
            If Not reader Is Nothing Then
                If RemoveUsageRights Then
                    reader.RemoveUsageRights()
                End If
            End If
            Dim Stamper_Class As PdfStamper = New PdfStamper(reader, tmpStreamPDF)

            ' The same field-setting routine is used as in the file and stream variants, so the
            ' same data gives the same filled fields whichever output is chosen.
            Set_PDF_Fields_Merge(reader, Stamper_Class)

            Stamper_Class.FormFlattening = Flatten
            Stamper_Class.Writer.CloseStream = False
            Stamper_Class.Close()

            If Not tmpStreamPDF Is Nothing Then

                PDFData = GetUsedBytesOnly(tmpStreamPDF)
                tmpStreamPDF.Position = 0
                ' The stream is returned still open. Because CloseStream was off when the stamper
                ' closed, it stays usable for the caller.
                Return tmpStreamPDF
            End If
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & ex.Message, "FDFDoc.PDFMergeFDF2Stream", FDFErrorSeverity.Alert)
            Return Nothing
        End Try
    End Function

End Class
