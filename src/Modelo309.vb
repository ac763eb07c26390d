''' <summary>
''' Sends a model 309 declaration file to the AEAT web services, either to validate it or to file
''' it, and writes all result files in the input file's folder. Validar posts the content to a fixed
''' validation URL and keeps either an error file or a VAL_ prefixed PDF. Presentar reads the
''' declaration and a parameter file, adds form fields that depend on the fiscal year, confirms with
''' the user unless gbSaltarConfirmPresentacion is set, and posts with a certificate.
''' ParsePresentacion turns the reply into OK or ERROR text; on OK a PRE_ prefixed PDF is fetched by
''' its CSV and GuardaFicheroOK records the CSV and download URL. Results leave as exit codes 0, -1
''' and -3, but Presentar returns instead whenever psSerieCert is not empty.
''' </summary>
Module Modelo309

    ''' <summary>
    ''' Every handled outcome ends the process: 0 after saving the receipt PDF, -1 on a read failure
    ''' or an HTML reply, or a reply that is neither HTML nor PDF, which writes nothing.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)
        Dim rpRemotePost As RemotePost
        Dim sContenidoFichero As String
        Dim srFichero As IO.StreamReader

        rpRemotePost = New RemotePost
        sContenidoFichero = ""

        Try
            ' Decoding uses ISO-8859-15 and each CRLF pair is stripped, leaving the content on one
            ' line; lone CR or LF characters survive. If reading fails the process exits with -1
            ' before a request exists.
            srFichero = New System.IO.StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sContenidoFichero = srFichero.ReadToEnd.Replace(vbCrLf, "")
            srFichero.Close()
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        ' This URL is constant; the TEST or REAL choice that Presentar makes does not apply to
        ' validation.
        rpRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"

        rpRemotePost.AddParamEncoded("MOD", "309")
        rpRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        rpRemotePost.AddParamEncoded("FIC", sContenidoFichero)
        rpRemotePost.AddParamEncoded("IDI", "ES")
        ' Passing pbValida as False adds an empty SINVL field; otherwise only MOD, EJF, FIC and
        ' IDI are sent.
        If pbValida = False Then rpRemotePost.AddParamEncoded("SINVL", "")


        Try
            rpRemotePost.Post()

            ' The outcome is chosen from TipoDevuelto once Post has finished: HTML means
            ' validation errors, parsed by ParseErroresValidacionGenerico with 99 as second
            ' argument, and PDF means the receipt.
            Select Case rpRemotePost.TipoDevuelto
                Case "HTML"
                    GuardaFicheroError(ParseErroresValidacionGenerico(rpRemotePost.RespuestaPostString, 99), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    Environment.Exit(-1)
                Case "PDF"
                    ' For an input of C:\d\decl.txt the receipt is handed to GuardaFicheroPDF as
                    ' folder C:\d and name VAL_decl.
                    GuardaFicheroPDF(rpRemotePost.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    Environment.Exit(0)
                Case Else
                    EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select
        Catch ex As Exception
            ' Exceptions thrown by Post, the error parsing or either save routine are logged here
            ' and end the process with -1.
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Files a declaration through a post signed with a certificate. The first three lines of
    ''' psFicheroParam are the presenter NIF, declarant NIF and declarant name, and fiscal year 2019
    ''' reads three further lines. With a non-empty psSerieCert every exit point, including
    ''' cancellation, returns to the caller, so exit codes 0, -1 and -3 are used only when
    ''' psSerieCert is empty.
    ''' </summary>
    Public Sub Presentar(ByVal piAnoFiscal As Short, ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim rpRemotePost As RemotePost
        Dim srFichero As IO.StreamReader
        Dim sContenidoFichero As String
        Dim sNIF As String, sNIFDeclarante As String, sNombreDeclarante As String
        Dim iConfirm As Integer

        rpRemotePost = New RemotePost

        ' The filing URL is set only for TEST and REAL; other values leave it unassigned in this
        ' method.
        Select Case psServidores
            Case "TEST"
                rpRemotePost.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                rpRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        sContenidoFichero = ""
        Try
            ' Content is read with the same encoding and CRLF removal as in Validar and is sent as
            ' F01 in either year branch.
            sContenidoFichero = System.IO.File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then Return
            Environment.Exit(-1)
        End Try


        sNIF = ""
        sNIFDeclarante = ""
        sNombreDeclarante = ""
        Try
            ' The reader moves forward on each ReadLine, so reordering the reads below would shift
            ' every field to the wrong parameter.
            srFichero = New System.IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))

            sNIF = srFichero.ReadLine()         'NIF Presentador
            sNIFDeclarante = srFichero.ReadLine()       'NIF Declarante
            sNombreDeclarante = srFichero.ReadLine()

            ' 2019 builds the full form and takes parameter lines four, five and six as TIA, NRC
            ' and ING in that order; 2020 and later send just signer, language and file content.
            ' Years below 2019 fall through both cases and no fields are added.
            Select Case piAnoFiscal
                Case 2019
                    rpRemotePost.AddParamEncoded("HID", "IE63090A")

                    rpRemotePost.AddParamEncoded("FIRNIF", sNIF)
                    rpRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sNIF))

                    rpRemotePost.AddParamEncoded("TIA", srFichero.ReadLine())

                    rpRemotePost.AddParamEncoded("NDC", sNIFDeclarante)
                    rpRemotePost.AddParamEncoded("NRC", srFichero.ReadLine())
                    rpRemotePost.AddParamEncoded("ING", srFichero.ReadLine())
                    rpRemotePost.AddParamEncoded("NRR", "")
                    rpRemotePost.AddParamEncoded("ICO", "")

                    ' NR1 through IN7 and CMN are always included, each with an empty value.
                    rpRemotePost.AddParamEncoded("NR1", "")
                    rpRemotePost.AddParamEncoded("IN1", "")
                    rpRemotePost.AddParamEncoded("NR2", "")
                    rpRemotePost.AddParamEncoded("IN2", "")
                    rpRemotePost.AddParamEncoded("NR3", "")
                    rpRemotePost.AddParamEncoded("IN3", "")
                    rpRemotePost.AddParamEncoded("NR4", "")
                    rpRemotePost.AddParamEncoded("IN4", "")
                    rpRemotePost.AddParamEncoded("NR5", "")
                    rpRemotePost.AddParamEncoded("IN5", "")
                    rpRemotePost.AddParamEncoded("NR6", "")
                    rpRemotePost.AddParamEncoded("IN6", "")
                    rpRemotePost.AddParamEncoded("NR7", "")
                    rpRemotePost.AddParamEncoded("IN7", "")
                    rpRemotePost.AddParamEncoded("CMN", "")

                    rpRemotePost.AddParamEncoded("LOT", "0")
                    rpRemotePost.AddParamEncoded("IDI", "ES")
                    rpRemotePost.AddParamEncoded("LEV", "000000000000")

                    rpRemotePost.AddParamEncoded("F01", sContenidoFichero)
                    rpRemotePost.AddParamEncoded("PUN", "00000000")

                    rpRemotePost.AddParamEncoded("TXT", "")
                    rpRemotePost.AddParamEncoded("FIR", "FirmaBasica")
                    rpRemotePost.AddParamEncoded("FIN", "F")
                Case Is >= 2020
                    rpRemotePost.AddParamEncoded("FIRNIF", sNIF)
                    rpRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sNIF))

                    rpRemotePost.AddParamEncoded("FIR", "FirmaBasica")
                    rpRemotePost.AddParamEncoded("IDI", "ES")
                    rpRemotePost.AddParamEncoded("F01", sContenidoFichero)
            End Select


        Catch ex As Exception
            ' Errors opening or reading the parameter file end here; when psSerieCert is set the
            ' method returns without showing the dialog or posting anything.
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then Return
            Environment.Exit(-1)
        End Try

        'Petición confirmación del usuario
        iConfirm = DialogResult.OK
        ' Skipping confirmation leaves iConfirm at OK, so filing goes ahead without asking.
        If gbSaltarConfirmPresentacion = False Then
            ' The dialog lists the presenter NIF, declarant NIF and name from the parameter file
            ' and marks pre-production only for TEST; any result except OK prevents filing.
            With New ConfirmPresentacion
                .Modelo = "309"
                .Preproduccion = (psServidores = "TEST")
                .PresentadorNIF = sNIF
                .DeclaranteNIF = sNIFDeclarante
                .DeclaranteNombre = sNombreDeclarante
                iConfirm = .ShowDialog
            End With
        End If

        If iConfirm = DialogResult.OK Then

            Try
                If psSerieCert <> "" Then
                    rpRemotePost.PostWithCert_Modelos(sNIF, psSerieCert)
                Else
                    rpRemotePost.PostWithCert_Modelos(sNIF, "")
                End If

                ' The parsed text always begins with OK# or ERROR#, so asSplit(0) selects the
                ' branch and asSplit(1) carries the values. If CEL holds X1, asSplit(1) begins X1|
                ' and is followed by the FEC, HOR, REG and JUS values.
                Dim asSplit() As String = ParsePresentacion(rpRemotePost.RespuestaPostString).Split("#"c)
                If asSplit(0) = "ERROR" Then
                    'Escribimos el fichero de errores en la misma carpeta que el xml a presentar
                    GuardaFicheroError(asSplit(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    If psSerieCert <> "" Then Return
                    Environment.Exit(-1)
                ElseIf asSplit(0) = "OK" Then
                    Dim rpxPostPDF As AEATCom.RemotePost
                    Dim sUrlMod As String

                    sUrlMod = "https://"
                    Select Case psServidores
                        Case "TEST"
                            sUrlMod = sUrlMod & "prewww2.aeat.es"
                        Case "REAL"
                            sUrlMod = sUrlMod & "www1.agenciatributaria.gob.es"
                    End Select
                    rpxPostPDF = New AEATCom.RemotePost
                    ' The CSV is taken as the first |-separated item, e.g. X1 out of X1|f|h|r|j|.
                    ' Under TEST the PDF is fetched from prewww2, not the prewww1 host used for
                    ' filing.
                    rpxPostPDF.Url = sUrlMod & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sNIF & "&CSV=" & asSplit(1).Split("|"c)(0)
                    If psSerieCert <> "" Then
                        rpxPostPDF.PostWithCert_DownloadPDF(sNIF, psSerieCert)
                    Else
                        rpxPostPDF.PostWithCert_DownloadPDF(sNIF, "")
                    End If

                    ' A non-PDF download skips the PRE_ file only; the OK file is still written
                    ' with the URL so the receipt can be fetched later.
                    If rpxPostPDF.TipoDevuelto = "PDF" Then
                        'Guardamos el fichero PDF en la misma carpeta que el xml validado
                        GuardaFicheroPDF(rpxPostPDF.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' Because the payload ends with |, the URL lands as its final field, giving
                    ' X1|f|h|r|j| followed by the URL.
                    asSplit(1) &= rpxPostPDF.Url
                    'En la primera posición llevo el CSV y al final la URL donde descargar el PDF
                    GuardaFicheroOK(asSplit(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    If psSerieCert <> "" Then Return
                    Environment.Exit(0)
                End If
            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then Return
                Environment.Exit(-1)
            End Try
        Else
            ' Any dialog result other than OK arrives here; the cancellation is always logged, and
            ' the process ends with -3 only when psSerieCert is empty.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds OK# or ERROR# text from the filing reply. When no E00 tag exists it extracts CEL,
    ''' FEC, HOR, REG and JUS in that order, each ending with |; otherwise it gathers E00, E01 and
    ''' so on, each ending with CRLF.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim sResultado As String
        Dim iPosIni As Integer
        Dim sStringTratado As String
        Dim iPosFin As Integer

        sResultado = ""
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            Dim alValues As New ArrayList
            alValues.Add("CEL")
            alValues.Add("FEC")
            alValues.Add("HOR")
            alValues.Add("REG")
            alValues.Add("JUS")

            sResultado = "OK#"
            For Each sCampo As String In alValues
                ' The +5 jumps past the opening tag because all tags searched are five characters
                ' long; the closing tag is found within the remainder, so the cut is exactly the
                ' element text.
                iPosIni = psHtmlToParse.IndexOf("<" & sCampo & ">") + 5
                sStringTratado = psHtmlToParse.Substring(iPosIni)
                iPosFin = sStringTratado.IndexOf("</" & sCampo & ">")
                sResultado &= sStringTratado.Substring(0, iPosFin) & "|"
            Next
        Else
            sResultado = "ERROR#"
            For X As Integer = 0 To 99
                ' Format zero-pads X, so 7 becomes E07; the first absent number stops the loop, so
                ' E00 and E01 without E02 yield two lines, and at most 100 are read.
                If psHtmlToParse.IndexOf("<E" & Format(X, "00") & ">") = -1 Then Exit For
                iPosIni = psHtmlToParse.IndexOf("<E" & Format(X, "00") & ">") + 5
                sStringTratado = psHtmlToParse.Substring(iPosIni)
                iPosFin = sStringTratado.IndexOf("</E" & Format(X, "00") & ">")
                sResultado &= sStringTratado.Substring(0, iPosFin) & vbCrLf
            Next
        End If

        ' A trailing | or CRLF stays after the last value, which lets Presentar append the
        ' download URL as a separate field.
        ParsePresentacion = sResultado
    End Function

End Module
