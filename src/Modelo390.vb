' Validates and files model 390 tax returns through the tax agency's web services, following the
' same flow as model 303 but with a second submission format for recent years. Both Validar
' overloads read the return, post it to the preproduction validation service through RemotePost,
' and save error text or a VAL_ PDF, exiting with 0 or -1 once a reply is handled. Presentar reads
' the return and a parameter file and asks for confirmation unless that is switched off. From tax
' year 2021 on, it sends a JSON body to PresBasicaDos and parses a JSON reply with
' Funciones.ParsePresentacionJSON. Earlier years send form fields and parse tag-delimited HTML
' with this module's ParsePresentacion. A successful filing downloads a PRE_ receipt PDF and
' writes an OK file.
Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Modelo390


    ' VALIDAR MODELO 390 CON PARAMETROS --------------------------------------------------------------------------------------------------
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)

        ' Posts MOD 390, EJF, FIC and IDI, plus an empty SINVL parameter only when pbValida is
        ' False. Every path, a failed read included, ends the process.
        Dim cRP = New RemotePost
        Dim sFic As String = ""

        ' Obtenemos el contenido para la generación del modelo a validar. 
        Try
            ' The file is read as ISO-8859-15 with CR+LF pairs removed, so the whole return is one
            ' FIC value. A failed read logs the path and exits with -1.
            Dim sReader As StreamReader = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFic = sReader.ReadToEnd().Replace(vbCrLf, "")
            sReader.Close()
        Catch ex As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroValidar)
            Funciones.EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try

        ' Validation targets only the preproduction host, whatever server a later filing uses.
        cRP.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali" ' PREPRODUCCIÓN


        cRP.AddParamEncoded("MOD", "390")
        cRP.AddParamEncoded("EJF", psAnoFiscal)
        cRP.AddParamEncoded("FIC", sFic)
        cRP.AddParamEncoded("IDI", "ES")
        If pbValida = False Then
            cRP.AddParamEncoded("SINVL", "")
        End If


        Try

            cRP.Post()
            ' HTML means validation errors and PDF means the return passed. Any other reply type
            ' is logged and exits with -1.
            Select Case cRP.TipoDevuelto
                Case "HTML"
                    ' Error text is written beside the input under its base name, while a PDF gets
                    ' the VAL_ prefix, so C:\d\390-0A.txt yields VAL_390-0A in C:\d.
                    Funciones.GuardaFicheroError(Funciones.ParseErroresValidacionGenerico(cRP.RespuestaPostString, 99), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    Funciones.GuardaFicheroPDF(cRP.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
                Case Else
                    Funciones.EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select

        Catch ex As Exception
            Funciones.EscribirLog(ex.ToString())
            ' Posting or saving failures are logged and end with -1.
            Environment.Exit(-1)
        End Try

    End Sub

    ' VALIDAR MODELO 390 SIN PARAMETROS --------------------------------------------------------------------------------------------------
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)

        ' Sends the fixed parameters IDI, FIC, empty RUT, PRG and FIN, then EJF and MOD 390, with
        ' no LEV value. The file is read outside any Try, so a read error here propagates to the
        ' caller rather than exiting.
        Dim cRP = New RemotePost

        Dim sReader As StreamReader = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
        Dim sFic As String = sReader.ReadToEnd().Replace(vbCrLf, "")
        sReader.Close()

        cRP.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali" ' PREPRODUCCIÓN

        cRP.AddParamEncoded("IDI", "ES")

        cRP.AddParamEncoded("FIC", sFic)
        cRP.AddParamEncoded("RUT", "")
        cRP.AddParamEncoded("PRG", "")
        cRP.AddParamEncoded("FIN", "")

        cRP.AddParamEncoded("EJF", psAnoFiscal)
        cRP.AddParamEncoded("MOD", "390")

        Try

            cRP.Post()
            ' Handles the reply as the overload above does: HTML saves errors and exits with -1,
            ' PDF saves VAL_ and exits with 0, and anything else exits with -1.
            Select Case cRP.TipoDevuelto
                Case "HTML"
                    Funciones.GuardaFicheroError(Funciones.ParseErroresValidacionGenerico(cRP.RespuestaPostString, 99), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    Funciones.GuardaFicheroPDF(cRP.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
                Case Else
                    Funciones.EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select

        Catch ex As Exception
            Funciones.EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try

    End Sub

    ' PRESENTAR MODELO 390 --------------------------------------------------------------------------------------------------
    Public Sub Presentar(ByVal psAnoFiscal As Integer, ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional psSerieCert As String = "")

        ' psAnoFiscal picks both the endpoint and the request format: 2021 and later use
        ' PresBasicaDos with JSON, earlier years PresBasica with form fields. Without a serial,
        ' every ending exits the process. With a serial, most endings return to the caller, but
        ' the 2021-and-later reply handling exits with 0 or -1 in either case.
        Dim cRP = New RemotePost

        ' These writers are created for every call but written to only on the 2021-and-later path,
        ' where the JSON text builds up in sb through stw.
        Dim sb As New StringBuilder()
        Dim stw As New StringWriter(sb)
        Dim jw As JsonWriter = New JsonTextWriter(stw)

        ' Only TEST and REAL set an address. The year test is inclusive, so 2021 itself already
        ' uses PresBasicaDos.
        Select Case psServidores
            Case "TEST"
                If psAnoFiscal >= 2021 Then
                    cRP.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasicaDos" ' PREPRODUCCIÓN
                Else
                    cRP.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica" ' PREPRODUCCIÓN
                End If

            Case "REAL"
                If psAnoFiscal >= 2021 Then
                    cRP.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasicaDos" ' PRODUCCIÓN
                Else
                    cRP.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica" ' PRODUCCIÓN
                End If

        End Select

        ' Obtenemos el contenido para la generación del modelo a validar. 
        Dim sFic As String = ""
        Try
            Dim sReader As StreamReader = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' The return is read as in Validar; on failure, a passed serial makes the method
            ' return instead of exiting with -1.
            sFic = sReader.ReadToEnd().Replace(vbCrLf, "")
            sReader.Close()
        Catch ex As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroValidar)
            Funciones.EscribirLog(ex.ToString())
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If

        End Try


        '' Tomamos los datos para los parámetros de la generación del modelo a partir de un fichero.
        Dim sNifFirmante As String = ""
        Dim sNifDeclarante As String = ""
        Dim sNombreDeclarante As String = ""

        Try

            ' Lines are read by position: signer NIF, declarant NIF and declarant name. A fourth
            ' line, NRC, is read only on the 2021-and-later path; the earlier-year branch never
            ' reads it.
            Dim sReaderParam As StreamReader = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))

            sNifFirmante = sReaderParam.ReadLine()
            sNifDeclarante = sReaderParam.ReadLine()
            sNombreDeclarante = sReaderParam.ReadLine()

            If psAnoFiscal >= 2021 Then
                ' End Using closes jw, and the finished JSON is then read from stw for AddJSON.
                ' The object holds MODELO, EJERCICIO as a string such as "2022", PERIODO, NRC,
                ' IDI, F01, FIR, FIRNIF and FIRNOMBRE, in that order.
                Using jw
                    jw.Formatting = Formatting.Indented
                    jw.WriteStartObject()
                    jw.WritePropertyName("MODELO")
                    jw.WriteValue("390")
                    jw.WritePropertyName("EJERCICIO")
                    jw.WriteValue(psAnoFiscal.ToString)
                    jw.WritePropertyName("PERIODO")
                    ' PERIODO comes from the file name: the part before the first "." is split on
                    ' "-", and the second piece is taken. C:\datos\390-0A.txt gives "0A". A name
                    ' without "-" there throws and ends up in the Catch below.
                    jw.WriteValue(Path.GetFileName(psFicheroValidar).Split(".")(0).Split("-")(1))
                    jw.WritePropertyName("NRC")
                    ' The fourth parameter-file line becomes NRC here, so it must stay after the
                    ' three ReadLine calls above.
                    jw.WriteValue(sReaderParam.ReadLine())
                    jw.WritePropertyName("IDI")
                    jw.WriteValue("ES")
                    jw.WritePropertyName("F01")
                    jw.WriteValue(sFic)
                    jw.WritePropertyName("FIR")
                    jw.WriteValue("FirmaBasica")
                    jw.WritePropertyName("FIRNIF")
                    jw.WriteValue(sNifFirmante)
                    jw.WritePropertyName("FIRNOMBRE")
                    jw.WriteValue(Funciones.ObtenerNombreCertificado(sNifFirmante))
                    jw.WriteEndObject()
                End Using
                cRP.AddJSON(stw.ToString())
            Else
                ' For earlier years the body is form-encoded, with the fields FIRNIF, FIRNOMBRE,
                ' IDI, F01 and FIR.
                cRP.AddParamEncoded("FIRNIF", sNifFirmante)
                cRP.AddParamEncoded("FIRNOMBRE", Funciones.ObtenerNombreCertificado(sNifFirmante))

                cRP.AddParamEncoded("IDI", "ES")

                cRP.AddParamEncoded("F01", sFic)
                cRP.AddParamEncoded("FIR", "FirmaBasica")
            End If
        Catch ex As Exception
            ' Any failure while reading parameters or building the body is logged under the
            ' parameter file's path, including a return file name with no "-" for PERIODO.
            Funciones.EscribirLog("Fichero:" & psFicheroParam)
            Funciones.EscribirLog(ex.ToString())
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If

        End Try

        ' Starting at OK, skipping the confirmation dialog lets the submission go ahead.
        Dim iResultPres As Int32 = DialogResult.OK

        ' When gbSaltarConfirmPresentacion is True, the dialog is skipped and OK is kept;
        ' otherwise the user's choice decides.
        If Funciones.gbSaltarConfirmPresentacion = False Then

            ' Preproduccion is True only for TEST; the declarant NIF and name read above are used
            ' only here.
            Dim dialogoConfirmPresentacion As New ConfirmPresentacion() With {
                .Modelo = "390",
                .Preproduccion = psServidores = "TEST",
                .PresentadorNIF = sNifFirmante,
                .DeclaranteNIF = sNifDeclarante,
                .DeclaranteNombre = sNombreDeclarante
            }

            iResultPres = dialogoConfirmPresentacion.ShowDialog

        End If

        If iResultPres = System.Windows.Forms.DialogResult.OK Then

            Try

                ' The send and parse calls must match the body format built earlier: JSON goes
                ' through PostWithCert_ModelosJSON and JObject.Parse, while form fields go through
                ' PostWithCert_Modelos and ParsePresentacion.
                If psAnoFiscal >= 2021 Then
                    If psSerieCert <> "" Then
                        cRP.PostWithCert_ModelosJSON(sNifFirmante, psSerieCert)
                    Else
                        cRP.PostWithCert_ModelosJSON(sNifFirmante, "")
                    End If
                    ' JObject.Parse throws on a reply that is not JSON, which leads to the Catch
                    ' below. The parsed string is split on $, with index 0 compared to ERROR and
                    ' OK and index 1 taken as the payload.
                    Dim ArrayResPres As String() = Funciones.ParsePresentacionJSON(JObject.Parse(cRP.RespuestaPostString)).Split("$")
                    If ArrayResPres(0) = "ERROR" Then
                        Funciones.GuardaFicheroError(ArrayResPres(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                        Environment.Exit(-1)
                    ElseIf ArrayResPres(0) = "OK" Then
                        ' Recuperamos el PDF de presentación
                        Dim cValPre As New RemotePost
                        ' The receipt address is the sixth |-separated payload field, index 5,
                        ' used as given instead of being built from CSV as for earlier years.
                        cValPre.Url = ArrayResPres(1).Split("|")(5)

                        ' The serial is passed unchanged, which already covers the empty case that
                        ' other branches handle with If blocks.
                        cValPre.PostWithCert_DownloadPDF(sNifFirmante, psSerieCert)

                        If cValPre.TipoDevuelto = "PDF" Then
                            Funciones.GuardaFicheroPDF(cValPre.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                        End If

                        ' The payload is saved as received, without the download address appended
                        ' as in the older branch.
                        Funciones.GuardaFicheroOK(ArrayResPres(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))

                        Environment.Exit(0)
                    End If
                Else
                    'ANTIGUO
                    If psSerieCert <> "" Then
                        cRP.PostWithCert_Modelos(sNifFirmante, psSerieCert)
                    Else
                        cRP.PostWithCert_Modelos(sNifFirmante, "")
                    End If

                    ' Earlier years parse the tag-delimited reply with this module's
                    ' ParsePresentacion, so the payload is CEL|FEC|HOR|REG|JUS|.
                    Dim ArrayResPres As String() = Modelo390.ParsePresentacion(cRP.RespuestaPostString).Split("$")
                    If ArrayResPres(0) = "ERROR" Then
                        Funciones.GuardaFicheroError(ArrayResPres(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                        If psSerieCert = "" Then
                            Environment.Exit(-1)
                        Else
                            Exit Sub
                        End If
                    ElseIf ArrayResPres(0) = "OK" Then
                        ' Recuperamos el PDF de presentación
                        Dim cValPre As New RemotePost

                        ' The receipt host differs from the submission host: the preproduction
                        ' validation host for TEST and the production host for REAL.
                        Dim urltmp As String = "https://"
                        Select Case psServidores
                            Case "TEST"
                                urltmp = urltmp & "prewww2.aeat.es"
                            Case "REAL"
                                urltmp = urltmp & "www1.agenciatributaria.gob.es"
                        End Select

                        ' CSV is the first payload field, the CEL value, so OK$c|f|h|r|j| gives c.
                        cValPre.Url = urltmp & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sNifFirmante & "&CSV=" & ArrayResPres(1).Split("|")(0)

                        If psSerieCert <> "" Then
                            cValPre.PostWithCert_DownloadPDF(sNifFirmante, psSerieCert)
                        Else
                            cValPre.PostWithCert_DownloadPDF(sNifFirmante, "")
                        End If

                        If cValPre.TipoDevuelto = "PDF" Then
                            Funciones.GuardaFicheroPDF(cValPre.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                        End If

                        ' The payload ends in |, so the appended download address becomes its
                        ' sixth field.
                        ArrayResPres(1) &= cValPre.Url

                        Funciones.GuardaFicheroOK(ArrayResPres(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                        If psSerieCert = "" Then
                            Environment.Exit(0)
                        Else
                            Exit Sub
                        End If
                    End If

                End If

            Catch ex As Exception
                Funciones.EscribirLog(ex.ToString())
                If psSerieCert = "" Then
                    Environment.Exit(-1)
                Else
                    Exit Sub
                End If
            End Try

        Else

            ' Presentación cancelada por el usuario
            Funciones.EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            ' Cancellation exits with -3 only without a serial; with one, the method returns after
            ' logging.
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If

        End If

    End Sub


    ' PARSEO PRESENTACION -------------------------------------------------------------------------------------------------------------------
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String

        ' Works exactly like the model 303 parser. When no E00 tag is present, the CEL, FEC, HOR,
        ' REG and JUS values are joined as OK$v1|v2|v3|v4|v5|; otherwise the error texts follow
        ' ERROR$.
        Dim sRes As String = ""

        Dim iPos As Integer
        Dim iPosFinal As Integer
        Dim sTemp As String
        Dim iPosFinalNOK As Integer

        If psHtmlToParse.IndexOf("<E00>") = -1 Then

            'si la presentación es OK

            Dim ArrayCampos As New ArrayList
            ArrayCampos.Add("CEL")
            ArrayCampos.Add("FEC")
            ArrayCampos.Add("HOR")
            ArrayCampos.Add("REG")
            ArrayCampos.Add("JUS")

            sRes = "OK$"

            For Each sCampo As String In ArrayCampos

                ' Adding 5 skips the five-character opening tag: in x, CEL tag, abc, closing CEL
                ' tag, iPos is 6 and the text up to the closing tag is abc.
                iPos = psHtmlToParse.IndexOf("<" & sCampo & ">") + 5
                sTemp = psHtmlToParse.Substring(iPos)
                iPosFinal = sTemp.IndexOf("</" & sCampo & ">")
                sRes &= sTemp.Substring(0, iPosFinal) & "|"

            Next

        Else
            'cuando la validación ha sido NOK
            'Para todas las posibles etiquetas <Enn></Enn>

            sRes = "ERROR$"

            ' E00 through E99 are read in order until the first missing number, each message
            ' followed by CR+LF, so A in E00 and B in E01 give ERROR$ followed by A, CR+LF, B,
            ' CR+LF.
            For i As Integer = 0 To 99

                If psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") = -1 Then
                    Exit For
                End If

                iPos = psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") + 5
                sTemp = psHtmlToParse.Substring(iPos)
                iPosFinalNOK = sTemp.IndexOf("</E" & Format(i, "00") & ">")
                sRes &= sTemp.Substring(0, iPosFinalNOK) & vbCrLf

            Next

        End If

        Return sRes

    End Function

End Module
