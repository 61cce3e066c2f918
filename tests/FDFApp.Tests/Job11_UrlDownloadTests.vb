Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

Public Class Job11_UrlDownloadTests

    ''' <summary>Serves body at a URL on 127.0.0.1 for count requests, asking for Basic credentials (password pw) when user is set.</summary>
    Private Shared Function Serve(body As Byte(), count As Integer, Optional user As String = Nothing) As String
        ' Binding to port 0 lets the operating system pick a free port, which is released again
        ' and handed to HttpListener.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' The listener stops after count requests, or after 30 seconds at the latest.
        Task.Delay(30000).ContinueWith(Sub(t) listener.Abort())
        ' Answers requests on a background task; count must equal the number of requests the test
        ' makes, or the loop waits until the Abort.
        Task.Run(Sub()
                     For i = 1 To count
                         Dim ctx = listener.GetContext()
                         ' KeepAlive False closes each connection after its response.
                         ctx.Response.KeepAlive = False
                         ' Built even when user is Nothing, but compared only when user is set.
                         Dim expected = "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(user & ":pw"))
                         ' A missing or wrong header gets 401 with a Basic challenge and an empty
                         ' body; the client's second try with credentials is why the secured
                         ' server counts 2 requests.
                         If user IsNot Nothing AndAlso ctx.Request.Headers("Authorization") <> expected Then
                             ctx.Response.StatusCode = 401
                             ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""forms""")
                             ctx.Response.ContentLength64 = 0
                         Else
                             ctx.Response.ContentLength64 = body.Length
                             ctx.Response.OutputStream.Write(body, 0, body.Length)
                         End If
                         ctx.Response.Close()
                     Next
                     listener.Close()
                 End Sub)
        ' The server ignores the path, so any path under the prefix gets the body; the .fdf name
        ' is only in the URL.
        Return "http://127.0.0.1:" & port & "/forms/lot.fdf"
    End Function

    <Fact>
    Public Sub DownloadsAFileAndTellsTheTypeOfAUrl()
        Dim doc As New FDFDoc_Class()
        doc.FDFSetValue("Name", "Ann", False, True)
        Dim fdf = doc.FDFSavetoBuf(FDFDoc_Class.FDFType.FDF, False)

        Dim url = Serve(fdf, 2)
        Using stream = doc.Download_RestrictedFile(url)
            Assert.Equal(0L, stream.Position)
            ' Asking for one byte more than the body returns exactly the body, so the stream holds
            ' nothing beyond it.
            Assert.Equal(fdf, New BinaryReader(stream).ReadBytes(fdf.Length + 1))
        End Using
        Assert.Equal(FDFDoc_Class.FDFType.FDF, doc.Determine_Type(url))
        ' Each check lets go of its connection, so later checks of the same address still answer.
        Dim again = Serve(fdf, 3)
        For i = 1 To 3
            Assert.Equal(FDFDoc_Class.FDFType.FDF, doc.Determine_Type(again))
        Next
        Dim png = New Byte() {137, 80, 78, 71, 13, 10, 26, 10, 1, 2, 3}
        ' The image helpers return the fetched bytes unchanged, and the Base64 variant encodes
        ' those same bytes.
        Assert.Equal(png, doc.XDP_OpenImageToBuf(Serve(png, 1), False))
        Assert.Equal(Convert.ToBase64String(png), doc.XDP_OpenImageToBase64String(Serve(png, 1)))

        Dim secured = Serve(fdf, 2, "inspector")
        Assert.Equal(CLng(fdf.Length), doc.Download_RestrictedFile(secured, "inspector", "pw").Length)
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

End Class
