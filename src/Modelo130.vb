' Validates or submits a model 130 tax file with the tax agency's services, using the same flow as
' the model 115 code. Two Validar overloads cover validation, and the overload picked, not the
' year, decides which parameter set is posted. Presentar reads the file and a four-line parameter
' file, confirms with the user, and submits under a certificate. It then parses the reply with
' ParsePresentacion, fetches the receipt PDF by the first returned field and writes an OK or error
' file next to the input. Exit codes are 0 for success, -1 for failure and -3 for a user
' cancellation.
Imports System.IO
Imports System.Web
Imports System.Text

Module Modelo130

    ''' <summary>
    ''' This overload sends the newer parameter set whatever psAnoFiscal holds. Both overloads
    ''' always end the process, including when the read fails, since that read sits inside its own
    ''' Try.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)
        Dim oEnviar As New RemotePost

        Dim sFicheroValidacion As String = ""

        Try
            sFicheroValidacion = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' Only CR+LF pairs go; a bare LF stays in the content sent.
            sFicheroValidacion = sFicheroValidacion.Replace(vbNewLine, "")

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            System.Environment.Exit(-1)
        End Try

        oEnviar.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"

        ' 2021 - nuevos parámetros
        oEnviar.AddParamEncoded("MOD", "130")
        oEnviar.AddParamEncoded("EJF", psAnoFiscal)
        oEnviar.AddParamEncoded("FIC", sFicheroValidacion)
        oEnviar.AddParamEncoded("IDI", "ES")
        ' A False pbValida sends SINVL with an empty value; True omits the parameter.
        If Not pbValida = True Then
            oEnviar.AddParamEncoded("SINVL", "")
        End If
        Try
            oEnviar.Post()

            ' A returned type other than HTML or PDF is logged and exits with -1.
            Select Case oEnviar.TipoDevuelto
                Case "HTML"
                    GuardaFicheroError(ParseErroresValidacionGenerico(oEnviar.RespuestaPostString, 99), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    System.Environment.Exit(-1)
                Case "PDF"
                    GuardaFicheroPDF(oEnviar.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    System.Environment.Exit(0)
                Case Else
                    EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select

        Catch ex As Exception
            EscribirLog(ex.ToString)
            System.Environment.Exit(-1)
        End Try

    End Sub

    ''' <summary>
    ''' This overload sends the older parameter set. It has no SINVL option and, unlike the pre-2021
    ''' model 115 branch, no LEV.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)
        Dim oEnviar As New RemotePost

        Dim sFicheroValidacion As String = ""

        Try
            sFicheroValidacion = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFicheroValidacion = sFicheroValidacion.Replace(vbNewLine, "")

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            System.Environment.Exit(-1)
        End Try

        oEnviar.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"

        'Carga de parametros
        oEnviar.AddParamEncoded("IDI", "ES")
        oEnviar.AddParamEncoded("FIC", sFicheroValidacion)
        oEnviar.AddParamEncoded("RUT", "")
        oEnviar.AddParamEncoded("PRG", "")
        oEnviar.AddParamEncoded("FIN", "")
        oEnviar.AddParamEncoded("EJF", psAnoFiscal)
        oEnviar.AddParamEncoded("MOD", "130")
        Try
            oEnviar.Post()

            Select Case oEnviar.TipoDevuelto
                Case "HTML"
                    ' The error file takes the input's base name and folder; the PDF below gets a
                    ' VAL_ prefix instead.
                    GuardaFicheroError(ParseErroresValidacionGenerico(oEnviar.RespuestaPostString, 99), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    System.Environment.Exit(-1)
                Case "PDF"
                    GuardaFicheroPDF(oEnviar.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    System.Environment.Exit(0)
                Case Else
                    EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select

        Catch ex As Exception
            EscribirLog(ex.ToString)
            System.Environment.Exit(-1)
        End Try

    End Sub

    'Lanzamiento proceso de Presentacion
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        ' A non-empty psSerieCert makes read failures, submission errors and success return with
        ' Exit Sub, and makes a cancellation return after logging. With it empty, each of those
        ' outcomes calls Environment.Exit.
        Dim oEnviar As New RemotePost
        Dim sFicheroValidacion As String
        Dim sFicheroParametros As StreamReader
        Dim sNIFPresentador As String
        Dim sNIFDeclarante As String
        Dim sNombreDeclarante As String
        Dim iContinuar As Integer

        ' Only TEST and REAL set a URL. TEST also flags the dialog as preproduction and picks the
        ' prewww2 host for the PDF download.
        Select Case psServidores
            Case "TEST"
                oEnviar.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                oEnviar.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        'Lectura del fichero generado para envio y mainframe
        sFicheroValidacion = ""
        Try
            sFicheroValidacion = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFicheroValidacion = sFicheroValidacion.Replace(vbNewLine, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then Exit Sub
            System.Environment.Exit(-1)
        End Try

        sNIFPresentador = ""
        sNIFDeclarante = ""
        sNombreDeclarante = ""

        Try
            ' Lines are consumed in order: presenter NIF, declarant NIF, declarant name, then the
            ' NRC line read when that parameter is added.
            sFicheroParametros = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))

            sNIFPresentador = sFicheroParametros.ReadLine
            sNIFDeclarante = sFicheroParametros.ReadLine
            sNombreDeclarante = sFicheroParametros.ReadLine

            oEnviar.AddParamEncoded("FIRNIF", sNIFPresentador)
            ' The signer name comes from ObtenerNombreCertificado, keyed by the presenter NIF, not
            ' from the parameter file.
            oEnviar.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sNIFPresentador))
            oEnviar.AddParamEncoded("FIR", "FirmaBasica")
            oEnviar.AddParamEncoded("IDI", "ES")
            oEnviar.AddParamEncoded("F01", sFicheroValidacion)
            oEnviar.AddParamEncoded("NRC", sFicheroParametros.ReadLine)


        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then Exit Sub
            System.Environment.Exit(-1)
        End Try

        'Pedir confirmación
        iContinuar = DialogResult.OK 'Si/Aceptar
        ' iContinuar already holds OK, so with gbSaltarConfirmPresentacion set the submission
        ' proceeds without asking.
        If gbSaltarConfirmPresentacion = False Then
            Dim frmpresentacionForm As New AEATCom.ConfirmPresentacion With {
                .Modelo = "130",
                .Preproduccion = psServidores = "TEST",
                .PresentadorNIF = sNIFPresentador,
                .DeclaranteNIF = sNIFDeclarante,
                .DeclaranteNombre = sNombreDeclarante
            }
            ' Every result other than DialogResult.OK, including closing the window, cancels the
            ' submission.
            iContinuar = frmpresentacionForm.ShowDialog
        End If

        If iContinuar = DialogResult.OK Then
            Try
                ' Both branches pass psSerieCert's value, an empty string in the second case.
                If psSerieCert <> "" Then
                    oEnviar.PostWithCert_Modelos(sNIFPresentador, psSerieCert)
                Else
                    oEnviar.PostWithCert_Modelos(sNIFPresentador, "")
                End If


                ' sResp(0) is "OK" or "ERROR". sResp(1) holds the "|"-separated fields or the
                ' error lines; a "#" inside a value would split it further.
                Dim sResp As String() = ParsePresentacion(oEnviar.RespuestaPostString).Split("#")
                If sResp(0) = "ERROR" Then
                    'Grabar fichero de errores
                    GuardaFicheroError(sResp(1), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then Exit Sub
                    System.Environment.Exit(-1)
                ElseIf sResp(0) = "OK" Then
                    '2021 Intento de descarga del pdf 
                    Dim oEnviarPDF As New RemotePost
                    Dim sURLPDF As String
                    Dim sCSV As String
                    Dim sArrayCSVs As String()

                    sURLPDF = "https://"
                    Select Case psServidores
                        Case "TEST"
                            sURLPDF = sURLPDF & "prewww2.aeat.es"
                        Case "REAL"
                            sURLPDF = sURLPDF & "www1.agenciatributaria.gob.es"
                    End Select
                    sURLPDF = sURLPDF & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sNIFPresentador

                    ' Taking index 0 selects the CEL value, the first field ParsePresentacion
                    ' writes.
                    sCSV = sResp(1)
                    sArrayCSVs = sCSV.Split("|")
                    'Array de JUST para posicionarme en la primera posición
                    sCSV = sArrayCSVs(0)

                    oEnviarPDF.Url = sURLPDF & "&CSV=" & sCSV

                    If psSerieCert <> "" Then
                        oEnviarPDF.PostWithCert_DownloadPDF(sNIFPresentador, psSerieCert)
                    Else
                        oEnviarPDF.PostWithCert_DownloadPDF(sNIFPresentador, "")
                    End If

                    ' The receipt is saved with a PRE_ prefix only when the download returns a
                    ' PDF; otherwise the OK file is still written.
                    If oEnviarPDF.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(oEnviarPDF.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' The URL is appended after the last "|", making it the sixth entry of the OK
                    ' file's content.
                    sResp(1) &= oEnviarPDF.Url


                    GuardaFicheroOK(sResp(1), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then Exit Sub
                    System.Environment.Exit(0)
                End If
            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then Exit Sub
                System.Environment.Exit(-1)
            End Try
        Else
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then System.Environment.Exit(-3)
        End If
    End Sub

    ''' <summary>
    ''' Reads the reply by tag position. An "&lt;E00&gt;" tag anywhere selects the error branch;
    ''' otherwise the five values are collected. Example:
    ''' "&lt;CEL&gt;A&lt;/CEL&gt;&lt;FEC&gt;B&lt;/FEC&gt;&lt;HOR&gt;C&lt;/HOR&gt;&lt;REG&gt;D&lt;/REG&gt;&lt;JUS&gt;E&lt;/JUS&gt;"
    ''' returns "OK#A|B|C|D|E|".
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim sResp As String = ""
        Dim i, j, k As Integer
        Dim sError As String

        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            Dim oElem As New ArrayList
            oElem.Add("CEL")
            oElem.Add("FEC")
            oElem.Add("HOR")
            oElem.Add("REG")
            oElem.Add("JUS")
            sResp = "OK#"
            For Each sElem As String In oElem
                i = psHtmlToParse.IndexOf("<" & sElem & ">") + 5
                sError = psHtmlToParse.Substring(i)
                ' A closing tag that is absent leaves j at -1, and Substring then throws;
                ' Presentar's Catch logs it.
                j = sError.IndexOf("</" & sElem & ">")
                sResp &= sError.Substring(0, j) & "|"
            Next

        Else

            sResp = "ERROR#"
            For k = 0 To 99
                ' Tags E00 to E99 are each five characters long, and i stays 4 when IndexOf finds
                ' nothing. For example, "<E03>msg</E03>" at position 0 gives i = 5 and appends
                ' "msg" plus a newline.
                i = psHtmlToParse.IndexOf("<E" & Format(k, "00") & ">") + 5
                If i > 4 Then
                    sError = psHtmlToParse.Substring(i)
                    j = sError.IndexOf("</E" & Format(k, "00") & ">")
                    sResp &= sError.Substring(0, j) & vbNewLine
                End If
            Next
        End If

        Return sResp
    End Function

End Module
