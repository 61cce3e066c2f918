Imports System.Text
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI

''' <summary>
''' A request handled by Mono's System.Web without a web server: the posted form comes from the
''' test, and the response bytes and headers are kept for it to read.
''' </summary>
Friend Class TestWorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly _body As Byte()
    Public ReadOnly Output As New MemoryStream()
    Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(Optional postedForm As String = "")
        MyBase.New("/", Path.GetTempPath(), "page.aspx", "", New StringWriter())
        _body = Encoding.UTF8.GetBytes(postedForm)
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return If(_body.Length > 0, "POST", "GET")
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        If _body.Length > 0 AndAlso index = HeaderContentType Then Return "application/x-www-form-urlencoded"
        If _body.Length > 0 AndAlso index = HeaderContentLength Then Return _body.Length.ToString()
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
        Output.Write(data, 0, length)
    End Sub

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        Headers(GetKnownResponseHeaderName(index)) = value
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        Headers(name) = value
    End Sub

    ''' <summary>
    ''' A Page whose Request and Response are this request's. Mono's Page takes them from its
    ''' internal SetContext, which ProcessRequest calls before the page's own life cycle.
    ''' </summary>
    Public Function NewPage() As Page
        HttpContext.Current = Nothing
        Dim page As New Page()
        Dim context As New HttpContext(Me)
        GetType(Page).GetMethod("SetContext", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(page, New Object() {context})
        Return page
    End Function

End Class
