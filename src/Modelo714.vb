''' <summary>
''' Sends a model 714 return, read from a text file, to the tax agency's web services, either to
''' validate it or to file it with a client certificate. The reply becomes output files next to the
''' input file plus a process exit code. Validar2021 and Validar post the file content as form
''' fields and keep the reply as an error file (HTML) or a validation PDF named from VAL_ plus the
''' input's base name. Presentar reads signer and declarant data from a parameter file and asks for
''' confirmation unless gbSaltarConfirmPresentacion is set. It then posts with the signer's
''' certificate, parses the tagged reply through ParsePresentacion, and on success downloads the
''' receipt PDF (PRE_ prefix) and writes an OK file. Exit codes are 0 for success, -1 for failure
''' and -3 for a cancelled confirmation; when Presentar is given a certificate serial, most outcomes
''' return to the caller instead of ending the process.
''' </summary>
Module Modelo714
    ''' <summary>
    ''' Posts to one fixed validation endpoint whatever the year; psAnoFiscal only travels as the
    ''' EJF field. Every path, including a failed read, ends the process through Environment.Exit,
    ''' so a caller never regains control.
    ''' </summary>
    Public Sub Validar2021(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)


        Dim oRemotePost As New RemotePost
        Dim lsHTMLValidar As String = ""
        Try
            ' The file is read as ISO-8859-15 and only CR+LF pairs are removed, so the content is
            ' sent as one line; a lone LF stays in the text.
            lsHTMLValidar = IO.File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
        oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"

        oRemotePost.AddParamEncoded("MOD", "714")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("FIC", lsHTMLValidar)
        oRemotePost.AddParamEncoded("IDI", "ES")
        ' With validation on, SINVL is left out entirely, so the two requests differ only by
        ' whether the field is present; its value is always empty.
        If Not pbValida Then oRemotePost.AddParamEncoded("SINVL", "")

        Try

            oRemotePost.Post()
            ' An HTML response means the return was rejected; a PDF response means it was
            ' accepted. Any other type is logged and exits with -1.
            Select Case oRemotePost.TipoDevuelto
                Case "HTML"
                    ' The rejected HTML is reduced by ParseErroresValidacionGenerico and saved
                    ' beside the input under its base name; for example, dir\m714.txt gives
                    ' directory dir and name m714.
                    GuardaFicheroError(ParseErroresValidacionGenerico(oRemotePost.RespuestaPostString, 99), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    ' For dir\m714.txt the PDF is stored in dir under the name VAL_m714.
                    GuardaFicheroPDF(oRemotePost.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
                Case Else
                    EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select
        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

    End Sub


    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)
        Dim oRemotePost As New RemotePost

        Dim lsHTMLValidar As String = IO.File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")

        ' 2014 and 2015 share one endpoint, and every year from 2016 on uses the same endpoint as
        ' Validar2021; for example, 2019 falls into Case Is >= 2016.
        Select Case psAnoFiscal
            Case 2013
                oRemotePost.Url = "https://www2.agenciatributaria.gob.es/l/zi22zilk0022"
            Case 2014
                oRemotePost.Url = "https://prewww2.aeat.es/es13/l/zi22zilk0022"
            Case 2015
                oRemotePost.Url = "https://prewww2.aeat.es/es13/l/zi22zilk0022"
            Case Is >= 2016
                oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
        End Select

        ' HID is sent only for years 2017 and earlier; from 2018 on it is omitted.
        If psAnoFiscal < 2018 Then oRemotePost.AddParamEncoded("HID", "IEV7140A")
        oRemotePost.AddParamEncoded("IDI", "ES")
        oRemotePost.AddParamEncoded("LEV", "000000000000")
        oRemotePost.AddParamEncoded("FIC", lsHTMLValidar)
        oRemotePost.AddParamEncoded("RUT", "")

        ' For 2013 to 2015, validation is requested with a year-specific PRG value and turned off
        ' with an empty PRG; from 2016 on, PRG is always empty and pbValida is not consulted.
        Select Case psAnoFiscal
            Case 2013
                If pbValida Then
                    oRemotePost.AddParamEncoded("PRG", "PTLINK3B")
                Else
                    oRemotePost.AddParamEncoded("PRG", "")
                End If
            Case 2014
                If pbValida Then
                    oRemotePost.AddParamEncoded("PRG", "PTLINK7G")
                Else
                    oRemotePost.AddParamEncoded("PRG", "")
                End If
            Case 2015
                If pbValida Then
                    oRemotePost.AddParamEncoded("PRG", "PTLINK0U")
                Else
                    oRemotePost.AddParamEncoded("PRG", "")
                End If
            Case Is >= 2016
                oRemotePost.AddParamEncoded("PRG", "")
        End Select
        oRemotePost.AddParamEncoded("FIN", "")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("MOD", "714")


        Try

            oRemotePost.Post()
            Select Case oRemotePost.TipoDevuelto
                Case "HTML"
                    'debe haber algún mensaje de advertencia
                    GuardaFicheroError(ParseErroresValidacionGenerico(oRemotePost.RespuestaPostString, 99), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    GuardaFicheroPDF(oRemotePost.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
                Case Else
                    EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select
        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try


    End Sub

    ''' <summary>
    ''' psServidores picks the host, where TEST is pre-production (it also sets the dialog's
    ''' Preproduccion flag) and REAL is production. A non-empty psSerieCert selects the certificate.
    ''' It also makes read failures, send errors, success and cancellation return instead of ending
    ''' the process, so a caller can file several returns in one run.
    ''' </summary>
    Public Sub Presentar(ByVal psAnoFiscal As Integer, ByVal psFicheroParam As String, ByVal psFicheroValidar As String,
                            ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim oRemotePost As New RemotePost

        'mirar en que web se tiene que firmar:
        Select Case psServidores
            Case "TEST"
                oRemotePost.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        Dim lsHTMLValidar As String = ""
        Try
            lsHTMLValidar = IO.File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            ' With a serial, the method only logs and returns; without one, it exits with -1.
            If psSerieCert <> "" Then Exit Sub
            Environment.Exit(-1)
        End Try


        Dim lsFirNIF As String = ""
        Dim lsDeclaranteNIF As String = ""
        Dim lsDeclaranteNombre As String = ""
        Try
            ' The parameter file is consumed in a fixed order: signer NIF, declarant NIF,
            ' declarant name, then the lines the year format needs. The ReadLine calls inside the
            ' AddParamEncoded lines consume further lines, so reordering those calls changes which
            ' line feeds which field.
            Dim oFicheroParam As New IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            lsFirNIF = oFicheroParam.ReadLine()
            lsDeclaranteNIF = oFicheroParam.ReadLine()
            lsDeclaranteNombre = oFicheroParam.ReadLine()

            If psAnoFiscal < 2018 Then
                oRemotePost.AddParamEncoded("HID", "IE77140A")
                oRemotePost.AddParamEncoded("FIRNIF", lsFirNIF)                'NIF del firmante
                oRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(lsFirNIF))
                oRemotePost.AddParamEncoded("CMN", "")
                oRemotePost.AddParamEncoded("LOT", "0")
                oRemotePost.AddParamEncoded("IDI", "ES")
                oRemotePost.AddParamEncoded("LEV", "000000000000")
                oRemotePost.AddParamEncoded("F01", lsHTMLValidar)
                oRemotePost.AddParamEncoded("PUN", "00000000")
                oRemotePost.AddParamEncoded("RFD", "")
                oRemotePost.AddParamEncoded("TXT", "")
                oRemotePost.AddParamEncoded("FD1", "FirmaBasica")
                oRemotePost.AddParamEncoded("NRC", oFicheroParam.ReadLine())
                oRemotePost.AddParamEncoded("TIA", oFicheroParam.ReadLine())
                oRemotePost.AddParamEncoded("ING", "")      'Entidad Financiera
                oRemotePost.AddParamEncoded("ICO", "")
                oRemotePost.AddParamEncoded("ENT", oFicheroParam.ReadLine())
                oRemotePost.AddParamEncoded("FIN", "")
            Else

                oRemotePost.AddParamEncoded("FIRNIF", lsFirNIF)                'NIF del firmante
                oRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(lsFirNIF))
                oRemotePost.AddParamEncoded("NRC", oFicheroParam.ReadLine())
                oRemotePost.AddParamEncoded("IDI", "ES")
                oRemotePost.AddParamEncoded("F01", lsHTMLValidar)
                oRemotePost.AddParamEncoded("FIR", "FirmaBasica")
            End If

            oFicheroParam.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then Exit Sub
            Environment.Exit(-1)
        End Try
        'pedir confirmación antes de enviar
        Dim liConfirm As Integer = DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            Dim oConfirm As New ConfirmPresentacion
            oConfirm.Modelo = "714"
            oConfirm.Preproduccion = psServidores = "TEST"
            oConfirm.PresentadorNIF = lsFirNIF
            oConfirm.DeclaranteNIF = lsDeclaranteNIF
            oConfirm.DeclaranteNombre = lsDeclaranteNombre
            liConfirm = oConfirm.ShowDialog()
        End If
        If liConfirm = DialogResult.OK Then

            Try
                If psSerieCert <> "" Then
                    oRemotePost.PostWithCert_Modelos(lsFirNIF, psSerieCert)
                Else
                    oRemotePost.PostWithCert_Modelos(lsFirNIF, "")
                End If

                ' ParsePresentacion joins a status and a payload with $, so element 0 is OK or
                ' ERROR and element 1 holds either the pipe-separated fields or the CRLF-separated
                ' error messages.
                Dim laRespuesta As String() = ParsePresentacion(oRemotePost.RespuestaPostString).Split("$")
                If laRespuesta(0) = "ERROR" Then
                    GuardaFicheroError(laRespuesta(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then Exit Sub
                    Environment.Exit(-1)
                ElseIf laRespuesta(0) = "OK" Then
                    'Ahora habría que pedir el PDF

                    Dim loRemotePostPDF As New RemotePost
                    Dim lsUrl As String = "https://"
                    Select Case psServidores
                        Case "TEST"
                            lsUrl += "prewww2.aeat.es"
                        Case "REAL"
                            lsUrl += "www1.agenciatributaria.gob.es"
                    End Select
                    ' The CSV value is the first pipe field of the OK payload, which is the CEL
                    ' content; for example, payload A1|F|H|R|J| gives CSV=A1, joined with the
                    ' signer NIF onto the host chosen by psServidores.
                    lsUrl += "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" + lsFirNIF + "&CSV=" + laRespuesta(1).Split("|")(0)
                    loRemotePostPDF.Url = lsUrl
                    If psSerieCert <> "" Then
                        loRemotePostPDF.PostWithCert_DownloadPDF(lsFirNIF, psSerieCert)
                    Else
                        loRemotePostPDF.PostWithCert_DownloadPDF(lsFirNIF, "")
                    End If

                    ' If the download is not a PDF, no PRE_ file is written, but the OK file is
                    ' still saved and the outcome remains success.
                    If loRemotePostPDF.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(loRemotePostPDF.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The URL is appended after the payload's trailing pipe, so A1|F|H|R|J|
                    ' becomes six fields with the receipt URL last.
                    laRespuesta(1) += loRemotePostPDF.Url

                    GuardaFicheroOK(laRespuesta(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then Exit Sub
                    Environment.Exit(0)
                End If

            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then Exit Sub
                Environment.Exit(-1)
            End Try
        Else
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            ' With a serial, cancellation just returns; without one, the process exits with -3.
            If psSerieCert = "" Then Environment.Exit(-3)
        End If

    End Sub
    ''' <summary>
    ''' When &lt;E00&gt; is absent, the reply counts as success and the result is OK$ followed by
    ''' the contents of CEL, FEC, HOR, REG and JUS in that order, each ending in a pipe. Otherwise
    ''' the result is ERROR$ followed by the numbered error messages.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim lsResultado As String = ""

        Dim liIndex As Integer
        Dim lsTmp As String
        Dim liIndexFinal As Integer

        If psHtmlToParse.IndexOf("<E00>") = -1 Then       'Nos devuelve el CSV y los errores
            Dim laParametros As New ArrayList
            With laParametros
                .Add("CEL")
                .Add("FEC")
                .Add("HOR")
                .Add("REG")
                .Add("JUS")
            End With
            Dim lsBuscar As String

            lsResultado = "OK$"
            For Each lsBuscar In laParametros
                ' The +5 skips the opening tag, which is five characters for these three-letter
                ' names; for example, <CEL> at index 40 puts the content at 45, and the closing
                ' tag is searched only in the text after that.
                liIndex = psHtmlToParse.IndexOf("<" & lsBuscar & ">") + 5
                lsTmp = psHtmlToParse.Substring(liIndex)
                liIndexFinal = lsTmp.IndexOf("</" & lsBuscar & ">")
                lsResultado += lsTmp.Substring(0, liIndexFinal) & "|"
            Next
        Else

            lsResultado = "ERROR$"
            ' The error codes are tried in the order E00 to E99, up to the first missing one, and
            ' each message goes on its own CRLF-terminated line.
            For liIndexError As Integer = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(liIndexError, "00") & ">") = -1 Then Exit For
                ' <Enn> is also five characters, so the same +5 offset applies; Format pads the
                ' number to two digits, so 7 gives <E07>.
                liIndex = psHtmlToParse.IndexOf("<E" & Format(liIndexError, "00") & ">") + 5
                lsTmp = psHtmlToParse.Substring(liIndex)
                liIndexFinal = lsTmp.IndexOf("</E" & Format(liIndexError, "00") & ">")
                lsResultado += lsTmp.Substring(0, liIndexFinal) & vbCrLf

            Next
        End If

        Return lsResultado

    End Function
End Module
