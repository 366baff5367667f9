' Stand-in server for the suite's outside servers: NOT the real services. It listens on
' 127.0.0.1:<port> (first argument), serves one path per server and logs each request to its output.
' Start: mono Services.exe <port> [<data folder>]
Imports System.IO
Imports System.Net

Module Program

    ''' <summary>The data folder of the data servers' working replacements (second argument, may be empty).</summary>
    Public DataFolder As String = ""

    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Aufruf: Services.exe <Port> [<Datenordner>]")
            Return 1
        End If
        If args.Length > 1 Then DataFolder = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Console.Out.Flush()
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Answer(ctx)
            Catch ex As Exception
                Console.WriteLine("error " & ex.Message)
                Console.Out.Flush()
                Try
                    ctx.Response.StatusCode = 500
                    ctx.Response.Close()
                Catch
                End Try
            End Try
        Loop
    End Function

    Private Sub Answer(ByVal ctx As HttpListenerContext)
        Dim body As String
        Using r As New StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8)
            body = r.ReadToEnd()
        End Using
        Dim path As String = ctx.Request.Url.AbsolutePath
        Dim action As String = If(ctx.Request.Headers("SOAPAction"), "").Trim(""""c)
        Console.WriteLine(ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery & " " & action & " " & body)
        Console.Out.Flush()

        Dim reply As String = Nothing
        Dim bytes As Byte() = Nothing
        Dim contentType As String = "text/xml; charset=utf-8"
        Select Case path.ToLowerInvariant()
            ' 002: the user-licence service
            Case "/bauuserlicenceservice" : reply = UserLicence.Answer(action, body)

            ' 005, 007: LicenceService17
            Case "/licenceservice17" : reply = LicenceService17.Answer(action, body)

            ' 005, 007: the data service PartnerService17
            Case "/partnerservice17" : reply = PartnerService17.Answer(action, body)

            ' 008: the PRD web service
            Case "/prdwebservice" : reply = Prd.Answer(body)

            ' 007: the published eye-catcher drawings, GET /Drawings/<file name> from <data>/drawings/published
            Case "/drawings/" & IO.Path.GetFileName(path).ToLowerInvariant()
                Dim f As String = IO.Path.Combine(DataFolder, "drawings", "published", IO.Path.GetFileName(path))
                If File.Exists(f) Then bytes = File.ReadAllBytes(f) : contentType = "application/octet-stream"

        End Select

        If reply IsNot Nothing Then bytes = Text.Encoding.UTF8.GetBytes(reply)
        If bytes Is Nothing Then
            ctx.Response.StatusCode = 404
            ctx.Response.Close()
            Return
        End If
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>The text of the first element with this local name in a SOAP request, or "".</summary>
    Public Function SoapValue(ByVal body As String, ByVal name As String) As String
        Dim e As XElement = XDocument.Parse(body).Descendants().FirstOrDefault(Function(x) x.Name.LocalName = name)
        Return If(e Is Nothing, "", e.Value)
    End Function

    ''' <summary>A SOAP 1.1 envelope around the given body content.</summary>
    Public Function SoapEnvelope(ByVal content As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>" &
            content & "</s:Body></s:Envelope>"
    End Function

End Module
