' FDF Toolkit for .NET
' XFDF, XDP Toolkit for .NET

' FDF Doc Class for generating and parsing of FDF, XFDF, XDP files

Option Explicit On

Imports iTextSharp.text                                         'iTextSharp
Imports iTextSharp.text.pdf                                     'iTextSharp PDF functions
Imports iTextSharp.text.error_messages                          'iTextSharp
Imports iTextSharp.text.factories                               'iTextSharp
Imports System.Text
Imports System.IO
Imports System.Math
Imports System.String
Imports System.Web.UI


Partial Public Class FDFDoc_Class : Implements IDisposable
#Region " Private data "


#Region "Internal structs"

    '###INTERNAL STRUCT VARIABLES

    '###############################################################################
    'FDFDoc component vars.

#End Region
    '###PRIVATE VARIABLES

#End Region
''' <summary>
''' Each posted key either updates the first field of the current doc with the same name or is added
''' as a new field. Enabled is always True, so every posted field ends up enabled. Errors are
''' recorded in _FDFErrors and reported as False rather than thrown.
''' </summary>
Public Function FDFCreateFDFFromHTMLForm(ByVal Page As Page, Optional ByVal OptionNames() As String = Nothing) As Boolean
    'This function will take the values of controls from an ASP.NET Page object and
    'create the FDF stream. You will need to convert your web pages to use server
    '.NET objects.
    'Note: That ALL values will be given to the same FDF doc, so you can't store 
    'fields with the same name on the same page for different fdfdocs.
    Try
        Dim tmpString As String
        Dim T As Integer
        Dim Enabled As Boolean = True
        Dim TempValue As String
        Dim tmpBool As Boolean

        'Loop through each control:
        Dim FF As System.Collections.IEnumerator = Page.Request.Form.GetEnumerator
        While (FF.MoveNext())
            tmpString = CStr(FF.Current)
            Enabled = True
            ' Appending "" turns a missing value into an empty string, so an absent key stores ""
            ' rather than Nothing.
            TempValue = CStr(Page.Request.Form(tmpString) & "")

            If _FDF(_CurFDFDoc).struc_FDFFields IsNot Nothing Then
                For T = 0 To _FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    If _FDF(_CurFDFDoc).struc_FDFFields(T).FieldName = tmpString Then
                        'found field, modify values:
                        _FDF(_CurFDFDoc).struc_FDFFields(T).FieldValue(0) = TempValue
                        _FDF(_CurFDFDoc).struc_FDFFields(T).FieldEnabled = Enabled
                        If Not OptionNames Is Nothing Then
                            For Each t2 As String In OptionNames
                                If t2 = tmpString Then
                                    tmpBool = True
                                End If
                            Next
                        End If
                        ' An existing field is retyped on every import. A field listed in
                        ' OptionNames becomes FldOption, and any other field becomes FldTextual,
                        ' whatever type it had before.
                        If tmpBool _
                        Then
                            _FDF(_CurFDFDoc).struc_FDFFields(T).FieldType = FieldType.FldOption
                            ' tmpBool carries over between keys, so it must be cleared after each
                            ' use or the next key would also be typed as an option.
                            tmpBool = False
                        Else
                            _FDF(_CurFDFDoc).struc_FDFFields(T).FieldType = FieldType.FldTextual   ' default to text type
                        End If
                        FoundField = True
                        Exit For
                    Else    'not found in list:
                        ' Reset on every non-matching entry so the option flag and match state of
                        ' an earlier key do not leak into this one.
                        tmpBool = False
                        FoundField = False
                    End If
                Next
            Else
                FoundField = False
            End If

            ' if the field is not in the array, this will be inserting a new field
            ' as long as it is not the submit button.
            If FoundField = False Then
                ' A key named submit is only kept out of the new fields; an existing field named
                ' submit is still updated above.
                If tmpString & "" <> "submit" _
                Then
                    If OptionNames IsNot Nothing Then
                        For Each t2 As String In OptionNames
                            If t2 = tmpString Then
                                tmpBool = True
                            End If
                        Next
                    End If
                    If tmpBool _
                    Then
                        FDFAddField(tmpString, TempValue, FieldType.FldOption, Enabled, True)
                        tmpBool = False
                    Else
                        FDFAddField(tmpString, TempValue, FieldType.FldTextual, Enabled, True)
                    End If
                End If
            End If
        End While

        Return True
    Catch ex As Exception
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetValuesFromDataSet", 1)
        Return False
    End Try
End Function

Public Function FDFCreateXDPFromHTMLForm(ByVal Page As Page, Optional ByVal OptionNames() As String = Nothing, Optional ByVal FormName As String = "subform1") As Boolean
    'This function will take the values of controls from an ASP.NET Page object and
    'create the XDP stream. You will need to convert your web pages to use server
    '.NET objects.
    'Note: That ALL values will be given to the same XDP doc, so you can't store 
    'fields with the same name on the same page for different fdfdocs.
    'First find the fdfdoc object that has the same name.
    Try
        Dim tmpString As String
        Dim T As Integer
        Dim Enabled As Boolean = True
        Dim TempValue As String
        Dim I As Integer
        Dim tmpBool As Boolean


        'Find the FDF doc object
        Try
            ' Form names are compared lower-cased, so "Subform1" selects a doc named "subform1".
            ' The first doc that matches wins.
            For I = 0 To Me._FDF.Length - 1
                If Not String_IsNullOrEmpty(_FDF(I).FormName) Then
                    If CStr(_FDF(I).FormName.ToLower & "") = CStr(FormName.ToLower & "") Then
                        _CurFDFDoc = I
                        ' The GoTo leaves both the loop and the Try. If no name matches, or the
                        ' search throws (the Catch is empty), _CurFDFDoc keeps its earlier value.
                        GoTo CheckExist
                    End If
                End If
            Next

        Catch
        End Try

        'The Form doesn't exist, so add it:
CheckExist:
        ' A form is added when the selected doc has no name yet or its name does not match;
        ' XDPAddForm selects the added form.
        If String_IsNullOrEmpty(_FDF(_CurFDFDoc).FormName) OrElse CStr(LCase(_FDF(_CurFDFDoc).FormName) & "") <> CStr(LCase(FormName) & "") Then
            Me.XDPAddForm(FormName, "")
        End If

        'Then add all the fields to it:

        'Loop through each control:
        Dim FF As System.Collections.IEnumerator = Page.Request.Form.GetEnumerator
        While (FF.MoveNext())
            tmpString = CStr(FF.Current)
            Enabled = True
            TempValue = CStr(Page.Request.Form(tmpString) & "")

            ' Existing fields are updated in _FDF(_CurFDFDoc), while new fields below are placed
            ' by FormName through XDPAddField.
            If _FDF(_CurFDFDoc).struc_FDFFields IsNot Nothing Then
                For T = 0 To _FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    If _FDF(_CurFDFDoc).struc_FDFFields(T).FieldName = tmpString Then
                        'found field, modify values:
                        _FDF(_CurFDFDoc).struc_FDFFields(T).FieldValue(0) = TempValue
                        _FDF(_CurFDFDoc).struc_FDFFields(T).FieldEnabled = Enabled
                        If Not OptionNames Is Nothing Then
                            For Each t2 As String In OptionNames
                                If t2 = tmpString Then
                                    tmpBool = True
                                End If
                            Next
                        End If
                        If tmpBool Then
                            _FDF(_CurFDFDoc).struc_FDFFields(T).FieldType = FieldType.FldOption
                            tmpBool = False
                        Else
                            _FDF(_CurFDFDoc).struc_FDFFields(T).FieldType = FieldType.FldTextual   ' default to text type
                        End If
                        FoundField = True
                        Exit For
                    Else    'not found in list:
                        tmpBool = False
                        FoundField = False
                    End If
                Next
            Else
                FoundField = False
            End If

            ' if the field is not in the array, this will be inserting a new field
            ' as long as it is not the submit button.
            If FoundField = False Then
                ' As in the FDF import, a key named submit is only kept out of the new fields.
                If tmpString & "" <> "submit" Then
                    If OptionNames IsNot Nothing Then
                        For Each t2 As String In OptionNames
                            If t2 = tmpString Then
                                tmpBool = True
                            End If
                        Next
                    End If
                    If tmpBool Then
                        XDPAddField(tmpString, TempValue, FormName, FieldType.FldOption, Enabled, True)
                        tmpBool = False
                    Else
                        XDPAddField(tmpString, TempValue, FormName, FieldType.FldTextual, Enabled, True)
                    End If
                End If
            End If
        End While

        Return True
    Catch ex As Exception
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetValuesFromDataSet", 1)
        Return False
    End Try
End Function

#Region "SQL Support"
    '###############################################################################

    '===============================================================================
    '===FDFDoc functions
    '===============================================================================

    '-------------------------------------------------------------------------------
    '**Function: FDFSetValuesFromDataRow
    '**
    '**Purpose:  Sets values in the fields of the current FDFDoc using a datarow.
    '**           
    '**          This function loops through the table to find a matching
    '**          field name and sets its value, if not found adds the field.
    '**
    '**          You can then use this fdfstream to import the data in the
    '**          fdf into the PDF.
    '**
    '**          You need to specify a list of those fields that are used by
    '**          Adobe Acrobat as a list of buttons, all other fields are
    '**          added as simple text type fields.
    '**
    '**Parameters: datarow, fieldnames partof the datarow table
    '**
    '**Returns: The FDF data as a string, or Nothing if there was an error.
    '-------------------------------------------------------------------------------
    Public Function FDFSetValuesFromDataRow(ByVal Dr As DataRow, Optional ByVal OptionNames() As String = Nothing) As String
        'Loop through each column in the dataset and find the field:
        Dim Col As DataColumn
        ' Every column becomes a field, even one with no counterpart in the form. There is no
        ' submit exclusion here.
        Dim Value As String = ""
        Dim tmpString As String = ""
        Dim tmpString2 As String = ""
        Dim Enabled As Boolean = True
        Dim T As Integer
        Dim tmpStr As String = ""
        Dim tmpBool As Boolean
        Dim aStr As String = ""

        Try

            For Each Col In Dr.Table.Columns
                ' Cleared for each column so that a match on the previous column cannot stop this
                ' one from being added.
                FoundField = False

                tmpStr = Col.ColumnName & ""
                tmpString = tmpStr
                'Find the value of column CurRow in dataset:
                If Not IsDBNull(Dr(tmpString)) Then
                    ' CStr formats numbers and dates with the current thread culture, so the same
                    ' row can produce different text under different regional settings.
                    Value = CStr(Dr(tmpString)) & ""
                Else
                    Value = ""
                End If
                If Not Col.DataType Is Nothing Then
                    tmpString2 = Col.DataType.ToString & ""
                    ' One line per column in the form name;value;type. For example, a column Age
                    ' holding 42 adds "Age;42;System.Int32" followed by CRLF.
                    aStr = aStr & tmpString & ";" & Value & ";" & tmpString2 & vbCrLf
                Else
                    tmpString2 = "UNKNOWN"
                    aStr = aStr & tmpString & ";" & Value & ";" & tmpString2 & vbCrLf
                End If

                Enabled = True
                If _FDF(_CurFDFDoc).struc_FDFFields IsNot Nothing Then
                    For T = 0 To _FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                        If _FDF(_CurFDFDoc).struc_FDFFields(T).FieldName = tmpString Then
                            'found field, modify values:
                            _FDF(_CurFDFDoc).struc_FDFFields(T).FieldValue(0) = Value
                            _FDF(_CurFDFDoc).struc_FDFFields(T).FieldEnabled = Enabled
                            If Not OptionNames Is Nothing Then
                                For Each t2 As String In OptionNames
                                    If t2 = tmpStr Then
                                        tmpBool = True
                                    End If
                                Next
                            End If
                            If tmpBool Then
                                _FDF(_CurFDFDoc).struc_FDFFields(T).FieldType = FieldType.FldOption
                                tmpBool = False
                            Else
                                _FDF(_CurFDFDoc).struc_FDFFields(T).FieldType = FieldType.FldTextual   ' default to text type
                            End If

                            FoundField = True
                            Exit For
                        Else    'not found in list:
                            tmpBool = False
                            FoundField = False
                        End If
                    Next
                End If

                ' if the field is not in the array, this will be inserting a new field
                If FoundField = False Then
                    If OptionNames IsNot Nothing Then
                        For Each t2 As String In OptionNames
                            If t2 = tmpStr Then
                                tmpBool = True
                            End If
                        Next
                    End If
                    If tmpBool Then
                        FDFAddField(tmpString, Value, FieldType.FldOption, Enabled, True)
                        tmpBool = False
                    Else
                        FDFAddField(tmpString, Value, FieldType.FldTextual, Enabled, True)

                    End If

                End If
            Next

            ' The result is also kept in FDFData, so it stays available after this call returns.
            FDFData = FDFSavetoStr(FDFType.FDF, True)

            Return FDFData
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetValuesFromDataSet", 1)
            ' Nothing, not an empty string, signals failure. The details are in _FDFErrors.
            Return Nothing
        End Try
    End Function

#End Region   'sql integration


#Region "Params"

#Region "Setters"

#Region "Easy Use"


    '-------------------------------------------------------------------------------
    '**Function: FDFAddRemoveField
    '**
    '**Purpose:  Enables/disables a field in the current FDFDoc.
    '**          Can be used to enable/disable a button!
    '**          
    '**          This simply loops through the fdf structure to find the field
    '**          and set it it On or Off. FDF (no for XFDF, always fields there)
    '**          
    '**          See Acrobat FDF toolkit file.
    '**
    '**Parameters: Field Name or field spec or Partial name, whether to enable/disable it.
    '**
    '**Returns: None
    '-------------------------------------------------------------------------------

    Public Sub FDFAddRemoveField(ByVal FieldName As String, Optional ByVal FieldEnabled As Boolean = False)
        Dim T As Integer
        ' When it is called with only a name, FieldEnabled defaults to False and the field is
        ' disabled.
        Try

            Dim HasDoneIt As Boolean
            HasDoneIt = False

            If _FDF(_CurFDFDoc).struc_FDFFields IsNot Nothing Then
                For T = 0 To _FDF(_CurFDFDoc).struc_FDFFields.Length - 1
                    ' The name is matched case-insensitively. Only the first field with that name
                    ' is changed, and later duplicates keep their state.
                    If LCase(_FDF(_CurFDFDoc).struc_FDFFields(T).FieldName) = LCase(FieldName) Then
                        'found the field that's being requested: enable/disable it!
                        _FDF(_CurFDFDoc).struc_FDFFields(T).FieldEnabled = FieldEnabled
                        HasDoneIt = True
                        ' Exit Sub skips the check below, so HasDoneIt is only read when no field
                        ' matched.
                        Exit Sub
                    End If
                Next
            End If


            If HasDoneIt = False Then
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found", "FDFAddRemoveField", 1)
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception is also logged with the field-not-found code, so the code alone does
            ' not tell the two cases apart.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " & ex.Message, "FDFAddRemoveField", 1)
        End Try
    End Sub

    '-------------------------------------------------------------------------------
    '**Function: FDFNextFieldName
    '**
    '**Purpose: Given the name of one field in the current FDFDoc, return the name
    '**         of the next field.  Repeated calls will step through
    '**         all the fields in the current FDFDoc until there are no fields left
    '**         in which case the function will return the empty string.
    '**
    '**Arguments: bstrFieldName (String) - The name of the field whose following
    '**                field is returned.  If the empty string is given, Nothing
    '**                is returned.
    '**           CaseSensitive (Boolean) Indicates if the search is case sensitive.
    '**                Default is not case sensitive (False)
    '**
    '**Returns: (String) - The name of the next field or the empty string if at the
    '**        end of fields in the current FDFDoc, or Nothing if there was an error.
    '-------------------------------------------------------------------------------
    Public Function FDFNextFieldName(ByVal bstrFieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim matchFound As Boolean = False 'set when found field.
        Dim iCurField As FDFField
        Try
            ' An empty name returns Nothing instead of the first field, so the first name has to
            ' be obtained some other way.
            If bstrFieldName <> "" Then
                ' If the doc has no fields, For Each over Nothing throws. The Catch then logs an
                ' internal error and returns Nothing.
                For Each iCurField In _FDF(_CurFDFDoc).struc_FDFFields
                    ' This is checked before the comparison, so the name returned is the entry
                    ' right after the first match. Names must be unique for stepping to end: with
                    ' A, B, A, C, asking for A always gives B, and C is never reached.
                    If matchFound Then
                        Return CStr(iCurField.FieldName & "")
                    End If
                    If CaseSensitive Then
                        If iCurField.FieldName = bstrFieldName Then
                            'return next variable.
                            matchFound = True
                        End If
                    Else
                        'Not case sensitive.
                        If LCase(iCurField.FieldName) = LCase(bstrFieldName) Then
                            matchFound = True
                        End If
                    End If
                Next
            Else
                'Empty string:
                Return Nothing
            End If
            'Reached the end of the list and no matching field found, so
            'return empty string:
            If matchFound = False Or _FDF(_CurFDFDoc).struc_FDFFields IsNot Nothing Then
                ' This is also reached when the matched field is the last one, so "" means both
                ' end of list and name not found.
                Return ""
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFNextFieldName", 1)
            Return Nothing
        End Try

        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue()", 1)
        Return Nothing
    End Function

#End Region   'easy

#End Region   'setters

#Region "Getters"

#Region "FDFDoc"

    '###############################################################################


    '-------------------------------------------------------------------------------
    '**Function: FDFGetValue
    '**
    '**Purpose: Obtains a field value given a field name.  It looks
    '**         in the FDFDoc.struc_FDD (fields array) that contains all the 
    '**         data for each field in the FDF doc. There is a name, a value,
    '**         a list of widgets and the associated page numbers.
    '**
    '**Arguments: FieldName (Text)
    '**           CaseSensitive (Boolean) Indicates if the search is case sensitive.
    '**           Default is not case sensitive (False)
    '**
    '**Returns: (String) - Returns the text value of the given field.
    '-------------------------------------------------------------------------------
    Public Function FDFGetValue(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim tmpBool As Boolean = False
        Dim iCurField As FDFField
        Try
            'first find field in FDFDoc file and return value
            If _FDF(_CurFDFDoc).struc_FDFFields IsNot Nothing Then
                For Each iCurField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        ' Entries with an empty or Nothing name are skipped, so an empty FieldName
                        ' never matches.
                        If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                            If CStr(iCurField.FieldName & "") = FieldName Then
                                'Found field:
                                Return FDFCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                            End If
                        End If

                    Else
                        'CASE INSENSITIVE
                        If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                            If CStr(LCase(iCurField.FieldName) & "") = LCase(FieldName) Then
                                'Found field:
                                Return FDFCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                            End If
                        End If

                    End If
                Next
            End If
            'If not found in list or FDFDoc has no values, then abort:
            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return Nothing
        End Try
    End Function

    Public Function FDFGetValueEnc(ByVal FieldName As String, ByVal outEncoding As System.Text.Encoding, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim tmpBool As Boolean = False
        Dim iCurField As FDFField
        Try
            'first find field in FDFDoc file and return value
            If _FDF(_CurFDFDoc).struc_FDFFields IsNot Nothing Then
                For Each iCurField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                            If CStr(iCurField.FieldName & "") = FieldName Then
                                'Found field:
                                Return FDFCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                            End If
                        End If

                    Else
                        'CASE INSENSITIVE
                        If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                            If CStr(LCase(iCurField.FieldName) & "") = LCase(FieldName) Then
                                'Found field:

                                Return FDFCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                            End If
                        End If

                    End If
                Next
            End If
            'If not found in list or FDFDoc has no values, then abort:
            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return Nothing
        End Try
    End Function

#End Region   'fdfdoc


#Region "XDP Form"

    'XDP Get Functions:

    '4 versions. Same options as for setting: 
    '    Fieldname, XDPFormName
    '    Fieldname, FieldNumber, XDPFormName
    '    Fieldname, FormNumber
    '    Fieldname

    Public Function XDPGetValue(ByVal FieldName As String, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim tmpBool As Boolean = False
        Dim curForm As FDFDocument
        Dim iCurField As FDFField
        ' XDPForm is called before the Try, so anything it throws reaches the caller instead of
        ' _FDFErrors.
        curForm = XDPForm(xdpFormName)
        Try
            'first find field in FDFDoc file and return value
            If curForm.struc_FDFFields IsNot Nothing Then
                If curForm.struc_FDFFields.Length > 0 Then
                    For Each iCurField In curForm.struc_FDFFields
                        If CaseSensitive Then
                            If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                                If CStr(iCurField.FieldName & "") = FieldName Then
                                    'Found field:
                                    Return XDPCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                                End If
                            End If

                        Else
                            'CASE INSENSITIVE
                            If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                                If CStr(LCase(iCurField.FieldName) & "") = LCase(FieldName) Then
                                    'Found field:
                                    Return XDPCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                                End If
                            End If
                        End If
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return Nothing
        End Try

        ' Reached when the form has fields but none of them matches. This is the only path in this
        ' overload that records field-not-found.
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function

    Public Function XDPGetValue(ByVal FieldName As String, ByVal FieldNumber As Integer, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim tmpBool As Boolean = False
        Dim curForm As FDFDocument
        Dim iCurField As FDFField
        ' As above, XDPForm runs outside the Try.
        curForm = XDPForm(xdpFormName)
        Try
            'first find field in FDFDoc file and return value
            If curForm.struc_FDFFields IsNot Nothing Then
                If curForm.struc_FDFFields.Length > 0 Then
                    For Each iCurField In curForm.struc_FDFFields
                        If CaseSensitive Then
                            If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                                If CStr(iCurField.FieldName & "") = FieldName Then
                                    ' Both the name and FieldNum must match, so repeated fields
                                    ' with one name are told apart by FieldNum.
                                    If iCurField.FieldNum = FieldNumber Then
                                        Return XDPCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                                    End If
                                End If
                            End If
                        Else
                            'CASE INSENSITIVE
                            If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                                If CStr(LCase(iCurField.FieldName) & "") = LCase(FieldName) Then
                                    If iCurField.FieldNum = FieldNumber Then
                                        Return XDPCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                                    End If
                                End If
                            End If
                        End If
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return Nothing
        End Try

        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function

    Public Function XDPGetValue(ByVal FieldName As String, ByVal xdpFormNumber As Integer, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim tmpBool As Boolean = False
        Dim curForm As FDFDocument
        Dim iCurField As FDFField
        ' The form is chosen by number; XDPForm runs outside the Try, so its exceptions reach the
        ' caller.
        curForm = XDPForm(xdpFormNumber)
        Try
            'first find field in FDFDoc file and return value
            If curForm.struc_FDFFields IsNot Nothing Then
                If curForm.struc_FDFFields.Length > 0 Then
                    For Each iCurField In curForm.struc_FDFFields
                        If CaseSensitive Then
                            If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                                If CStr(iCurField.FieldName & "") = FieldName Then
                                    'Found field:
                                    Return XDPCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                                End If
                            End If
                        Else
                            'CASE INSENSITIVE
                            If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                                If CStr(LCase(iCurField.FieldName) & "") = LCase(FieldName) Then
                                    'Found field:
                                    Return XDPCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                                End If
                            End If
                        End If
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return Nothing
        End Try

        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function
    Public Function XDPGetValue(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim tmpBool As Boolean = False
        Dim curForm As FDFDocument
        curForm = New FDFDocument
        Dim iCurField As FDFField
        Try
            ' Forms are searched in _FDF order, and the first matching field in any form wins.
            ' Nothing is logged when no form has the field.
            For Each curForm In _FDF
                'first find field in FDFDoc file and return value
                If curForm.struc_FDFFields IsNot Nothing Then
                    If curForm.struc_FDFFields.Length > 0 Then
                        For Each iCurField In curForm.struc_FDFFields
                            If CaseSensitive Then
                                If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                                    If CStr(iCurField.FieldName & "") = FieldName Then
                                        'Found field:
                                        Return XDPCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                                    End If
                                End If
                            Else
                                'CASE INSENSITIVE
                                If Not String_IsNullOrEmpty(iCurField.FieldName) Then
                                    If CStr(LCase(iCurField.FieldName) & "") = LCase(FieldName) Then
                                        'Found field:
                                        Return XDPCheckCharReverse(CStr(iCurField.FieldValue(0) & ""))
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

            Next
            'If not found in list or FDFDoc has no values, then abort:
            Return Nothing
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFGetValue", 1)
            Return Nothing
        End Try

    End Function

#End Region


#End Region   'getters


#End Region   ' fdfDoc, xdpdoc


End Class
