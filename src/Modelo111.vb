' Validates and files tax form 111 with the tax agency's web services, and uses the process exit
' code as the result. Each routine reads the input file as ISO-8859-15 with CRLFs removed, fills a
' RemotePost with form fields, posts it, and saves the outcome beside the input through the
' Funciones writers. Those outcomes are a .txt for errors, a VAL_ or PRE_ PDF, and a .out file for
' a successful filing. Presentar also reads signer data from a parameter file, may ask for
' confirmation, then downloads the receipt PDF by its verification code. With a certificate
' serial, Presentar returns instead of exiting.
Imports System.IO

Module Modelo111
    ''' <summary>
    ''' Sends MOD, EJF, FIC and IDI to the fixed validation address; with pbValida False it also
    ''' sends an empty SINVL field. An HTML reply is taken as errors and a PDF reply as success. Any
    ''' other reply, or any exception, is logged. The process always ends here: 0 for success and -1
    ''' otherwise.
    ''' </summary>
    Public Sub Validar(psAnoFiscal As Integer, psFicheroValidar As String, pbValida As Boolean)
        Dim poPostServer As RemotePost = New RemotePost
        Dim sContenido As String = ""
        ' Line breaks are stripped so the file goes as a single record in the FIC field.
        sContenido = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")

        poPostServer.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
        poPostServer.AddParamEncoded("MOD", "111") 'Modelo
        poPostServer.AddParamEncoded("EJF", psAnoFiscal) 'Ejercicio fiscal
        poPostServer.AddParamEncoded("FIC", sContenido) 'Fichero a validar
        poPostServer.AddParamEncoded("IDI", "ES") 'Idioma devuelto ES o CA
        If pbValida = False Then
            poPostServer.AddParamEncoded("SINVL", "") 'Sin validacion
        End If
        Try
            poPostServer.Post()
            Select Case poPostServer.TipoDevuelto
                Case "HTML" 'Se han dado errores
                    ' The error list is saved under the input's base name, so C:\d\m.111 gives
                    ' C:\d\m.txt, while a valid file gives C:\d\VAL_m.pdf.
                    GuardaFicheroError(ParseErroresValidacionGenerico(poPostServer.RespuestaPostString, 99), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF" 'Ha ido bien
                    GuardaFicheroPDF(poPostServer.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0) 'OK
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
    ''' Same reply handling and exit codes as the other overload. This one also sends empty RUT and
    ''' PRG fields and FIN set to F, and never sends SINVL.
    ''' </summary>
    Public Sub Validar(psAnoFiscal As Integer, psFicheroValidar As String)
        Dim poPostServer As RemotePost = New RemotePost
        Dim sContenido As String = ""
        sContenido = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")

        poPostServer.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
        poPostServer.AddParamEncoded("IDI", "ES") 'Idioma devuelto ES o CA
        poPostServer.AddParamEncoded("FIC", sContenido) 'Fichero a validar
        poPostServer.AddParamEncoded("RUT", "") 'Ruta de acceso a las plantillas
        poPostServer.AddParamEncoded("PRG", "") 'Programa que llama al servicio
        poPostServer.AddParamEncoded("FIN", "F")
        poPostServer.AddParamEncoded("EJF", psAnoFiscal) 'Ejercicio fiscal
        poPostServer.AddParamEncoded("MOD", "111") 'Modelo

        Try
            poPostServer.Post()
            Select Case poPostServer.TipoDevuelto
                Case "HTML" 'Se han dado errores
                    GuardaFicheroError(ParseErroresValidacionGenerico(poPostServer.RespuestaPostString, 99), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF" 'Ha ido bien
                    GuardaFicheroPDF(poPostServer.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0) 'OK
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
    ''' psServidores picks the filing address for "TEST" or "REAL", and any other value leaves Url
    ''' unset. When psSerieCert is not empty, that certificate is used for both posts, and every
    ''' success, failure or cancellation returns to the caller instead of ending the process.
    ''' </summary>
    Public Sub Presentar(psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional psSerieCert As String = "")
        Dim poPostServer As RemotePost = New RemotePost

        Select Case psServidores
            Case "TEST"
                poPostServer.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                poPostServer.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        Dim sContenido As String = ""
        Try
            sContenido = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" + psFicheroValidar)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End Try


        Dim sNIFDecl As String = ""
        Dim sNIFPres As String = ""
        Dim sNombreDecl As String = ""

        Try

            ' The parameter file is read in a fixed order: presenter NIF, declarant NIF, declarant
            ' name, then the NRC value, which is sent as it is. ObtenerNombreCertificado can end
            ' the process with -2 when no certificate matches the presenter NIF, whatever
            ' psSerieCert holds.
            Dim RLector As StreamReader = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sNIFPres = RLector.ReadLine
            sNIFDecl = RLector.ReadLine
            sNombreDecl = RLector.ReadLine

            poPostServer.AddParamEncoded("FIRNIF", (sNIFPres))
            poPostServer.AddParamEncoded("FIRNOMBRE", (ObtenerNombreCertificado(sNIFPres)))
            poPostServer.AddParamEncoded("FIR", "FirmaBasica")
            poPostServer.AddParamEncoded("NRC", (RLector.ReadLine()))
            poPostServer.AddParamEncoded("IDI", "ES")
            poPostServer.AddParamEncoded("F01", (sContenido))
        Catch ex As Exception
            EscribirLog("Fichero:" + psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End Try

        ' Starting at OK means skipping the dialog counts as confirmation.
        Dim iOpSelect As Integer = DialogResult.OK
        ' The form's Preproduccion flag is True exactly when psServidores is "TEST". Any result
        ' other than OK counts as a cancellation.
        If gbSaltarConfirmPresentacion = False Then
            Dim elFormConfirmPres As ConfirmPresentacion = New ConfirmPresentacion
            elFormConfirmPres.Modelo = "111"
            elFormConfirmPres.Preproduccion = (psServidores = "TEST")
            elFormConfirmPres.PresentadorNIF = sNIFPres
            elFormConfirmPres.DeclaranteNIF = sNIFDecl
            elFormConfirmPres.DeclaranteNombre = sNombreDecl
            iOpSelect = elFormConfirmPres.ShowDialog()
        End If

        If iOpSelect = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    poPostServer.PostWithCert_Modelos(sNIFPres, psSerieCert)
                Else
                    poPostServer.PostWithCert_Modelos(sNIFPres, "")
                End If

                Dim sRespuesta As String()

                ' The parsed reply is split on '$'. Index 0 is OK or ERROR, and index 1 holds
                ' either the error lines or the '|'-joined receipt fields.
                sRespuesta = ParsePresentacion(poPostServer.RespuestaPostString).Split(New Char() {"$"c})
                Select Case sRespuesta(0)
                    Case "ERROR"
                        GuardaFicheroError(sRespuesta(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                        If psSerieCert <> "" Then
                            Exit Sub
                        Else
                            Environment.Exit(-1)
                        End If
                    Case "OK"

                        Dim poVerPDF As RemotePost = New RemotePost()
                        Dim sURL As String = "https://"
                        Select Case psServidores
                            Case "TEST"
                                sURL = sURL + "prewww2.aeat.es"
                            Case "REAL"
                                sURL = sURL + "www1.agenciatributaria.gob.es"
                        End Select

                        poVerPDF.Url = sURL + "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" + sNIFPres + "&CSV=" + sRespuesta(1).Split(New Char() {"|"c})(0)
                        If psSerieCert <> "" Then
                            poVerPDF.PostWithCert_DownloadPDF(sNIFPres, psSerieCert)
                        Else
                            poVerPDF.PostWithCert_DownloadPDF(sNIFPres, "")
                        End If

                        ' The receipt is saved as PRE_<base>.pdf only when the download returned a
                        ' PDF, but the .out file is written either way.
                        If (poVerPDF.TipoDevuelto = "PDF") Then
                            GuardaFicheroPDF(poVerPDF.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                        End If
                        ' The receipt fields already end with '|', so appending the viewer address
                        ' adds it as one more field. For example, "A|B|C|D|E|" becomes
                        ' "A|B|C|D|E|" followed by the address.
                        sRespuesta(1) += poVerPDF.Url

                        GuardaFicheroOK(sRespuesta(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                        If psSerieCert <> "" Then
                            Exit Sub
                        Else
                            Environment.Exit(0)
                        End If
                End Select
            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(-1)
                End If
            End Try
        Else
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            ' Cancelling ends the process with -3 only when no serial was given. With a serial,
            ' the cancellation is only logged and the routine returns.
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Uses the same scan as ParsePresentacionInformativas, but puts '$' after the status and '|'
    ''' after each field, which is the format Presentar splits. Tags CEL to JUS holding A to E give
    ''' "OK$A|B|C|D|E|". An &lt;E00&gt; anywhere switches the result to "ERROR$" with one error per
    ''' line.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim iPosIni As Integer
        Dim sContenido As String
        Dim iPosFin As Integer
        Dim ErrorParseado As String = ""
        Dim ElCollection As ArrayList
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            ElCollection = New ArrayList
            ElCollection.Add("CEL")
            ElCollection.Add("FEC")
            ElCollection.Add("HOR")
            ElCollection.Add("REG")
            ElCollection.Add("JUS")
            ErrorParseado = "OK$"
            For Each Elemento As String In ElCollection
                ' The +5 fits because both the three-letter tags, such as <REG>, and the numbered
                ' tags, such as <E07>, are five characters long.
                iPosIni = psHtmlToParse.IndexOf("<" & Elemento & ">") + 5
                sContenido = psHtmlToParse.Substring(iPosIni)
                iPosFin = sContenido.IndexOf("</" & Elemento & ">")
                ErrorParseado = ErrorParseado & sContenido.Substring(0, iPosFin) & "|"
            Next
        Else
            ErrorParseado = "ERROR$"
            For iContador As Integer = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(iContador, "00") & ">") = -1 Then Exit For
                iPosIni = psHtmlToParse.IndexOf("<E" & Format(iContador, "00") & ">") + 5
                sContenido = psHtmlToParse.Substring(iPosIni)
                iPosFin = sContenido.IndexOf("</" & "E" & Format(iContador, "00") & ">")
                ErrorParseado = ErrorParseado & sContenido.Substring(0, iPosFin) & vbCrLf
            Next
        End If
        Return ErrorParseado
    End Function


End Module
