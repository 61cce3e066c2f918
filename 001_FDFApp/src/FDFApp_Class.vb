''' <summary>
''' The application object: it makes new form-data documents and names the content types the
''' documents are sent with.
''' </summary>
Public Class FDFApp_Class

    Public Function FDFCreate() As FDFDoc_Class
        Return New FDFDoc_Class
    End Function

    Public ReadOnly Property MimeFDF() As String
        Get
            Return "application/vnd.fdf"
        End Get
    End Property

    Public ReadOnly Property MimePDF() As String
        Get
            Return "application/pdf"
        End Get
    End Property

    Public ReadOnly Property MimeXDP() As String
        Get
            Return "application/vnd.adobe.xdp+xml"
        End Get
    End Property

    Public ReadOnly Property MimeXFDF() As String
        Get
            Return "application/vnd.adobe.xfdf"
        End Get
    End Property

    Public ReadOnly Property MimeXML() As String
        Get
            Return "text/xml"
        End Get
    End Property

    ' FDFDoc_Class.XmlFieldWriters.vb imports this class and calls none of its members, so it holds none.
    Public Class ConvertEncoding
    End Class

End Class
