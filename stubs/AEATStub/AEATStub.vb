' Stand-in for the tax agency's servers (prewww1/prewww2.aeat.es, www1/www2/www4/www9.agenciatributaria.gob.es),
' so that AEATCom can run here. It is not the agency's service: its answers come from the request and from a
' register of taxpayers (one line each: NIF|Nombre|Referencia|Ratificado), and what it is sent stays in memory.
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports Newtonsoft.Json.Linq

Module AEATStub

    Private Const NS_VNIF As String = "http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/burt/jdit/ws/"
    Private ReadOnly ISO As Encoding = Encoding.GetEncoding("iso-8859-1")

    ''' <summary>NIF -> {NIF, Nombre, Referencia, Ratificado}.</summary>
    Private ReadOnly mRegistro As New Dictionary(Of String, String())
    ''' <summary>REFRENTA cookie -> {NIF, REFRENTAV cookie}.</summary>
    Private ReadOnly mSesiones As New Dictionary(Of String, String())
    Private ReadOnly mEnvios As New Dictionary(Of String, EnvioInformativa)
    ''' <summary>CSV -> lines of the filing's proof.</summary>
    Private ReadOnly mJustificantes As New Dictionary(Of String, String())
    Private mContador As Integer

    ''' <summary>An informative return filed in blocks through OVPT-NTGV.</summary>
    Private Class EnvioInformativa
        Public Modelo As String
        Public Ejercicio As String
        Public NifDeclarante As String
        Public Estado As String
        Public Registros As Integer
        Public Errores As New List(Of String)
        Public Avisos As New List(Of String)
    End Class

    Sub Main(ByVal args As String())
        For Each sLinea As String In File.ReadAllLines(args(0), Encoding.UTF8)
            If sLinea.Trim() = "" Then Continue For
            Dim lCampos As String() = sLinea.Split("|"c).Select(Function(s) s.Trim()).ToArray()
            mRegistro(lCampos(0).ToUpper()) = lCampos
        Next
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("https://+:443/")
        oListener.Start()
        Console.WriteLine("AEATStub: " & mRegistro.Count & " contribuyentes, escuchando en https://+:443/")
        Do
            Dim ctx As HttpListenerContext = oListener.GetContext()
            Try
                Atender(ctx)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                ctx.Response.StatusCode = 500
                Responder(ctx, "text/plain; charset=ISO-8859-1", ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Atender(ByVal ctx As HttpListenerContext)
        Dim sHost As String = ctx.Request.Url.Host.ToLower()
        Dim sRuta As String = ctx.Request.Url.AbsolutePath
        Dim oCuerpo As New MemoryStream
        ctx.Request.InputStream.CopyTo(oCuerpo)
        Dim bCuerpo As Byte() = oCuerpo.ToArray()
        Dim oQuery = ctx.Request.QueryString
        Console.WriteLine(ctx.Request.HttpMethod & " " & sHost & ctx.Request.Url.PathAndQuery)
        Dim bPre As Boolean = sHost.StartsWith("prewww")
        Dim sServidor As String = sHost.Split("."c)(0).Replace("prewww", "www")
        Dim oAnio As Match = Regex.Match(sRuta, "DF(\d\d)P")
        Dim iEjercicio As Integer = If(oAnio.Success, 2000 + CInt(oAnio.Groups(1).Value), 0)

        Select Case True
            Case sServidor = "www1" AndAlso sRuta = "/wlpl/BURT-JDIT/ws/VNifV2SOAP"
                VerificarNIF(ctx, Encoding.UTF8.GetString(bCuerpo))
            Case sServidor = "www2" AndAlso sRuta = "/wlpl/ADHT-AUTH/AjaxRef"
                ComprobarReferencia(ctx, Formulario(bCuerpo), "refRenta", False)
            Case sServidor = "www2" AndAlso sRuta = "/wlpl/DABJ-REN0/ValidacionReferenciaServlet"
                ComprobarReferencia(ctx, Formulario(bCuerpo), "hnr12", True)
            Case sServidor = "www9" AndAlso Regex.IsMatch(sRuta, "^/wlpl/DFPA-D\d+/SvDesDF\d\dPei$")
                DescargarPorSesion(ctx, Formulario(bCuerpo), iEjercicio)
            Case sServidor = "www1" AndAlso Regex.IsMatch(sRuta, "^/wlpl/DFPA-D\d+/SvDesDF\d\dP(ei|we)$")
                ' Here the tax data go to whatever NIF the query names, because this stub asks for
                ' no client certificate, whereas the agency serves its certificate-based download
                ' of tax data only over a connection authenticated by one.
                DescargarDatos(ctx, oQuery("nif"), "0DDFF", iEjercicio)
            Case sServidor = "www1" AndAlso Regex.IsMatch(sRuta, "^/wlpl/IIIC-DFIS/DesSocDF\d\dPei$")
                DescargarDatos(ctx, oQuery("nif"), "0DFIS", iEjercicio)
            Case (sServidor = "www4" AndAlso sRuta = "/es13/l/pt1vptlink1v") OrElse (sServidor = "www1" AndAlso sRuta = "/es13/l/pt6hptlink6h")
                DescargarDatos2013(ctx, Formulario(bCuerpo))
            Case bPre AndAlso sServidor = "www2" AndAlso sRuta = "/wlpl/PFTW-PICW/ServVali"
                ValidarInformativa(ctx, Formulario(bCuerpo))
            Case sServidor = "www1" AndAlso sRuta.StartsWith("/wlpl/OVPT-NTGV/")
                EnvioTGVI(ctx, sRuta.Substring(16), ISO.GetString(bCuerpo))
            Case sServidor = "www2" AndAlso sRuta = "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.VisualizaSc"
                Justificante(ctx, oQuery("CSV"))
            Case bPre AndAlso sServidor = "www2" AndAlso sRuta = "/wlpl/PFTW-PICW/ServValiDos"
                ValidarModelo(ctx, JObject.Parse(Encoding.UTF8.GetString(bCuerpo)))
            Case sServidor = "www1" AndAlso sRuta = "/wlpl/PFTW-PICW/PresBasicaDos"
                PresentarModelo(ctx, JObject.Parse(Encoding.UTF8.GetString(bCuerpo)), bPre)
            Case sServidor = "www1" AndAlso sRuta = "/wlpl/TOAG-JDIT/IsRatificadoExJson"
                ConsultarRatificacion(ctx, Formulario(bCuerpo))
            Case Else
                ctx.Response.StatusCode = 404
                Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body>No existe " & sHost & sRuta & "</body></html>")
        End Select
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' Helpers

    Private Function Formulario(ByVal bCuerpo As Byte()) As Specialized.NameValueCollection
        Return HttpUtility.ParseQueryString(ISO.GetString(bCuerpo), Encoding.GetEncoding("iso-8859-15"))
    End Function

    Private Function Buscar(ByVal psNif As String) As String()
        Dim lContribuyente As String() = Nothing
        If psNif IsNot Nothing Then mRegistro.TryGetValue(psNif.Trim().ToUpper(), lContribuyente)
        Return lContribuyente
    End Function

    Private Sub Responder(ByVal ctx As HttpListenerContext, ByVal psTipo As String, ByVal psTexto As String)
        Responder(ctx, psTipo, If(psTipo.ToUpper().Contains("UTF-8"), Encoding.UTF8, ISO).GetBytes(psTexto))
    End Sub

    Private Sub Responder(ByVal ctx As HttpListenerContext, ByVal psTipo As String, ByVal pbDatos As Byte())
        ctx.Response.ContentType = psTipo
        ctx.Response.ContentLength64 = pbDatos.Length
        ctx.Response.OutputStream.Write(pbDatos, 0, pbDatos.Length)
        ctx.Response.Close()
    End Sub

    Private Function NuevoCSV() As String
        mContador += 1
        Return "STB" & DateTime.Now.ToString("yyMMddHHmmss") & mContador.ToString("00000")
    End Function

    ''' <summary>A one-page PDF holding the lines given, one under the other.</summary>
    Private Function Pdf(ByVal ParamArray psLineas As String()) As Byte()
        Dim sContenido As New StringBuilder("BT /F1 12 Tf 50 800 Td 16 TL")
        For Each sLinea As String In psLineas
            sContenido.Append(" (" & sLinea.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
        Next
        sContenido.Append(" ET")
        Dim lObjetos As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & ISO.GetByteCount(sContenido.ToString()) & " >>" & vbLf & "stream" & vbLf & sContenido.ToString() & vbLf & "endstream"}
        Dim sPdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim sXref As New StringBuilder("xref" & vbLf & "0 " & (lObjetos.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For i As Integer = 0 To lObjetos.Length - 1
            sXref.Append(ISO.GetByteCount(sPdf.ToString()).ToString("0000000000") & " 00000 n " & vbLf)
            sPdf.Append((i + 1) & " 0 obj" & vbLf & lObjetos(i) & vbLf & "endobj" & vbLf)
        Next
        Dim iXref As Integer = ISO.GetByteCount(sPdf.ToString())
        sPdf.Append(sXref.ToString() & "trailer" & vbLf & "<< /Size " & (lObjetos.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & iXref & vbLf & "%%EOF" & vbLf)
        Return ISO.GetBytes(sPdf.ToString())
    End Function

    ''' <summary>The taxpayer's tax data: a header record that starts with the marker and year, and a closing record.</summary>
    Private Function DatosFiscales(ByVal psMarca As String, ByVal piEjercicio As Integer, ByVal plContribuyente As String()) As String
        Return psMarca & piEjercicio & plContribuyente(0).PadRight(9) & plContribuyente(1).PadRight(40) & vbCrLf &
               "9" & piEjercicio & plContribuyente(0).PadRight(9) & "FIN DATOS FISCALES"
    End Function

    ''' <summary>Checks one 500-character record of an informative return; returns the error or "".</summary>
    Private Function ErrorRegistro(ByVal psRegistro As String, ByVal psTipo As String, ByVal psModelo As String, ByVal psEjercicio As String, ByVal psNifDeclarante As String) As String
        If psRegistro.Length <> 500 Then Return "longitud " & psRegistro.Length & " en lugar de 500"
        If Not psRegistro.StartsWith(psTipo & psModelo & psEjercicio) Then Return "se esperaba tipo " & psTipo & ", modelo " & psModelo & " y ejercicio " & psEjercicio
        If psRegistro.Substring(8, 9) <> psNifDeclarante Then Return "el NIF del declarante no es " & psNifDeclarante
        Return ""
    End Function

    Private Function Registros(ByVal psFichero As String) As List(Of String)
        Dim lRegistros As New List(Of String)
        For i As Integer = 0 To psFichero.Length - 1 Step 500
            lRegistros.Add(psFichero.Substring(i, Math.Min(500, psFichero.Length - i)))
        Next
        Return lRegistros
    End Function

    ' ---------------------------------------------------------------------------------------------
    ' VNIF

    Private Sub VerificarNIF(ByVal ctx As HttpListenerContext, ByVal psSoap As String)
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(psSoap)
        Dim sSalida As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Body>")
        sSalida.Append("<VNifV2Sal xmlns=""" & NS_VNIF & "VNifV2Sal.xsd"">")
        For Each oNodo As XmlElement In oDoc.GetElementsByTagName("Contribuyente", NS_VNIF & "VNifV2Ent.xsd")
            Dim sNif As String = oNodo("Nif", NS_VNIF & "VNifV2Ent.xsd").InnerText
            Dim sNombre As String = oNodo("Nombre", NS_VNIF & "VNifV2Ent.xsd").InnerText
            Dim lContribuyente As String() = Buscar(sNif)
            Dim bIdentificado As Boolean = lContribuyente IsNot Nothing AndAlso String.Equals(lContribuyente(1), sNombre.Trim(), StringComparison.OrdinalIgnoreCase)
            sSalida.Append("<Contribuyente><Nif>" & SecurityElement.Escape(sNif) & "</Nif><Nombre>" & SecurityElement.Escape(If(bIdentificado, lContribuyente(1), sNombre)) &
                           "</Nombre><Resultado>" & If(bIdentificado, "IDENTIFICADO", "NO IDENTIFICADO") & "</Resultado></Contribuyente>")
        Next
        sSalida.Append("</VNifV2Sal></soapenv:Body></soapenv:Envelope>")
        Responder(ctx, "text/xml; charset=utf-8", sSalida.ToString())
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' DFREF, DFCERT, DFSOC

    Private Sub ComprobarReferencia(ByVal ctx As HttpListenerContext, ByVal oForm As Specialized.NameValueCollection, ByVal psCampoHash As String, ByVal pbJson As Boolean)
        Dim sNif As String = oForm("nif")
        Dim lContribuyente As String() = Buscar(sNif)
        Dim bCorrecta As Boolean = False
        If lContribuyente IsNot Nothing AndAlso lContribuyente(2) <> "" Then
            Dim bHash As Byte() = SHA512.Create().ComputeHash(Encoding.GetEncoding("iso-8859-15").GetBytes(lContribuyente(2)))
            bCorrecta = String.Concat(bHash.Select(Function(b) b.ToString("X2"))) = oForm(psCampoHash)
        End If
        If bCorrecta Then
            Dim lSesion As String() = {lContribuyente(0), Guid.NewGuid().ToString("N")}
            Dim sSesion As String = Guid.NewGuid().ToString("N")
            mSesiones(sSesion) = lSesion
            ctx.Response.AppendHeader("Set-Cookie", "REFRENTA=" & sSesion & "; Path=/")
            ctx.Response.AppendHeader("Set-Cookie", "REFRENTAV=" & lSesion(1) & "; Path=/")
        End If
        Dim sMensaje As String = "La referencia no corresponde al NIF " & sNif
        If pbJson Then
            Dim oRespuesta As JObject = If(bCorrecta, New JObject(New JProperty("status", "OK")),
                New JObject(New JProperty("status", "KO"), New JProperty("codigo_error", "REF01"), New JProperty("mensaje", sMensaje)))
            Responder(ctx, "text/json; charset=UTF-8", oRespuesta.ToString())
        Else
            Responder(ctx, "text/xml; charset=UTF-8", "<?xml version=""1.0"" encoding=""UTF-8""?><refrenta>" &
                If(bCorrecta, "<status>0</status>", "<status>1</status><error><codigo>REF01</codigo><descripcion>" & SecurityElement.Escape(sMensaje) & "</descripcion></error>") & "</refrenta>")
        End If
    End Sub

    Private Sub DescargarPorSesion(ByVal ctx As HttpListenerContext, ByVal oForm As Specialized.NameValueCollection, ByVal piEjercicio As Integer)
        Dim oCookies As New Dictionary(Of String, String)
        For Each sCookie As String In If(ctx.Request.Headers("Cookie"), "").Split(";"c)
            Dim iIgual As Integer = sCookie.IndexOf("="c)
            If iIgual > 0 Then oCookies(sCookie.Substring(0, iIgual).Trim()) = sCookie.Substring(iIgual + 1).Trim()
        Next
        Dim lSesion As String() = Nothing
        If oCookies.ContainsKey("REFRENTA") AndAlso mSesiones.TryGetValue(oCookies("REFRENTA"), lSesion) AndAlso
           oCookies.ContainsKey("REFRENTAV") AndAlso lSesion(1) = oCookies("REFRENTAV") AndAlso lSesion(0) = If(oForm("nif"), "").ToUpper() Then
            Responder(ctx, "text/plain; charset=ISO-8859-1", DatosFiscales("0DDFF", piEjercicio, Buscar(lSesion(0))))
        Else
            Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body>Sesion no valida para el NIF " & oForm("nif") & "</body></html>")
        End If
    End Sub

    Private Sub DescargarDatos(ByVal ctx As HttpListenerContext, ByVal psNif As String, ByVal psMarca As String, ByVal piEjercicio As Integer)
        Dim lContribuyente As String() = Buscar(psNif)
        If lContribuyente Is Nothing Then
            Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body>No constan datos fiscales " & piEjercicio & " para el NIF " & psNif & "</body></html>")
        Else
            Responder(ctx, "text/plain; charset=ISO-8859-1", DatosFiscales(psMarca, piEjercicio, lContribuyente))
        End If
    End Sub

    Private Sub DescargarDatos2013(ByVal ctx As HttpListenerContext, ByVal oForm As Specialized.NameValueCollection)
        Dim lContribuyente As String() = Buscar(oForm("NIF"))
        If lContribuyente Is Nothing Then
            Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body><E01>No constan datos fiscales " & oForm("EJF") & " para el NIF " & oForm("NIF") & "</E01></body></html>")
        ElseIf Not lContribuyente(1).StartsWith(If(oForm("APE"), "").Trim(), StringComparison.OrdinalIgnoreCase) Then
            Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body><E01>Los apellidos " & oForm("APE") & " no corresponden al NIF " & oForm("NIF") & "</E01></body></html>")
        Else
            Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body><FIC>" & DatosFiscales("0DDFF", CInt(oForm("EJF")), lContribuyente) & "</FIC></body></html>")
        End If
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' VALINF, PRETGVI

    Private Sub ValidarInformativa(ByVal ctx As HttpListenerContext, ByVal oForm As Specialized.NameValueCollection)
        Dim sModelo As String = oForm("MOD"), sEjercicio As String = oForm("EJF")
        Dim lRegistros As List(Of String) = Registros(oForm("FIC"))
        Dim sDeclarante As String = If(lRegistros(0).Length >= 17, lRegistros(0).Substring(8, 9), "")
        Dim lErrores As New List(Of String)
        If oForm("SINVL") Is Nothing Then
            For i As Integer = 0 To lRegistros.Count - 1
                Dim sError As String = ErrorRegistro(lRegistros(i), If(i = 0, "1", "2"), sModelo, sEjercicio, sDeclarante)
                If sError <> "" Then lErrores.Add("Registro " & (i + 1) & ": " & sError)
            Next
        End If
        If lErrores.Count > 0 AndAlso lErrores(0).StartsWith("Registro 1:") Then
            ' A wrong declarant record rejects the whole file, its errors numbered E00, E01...
            Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body>" & String.Concat(lErrores.Select(Function(s, i) "<E" & i.ToString("00") & ">" & s & "</E" & i.ToString("00") & ">")) & "</body></html>")
        ElseIf lErrores.Count > 0 Then
            Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body><errores>" & String.Join(vbCrLf, lErrores) & "</errores></body></html>")
        Else
            Responder(ctx, "application/pdf", Pdf("Validacion modelo " & sModelo & " ejercicio " & sEjercicio, "Declarante: " & sDeclarante,
                                                  "Registros: " & lRegistros.Count, If(oForm("SINVL") Is Nothing, "Sin errores", "No validado (SINVL)")))
        End If
    End Sub

    Private Sub EnvioTGVI(ByVal ctx As HttpListenerContext, ByVal psOperacion As String, ByVal psCuerpo As String)
        Dim oPeticion = ctx.Request.Headers
        Dim oCabeceras = ctx.Response.Headers
        Dim oEnvio As EnvioInformativa = Nothing
        Dim bEnvio As Boolean = oPeticion("IDENVIO") IsNot Nothing AndAlso mEnvios.TryGetValue(oPeticion("IDENVIO"), oEnvio)
        Dim sTexto As String = ""
        Select Case psOperacion
            Case "InicializarEnvio"
                Dim sError As String = ErrorRegistro(psCuerpo, "1", oPeticion("MODELO"), oPeticion("EJERCICIO"), oPeticion("NDC"))
                If sError <> "" Then
                    oCabeceras("CODIGO") = "1"
                    oCabeceras("MENSAJE") = "Registro de tipo 1 no admitido: " & sError
                Else
                    Dim sId As String = NuevoCSV()
                    mEnvios(sId) = New EnvioInformativa With {.Modelo = oPeticion("MODELO"), .Ejercicio = oPeticion("EJERCICIO"), .NifDeclarante = oPeticion("NDC"), .Estado = "INICIALIZADO", .Registros = 1}
                    oCabeceras("CODIGO") = "0"
                    oCabeceras("IDENVIO") = sId
                    oCabeceras("ESTADO") = "INICIALIZADO"
                    oCabeceras("SIGBLOQUE") = "1"
                End If
            Case "EnviarDatos"
                oCabeceras("TOTALT2KO") = "0"
                If Not bEnvio OrElse oEnvio.Estado <> "INICIALIZADO" Then
                    oCabeceras("CODIGO") = "2"
                    oCabeceras("MENSAJE") = "Envio desconocido o ya cerrado: " & oPeticion("IDENVIO")
                Else
                    Dim lRegistros As List(Of String) = Registros(psCuerpo)
                    For i As Integer = 0 To lRegistros.Count - 1
                        Dim sError As String = ErrorRegistro(lRegistros(i), "2", oEnvio.Modelo, oEnvio.Ejercicio, oEnvio.NifDeclarante)
                        If sError <> "" Then
                            oEnvio.Errores.Add("Registro " & (i + 2) & ": " & sError)
                        ElseIf Buscar(lRegistros(i).Substring(17, 9)) Is Nothing Then
                            oEnvio.Avisos.Add("Registro " & (i + 2) & ": el NIF declarado " & lRegistros(i).Substring(17, 9) & " no consta en el censo")
                        End If
                    Next
                    oEnvio.Registros += lRegistros.Count
                    oEnvio.Estado = "FINALIZADO"
                    oCabeceras("CODIGO") = "0"
                    oCabeceras("ESTADO") = oEnvio.Estado
                    oCabeceras("TOTALT2KO") = oEnvio.Errores.Count.ToString()
                    oCabeceras("AVISOS") = If(oEnvio.Avisos.Count > 0, "S", "N")
                End If
            Case "RecuperarErrores", "RecuperarAvisos"
                If bEnvio Then sTexto = String.Join(vbCrLf, If(psOperacion = "RecuperarErrores", oEnvio.Errores, oEnvio.Avisos))
                oCabeceras("CODIGO") = If(bEnvio, "0", "2")
            Case "PresentarEnvio"
                If Not bEnvio OrElse oEnvio.Estado <> "FINALIZADO" OrElse oEnvio.Errores.Count > 0 Then
                    oCabeceras("CODIGO") = "3"
                    oCabeceras("MENSAJE") = "El envio " & oPeticion("IDENVIO") & " no se puede presentar"
                Else
                    Dim sCsv As String = NuevoCSV()
                    oEnvio.Estado = "PRESENTADO"
                    mJustificantes(sCsv) = {"Presentacion modelo " & oEnvio.Modelo & " ejercicio " & oEnvio.Ejercicio, "Declarante: " & oEnvio.NifDeclarante,
                                            "Firmante: " & oPeticion("FIRNIF") & " " & oPeticion("FIRNOMBRE"), "Registros: " & oEnvio.Registros, "CSV: " & sCsv}
                    oCabeceras("CODIGO") = "0"
                    oCabeceras("ESTADO") = oEnvio.Estado
                    oCabeceras("CSV") = sCsv
                    oCabeceras("EXPEDIENTE") = oEnvio.Modelo & oEnvio.Ejercicio & mContador.ToString("000000")
                    oCabeceras("NUMEROREGISTROS") = oEnvio.Registros.ToString()
                End If
            Case Else
                oCabeceras("CODIGO") = "9"
                oCabeceras("MENSAJE") = "Operacion desconocida: " & psOperacion
        End Select
        Responder(ctx, "text/plain; charset=ISO-8859-1", sTexto)
    End Sub

    Private Sub Justificante(ByVal ctx As HttpListenerContext, ByVal psCsv As String)
        Dim lLineas As String() = Nothing
        If psCsv IsNot Nothing AndAlso mJustificantes.TryGetValue(psCsv, lLineas) Then
            Responder(ctx, "application/pdf", Pdf(lLineas))
        Else
            ctx.Response.StatusCode = 404
            Responder(ctx, "text/html; charset=ISO-8859-1", "<html><body>No existe el documento con CSV " & psCsv & "</body></html>")
        End If
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' VALnnn, PREnnn, PRELOTES

    ''' <summary>The rule of this stand-in: a model's file starts with "&lt;T" + model + "0" + year + period.</summary>
    Private Function ErrorModelo(ByVal oPeticion As JObject, ByVal psFichero As String) As String
        Dim sEsperado As String = "<T" & CStr(oPeticion("MODELO")) & "0" & CStr(oPeticion("EJERCICIO")) & CStr(oPeticion("PERIODO"))
        If psFichero.StartsWith(sEsperado) Then Return ""
        Return "El fichero no corresponde al modelo " & CStr(oPeticion("MODELO")) & ", ejercicio " & CStr(oPeticion("EJERCICIO")) &
               " y periodo " & CStr(oPeticion("PERIODO")) & ": debe empezar por " & sEsperado
    End Function

    Private Sub ValidarModelo(ByVal ctx As HttpListenerContext, ByVal oPeticion As JObject)
        Dim bSinValidar As Boolean = oPeticion("SINVL") IsNot Nothing
        Dim sError As String = If(bSinValidar, "", ErrorModelo(oPeticion, CStr(oPeticion("FIC"))))
        Dim oRespuesta As New JObject
        If sError <> "" Then
            oRespuesta("errores") = New JArray(sError)
        Else
            oRespuesta("pdf") = New JArray(Convert.ToBase64String(Pdf("Validacion modelo " & CStr(oPeticion("MODELO")), "Ejercicio " & CStr(oPeticion("EJERCICIO")) & " periodo " & CStr(oPeticion("PERIODO")),
                                                                       If(bSinValidar, "No validado (SINVL)", "Sin errores"))))
            If bSinValidar Then oRespuesta("avisos") = New JArray("La declaracion no se ha validado (SINVL): el fichero no se ha comprobado")
        End If
        Responder(ctx, "application/json; charset=UTF-8", New JObject(New JProperty("respuesta", oRespuesta)).ToString())
    End Sub

    Private Sub PresentarModelo(ByVal ctx As HttpListenerContext, ByVal oPeticion As JObject, ByVal pbPre As Boolean)
        Dim lErrores As New List(Of String)
        Dim sError As String = ErrorModelo(oPeticion, CStr(oPeticion("F01")))
        If sError <> "" Then lErrores.Add(sError)
        If Buscar(CStr(oPeticion("FIRNIF"))) Is Nothing Then lErrores.Add("El firmante " & CStr(oPeticion("FIRNIF")) & " no consta en el censo")
        Dim oRespuesta As New JObject
        If lErrores.Count > 0 Then
            oRespuesta("errores") = New JArray(lErrores)
        Else
            Dim sCsv As String = NuevoCSV()
            mJustificantes(sCsv) = {"Presentacion modelo " & CStr(oPeticion("MODELO")), "Ejercicio " & CStr(oPeticion("EJERCICIO")) & " periodo " & CStr(oPeticion("PERIODO")),
                                    "Firmante: " & CStr(oPeticion("FIRNIF")) & " " & CStr(oPeticion("FIRNOMBRE")), "CSV: " & sCsv}
            oRespuesta("correcta") = New JObject(
                New JProperty("CodigoSeguroVerificacion", sCsv),
                New JProperty("Fecha", DateTime.Now.ToString("dd-MM-yyyy")),
                New JProperty("Hora", DateTime.Now.ToString("HH:mm:ss")),
                New JProperty("Expediente", CStr(oPeticion("MODELO")) & CStr(oPeticion("EJERCICIO")) & mContador.ToString("000000")),
                New JProperty("Justificante", CStr(oPeticion("MODELO")) & mContador.ToString("0000000000")),
                New JProperty("urlPdf", "https://" & If(pbPre, "prewww2.aeat.es", "www2.agenciatributaria.gob.es") &
                                        "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.VisualizaSc?COMPLETA=SI&ORIGEN=E&CSV=" & sCsv))
        End If
        Responder(ctx, "application/json; charset=UTF-8", New JObject(New JProperty("respuesta", oRespuesta)).ToString())
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' RATDOM

    Private Sub ConsultarRatificacion(ByVal ctx As HttpListenerContext, ByVal oForm As Specialized.NameValueCollection)
        Dim lContribuyente As String() = Buscar(oForm("NIF"))
        Dim oRespuesta As JObject
        If lContribuyente Is Nothing Then
            oRespuesta = New JObject(New JProperty("status", "KO"), New JProperty("codigo_error", "RAT01"),
                                     New JProperty("mensaje", "El NIF " & oForm("NIF") & " no consta en el censo"))
        Else
            oRespuesta = New JObject(New JProperty("status", "OK"),
                                     New JProperty("respuesta", New JObject(New JProperty("domicilioRatificado", lContribuyente(3) = "S"))))
        End If
        Responder(ctx, "application/json; charset=ISO-8859-1", oRespuesta.ToString())
    End Sub

End Module
