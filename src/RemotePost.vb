' Sends HTTP requests built from the name/value pairs or JSON text collected on an instance, and
' keeps the decoded reply in fields read through the read-only properties. Callers add data with
' AddParam, AddParamEncoded, AddCookie or AddJSON, set Url, then call one send method, which
' creates its own WebClient or SecureWebClient for that call. Form methods join Inputs into an
' ISO-8859-15 body, and JSON methods encode msJSON as UTF-8. The SecureWebClient variants attach a
' client certificate picked by NIF/CIF or by serial number. PostDFAuthServicios also reads a
' status from the reply and, on success, stores two cookie values in Cookie1 and Cookie2.
Imports System.Net
Imports System.Collections.Specialized
Imports System.Text
Imports System.Web
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Imports Newtonsoft
Imports Newtonsoft.Json.Linq

Public Class RemotePost

    ''' <summary>
    ''' Pairs for the request body, kept across calls: nothing clears them, so a second send on the
    ''' same instance resends every earlier pair. Adding a name twice keeps one key whose value
    ''' reads back as the values joined by a comma, e.g. a=1 then a=2 is sent as "a=1,2".
    ''' </summary>
    Private Inputs As NameValueCollection = New NameValueCollection()
    ''' <summary>
    ''' Sent only by Post, in its Cookie header.
    ''' </summary>
    Private Cookies As NameValueCollection = New NameValueCollection()

    ''' <summary>
    ''' Target of every send method. Method is read only by PostWithCertDF; the others use POST, or
    ''' GET for the PDF download.
    ''' </summary>
    Public Url As String = ""
    Public Method As String = "POST"
    Public FormName As String = "form1"

    ''' <summary>
    ''' Set only when a PDF reply arrives, in Post, PostWithCert or PostWithCert_DownloadPDF; other
    ''' replies leave the earlier bytes in place.
    ''' </summary>
    Private moRespuestaPostByte() As Byte
    Private msRespuestaPostString As String
    ''' <summary>
    ''' Holds "HTML", "TXT", "PDF", "JSON", "OK" or "ERROR" depending on the method and the reply;
    ''' methods that don't set it leave the earlier value.
    ''' </summary>
    Private msTipoDevuelto As String
    ''' <summary>
    ''' REFRENTA and REFRENTAV values cut from the Set-Cookie header by PostDFAuthServicios on a
    ''' successful status.
    ''' </summary>
    Private msCookie1 As String
    Private msCookie2 As String
    ''' <summary>
    ''' Set by AddJSON and sent unchanged by Post_ValidarModelosJSON and PostWithCert_ModelosJSON;
    ''' it must be set before either is called, because UTF8.GetBytes throws on Nothing.
    ''' </summary>
    Private msJSON As String

    ''' <summary>
    ''' ServicePointManager.SecurityProtocol is process-wide, so creating any instance switches
    ''' every later connection in the process to TLS 1.2 only.
    ''' </summary>
    Public Sub New()
        ' Asignamos TLS 1.2
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    Public ReadOnly Property RespuestaPostByte() As Byte()
        Get
            Return moRespuestaPostByte
        End Get
    End Property

    Public ReadOnly Property RespuestaPostString() As String
        Get
            Return msRespuestaPostString
        End Get
    End Property

    Public ReadOnly Property TipoDevuelto() As String
        Get
            Return msTipoDevuelto
        End Get
    End Property

    Public ReadOnly Property Cookie1() As String
        Get
            Return msCookie1
        End Get
    End Property

    Public ReadOnly Property Cookie2() As String
        Get
            Return msCookie2
        End Get
    End Property

    ''' <summary>
    ''' The value is stored as given; it must already be form-encoded if it may hold "&amp;", "=" or
    ''' non-Latin characters, because the send methods join pairs without escaping.
    ''' </summary>
    Public Sub AddParam(ByVal name As String, ByVal value As String)
        Inputs.Add(name, value)
    End Sub

    ''' <summary>
    ''' Encodes with ISO-8859-15 byte values to match the body encoding, e.g. "José Ruiz" becomes
    ''' "Jos%e9+Ruiz". The name itself is not encoded.
    ''' </summary>
    Public Sub AddParamEncoded(ByVal name As String, ByVal value As String)
        Inputs.Add(name, HttpUtility.UrlEncode(value, System.Text.Encoding.GetEncoding("iso-8859-15")))
    End Sub

    Public Sub AddCookie(ByVal name As String, ByVal value As String)
        Cookies.Add(name, value)
    End Sub

    ''' <summary>
    ''' Replaces any earlier JSON, since only one body is held.
    ''' </summary>
    Public Sub AddJSON(ByVal value As String)
        msJSON = value
    End Sub

    ''' <summary>
    ''' Form post with no client certificate; the reply is classified by its exact Content-Type.
    ''' </summary>
    Public Sub Post()
        Dim myWebClient = New WebClient()
        myWebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"
        Dim sb As New StringBuilder("")
        Dim outputb() As Byte
        Dim responseb() As Byte

        ' Joins pairs in insertion order with "&" only between them, e.g. a=1 and b=2 give
        ' "a=1&b=2"; with no pairs the body is empty.
        For i As Integer = 0 To Inputs.Count - 1
            sb.Append(Inputs.Keys(i))
            sb.Append("=")
            sb.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                sb.Append("&")
            End If
        Next

        ' HasKeys is False when no cookie was added, so no Cookie header is sent. The pairs go
        ' in one Cookie header, separated by "; ".
        If (Cookies.HasKeys) Then
            For i As Integer = 0 To Cookies.Count - 1
                myWebClient.Headers("Cookie") = If(i = 0, "", myWebClient.Headers("Cookie") & "; ") & Cookies.Keys(i) & "=" & Cookies(i)
            Next
        End If

        ' Uses the same code page as AddParamEncoded, so percent-escapes and raw characters agree.
        outputb = Encoding.GetEncoding("iso-8859-15").GetBytes(sb.ToString())
        ' UploadData throws a WebException on a non-success status or a network failure, and
        ' nothing in this method catches it.
        responseb = myWebClient.UploadData(Url, "POST", outputb)

        ' Values are compared as exact strings, so case and spacing must match a listed value. For
        ' example, "text/html; charset=UTF-8" matches nothing and leaves RespuestaPostString and
        ' TipoDevuelto as they were. Every text type listed, a bare "text/html" included, is
        ' decoded as ISO-8859-15.
        Select Case myWebClient.ResponseHeaders("Content-Type")
            Case "text/html; charset=ISO-8859-1", "text/html; charset=iso-8859-15", "text/html;charset=ISO-8859-1", "text/html; charset=ISO-8859-15"
                msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
                msTipoDevuelto = "HTML"
            Case "text/html"
                msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
                msTipoDevuelto = "HTML"
            Case "text/plain; charset=ISO-8859-1", "text/plain;charset=ISO-8859-1", "text/plain; charset=ISO-8859-15"
                msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
                msTipoDevuelto = "TXT"
            Case "application/pdf"
                moRespuestaPostByte = responseb
                msTipoDevuelto = "PDF"
        End Select

        myWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Authenticates and stores the session cookies. The reply is parsed as JSON for fiscal year
    ''' 2024 onwards and as XML before that. Cookies added with AddCookie are not sent here.
    ''' </summary>
    Public Sub PostDFAuthServicios(psAnoFiscal As Integer)
        Dim myWebClient = New WebClient()
        myWebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"
        Dim sb As New StringBuilder("")
        Dim outputb() As Byte
        Dim responseb() As Byte

        For i As Integer = 0 To Inputs.Count - 1
            sb.Append(Inputs.Keys(i))
            sb.Append("=")
            sb.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                sb.Append("&")
            End If
        Next

        outputb = Encoding.GetEncoding("iso-8859-15").GetBytes(sb.ToString())
        responseb = myWebClient.UploadData(Url, "POST", outputb)

        ' Only the decoded string is kept here, and the status is read from it below. Any other
        ' Content-Type leaves the string from an earlier call, and that string is what gets
        ' parsed.
        Select Case myWebClient.ResponseHeaders("Content-Type")
            ' Debemos controlar si viene JSON

            Case "text/xml;charset=ISO-8859-1", "text/xml; charset=iso-8859-15", "text/html", "text/html; charset=iso-8859-15", "text/xml; charset=ISO-8859-1", "text/html; charset=ISO-8859-15"
                msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
            Case "text/json; charset=UTF-8", "text/xml; charset=UTF-8"
                msRespuestaPostString = Encoding.UTF8.GetString(responseb)
        End Select

        ' For example, psAnoFiscal 2024 takes the JSON branch and 2023 the XML one.
        If psAnoFiscal >= 2024 Then
            Dim jsonResponse As JObject
            Dim status As JToken

            jsonResponse = JObject.Parse(msRespuestaPostString)
            status = jsonResponse("status")

            ' CStr reads the token's text. A status other than OK or KO changes neither
            ' TipoDevuelto nor the string.
            If (CStr(status) = "OK") Then
                Dim sSetCookie As String
                Dim iPos1 As Short
                Dim iPos2 As Short

                sSetCookie = myWebClient.ResponseHeaders("Set-Cookie")

                ' 9 and 10 are the lengths of "REFRENTA=" and "REFRENTAV=". "REFRENTA=" cannot
                ' match inside "REFRENTAV=" because V comes before "=". For "REFRENTA=ab12;
                ' path=/", iPos1 = 0 + 9 = 9, iPos2 = 13, and Substring(9, 4) gives "ab12". Each
                ' value must be followed by ";".
                iPos1 = sSetCookie.IndexOf("REFRENTA=") + 9
                iPos2 = sSetCookie.IndexOf(";", iPos1)
                msCookie1 = sSetCookie.Substring(iPos1, iPos2 - iPos1)

                iPos1 = sSetCookie.IndexOf("REFRENTAV=") + 10
                iPos2 = sSetCookie.IndexOf(";", iPos1)
                msCookie2 = sSetCookie.Substring(iPos1, iPos2 - iPos1)

                msTipoDevuelto = "OK"

            ElseIf (CStr(status) = "KO") Then
                msTipoDevuelto = "ERROR"
                ' The raw JSON in RespuestaPostString is replaced by "codigo_error - mensaje".
                msRespuestaPostString = jsonResponse("codigo_error").ToString & " - " & jsonResponse("mensaje").ToString
            End If

        Else

            Dim xmlRespuesta As XmlDocument
            xmlRespuesta = New XmlDocument()
            Dim xmlReaderSettings As XmlReaderSettings = New XmlReaderSettings()
            ' DTDs in the reply are parsed, but with XmlResolver set to Nothing no external entity
            ' or DTD file is fetched.
            xmlReaderSettings.DtdProcessing = DtdProcessing.Parse
            xmlReaderSettings.XmlResolver = Nothing
            xmlRespuesta.Load(XmlReader.Create(New StringReader(msRespuestaPostString), xmlReaderSettings))

            Dim lsCodStatus As String = ""

            ' Expects a root element refrenta with a status child; if either node is missing, a
            ' NullReferenceException leaves this method.
            lsCodStatus = xmlRespuesta.DocumentElement.SelectNodes("/refrenta")(0).SelectSingleNode("status").InnerText

            If (lsCodStatus = "0" OrElse lsCodStatus = "00") Then
                ' En la informativa en lugar de valor 0 devuelve 00. Ver ejemplo 180.xml

                Dim sSetCookie As String
                Dim iPos1 As Short
                Dim iPos2 As Short

                sSetCookie = myWebClient.ResponseHeaders("Set-Cookie")

                iPos1 = sSetCookie.IndexOf("REFRENTA=") + 9
                iPos2 = sSetCookie.IndexOf(";", iPos1)
                msCookie1 = sSetCookie.Substring(iPos1, iPos2 - iPos1)

                iPos1 = sSetCookie.IndexOf("REFRENTAV=") + 10
                iPos2 = sSetCookie.IndexOf(";", iPos1)
                msCookie2 = sSetCookie.Substring(iPos1, iPos2 - iPos1)

                msTipoDevuelto = "OK"
            Else
                msTipoDevuelto = "ERROR"
                ' Replaces the raw XML with "codigo - descripcion" from refrenta/error; e.g.
                ' codigo 3 and descripcion X give "3 - X".
                msRespuestaPostString = xmlRespuesta.DocumentElement.SelectNodes("/refrenta")(0).SelectSingleNode("error").SelectSingleNode("codigo").InnerText & " - " & xmlRespuesta.DocumentElement.SelectNodes("/refrenta")(0).SelectSingleNode("error").SelectSingleNode("descripcion").InnerText
            End If
        End If

        myWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Same form post as Post, but with a client certificate found by NIF/CIF subject name, the
    ''' default proxy and the current Windows credentials. It also accepts JSON replies and sends no
    ''' cookies.
    ''' </summary>
    Public Sub PostWithCert(ByVal psNIFCIF As String)
        Dim myWebClient = New SecureWebClient()
        myWebClient.Proxy = WebRequest.DefaultWebProxy
        myWebClient.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        myWebClient.NIFCIF = psNIFCIF
        myWebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"
        Dim sb As New StringBuilder("")
        Dim outputb() As Byte
        Dim responseb() As Byte

        For i As Integer = 0 To Inputs.Count - 1
            sb.Append(Inputs.Keys(i))
            sb.Append("=")
            sb.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                sb.Append("&")
            End If
        Next

        outputb = Encoding.GetEncoding("iso-8859-15").GetBytes(sb.ToString())
        responseb = myWebClient.UploadData(Url, "POST", outputb)

        Select Case myWebClient.ResponseHeaders("Content-Type")
            Case "text/html; charset=ISO-8859-1", "text/html; charset=iso-8859-15", "text/html;charset=ISO-8859-1", "text/html; charset=ISO-8859-15"
                msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
                msTipoDevuelto = "HTML"
            Case "text/html"
                msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
                msTipoDevuelto = "HTML"
            Case "application/pdf"
                moRespuestaPostByte = responseb
                msTipoDevuelto = "PDF"
            ' Both listed JSON charsets are decoded as ISO-8859-15.
            Case "application/json; charset=ISO-8859-15", "application/json; charset=ISO-8859-1"
                msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
                msTipoDevuelto = "JSON"
        End Select

        myWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Like PostWithCert, but the reply is always decoded as ISO-8859-15 whatever its type, and
    ''' TipoDevuelto is not set.
    ''' </summary>
    Public Sub PostWithCert_Informativas(ByVal psNIFCIF As String)
        Dim myWebClient = New SecureWebClient()
        myWebClient.Proxy = WebRequest.DefaultWebProxy
        myWebClient.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        myWebClient.NIFCIF = psNIFCIF
        myWebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"
        Dim sb As New StringBuilder("")
        Dim outputb() As Byte
        Dim responseb() As Byte

        For i As Integer = 0 To Inputs.Count - 1
            sb.Append(Inputs.Keys(i))
            sb.Append("=")
            sb.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                sb.Append("&")
            End If
        Next

        outputb = Encoding.GetEncoding("iso-8859-15").GetBytes(sb.ToString())
        responseb = myWebClient.UploadData(Url, "POST", outputb)

        msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)

        myWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' A non-empty serial number picks the certificate, and the NIF/CIF is then not passed to the
    ''' client. The reply is decoded as in PostWithCert_Informativas.
    ''' </summary>
    Public Sub PostWithCert_Modelos(ByVal psNIFCIF As String, Optional ByVal psNumSerieCert As String = "")
        Dim myWebClient = New SecureWebClient()
        myWebClient.Proxy = WebRequest.DefaultWebProxy
        myWebClient.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        If psNumSerieCert <> "" Then
            myWebClient.NumSerieCertificado = psNumSerieCert
        Else
            myWebClient.NIFCIF = psNIFCIF
        End If
        myWebClient.Headers("Content-Type") = "application/x-www-form-urlencoded"
        Dim sb As New StringBuilder("")
        Dim outputb() As Byte
        Dim responseb() As Byte

        For i As Integer = 0 To Inputs.Count - 1
            sb.Append(Inputs.Keys(i))
            sb.Append("=")
            sb.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                sb.Append("&")
            End If
        Next

        ' The body goes to Funciones.EscribirLog before the upload, so it is passed there even if
        ' the upload then fails.
        Funciones.EscribirLog(sb.ToString)

        outputb = Encoding.GetEncoding("iso-8859-15").GetBytes(sb.ToString())
        responseb = myWebClient.UploadData(Url, "POST", outputb)

        msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)

        myWebClient.Dispose()
    End Sub


    ''' <summary>
    ''' JSON post with no client certificate, through the default proxy with Windows credentials;
    ''' both the request and the reply are UTF-8.
    ''' </summary>
    Public Sub Post_ValidarModelosJSON()
        Dim myWebClient As New WebClient
        myWebClient.Proxy = WebRequest.DefaultWebProxy
        myWebClient.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Headers("Content-Type") = "application/json;charset=UTF-8"
        Dim outputb() As Byte
        Dim responseb() As Byte

        outputb = System.Text.Encoding.UTF8.GetBytes(msJSON)
        responseb = myWebClient.UploadData(Url, "POST", outputb)
        msRespuestaPostString = System.Text.Encoding.UTF8.GetString(responseb)
        myWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Certificate counterpart of Post_ValidarModelosJSON; the certificate is chosen as in
    ''' PostWithCert_Modelos.
    ''' </summary>
    Public Sub PostWithCert_ModelosJSON(psNIFCIF As String, Optional ByVal psNumSerieCert As String = "")
        Dim myWebClient = New SecureWebClient()
        myWebClient.Proxy = WebRequest.DefaultWebProxy
        myWebClient.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        If psNumSerieCert <> "" Then
            myWebClient.NumSerieCertificado = psNumSerieCert
        Else
            myWebClient.NIFCIF = psNIFCIF
        End If

        myWebClient.Headers("Content-Type") = "application/json;charset=UTF-8"
        Dim outputb() As Byte
        Dim responseb() As Byte

        outputb = System.Text.Encoding.UTF8.GetBytes(msJSON)
        responseb = myWebClient.UploadData(Url, "POST", outputb)
        msRespuestaPostString = System.Text.Encoding.UTF8.GetString(responseb)
        myWebClient.Dispose()
    End Sub


    Public Sub PostWithCert_ModelosTGVI(ByVal psNIFCIF As String, Optional ByVal psNumSerieCert As String = "")
        Dim myWebClient = New SecureWebClient()
        myWebClient.Proxy = WebRequest.DefaultWebProxy
        myWebClient.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        If psNumSerieCert <> "" Then
            myWebClient.NumSerieCertificado = psNumSerieCert
        Else
            myWebClient.NIFCIF = psNIFCIF
        End If

        ' The body is still the "&"-joined pairs; only the declared Content-Type differs from
        ' PostWithCert_Modelos.
        myWebClient.Headers("Content-Type") = "text/plain"
        Dim sb As New StringBuilder("")
        Dim outputb() As Byte
        Dim responseb() As Byte

        For i As Integer = 0 To Inputs.Count - 1
            sb.Append(Inputs.Keys(i))
            sb.Append("=")
            sb.Append(Inputs(i))
            If (i < Inputs.Count - 1) Then
                sb.Append("&")
            End If
        Next

        outputb = Encoding.GetEncoding("iso-8859-15").GetBytes(sb.ToString())
        responseb = myWebClient.UploadData(Url, "POST", outputb)

        msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
        myWebClient.Dispose()
    End Sub

    ''' <summary>
    ''' Fetches Url with GET and no body, so Inputs are ignored. TipoDevuelto becomes "PDF" without
    ''' checking the reply's type, and the bytes are also kept as an ISO-8859-15 string.
    ''' </summary>
    Public Sub PostWithCert_DownloadPDF(ByVal psNIFCIF As String, Optional ByVal psNumSerieCert As String = "")
        Dim myWebClient = New SecureWebClient()
        Dim responseb As Byte()
        myWebClient.Proxy = WebRequest.DefaultWebProxy
        myWebClient.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        If psNumSerieCert <> "" Then
            myWebClient.NumSerieCertificado = psNumSerieCert
        Else
            myWebClient.NIFCIF = psNIFCIF
        End If

        responseb = myWebClient.DownloadData(Url)

        msRespuestaPostString = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
        moRespuestaPostByte = responseb
        msTipoDevuelto = "PDF"

        myWebClient.Dispose()
    End Sub


    ''' <summary>
    ''' Returns the reply text instead of storing it. Any exception while sending is logged and ends
    ''' the process with exit code -1, so a failed call never returns.
    ''' </summary>
    Public Function PostWithCertDF(ByVal psNIFCIF As String) As String
        Dim myWebClient = New SecureWebClient()
        Dim responseb() As Byte
        myWebClient.Proxy = WebRequest.DefaultWebProxy
        myWebClient.Credentials = CredentialCache.DefaultCredentials
        myWebClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        myWebClient.NIFCIF = psNIFCIF
        myWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
        Dim responseStr = ""
        Try
            ' Inputs are sent as they are, since AddParamEncoded has already form-encoded them,
            ' with Method rather than a fixed POST.
            responseb = myWebClient.UploadData(Url, Method, Encoding.GetEncoding("iso-8859-15").GetBytes(String.Join("&", Inputs.AllKeys.Select(Function(k) k & "=" & Inputs(k)))))
            myWebClient.Dispose()
            responseStr = Encoding.GetEncoding("iso-8859-15").GetString(responseb)
        Catch exc As Exception
            Funciones.EscribirLog(exc.ToString)
            Environment.Exit(-1)
        End Try
        Return responseStr
    End Function

End Class
