' Turns the form entries held in _FDF into XML text for XDP/XFA data, and sends finished file
' bytes to a browser as a download. Each writer walks _FDF in order and wraps a form's fields in
' an element named after the form. Each named field becomes one child element: image fields carry
' base64 content and an xfa:contentType attribute, and text values are escaped through
' XDPCheckChar. The writers differ in how they name unnamed forms, which forms they skip, and how
' they nest and close form elements. The two level-aware writers also append whatever
' WriteXDPSubforms returns for the form's FormLevel. Failures are logged through _FDFErrors and
' reported as an empty string or False rather than thrown.
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports iTextSharp.text.html
Imports System.Web
Imports System.Web.Mail
Imports System.Xml
Imports System.Drawing
Imports System.Web.UI
Imports FDFApp.FDFApp_Class.ConvertEncoding


Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Private Variables"

#End Region

#Region "FDFApp Error Object"

#End Region

#Region "Force Download"
    ''' <summary>
    ''' Sends FileBytes as an attachment named FileName and returns True. An empty FileName or an
    ''' empty byte array writes nothing and returns False, because the function ends without
    ''' reaching a Return and gives the Boolean default. An exception is logged and also gives
    ''' False.
    ''' </summary>
    Public Function ForceDownload(ByRef AspxPage As System.Web.UI.Page, ByVal FileBytes As Byte(), ByVal FileName As String) As Boolean
        Try
            ' Exit Try jumps past the Catch to End Function, so the result is False.
            If FileName = "" Then Exit Try

            Dim appfdf As New FDFApp_Class
            If FileBytes.Length > 0 Then
                ' Clear drops anything already buffered for the response, so the page's own markup
                ' does not come before the file bytes.
                AspxPage.Response.Clear()

                ' The extension test ignores case: "Report.PDF" lowers to "report.pdf" and gets
                ' MimePDF. Any extension not listed falls to the generic binary type.
                If FileName.ToLower.EndsWith(".fdf") = True Then
                    AspxPage.Response.ContentType = appfdf.MimeFDF
                ElseIf FileName.ToLower.EndsWith(".pdf") = True Then
                    AspxPage.Response.ContentType = appfdf.MimePDF
                ElseIf FileName.ToLower.EndsWith(".xdp") = True Then
                    AspxPage.Response.ContentType = appfdf.MimeXDP
                ElseIf FileName.ToLower.EndsWith(".xfdf") = True Then
                    AspxPage.Response.ContentType = appfdf.MimeXFDF
                ElseIf FileName.ToLower.EndsWith(".xml") = True Then
                    AspxPage.Response.ContentType = appfdf.MimeXML
                Else
                    AspxPage.Response.ContentType = "application/octet-stream"
                End If

                ' The name is wrapped in double quotes so a name containing spaces stays whole,
                ' and "attachment" asks the browser to save the file rather than show it.
                AspxPage.Response.AppendHeader("Content-Disposition", "attachment; filename=""" & FileName & """")

                AspxPage.Response.BinaryWrite(FileBytes)
                ' Flush sends the bytes. Whatever the page writes after this is not sent, so the
                ' download holds only the file.
                AspxPage.Response.Flush()
                AspxPage.Response.SuppressContent = True

                Return True
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.PDfForceDownload", 1)
            Return False
        End Try
    End Function
#End Region

#Region "xml"
    ''' <summary>
    ''' Escapes a field value for XML element text by turning markup, quote and a few other
    ''' characters into numeric character references. For example, "Q&amp;A &lt;1&gt;" becomes
    ''' "Q&amp;#38;A &amp;#60;1&amp;#62;". An empty input returns "".
    ''' </summary>
    Private Function XDPCheckChar(ByVal strINPUT As String) As String
        If strINPUT.Length <= 0 Then Return ""

        ' "&" goes to a placeholder first. Replacing it with "&#38;" directly would let the "#"
        ' step turn that into "&&#35;38;". Replacing "#" first would let this step break "&#35;".
        ' The placeholder contains no "#", so it survives the next step.
        strINPUT = strINPUT.Replace("&", "&&38;")
        strINPUT = strINPUT.Replace("#", "&#35;")
        strINPUT = strINPUT.Replace("&&38;", "&#38;")

        ' Each step from here on inserts new "&" and "#" characters. Those two characters were
        ' already handled, so the inserted references are not escaped a second time. Moving any of
        ' these steps ahead of the "&" step would double-escape its output.
        strINPUT = strINPUT.Replace("<", "&#60;")
        strINPUT = strINPUT.Replace(">", "&#62;")
        strINPUT = strINPUT.Replace("(", "&#40;")
        strINPUT = strINPUT.Replace(")", "&#41;")
        strINPUT = strINPUT.Replace("'", "&#39;")
        ' The backtick gets the same reference as the straight apostrophe, so it reads back as an
        ' apostrophe.
        strINPUT = strINPUT.Replace("`", "&#39;")
        strINPUT = strINPUT.Replace("""", "&#34;")
        strINPUT = strINPUT.Replace("‚", "&#44;")
        strINPUT = strINPUT.Replace("’", "&#8217;")

        ' A value such as "$5" becomes "&#36;5".
        strINPUT = strINPUT.Replace("$", "&#36;")

        Return strINPUT & ""
    End Function
    ''' <summary>
    ''' Returns the input unchanged; only an empty string comes back as "".
    ''' </summary>
    Private Function XDPCheckCharReverse(ByVal strINPUT As String) As String
        If strINPUT.Length <= 0 Then Return ""

        Return strINPUT & ""
    End Function

    ''' <summary>
    ''' Parses strXDP and returns the first element whose tag name is "xfa:data", or Nothing if
    ''' there is none. LoadXml throws on malformed XML and nothing here catches it, so the caller
    ''' receives the exception.
    ''' </summary>
    Private Function getXFADataElement(ByVal strXDP As String) As XmlElement
        Dim objXDoc As New XmlDocument
        objXDoc.LoadXml(strXDP)

        ' GetElementsByTagName matches the qualified name as written, prefix included, so a data
        ' element under a different prefix is not found.
        Dim objData As XmlNodeList = objXDoc.GetElementsByTagName("xfa:data")

        If Not objData Is Nothing And objData.Count > 0 Then
            Return objData(0)
        End If

        Return Nothing
    End Function

#Region "Write XDP Form Fields"
    ''' <summary>
    ''' Builds flat form XML: one element per form in _FDF, each holding one child element per named
    ''' field, with no nesting between forms. Only forms whose field array has more than one entry
    ''' are written. A form without a name is called "Page" plus its 1-based position, so the third
    ''' entry becomes "Page3".
    ''' </summary>
    Private Function WriteXDPFormFields_Original_Keep() As String
        Dim strXML As String = ""

        Try
            If Not _FDF Is Nothing Then
                Dim nCount As Integer = 0
                Dim fdf As FDFDocument
                For Each fdf In _FDF
                    ' nCount is incremented before it is used, which makes it 1-based for the
                    ' default name.
                    nCount += 1
                    If Not fdf.struc_FDFFields Is Nothing Then
                        If fdf.struc_FDFFields.Length > 1 Then

                            If fdf.FormName & "" = "" Then
                                fdf.FormName = "Page" & nCount
                            End If

                            strXML &= "<" & fdf.FormName & ">"
                            Dim fdfField As FDFField
                            For Each fdfField In fdf.struc_FDFFields
                                If Not fdfField.FieldName Is Nothing Then

                                    ' The comparison reads as (FieldType = FldLiveCycleImage) =
                                    ' True, a plain test for an image field. An image field writes
                                    ' its base64 text as the element body, and FieldValue(0)
                                    ' supplies the contentType, defaulting to "image/jpg" when
                                    ' empty.
                                    If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                        If Not fdfField.ImageBase64 Is Nothing Then
                                            strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                            strXML &= fdfField.ImageBase64

                                            strXML &= "</" & fdfField.FieldName & ">"
                                        End If

                                    Else


                                        ' Only the first value of a field is written. An empty
                                        ' value array writes nothing, and an empty first value
                                        ' writes an empty element pair. Otherwise the escaped
                                        ' value goes inside: City = "A&B" gives
                                        ' "<City>A&#38;B</City>".
                                        If fdfField.FieldValue.Length > 0 Then
                                            If String_IsNullOrEmpty(fdfField.FieldValue(0).ToString) = True Then
                                                strXML &= "<" & fdfField.FieldName & "></" & fdfField.FieldName & ">"
                                            Else
                                                strXML &= "<" & fdfField.FieldName & ">" & XDPCheckChar(fdfField.FieldValue(0)) & "</" & fdfField.FieldName & ">"
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Fields without a name produce no element.
                                    If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                        If Not fdfField.ImageBase64 Is Nothing AndAlso Not fdfField.FieldName Is Nothing Then
                                            strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                            strXML &= fdfField.ImageBase64

                                            strXML &= "</" & fdfField.FieldName & ">"
                                        End If
                                    End If
                                End If
                            Next

                            strXML &= "</" & fdf.FormName & ">"

                        End If

                    Else
                        'old behavour
                    End If

                Next
            End If

            Return strXML & ""

        Catch ex As Exception
            ' Any exception discards the text built so far; the error is logged and "" is
            ' returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteTemplates", 1)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds the same flat per-form XML as WriteXDPFormFields_Original_Keep, under the same rules.
    ''' Forms need more than one field, unnamed forms become "Page" plus their 1-based position, and
    ''' each named field writes its first value or its image.
    ''' </summary>
    Private Function WriteXDPFormFields_OLD() As String
        Dim strXML As String = ""

        Try
            If Not _FDF Is Nothing Then
                Dim nCount As Integer = 0
                Dim fdf As FDFDocument
                For Each fdf In _FDF
                    nCount += 1
                    If Not fdf.struc_FDFFields Is Nothing Then
                        If fdf.struc_FDFFields.Length > 1 Then

                            If fdf.FormName & "" = "" Then
                                fdf.FormName = "Page" & nCount
                            End If

                            strXML &= "<" & fdf.FormName & ">"
                            Dim fdfField As FDFField
                            For Each fdfField In fdf.struc_FDFFields
                                If Not fdfField.FieldName Is Nothing Then

                                    If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                        If Not fdfField.ImageBase64 Is Nothing Then
                                            strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                            strXML &= fdfField.ImageBase64

                                            strXML &= "</" & fdfField.FieldName & ">"
                                        End If

                                    Else


                                        If fdfField.FieldValue.Length > 0 Then
                                            If String_IsNullOrEmpty(fdfField.FieldValue(0).ToString) = True Then
                                                strXML &= "<" & fdfField.FieldName & "></" & fdfField.FieldName & ">"
                                            Else
                                                strXML &= "<" & fdfField.FieldName & ">" & XDPCheckChar(fdfField.FieldValue(0)) & "</" & fdfField.FieldName & ">"
                                            End If
                                        End If
                                    End If
                                Else
                                    If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                        If Not fdfField.ImageBase64 Is Nothing AndAlso Not fdfField.FieldName Is Nothing Then
                                            strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                            strXML &= fdfField.ImageBase64

                                            strXML &= "</" & fdfField.FieldName & ">"
                                        End If
                                    End If
                                End If
                            Next

                            strXML &= "</" & fdf.FormName & ">"

                        End If

                    Else
                        'old behavour
                    End If

                Next
            End If

            Return strXML & ""

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteTemplates", 1)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Produces the same flat layout with the same skip and naming rules as WriteXDPFormFields_OLD:
    ''' one element per form with more than one field, and "Page" plus the position for unnamed
    ''' forms.
    ''' </summary>
    Private Function WriteXDPFormFields_Original() As String
        Dim strXML As String = ""

        Try
            If Not _FDF Is Nothing Then
                Dim nCount As Integer = 0
                Dim fdf As FDFDocument
                For Each fdf In _FDF
                    nCount += 1
                    If Not fdf.struc_FDFFields Is Nothing Then
                        If fdf.struc_FDFFields.Length > 1 Then

                            If fdf.FormName & "" = "" Then
                                fdf.FormName = "Page" & nCount
                            End If

                            strXML &= "<" & fdf.FormName & ">"
                            Dim fdfField As FDFField
                            For Each fdfField In fdf.struc_FDFFields
                                If Not fdfField.FieldName Is Nothing Then

                                    If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                        If Not fdfField.ImageBase64 Is Nothing Then
                                            strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                            strXML &= fdfField.ImageBase64

                                            strXML &= "</" & fdfField.FieldName & ">"
                                        End If

                                    Else


                                        If fdfField.FieldValue.Length > 0 Then
                                            If String_IsNullOrEmpty(fdfField.FieldValue(0).ToString) = True Then
                                                strXML &= "<" & fdfField.FieldName & "></" & fdfField.FieldName & ">"
                                            Else
                                                strXML &= "<" & fdfField.FieldName & ">" & XDPCheckChar(fdfField.FieldValue(0)) & "</" & fdfField.FieldName & ">"
                                            End If
                                        End If
                                    End If
                                Else
                                    If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                        If Not fdfField.ImageBase64 Is Nothing AndAlso Not fdfField.FieldName Is Nothing Then
                                            strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                            strXML &= fdfField.ImageBase64

                                            strXML &= "</" & fdfField.FieldName & ">"
                                        End If
                                    End If
                                End If
                            Next

                            strXML &= "</" & fdf.FormName & ">"

                        End If

                    Else
                        'old behavour
                    End If

                Next
            End If

            Return strXML & ""

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteTemplates", 1)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes forms as nested elements, using each entry's FormLevel, a "/"-separated path, to
    ''' decide how many elements to close after it. An entry opens only its own element and stays
    ''' inside whatever earlier entries left open, so parents must come before their children in
    ''' _FDF. Unnamed forms get "form" plus their 1-based position and a FormLevel equal to that
    ''' name.
    ''' </summary>
    Private Function WriteXDPFormFields_Errors() As String
        Dim strXML As String = ""

        'set all to read
        For i As Integer = 0 To _FDF.Length - 1
            _FDF(i).WrittenXDP = False
        Next

        Dim strFormLevel As String = ""
        Dim boolWriteSubForm As Boolean = False
        Dim nWriteSubCurrentDepth As Integer = -1
        Dim nWriteSubDepth As Integer = 0
        Dim strFormLevelPrevious As String() = {}
        Dim strFormLevel_Split As String() = {}
        Try

            If Not _FDF Is Nothing Then
                Dim nCount As Integer = 0
                Dim nCountClose As Integer = 0
                Dim fdf As FDFDocument
                For Each fdf In _FDF

                    If String_IsNullOrEmpty(fdf.FormName & "") = True Then
                        fdf.FormName = "form" & (nCount + 1)
                    End If

                    If String_IsNullOrEmpty(fdf.FormLevel & "") = True Then
                        fdf.FormLevel = fdf.FormName & ""
                    End If

                    ' nCount follows the For Each position, so _FDF(nCount) is the same entry as
                    ' fdf. It advances at the bottom whether or not the entry was written, which
                    ' keeps the look-ahead to _FDF(nCount + 1) aligned. An entry already flagged
                    ' WrittenXDP is passed over without opening or closing anything.
                    If _FDF(nCount).WrittenXDP = False Then
                        If Not _FDF(nCount).struc_FDFFields Is Nothing Then

                            Try
                                nWriteSubDepth = nWriteSubCurrentDepth
                                strFormLevelPrevious = strFormLevel_Split

                                ' The depth is the number of path segments: "root/page1/sub" gives
                                ' 3.
                                strFormLevel_Split = fdf.FormLevel.Split("/")
                                nWriteSubCurrentDepth = strFormLevel_Split.Length

                                ' Every form opens its element: the previous form closed its
                                ' elements down to this form's depth.
                                strXML &= "<" & fdf.FormName & ">"

                                ' ReDim Preserve keeps the same length. The last segment is then
                                ' replaced by FormName, so the closing loop ends with the form's
                                ' own element name even when FormName differs from the path's last
                                ' segment.
                                ReDim Preserve strFormLevel_Split(strFormLevel_Split.Length - 1)
                                strFormLevel_Split(strFormLevel_Split.Length - 1) = fdf.FormName

                                strFormLevel = fdf.FormName

                                ' Fields are written only when the form holds more than one. A
                                ' form with a single field still gets its element and its subform
                                ' text.
                                If fdf.struc_FDFFields.Length > 1 Then
                                    Dim fdfField As FDFField
                                    For Each fdfField In fdf.struc_FDFFields
                                        If Not fdfField.FieldName Is Nothing Then

                                            If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                                If Not fdfField.ImageBase64 Is Nothing Then
                                                    strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                                    strXML &= fdfField.ImageBase64

                                                    strXML &= "</" & fdfField.FieldName & ">"
                                                End If

                                            Else


                                                If fdfField.FieldValue.Length > 0 Then
                                                    If String_IsNullOrEmpty(fdfField.FieldValue(0).ToString) = True Then
                                                        strXML &= "<" & fdfField.FieldName & "></" & fdfField.FieldName & ">"
                                                    Else
                                                        strXML &= "<" & fdfField.FieldName & ">" & XDPCheckChar(fdfField.FieldValue(0)) & "</" & fdfField.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                                If Not fdfField.ImageBase64 Is Nothing AndAlso Not fdfField.FieldName Is Nothing Then
                                                    strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                                    strXML &= fdfField.ImageBase64

                                                    strXML &= "</" & fdfField.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                                ' The text WriteXDPSubforms returns for this FormLevel goes after
                                ' the fields and before any closing tags, so it lands inside this
                                ' form's element.
                                strXML &= WriteXDPSubforms(fdf.FormLevel)

                            Catch ex As Exception
                                ' The outer Catch logs the error and returns "".
                                Throw New Exception(ex.Message, ex)
                            Finally
                            End Try

                            Dim nFormDepth_Next As Integer = 0
                            Dim strFormLevel_Next_Split As String() = {}
                            ' Closing depends on the next entry's depth. The last entry counts the
                            ' next depth as 1, so it closes every element still open. A next entry
                            ' whose FormLevel is not set yet counts as depth 1, the depth its
                            ' default FormName gives it in its own turn.
                            If _FDF.Length - 1 > nCount Then
                                strFormLevel_Next_Split = (_FDF(nCount + 1).FormLevel & "").Split("/")
                                nFormDepth_Next = strFormLevel_Next_Split.Length
                            Else
                                strFormLevel_Next_Split = fdf.FormLevel.Split("/")
                                nFormDepth_Next = 1
                            End If


                            ' Closes from the current depth down to and including the next entry's
                            ' depth, innermost first. For example, "root/page1/sub" (depth 3)
                            ' followed by "root/page2" (depth 2) closes "</sub></page1>", leaving
                            ' root open for the "<page2>" that follows. When the next entry is
                            ' deeper, nothing is closed and the next entry nests inside this one.
                            If nWriteSubCurrentDepth >= nFormDepth_Next Then
                                For i As Integer = nWriteSubCurrentDepth To nFormDepth_Next Step -1
                                    strXML &= "</" & strFormLevel_Split(i - 1) & ">"
                                Next
                            End If

                        End If
                    End If
                    ' The entry is marked written after its turn, whether or not it had fields.
                    _FDF(nCount).WrittenXDP = True
                    nCount += 1

                Next

            End If

            Return strXML & ""

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteTemplates", 1)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes each form as a flat sibling element and leaves nesting to WriteXDPSubforms. A form
    ''' named "root" gets no wrapper, so its fields sit at the top level of the output. Unnamed
    ''' forms get "form" plus a 1-based count, and a FormLevel equal to that name.
    ''' </summary>
    Private Function WriteXMLFormFields() As String
        ' formIndex is an index into _FDF and the source of default names.
        Dim formIndex = 0
        Dim nWriteSubCurrentDepth = 0

        Dim strXML As String = ""

        Try
            'set all to read
            For i As Integer = 0 To _FDF.Length - 1
                _FDF(i).WrittenXDP = False
            Next

            Dim strFormLevel As String = ""
            Dim strFormLevelPrevious = ""

            If Not _FDF Is Nothing Then
                Dim fdf As FDFDocument
                For Each fdf In _FDF

                    ' A FormLevel of Nothing compares equal to "" here, so unset levels always
                    ' pass. An entry whose FormLevel exactly matches the previous written entry's
                    ' level is passed over, even though the open and close tests below compare
                    ' without regard to case.
                    If strFormLevelPrevious = "" Or Not strFormLevelPrevious = fdf.FormLevel Or fdf.FormLevel = Nothing Then
                        If Not fdf.struc_FDFFields Is Nothing And _FDF(formIndex).WrittenXDP = False Then

                            ' The flag is set before writing and again in Finally, so an entry
                            ' counts as written even if writing it fails.
                            _FDF(formIndex).WrittenXDP = True

                            If String_IsNullOrEmpty(fdf.FormName & "") = True Then
                                fdf.FormName = "form" & (formIndex + 1)
                            End If

                            If String_IsNullOrEmpty(fdf.FormLevel & "") = True Then
                                fdf.FormLevel = fdf.FormName & ""
                            End If

                            Try
                                ' If the previous level was "form1" and this one is "Contact", the
                                ' levels differ, so "<Contact>" opens here and the matching close
                                ' tag is written in Finally.
                                If fdf.FormLevel.ToLower <> strFormLevelPrevious.ToLower Then
                                    If fdf.FormName <> "root" Then
                                        strXML &= "<" & fdf.FormName & ">"
                                    End If
                                End If

                                strFormLevel = fdf.FormName
                                ' A single field is enough here, unlike in
                                ' WriteXDPFormFields_Errors.
                                If fdf.struc_FDFFields.Length > 0 Then
                                    Dim fdfField As FDFField
                                    For Each fdfField In fdf.struc_FDFFields
                                        If Not fdfField.FieldName Is Nothing Then

                                            If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                                If Not fdfField.ImageBase64 Is Nothing Then
                                                    strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                                    strXML &= fdfField.ImageBase64

                                                    strXML &= "</" & fdfField.FieldName & ">"
                                                End If

                                            Else


                                                If fdfField.FieldValue.Length > 0 Then
                                                    If String_IsNullOrEmpty(fdfField.FieldValue(0)) = True Then
                                                        strXML &= "<" & fdfField.FieldName & "></" & fdfField.FieldName & ">"
                                                    Else
                                                        ' The value passes through FDFCheckCharReverse
                                                        ' first, and XDPCheckChar then escapes the result
                                                        ' for XML.
                                                        strXML &= "<" & fdfField.FieldName & ">" & XDPCheckChar(FDFCheckCharReverse(fdfField.FieldValue(0))) & "</" & fdfField.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If fdfField.FieldType = FieldType.FldLiveCycleImage = True Then
                                                If Not fdfField.ImageBase64 Is Nothing AndAlso Not fdfField.FieldName Is Nothing Then
                                                    strXML &= "<" & fdfField.FieldName & " xfa:contentType=""" & IIf(String_IsNullOrEmpty(fdfField.FieldValue(0)), "image/jpg", fdfField.FieldValue(0)) & """ href="""">"

                                                    strXML &= fdfField.ImageBase64

                                                    strXML &= "</" & fdfField.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                strXML &= WriteXDPSubforms(fdf.FormLevel)

                            Catch ex As Exception
                                Throw New Exception(ex.Message, ex)
                            Finally
                                _FDF(formIndex).WrittenXDP = True
                                ' strFormLevelPrevious changes only after this test, so the close
                                ' repeats the exact comparison used for the open and each opened
                                ' element gets its close tag. During a rethrow the tag is still
                                ' appended, but the outer Catch then returns "" and discards it.
                                If fdf.FormLevel.ToLower <> strFormLevelPrevious.ToLower Then
                                    If fdf.FormName <> "root" Then
                                        strXML &= "</" & fdf.FormName & ">"
                                    End If
                                End If

                                ' The next entry is compared against this level, which is how a
                                ' repeated FormLevel is detected and skipped.
                                strFormLevelPrevious = fdf.FormLevel
                            End Try


                        End If

                        ' Default names use formIndex + 1, and the index advances only for entries
                        ' that passed the level test. An entry passed over therefore does not use
                        ' up a number.
                        formIndex += 1

                    End If
                Next


            End If

            Return strXML & ""
        Catch ex As Exception
            ' As in the other writers, the partial text is dropped; the error is logged and "" is
            ' returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteTemplates", 1)
            Return ""
        End Try

    End Function


#End Region


#End Region

End Class
