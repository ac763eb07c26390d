' Sends informative-return files to the tax agency's web services and saves the reply next to the
' input file. Both Validar overloads read the file as ISO-8859-15, remove CRLF pairs and post it
' as form fields through RemotePost. The reply becomes an error file or a PDF saved with a VAL_
' prefix, and the process ends with exit code 0 or -1. PresentarTGVI runs a filing session with
' SecureWebClient through InicializarEnvio, EnviarDatos, optional error or warning retrieval, user
' confirmation, PresentarEnvio and a PDF receipt download. Each step reads its outcome from
' response headers and carries IDENVIO forward, and a non-empty certificate serial makes failures
' return to the caller instead of ending the process.
Imports System.Text
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.IO

Module Informativas

    ''' <summary>
    ''' Posts MOD, EJF, FIC and IDI to one validation endpoint for every year and model, and adds an
    ''' empty SINVL field when pbValida is False. Both recognised reply types call Environment.Exit,
    ''' so the process normally ends inside the first Try block.
    ''' </summary>
    Sub Validar(psAnoFiscal As Integer, psFicheroValidar As String, piModelo As Integer, pbValida As Boolean)
        Dim lsServidor = ""
        Dim lStream As StreamReader = Nothing
        Dim lsResHTML As String = ""

        'Servidor
        lsServidor = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"


        Dim poster As RemotePost = New RemotePost()
        'Se carga el fichero de envío
        lStream = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
        Dim lsCadenaEnvio As String = lStream.ReadToEnd()
        ' Removing every CRLF pair joins all records into one string for the FIC field. A lone CR
        ' or LF is left in place.
        lsCadenaEnvio = lsCadenaEnvio.Replace(ControlChars.CrLf, "")
        poster.Url = lsServidor
        poster.AddParamEncoded("MOD", piModelo)
        poster.AddParamEncoded("EJF", psAnoFiscal)
        poster.AddParamEncoded("FIC", lsCadenaEnvio)
        poster.AddParamEncoded("IDI", "ES")
        If pbValida = False Then
            poster.AddParamEncoded("SINVL", "")
        End If

        Try
            poster.Post()

            ' Only HTML and PDF replies are handled. Any other TipoDevuelto value leaves the
            ' Select without exiting.
            Select Case poster.TipoDevuelto
                Case "HTML"
                    ' A reply without an <errores> element goes to the generic parser with 99 as
                    ' its second argument, and one that has it goes to the XML parser. Either text
                    ' is written by GuardaFicheroError under the input file's folder and base
                    ' name.
                    If poster.RespuestaPostString.IndexOf("<errores>") = -1 Then
                        lsResHTML = ParseErroresValidacionGenerico(poster.RespuestaPostString, 99)
                    Else
                        lsResHTML = ParseErroresValidacionXML(poster.RespuestaPostString)
                    End If
                    GuardaFicheroError(lsResHTML, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    ' A PDF reply means the file passed. For an input C:\x\mod.txt the bytes are
                    ' saved as VAL_mod in C:\x.
                    GuardaFicheroPDF(poster.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select

        Catch ex As Exception
            ' Any exception, including a network failure inside Post, is logged in full and ends
            ' the process with -1.
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try


        ' Reached only when the first reply was neither HTML nor PDF. The same poster is posted
        ' again, and here an HTML reply always goes to the generic parser.
        Try
            poster.Post()
            Select Case poster.TipoDevuelto
                Case "HTML"
                    lsResHTML = ParseErroresValidacionGenerico(poster.RespuestaPostString, 99)
                    GuardaFicheroError(lsResHTML, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    GuardaFicheroPDF(poster.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select
        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the endpoint, the HID value and the PRG value from the fiscal year and the model, then
    ''' posts the file the same way as the other overload. If a reply is neither HTML nor PDF, the
    ''' Sub returns to the caller instead of exiting.
    ''' </summary>
    Sub Validar(psAnoFiscal As Integer, psFicheroValidar As String, piModelo As Integer)
        Dim lsServidor = ""
        Dim lsHid = ""
        Dim lStream As StreamReader = Nothing
        Dim poster As RemotePost
        Dim lsCadenaEnvio As String
        Dim lsRes As String

        ' From 2017 on, requests go to ServVali, except model 349 for 2017. Earlier years choose
        ' by model, and a model in neither list leaves lsServidor empty. For example, 2017 with
        ' 349 takes the first branch, 2017 with 190 the second, and 2016 with 190 the Select.
        If psAnoFiscal = 2017 And piModelo = 349 Then
            lsServidor = "https://prewww2.aeat.es/es13/l/zi22zilk0022"
        ElseIf psAnoFiscal >= 2017 Then
            lsServidor = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
        Else
            Select Case piModelo
                Case 184, 190, 347
                    lsServidor = "https://prewww2.aeat.es/es13/l/zi22zilk0022"
                Case 180, 182, 188, 193, 198, 280, 296, 345
                    lsServidor = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
            End Select
        End If

        ' HID is set only for 2016, 2017 and 2018, and any other year or unlisted model leaves it
        ' empty. For 2018 only model 349 has a value, and that value is never posted, because HID
        ' is added only for years up to 2017.
        Select Case psAnoFiscal
            Case 2016
                Select Case piModelo
                    Case 180
                        lsHid = "IE6180A"
                    Case 182
                        lsHid = "IE6182A"
                    Case 184
                        lsHid = "INV6184A"
                    Case 188
                        lsHid = "IE6188A"
                    Case 190
                        lsHid = "INV6190A"
                    Case 193
                        lsHid = "IE6193A"
                    Case 198
                        lsHid = "IE6198A"
                    Case 296
                        lsHid = "IE6296A"
                    Case 345
                        lsHid = "IE6345A"
                    Case 347
                        lsHid = "INV6347A"
                End Select
            Case 2017
                Select Case piModelo
                    Case 180
                        lsHid = "IE7180A"
                    Case 182
                        lsHid = "IE7182A"
                    Case 184
                        lsHid = "IE7184A"
                    Case 188
                        lsHid = "IE7188A"
                    Case 190
                        lsHid = "IE7190A"
                    Case 193
                        lsHid = "IE7193A"
                    Case 198
                        lsHid = "IE7198A"
                    Case 296
                        lsHid = "IE7296A"
                    Case 345
                        lsHid = "IE7345A"
                    Case 347
                        lsHid = "IE7347A"
                    Case 349
                        lsHid = "INV7349A"
                End Select
            Case 2018
                Select Case piModelo
                    Case 349
                        lsHid = "INV8349A"
                End Select
        End Select

        poster = New RemotePost()
        'Se carga el fichero de envío
        lStream = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
        lsCadenaEnvio = lStream.ReadToEnd()
        lsCadenaEnvio = lsCadenaEnvio.Replace(ControlChars.CrLf, "")
        poster.Url = lsServidor
        If psAnoFiscal <= 2017 Then
            poster.AddParamEncoded("HID", lsHid)
        End If
        poster.AddParamEncoded("IDI", "ES")
        poster.AddParamEncoded("LEV", "000000000000")
        poster.AddParamEncoded("FIC", lsCadenaEnvio)
        poster.AddParamEncoded("RUT", "")
        ' PRG is empty from 2017 on. For earlier years, models 184, 190 and 347 send PTLINKG2, the
        ' second list sends it empty, and any other model omits the field.
        If psAnoFiscal >= 2017 Then
            poster.AddParamEncoded("PRG", "")
        Else
            Select Case piModelo
                Case 184, 190, 347
                    poster.AddParamEncoded("PRG", "PTLINKG2")
                Case 180, 182, 188, 193, 198, 280, 296, 345
                    poster.AddParamEncoded("PRG", "")
            End Select
        End If
        poster.AddParamEncoded("FIN", "")
        poster.AddParamEncoded("EJF", psAnoFiscal)
        poster.AddParamEncoded("MOD", piModelo)

        lsRes = ""
        Try
            poster.Post()

            ' The marker check and parser choice match the other overload. The error and PDF files
            ' use the same folder and base-name rules.
            Select Case poster.TipoDevuelto
                Case "HTML"
                    If poster.RespuestaPostString.IndexOf("<errores>") = -1 Then
                        lsRes = ParseErroresValidacionGenerico(poster.RespuestaPostString, 99)
                    Else
                        lsRes = ParseErroresValidacionXML(poster.RespuestaPostString)
                    End If
                    GuardaFicheroError(lsRes, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    GuardaFicheroPDF(poster.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
            End Select

        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Reads fields from a filing reply with plain text search rather than an XML parser. Without
    ''' &lt;E00&gt; it returns OK# and then the CEL, FEC, HOR, REG and JUS contents, each ending in
    ''' a pipe, as in OK#a|b|c|d|e|. With &lt;E00&gt; it returns ERROR# and then each error text
    ''' followed by a CRLF.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim lsRes As String = ""
        Dim lPos As Integer
        Dim lsCodigo As String
        Dim lsCadena As String
        Dim lPosFinal As Integer
        Dim lilist As ArrayList
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            lilist = New ArrayList()
            lilist.Add("CEL")
            lilist.Add("FEC")
            lilist.Add("HOR")
            lilist.Add("REG")
            lilist.Add("JUS")
            lsRes = "OK#"
            For Each lsCodigo In lilist
                ' Each code has three letters, so adding 5 skips the whole opening tag. The
                ' closing tag is searched only after that point, so the first occurrence of each
                ' tag is used. If the closing tag is missing, Substring throws.
                lPos = psHtmlToParse.IndexOf("<" & lsCodigo & ">") + 5
                lsCadena = psHtmlToParse.Substring(lPos)
                lPosFinal = lsCadena.IndexOf("</" & lsCodigo & ">")
                lsRes &= lsCadena.Substring(0, lPosFinal) & "|"
            Next
        Else
            lsRes = "ERROR#"
            ' The tags from E00 up to the first missing number, at most E99, are read in turn. The
            ' +5 also fits "<E00>".
            For i = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") = -1 Then Exit For
                lPos = psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") + 5
                lsCadena = psHtmlToParse.Substring(lPos)
                lPosFinal = lsCadena.IndexOf("</E" & Format(i, "00") & ">")
                lsRes &= lsCadena.Substring(0, lPosFinal) & ControlChars.CrLf

            Next
        End If
        Return lsRes
    End Function

    ''' <summary>
    ''' psFicheroParam holds six lines in this order: model, fiscal year, period, presenter NIF,
    ''' declarant NIF and declarant name. A psServidores value of TEST selects the preproduction
    ''' hosts at every step, and any other value selects production.
    ''' </summary>
    Sub PresentarTGVI(psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional psSerieCert As String = "")
        Dim lsEndpoint As String = ""
        Dim lsResHTML As String = ""
        Dim liModelo As Short
        Dim liEjercicio As Short
        Dim lsPeriodo As String = ""
        Dim lsNif As String = ""
        Dim lsNifDeclarante As String = ""
        Dim lsNombreDeclarante As String = ""
        Dim lsCodigo As String = ""
        Dim lsMensaje As String = ""
        Dim lsIdEnvio As String = ""
        Dim lsStatus As String = ""
        Dim lsSigBloque As String = ""
        Try
            Dim fileReader As New StreamReader(psFicheroParam, True)
            ' The lines are converted implicitly to Short, so a non-numeric model or year throws
            ' and is handled by the Catch below.
            liModelo = fileReader.ReadLine()
            liEjercicio = fileReader.ReadLine()
            lsPeriodo = fileReader.ReadLine()
            ' A period of 00 or 0 is sent as 0A. Any other value is sent as read.
            If lsPeriodo = "00" Or lsPeriodo = "0" Then lsPeriodo = "0A"
            lsNif = fileReader.ReadLine()
            lsNifDeclarante = fileReader.ReadLine()
            lsNombreDeclarante = fileReader.ReadLine()
            fileReader.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" + psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End Try

        Dim lClient As New SecureWebClient
        lClient.Proxy = WebRequest.DefaultWebProxy
        lClient.Credentials = CredentialCache.DefaultCredentials
        lClient.Proxy.Credentials = CredentialCache.DefaultCredentials
        lClient.NIFCIF = lsNif

        ' These headers describe the whole submission for InicializarEnvio. They are cleared
        ' before the later steps, which send only IDENVIO and values for that step.
        lClient.Headers.Set("Content-Type", "text/plain")
        lClient.Headers.Set("MODELO", liModelo.ToString)
        lClient.Headers.Set("EJERCICIO", liEjercicio.ToString)
        lClient.Headers.Set("PERIODO", lsPeriodo)
        lClient.Headers.Set("NDC", lsNifDeclarante)
        lClient.Headers.Set("IDIOMA", "ES")

        ' The first line goes to InicializarEnvio and the rest count as data in blocks of 40000
        ' lines, the last one possibly short. For example, 40001 lines give 1, 40002 and 80001
        ' lines give 2.
        Dim lPartes As Double = (File.ReadAllLines(psFicheroValidar).Length - 1) / 40000

        ' Select Case on a Double works like this. Exactly 0, a one-line file, sends 0 blocks. Any
        ' value up to 1 sends 1, including the negative value an empty file gives. Larger values
        ' round up, so 1.5 becomes 2.
        Select Case lPartes
            Case 0
                lClient.Headers.Set("NUMBLOQUES", "0")
            Case Is <= 1
                lClient.Headers.Set("NUMBLOQUES", "1")
            Case Else
                lClient.Headers.Set("NUMBLOQUES", Math.Ceiling(lPartes).ToString)
        End Select

        lClient.Headers.Set("CODIFICACION", "ISO8859-1")

        Dim lStream As New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
        Dim lsCadena As String
        Dim lsSubirFichero As String = ""

        ' The first line alone is the body of InicializarEnvio. The stream stays open and
        ' positioned after it for EnviarDatos.
        lsCadena = lStream.ReadLine
        If psServidores = "TEST" Then
            lsEndpoint = "https://prewww1.aeat.es/wlpl/OVPT-NTGV/InicializarEnvio"
        Else
            lsEndpoint = "https://www1.agenciatributaria.gob.es/wlpl/OVPT-NTGV/InicializarEnvio"
        End If

        lsResHTML = lClient.UploadString(lsEndpoint, "POST", lsCadena)
        lsCodigo = lClient.ResponseHeaders.Item("CODIGO")
        lsMensaje = lClient.ResponseHeaders.Item("MENSAJE")
        ' Each step's outcome comes from the CODIGO and MENSAJE response headers. Any code other
        ' than 0 is saved to the error file as "code - message".
        If lsCodigo <> "0" Then
            GuardaFicheroError(lsCodigo + " - " + lsMensaje, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
            lStream.Close()
            lClient.Dispose()
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End If

        ' IDENVIO identifies the session in every later request. SIGBLOQUE gives the block number
        ' sent next as NUMBLOQUE.
        lsIdEnvio = lClient.ResponseHeaders.Item("IDENVIO")
        lsStatus = lClient.ResponseHeaders.Item("ESTADO")
        lsSigBloque = lClient.ResponseHeaders.Item("SIGBLOQUE")

        ' Clearing the headers keeps MODELO, EJERCICIO and the other first-step values out of the
        ' data request.
        lClient.Headers.Clear()
        lClient.Headers.Set("Content-Type", "text/plain")
        lClient.Headers.Set("IDENVIO", lsIdEnvio)
        lClient.Headers.Set("NUMBLOQUE", lsSigBloque)
        lClient.Headers.Set("CODIFICACION", "ISO8859-1")

        ' The remaining lines are joined with no separator and sent in one request. A
        ' StringBuilder keeps this linear for files of tens of thousands of lines.
        Dim sbSubirFichero As New StringBuilder
        While Not lStream.EndOfStream
            sbSubirFichero.Append(lStream.ReadLine())
        End While
        lsSubirFichero = sbSubirFichero.ToString

        If psServidores = "TEST" Then
            lsEndpoint = "https://prewww1.aeat.es/wlpl/OVPT-NTGV/EnviarDatos"
        Else
            lsEndpoint = "https://www1.agenciatributaria.gob.es/wlpl/OVPT-NTGV/EnviarDatos"
        End If
        lsResHTML = lClient.UploadString(lsEndpoint, "POST", lsSubirFichero)
        lsCodigo = lClient.ResponseHeaders.Item("CODIGO")
        lsMensaje = lClient.ResponseHeaders.Item("MENSAJE")
        lsStatus = lClient.ResponseHeaders.Item("ESTADO")


        ' Because of AndAlso, TOTALT2KO is parsed only when the status is FINALIZADO or
        ' PRESENTADO.
        Dim lsTotalT2KO As String = lClient.ResponseHeaders.Item("TOTALT2KO")
        Dim lsAviso As String = lClient.ResponseHeaders.Item("AVISOS")
        ' A positive TOTALT2KO count fetches the list from RecuperarErrores, saves it as the error
        ' file and stops before presentation.
        If (lsStatus = "FINALIZADO" Or lsStatus = "PRESENTADO") AndAlso Integer.Parse(lsTotalT2KO) > 0 Then
            lClient.Headers.Clear()
            lClient.Headers.Set("IDENVIO", lsIdEnvio)
            lClient.Headers.Set("CODIFICACION", "ISO8859-1")

            If psServidores = "TEST" Then
                lsEndpoint = "https://prewww1.aeat.es/wlpl/OVPT-NTGV/RecuperarErrores"
            Else
                lsEndpoint = "https://www1.agenciatributaria.gob.es/wlpl/OVPT-NTGV/RecuperarErrores"
            End If
            GuardaFicheroError(lClient.UploadString(lsEndpoint, "POST"), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
            lStream.Close()
            lClient.Dispose()
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End If

        ' When AVISOS is S, the warnings are fetched and saved to the error file, but processing
        ' goes on, unlike the branch above.
        If (lsStatus = "FINALIZADO" Or lsStatus = "PRESENTADO") And lsAviso = "S" Then

            lClient.Headers.Clear()
            lClient.Headers.Set("IDENVIO", lsIdEnvio)
            lClient.Headers.Set("CODIFICACION", "ISO8859-1")

            If psServidores = "TEST" Then
                lsEndpoint = "https://prewww1.aeat.es/wlpl/OVPT-NTGV/RecuperarAvisos"
            Else
                lsEndpoint = "https://www1.agenciatributaria.gob.es/wlpl/OVPT-NTGV/RecuperarAvisos"
            End If

            GuardaFicheroError(lClient.UploadString(lsEndpoint, "POST"), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))

        End If

        ' The And requires both conditions. A non-zero code with status FINALIZADO still goes on
        ' to confirmation.
        If lsCodigo <> "0" And lsStatus <> "FINALIZADO" Then
            GuardaFicheroError(lsCodigo + " - " + lsMensaje, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
            lStream.Close()
            lClient.Dispose()
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End If

        ' Stays OK when confirmation is skipped, so filing goes ahead.
        Dim lSeg As Integer = DialogResult.OK
        ' When the flag is False, the user sees the model, the environment, both NIFs and the
        ' declarant name, and must accept before anything is presented.
        If gbSaltarConfirmPresentacion = False Then
            Dim lFConfirmPresentacion As ConfirmPresentacion = New ConfirmPresentacion()
            With lFConfirmPresentacion
                .Modelo = "Informativas " + liModelo.ToString
                .Preproduccion = psServidores = "TEST"
                .PresentadorNIF = lsNif
                .DeclaranteNIF = lsNifDeclarante
                .DeclaranteNombre = lsNombreDeclarante

            End With
            lSeg = lFConfirmPresentacion.ShowDialog
        End If

        If lSeg = DialogResult.OK Then
            Try

                lClient.Headers.Clear()
                lClient.Headers.Set("Content-Type", "text/plain")
                lClient.Headers.Set("IDENVIO", lsIdEnvio)
                lClient.Headers.Set("FIRNIF", lsNif)
                ' FIRNOMBRE is the certificate name looked up by the presenter NIF. FIR is a fixed
                ' value.
                lClient.Headers.Set("FIRNOMBRE", ObtenerNombreCertificado(lsNif))
                lClient.Headers.Set("FIR", "FirmaBasica")

                If psServidores = "TEST" Then
                    lsEndpoint = "https://prewww1.aeat.es/wlpl/OVPT-NTGV/PresentarEnvio"
                Else
                    lsEndpoint = "https://www1.agenciatributaria.gob.es/wlpl/OVPT-NTGV/PresentarEnvio"
                End If

                lsResHTML = lClient.UploadString(lsEndpoint, "POST", "")
                lsCodigo = lClient.ResponseHeaders.Item("CODIGO")
                lsMensaje = lClient.ResponseHeaders.Item("MENSAJE")
                lsStatus = lClient.ResponseHeaders.Item("ESTADO")

                ' Presentation counts as failed only when the code is non-zero and the status is
                ' not PRESENTADO.
                If lsCodigo <> "0" And lsStatus <> "PRESENTADO" Then
                    GuardaFicheroError(lsCodigo + " - " + lsMensaje, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    lStream.Close()
                    lClient.Dispose()
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(-1)
                    End If
                End If

                ' CSV, EXPEDIENTE and NUMEROREGISTROS describe the accepted filing. CSV is also
                ' appended to the receipt download address below.
                Dim lsCsv As String = lClient.ResponseHeaders.Item("CSV")
                Dim lsExp As String = lClient.ResponseHeaders.Item("EXPEDIENTE")
                Dim lsNumReg As String = lClient.ResponseHeaders.Item("NUMEROREGISTROS")
                lStream.Close()
                lClient.Dispose()
                'Descargamos el resumen PDF
                Dim postpdf As RemotePost = New RemotePost
                Dim lsServidor As String = "https://"
                ' TEST picks the preproduction host, and any other value picks production.
                lsServidor = lsServidor + IIf(psServidores = "TEST", "prewww2.aeat.es", "www2.agenciatributaria.gob.es")

                postpdf.Url = lsServidor + "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.VisualizaSc?COMPLETA=SI&ORIGEN=C&CSV=" + lsCsv

                ' The receipt is saved as PRE_ plus the input base name only when a PDF comes
                ' back. The OK file is written either way.
                postpdf.PostWithCert_DownloadPDF(lsNif, "")
                If postpdf.TipoDevuelto = "PDF" Then
                    GuardaFicheroPDF(postpdf.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                End If

                ' The OK file holds csv|expediente|record count|receipt URL, so the receipt
                ' address is kept even when the PDF download did not succeed.
                GuardaFicheroOK(lsCsv & "|" & lsExp & "|" & lsNumReg & "|" & postpdf.Url, Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))

                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(0)
                End If
            Catch ex As Exception
                ' An exception during presentation or download is logged. With a certificate
                ' serial the Sub returns; otherwise the process ends with -1.
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(-1)
                End If
            End Try
        Else
            ' Cancelling the confirmation ends the process with -3 only when no certificate serial
            ' was given. With a serial, the Sub returns normally.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            lStream.Close()
            lClient.Dispose()
            If psSerieCert = "" Then Environment.Exit(-3)
        End If
    End Sub

End Module
