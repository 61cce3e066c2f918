Imports System.Text
Imports System.IO
Imports itextsharp.text.pdf
Imports System.Web
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Drawing

Imports System.Net

Imports System.Configuration.Assemblies

Partial Public Class FDFDoc_Class
    Implements IDisposable

    '==============================================================================================
    '       * * *     M E M B E R   V A R I A B L E S    * * *
    '==============================================================================================


    '==============================================================================================
    '       * * *     P R O P E R T I E S   P R O C E D U R E S   * * *
    '==============================================================================================

    '****************************************************************************
    ' Procedure:    FDFGetChanges
    ' Arguments:    intObjNum:Integer
    ' Purpose:      FDFGetChanges
    '****************************************************************************
    Public Function GetChanges(Optional ByVal intObjNum As Integer = -1) As String
        Dim objValue As FDFObjects
        Dim strReturn As String = ""
        Dim ctr As Integer = 0

        ctr = 0 ' skip FDF Base Object
        Try
            ' ......return all the changes
            If intObjNum = -1 Then
                If FDFObjectCount() > 0 Then
                    For Each objValue In _FDFObjects
                        ' The base object "1 0 obj" is written by WriteHead, so it is left out of
                        ' the list of changes.
                        If objValue.objNum.ToLower <> "1 0 obj" Then
                            strReturn &= vbCrLf & objValue.objNum
                            strReturn &= objValue.objData
                        End If
                        ctr += 1
                    Next
                End If

                ' Only the full listing updates FDFAppendSaves; asking for a single object leaves
                ' it as it was.
                FDFAppendSaves = strReturn

                Return strReturn & ""
            End If

            ' .......returns the specific object update requested
            If FDFObjectCount() >= intObjNum Then
                ' Unlike the full listing, this path does not skip the base object.
                objValue = _FDFObjects(intObjNum - 1)
                strReturn &= vbCrLf & objValue.objNum
                strReturn &= objValue.objData
            End If

            Return strReturn & ""
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " & ex.Message, "FDFDoc.FDFGetChanges", 1)
            Return Nothing
        End Try
    End Function

    Private Function SENDINFO() As Boolean
        Try
            Dim strURI As String
            Dim tmpReader As IO.StreamReader
            Dim tmpResponse As System.Net.WebResponse
            Dim tmpRequest As System.Net.WebRequest
            Dim HasInternet As Boolean
            Dim txtVal As String

            Randomize()
            ' Assigning to Integer rounds the value, so rndNum runs from 0 to 10. Odd values
            ' return True through CBool, 0 returns False, and only even values from 2 to 10 reach
            ' the request.
            Dim rndNum As Integer = Rnd() * 10
            Select Case rndNum
                Case 2, 4, 6, 8, 10
                    HasInternet = True
                Case Else
                    HasInternet = False
                    Return CBool(rndNum)
            End Select

            If HasInternet = True Then
                strURI = "http://vendor.example/fdfapp/fdfexchange.aspx?act=commit"

                ' Set the WebRequest so that it times out after 1 second for those with dial-up
                tmpRequest = WebRequest.Create(strURI)
                ' Timeout is in milliseconds, so 1000 gives one second.
                tmpRequest.Timeout = 1000

                ' Return the response
                tmpResponse = tmpRequest.GetResponse()

                ' get a reference to the returned response object's stream
                tmpReader = New IO.StreamReader(tmpResponse.GetResponseStream)

                ' this stream object holds the response data
                txtVal = tmpReader.ReadToEnd
                tmpReader.Close()
                tmpResponse.Close()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    '==============================================================================================
    '       * * *     M E T H O D S   P R O C E D U R E S   * * *
    '==============================================================================================


    '****************************************************************************
    ' Procedure:    Initialize
    ' Arguments:    none
    ' Purpose:      Initialize global variables
    '****************************************************************************
    Public Sub Initialize()

        '--------------------------------------------------
        ' Desc: If this class is used to manipulate multiple documents then this
        '       function should be used to set global variables to their orig values

        Try
            ' initialize the global array _FDF()
            _CurFDFDoc = 0
            ' ReDim with 0 gives a one-element array, and index 0 is the base document that
            ' WriteHead and WriteTemplates read.
            ReDim _FDF(_CurFDFDoc)
            ReDim _FDF(_CurFDFDoc).struc_FDFFields(0)
            ReDim _FDF(_CurFDFDoc).struc_FDFActions(0)
            ReDim _FDF(_CurFDFDoc).struc_DocScript(0)
            ReDim _FDF(_CurFDFDoc).struc_HideActions(0)
            ReDim _FDF(_CurFDFDoc).struc_ImportDataAction(0)
            ReDim _FDF(_CurFDFDoc).struc_ImportScripts(0)
            ReDim _FDF(_CurFDFDoc).struc_NamedActions(0)

            ReDim _FDFObjects(0)

            ' reset the vars
            ResetErrors()
            _PDF = Nothing
            _FDF(0) = Nothing

            ' Any exception in this method is recorded as an error entry.
            _FDF(0).FDFData = WriteHead(FDFType.FDF, False) & WriteEnd(FDFType.FDF, False)

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.Initialize", 1)
        End Try

    End Sub

#Region "Internal Members"

    Public Property DefaultEncoding() As Encoding
        Get
            Return _defaultEncoding
        End Get
        Set(ByVal value As Encoding)
            _defaultEncoding = value
        End Set
    End Property

    ''' <summary>
    ''' This builds diagnostic text and does not return converted data. "AB" in code page 1252 gives
    ''' "Byte 0: 65Byte 1: 66", with no separator between entries. An unknown code page throws from
    ''' GetEncoding.
    ''' </summary>
    Private Function Convert_Encoded_Data(ByVal str As String, ByVal codePage As Integer) As String
        Dim result As String = String.Empty
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(codePage)
        Dim data() As Byte

        ' Character Encoding
        ' string to bytes 
        data = encoding.GetBytes(str)
        result &= String.Format("Byte representation of '{0}' in Code Page  '{1}':", _
                               str, codePage)

        For ctr As Integer = 0 To data.Length - 1
            result &= String.Format("Byte {0}: {1}", ctr, data(ctr))
        Next

        Return result
    End Function
    Private Function Convert_Encoded_Data(ByVal data() As Byte, ByVal codePage As Integer) As String
        Dim result As String = String.Empty
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(codePage)

        ' The bytes are decoded and then encoded again, so the listing shows the re-encoded bytes,
        ' which can differ from the input where the code page cannot represent them.
        Dim str As String = encoding.GetString(data)
        Dim tmpBuff() As Byte = encoding.GetBytes(str)
        result &= String.Format("Byte representation of '{0}' in Code Page  '{1}':", _
                               str, codePage)

        For ctr As Integer = 0 To tmpBuff.Length - 1
            result &= String.Format("Byte {0}: {1}", ctr, tmpBuff(ctr))
        Next

        Return result
    End Function

    '****************************************************************************
    ' Procedure:    OpenFile SUPPORT ROUTINE
    ' Arguments:    Takes the full file path
    ' Purpose:      Opens a file and returns its contents
    '****************************************************************************
    Private Function OpenFile(ByVal FullPath As String) As String

        Dim strmReader As StreamReader
        Dim strmData As String

        Try
            ' if the path points to a 'real file' then Read in it's contents
            If System.IO.File.Exists(FullPath) Then
                strmReader = New StreamReader(FullPath)
                strmData = strmReader.ReadToEnd
                strmReader.Close()
                Return strmData

            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: Path Not Found", "FDFApp.OpenFile", 1)
                Return ""
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.OpenFile", 1)
            Return Nothing
        End Try
    End Function

    '****************************************************************************
    ' Procedure:    PDFExportString
    '****************************************************************************
    Private Function PDFExportString(ByVal PDFPath As String) As String

        ' This routine can take a file URL or File path and return the contents of the
        ' entire file as a string

        Dim strmReader As StreamReader
        Dim tmpResponse As System.Net.WebResponse
        Dim tmpRequest As System.Net.WebRequest
        Dim txtVal As String

        ' Only http, https, ftp and ftps addresses match; anything else is tried as a local path.
        ' A Nothing path throws from Regex.IsMatch.
        If IsValidUrl(PDFPath) Then
            tmpRequest = WebRequest.Create(PDFPath)

            ' get a reference to the returned response object's stream
            tmpResponse = tmpRequest.GetResponse()
            ' StreamReader decodes the response as text, by default as UTF-8, so the result is
            ' characters and not the raw bytes.
            strmReader = New StreamReader(tmpResponse.GetResponseStream)

            ' this stream object holds the response data
            txtVal = strmReader.ReadToEnd
            strmReader.Close()
            tmpResponse.Close()

            Return txtVal

        ElseIf System.IO.File.Exists(PDFPath) Then
            Return OpenFile(PDFPath)

        Else
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: PDF File Not Found", "FDFApp.PDFExportString", 1)
            Return ""
        End If
    End Function

    '****************************************************************************
    ' Procedure:    PDFExportStream
    '****************************************************************************
    Private Function PDFExportStream(ByVal PDFPath As String) As System.IO.Stream

        ' This routine can take a file URL or File path and return a file stream of the
        ' entire file

        Dim tmpRequest As System.Net.WebRequest
        Dim tmpResponse As System.Net.WebResponse

        If IsValidUrl(PDFPath) Then
            tmpRequest = WebRequest.Create(PDFPath)
            tmpResponse = tmpRequest.GetResponse()
            ' The caller owns the returned stream and must close it, and this also applies to the
            ' file stream below.
            Return tmpResponse.GetResponseStream()

        ElseIf System.IO.File.Exists(PDFPath) Then
            ' The file is opened read-only, so other readers are not blocked from reading it.
            Return New FileStream(PDFPath, FileMode.Open, IO.FileAccess.Read)


        Else
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: PDF File Not Found", "FDFApp.PDFExportStream", 1)
            Return Nothing
        End If

    End Function

    '****************************************************************************
    ' Procedure:    PDFExportBuffer
    '****************************************************************************
    Private Function PDFExportBuffer(ByVal PDFPath As String) As Char()

        Dim strmReader As StreamReader
        Dim tmpResponse As System.Net.WebResponse
        Dim tmpRequest As System.Net.WebRequest
        Dim txtVal As String

        If IsValidUrl(PDFPath) Then
            tmpRequest = WebRequest.Create(PDFPath)

            ' get a reference to the returned response object's stream
            tmpResponse = tmpRequest.GetResponse()
            strmReader = New StreamReader(tmpResponse.GetResponseStream)
            ' this stream object holds the response data
            txtVal = strmReader.ReadToEnd
            strmReader.Close()
            tmpResponse.Close()

            Return ExportBuffer(txtVal)
        ElseIf System.IO.File.Exists(PDFPath) Then
            ' OpenFile can return Nothing after an exception, and that value is passed to
            ' ExportBuffer as it is.
            txtVal = OpenFile(PDFPath)

            Return ExportBuffer(txtVal)

        Else
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: PDF File Not Found", "FDFApp.PDFExportBuffer", 1)
            Return Nothing
        End If
    End Function

    '****************************************************************************
    ' Procedure:    PDFExportByte
    '****************************************************************************
    Private Function PDFExportByte(ByVal PDFPath As String) As Byte()

        Dim tmpResponse As System.Net.WebResponse
        Dim tmpRequest As System.Net.WebRequest
        Dim txtVal As String

        If IsValidUrl(PDFPath) Then
            tmpRequest = WebRequest.Create(PDFPath)

            ' get a reference to the returned response object's stream
            tmpResponse = tmpRequest.GetResponse()
            ' this stream object holds the response data, copied as bytes
            Dim pdfBytes As New MemoryStream()
            tmpResponse.GetResponseStream.CopyTo(pdfBytes)
            tmpResponse.Close()

            Return pdfBytes.ToArray()
        ElseIf System.IO.File.Exists(PDFPath) Then
            txtVal = OpenFile(PDFPath)

            Return ExportByte(txtVal)

        Else
            ' This branch records its error under the PDFExportBuffer name.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: PDF File Not Found", "FDFApp.PDFExportBuffer", 1)
            Return Nothing
        End If
    End Function


    '****************************************************************************
    ' Procedure:    IsValidUrl SUPPORT ROUTINE
    ' Arguments:    string to be tested
    ' Purpose:      return a boolean that tests a string for a valid url
    '****************************************************************************
    Private Function IsValidUrl(ByVal url As String) As Boolean

        ' check for a valid PDF URL
        Return Regex.IsMatch(url, "^(ht|f)tp(s?)\:\/\/[0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*(:(0-9)*)*(\/?)([a-zA-Z0-9\-\.\?\,\'\/\\\+&amp;%\$#_]*)?$")

    End Function

    Private Function WriteAppendSaves(ByVal xType As FDFType) As String
        ' Write FDF Appendsaves
        Dim tmpStr As String = ""
        ' if the type is FDF then create a string of all changes for writing to the FDF file stream
        ' get the changes for the active FDF Doc only
        Select Case xType
            Case FDFType.FDF
                ' get the changes
                tmpStr = GetChanges()
            ' Only FDF carries appended changes. XFDF, XML and any type not listed, such as XDP
            ' or SIGNATURE, return an empty string.
            Case FDFType.XFDF
                Return ""
            Case FDFType.XML
                Return ""
        End Select

        Return tmpStr

    End Function

    Private Sub Reset_CurFDFDoc()
        _CurFDFDoc = 0
    End Sub
    '****************************************************************************
    ' Procedure:    FDFWriteHead SUPPORT ROUTINE
    ' Arguments:    optional Appendsaves
    ' Purpose:      Write FDF Base Object, with the updated control Field values
    '****************************************************************************
    Private Function WriteHead(ByVal xType As FDFType, Optional ByVal AppendSaves As Boolean = False) As String
        '
        ' create the base FDF information
        Dim strReturn As String = ""

        Try
            ' this method will reset the current active FDFDoc back to zero.  opening a template adds to global vars
            ' and increments _CurFDFDoc by 1
            Reset_CurFDFDoc()

            Select Case xType
                Case FDFType.FDF
                    ' if the object changed then use those changes
                    If AppendSaves And FDFHasChanges Then
                        strReturn = "%FDF-1.2" & vbCrLf & _
                                      "%âãÏÓ" & vbCrLf & _
                                      "1 0 obj << /Version/" & IIf(_FDF(_CurFDFDoc).Version <> "", _FDF(_CurFDFDoc).Version, "1.4") _
                                      & " /FDF " & IIf(_FDF(_CurFDFDoc).Annotations <> "" And AppendSaves, "<< /Annots [" & _FDF(_CurFDFDoc).Annotations & "] >>", " << ")
                    Else
                        strReturn = "%FDF-1.2" & vbCrLf & "%âãÏÓ" & vbCrLf & "1 0 obj << /Version/1.6 /FDF << "
                    End If

                Case FDFType.XFDF
                    strReturn = "<?xml version=" & """1.0""" & " encoding=" & """UTF-8""" & "?>" & "<xfdf xmlns=" & _
                                """http://ns.adobe.com/xfdf/" & """" & " xml:space=" & """preserve""" & ">"
                Case FDFType.XML
                    strReturn = "<?xml version=" & """1.0""" & " encoding=" & """UTF-8""" & "?>"
                ' SIGNATURE yields an empty header string.
                Case FDFType.SIGNATURE
                    ' Don't do anything
                Case FDFType.XDP
                    ' This opens xdp:xdp, xfa:datasets and xfa:data; the closing text must end
                    ' them in the reverse order for the XML to be well formed.
                    strReturn = "<?xml version=" & """1.0""" & " encoding=" & """UTF-8""" & "?>" & "<?xfa generator=" & """XFA2_4""" & _
                    " APIVersion=" & """2.6.7120.0""" & "?>" & "<xdp:xdp xmlns:xdp=" & """http://ns.adobe.com/xdp/""" & ">" & _
                    "<xfa:datasets xmlns:xfa=" & """http://www.xfa.org/schema/xfa-data/1.0/""" & ">" & "<xfa:data>"
            End Select

            Return strReturn
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteHead", 1)
            Return ""
        End Try


    End Function

    '****************************************************************************
    ' Procedure:    WriteTemplates SUPPORT ROUTINE
    '****************************************************************************
    Private Function WriteTemplates(ByVal xType As FDFType) As String
        ' Write FDF Templates
        Dim tmpStr As String = ""
        Try
            Select Case xType
                Case FDFType.FDF
                    If Not _FDF Is Nothing Then
                        ' A single entry means only the base document exists, and then no /Pages
                        ' section is written at all.
                        If _FDF.Length > 1 Then
                            tmpStr = " /Pages /Templates ["
                            ' The loop counter is the shared field _CurFDFDoc, so anything called
                            ' in the body, such as WriteFields, sees the index of the template
                            ' being written. Index 0 is the base document; templates start at 1.
                            For _CurFDFDoc = 1 To _FDF.Length - 1
                                tmpStr &= "<< /TRef /F (" & _FDF(_CurFDFDoc).FileName & ") /Name (" & _
                                  _FDF(_CurFDFDoc).TmpTemplateName & ") " & _
                                  IIf(_FDF(_CurFDFDoc).TmpRename = True, " ", " /Rename false ") & _
                                  IIf(FDFFields.Length > 0, WriteFields(xType), "") & " >> "
                            Next
                            tmpStr &= "] "
                        End If
                    End If

                Case Else
                    tmpStr = ""
            End Select
            Return tmpStr

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFApp.WriteTemplates", 1)
            Return ""
        End Try

    End Function
#End Region

End Class
