Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports iTextSharp.text.pdf

' The iTextSharp that NuGet serves (the 4.1.6 port) lacks three iTextSharp 5 members the code
' calls. They are bridged here, so the calls stay as written.

''' <summary>
''' XfaForm with iTextSharp 5's static SetXfa(Byte(), PdfReader, PdfWriter). Inside FDFApp the name
''' XfaForm means this class.
''' </summary>
Public Class XfaForm
    Inherits iTextSharp.text.pdf.XfaForm

    Public Sub New(ByVal reader As PdfReader)
        MyBase.New(reader)
    End Sub

    ''' <summary>
    ''' Puts the serialized xfa:data element in xfaData in place of the data element of the form's
    ''' datasets packet, and writes the changed XFA through writer.
    ''' </summary>
    Public Overloads Shared Sub SetXfa(ByVal xfaData As Byte(), ByVal reader As PdfReader, ByVal writer As PdfWriter)
        Dim form As New iTextSharp.text.pdf.XfaForm(reader)
        Dim data As New XmlDocument
        data.Load(New MemoryStream(xfaData))
        Dim datasets As XmlNode = form.DatasetsNode
        Dim newData As XmlNode = form.DomDocument.ImportNode(data.DocumentElement, True)
        Dim oldData As XmlNode = Nothing
        For Each child As XmlNode In datasets.ChildNodes
            If child.LocalName = "data" Then oldData = child : Exit For
        Next
        If oldData Is Nothing Then
            datasets.AppendChild(newData)
        Else
            datasets.ReplaceChild(newData, oldData)
        End If
        form.Changed = True
        iTextSharp.text.pdf.XfaForm.SetXfa(form, reader, writer)
    End Sub
End Class

Friend Module iTextSharp5Bridge

    ''' <summary>iTextSharp 5's AcroFields.Item.widget_refs(idx): the reference of widget idx.</summary>
    <Extension()>
    Public Function widget_refs(ByVal item As AcroFields.Item, ByVal idx As Integer) As PdfIndirectReference
        Return item.GetWidgetRef(idx)
    End Function

    ''' <summary>iTextSharp 5's PdfReader.HasUsageRights(): the catalog's /Perms holds /UR or /UR3.</summary>
    <Extension()>
    Public Function HasUsageRights(ByVal reader As PdfReader) As Boolean
        Dim perms As PdfDictionary = reader.Catalog.GetAsDict(PdfName.Perms)
        If perms Is Nothing Then Return False
        Return perms.Contains(New PdfName("UR")) OrElse perms.Contains(New PdfName("UR3"))
    End Function

End Module
