' Validates or files returns of any model through the JSON variants of the tax agency services,
' building each request body with Newtonsoft.Json's JsonTextWriter. Validar sends model, year,
' period and the flattened return file, then acts on ParseValidacionJSON's status$payload result:
' errors go to an error file, warnings to an error file with exit -2, and an embedded Base64 PDF
' to a VAL_ file. Presentar takes model, year, period, signer and declarant from a parameter file
' and confirms unless gbSaltarConfirmPresentacion is set. It then posts with the signer's
' certificate, downloads the receipt from a URL inside the OK payload, and writes PRE_ and OK
' files. PreLotes.Procesar calls Presentar once per batch line with the presenter's certificate
' serial, which makes Presentar return instead of exiting on success, on a send exception and on
' cancellation.
Imports Newtonsoft.Json

Module Modelos2021
    ''' <summary>
    ''' Model and year travel as JSON strings; for example, piModelo 714 and piEjercicio 2021 become
    ''' "714" and "2021".
    ''' </summary>
    Public Sub Validar(ByVal piModelo As Integer, ByVal piEjercicio As Integer, ByVal psPeriodo As String, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)
        Dim oRemotePost As New RemotePost

        oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServValiDos"

        Dim sw As New IO.StringWriter(New System.Text.StringBuilder)
        Dim writer As JsonWriter = New JsonTextWriter(sw)
        Dim lsHTMLValidar As String = ""
        Try
            ' Tabs are removed here as well as CR+LF pairs, unlike the form posts in Modelo714.
            lsHTMLValidar = IO.File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "").Replace(vbTab, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-9)
        End Try
        Try

            ' Disposing the writer at End Using flushes the JSON into the StringBuilder behind sw,
            ' so sw.ToString, read afterwards, returns the complete text.
            Using writer
                writer.Formatting = Formatting.Indented

                writer.WriteStartObject()
                writer.WritePropertyName("MODELO")
                writer.WriteValue(piModelo.ToString())

                writer.WritePropertyName("EJERCICIO")
                writer.WriteValue(piEjercicio.ToString())

                writer.WritePropertyName("PERIODO")
                writer.WriteValue(psPeriodo)

                writer.WritePropertyName("FIC")
                writer.WriteValue(lsHTMLValidar)

                writer.WritePropertyName("IDI")
                writer.WriteValue("ES")

                If Not pbValida Then
                    writer.WritePropertyName("SINVL")
                    writer.WriteValue("")
                End If
                writer.WriteEndObject()

            End Using

            oRemotePost.AddJSON(sw.ToString)

        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-9)
        End Try


        Try

            oRemotePost.Post_ValidarModelosJSON()

            ' The reply must parse as a JSON object; a body that is not JSON throws and ends in
            ' the -9 handler below.
            Dim laRespuesta As String() = ParseValidacionJSON(Newtonsoft.Json.Linq.JObject.Parse(oRemotePost.RespuestaPostString)).Split("$")
            If laRespuesta(0) = "ERROR" Then
                GuardaFicheroError(laRespuesta(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                EscribirLog("Llamada devuelve error -1")
                Environment.Exit(-1)    ' Error de negocio
            ElseIf laRespuesta(0) = "OK" Then

                Dim lsAvisos As String = ""
                ' The OK payload is pipe-separated. Each AVISO item becomes a warning line, and a
                ' PDF item has its first five characters dropped before Base64 decoding.
                For Each lsValor As String In laRespuesta(1).Split("|")

                    If lsValor.StartsWith("AVISO") Then
                        lsAvisos &= lsValor & Environment.NewLine
                    ElseIf lsValor.StartsWith("PDF") Then
                        'OK + PDF
                        GuardaFicheroPDF(Convert.FromBase64String(lsValor.Substring(5)), IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                Next

                ' The PDF is saved before warnings are checked, so a return with warnings leaves
                ' both a VAL_ PDF and an error file and exits with -2.
                If lsAvisos.Length <> 0 Then
                    GuardaFicheroError(lsAvisos, IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    EscribirLog("Llamada devuelve error -2")
                    Environment.Exit(-2)
                End If

                EscribirLog("Llamada devuelve error 0")
                Environment.Exit(0)
            End If

        Catch ex As Exception
            EscribirLog(ex.ToString)
            EscribirLog("Llamada devuelve error -9")
            Environment.Exit(-9)
        End Try

    End Sub


    Public Sub Presentar(ByVal piAnoFiscal As Integer, ByVal psFicheroParam As String, ByVal psFicheroValidar As String,
                            ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim oRemotePost As New RemotePost

        'mirar en que web se tiene que firmar:
        Select Case psServidores
            Case "TEST"
                oRemotePost.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasicaDos"
            Case "REAL"
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasicaDos"
        End Select

        Dim sw As New IO.StringWriter(New System.Text.StringBuilder)
        Dim writer As JsonWriter = New JsonTextWriter(sw)

        ' Model and year are Int16 and are assigned straight from text lines; a non-numeric or
        ' out-of-range line throws and is reported as -9.
        Dim liModelo As Int16, liEjercicio As Int16, lsPeriodo As String = "", lsHTMLValidar As String = ""
        Try
            lsHTMLValidar = IO.File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "").Replace(vbTab, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            EscribirLog("Llamada devuelve error -9")
            Environment.Exit(-9)
        End Try

        Dim loFicheroParam As System.IO.StreamReader, lsFirNIF As String = ""
        Dim lsDeclaranteNIF As String = ""
        Dim lsDeclaranteNombre As String = ""
        Try
            loFicheroParam = New IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            ' Parameter file layout: model, year, period, signer NIF, declarant NIF, declarant
            ' name, then NRC as the seventh line, which is read inside the writer block.
            liModelo = loFicheroParam.ReadLine()
            liEjercicio = loFicheroParam.ReadLine()
            lsPeriodo = loFicheroParam.ReadLine()
            ' A period of 00 or 0 is sent as 0A; any other value passes unchanged, so 03 stays 03.
            If lsPeriodo = "00" Or lsPeriodo = "0" Then lsPeriodo = "0A"
            lsFirNIF = loFicheroParam.ReadLine()
            lsDeclaranteNIF = loFicheroParam.ReadLine()
            lsDeclaranteNombre = loFicheroParam.ReadLine()

            Using writer
                writer.Formatting = Formatting.Indented

                writer.WriteStartObject()
                writer.WritePropertyName("MODELO")
                writer.WriteValue(liModelo.ToString())

                writer.WritePropertyName("EJERCICIO")
                writer.WriteValue(liEjercicio.ToString())

                writer.WritePropertyName("PERIODO")
                writer.WriteValue(lsPeriodo)

                writer.WritePropertyName("NRC")
                writer.WriteValue(loFicheroParam.ReadLine())

                writer.WritePropertyName("IDI")
                writer.WriteValue("ES")

                writer.WritePropertyName("F01")
                writer.WriteValue(lsHTMLValidar)

                writer.WritePropertyName("FIR")
                writer.WriteValue("FirmaBasica")

                writer.WritePropertyName("FIRNIF")
                writer.WriteValue(lsFirNIF)

                writer.WritePropertyName("FIRNOMBRE")
                writer.WriteValue(ObtenerNombreCertificado(lsFirNIF))

                writer.WriteEndObject()

            End Using
            oRemotePost.AddJSON(sw.ToString)
            loFicheroParam.Close()

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            EscribirLog("Llamada devuelve error -9")
            Environment.Exit(-9)
        End Try
        'pedir confirmación antes de enviar
        Dim liConfirm As Integer = DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            Dim oConfirm As New ConfirmPresentacion
            oConfirm.Modelo = liModelo.ToString
            oConfirm.Preproduccion = psServidores = "TEST"
            oConfirm.PresentadorNIF = lsFirNIF
            oConfirm.DeclaranteNIF = lsDeclaranteNIF
            oConfirm.DeclaranteNombre = lsDeclaranteNombre
            liConfirm = oConfirm.ShowDialog()
        End If

        If liConfirm = DialogResult.OK Then

            Try
                If psSerieCert <> "" Then
                    oRemotePost.PostWithCert_ModelosJSON(lsFirNIF, psSerieCert)
                Else
                    oRemotePost.PostWithCert_ModelosJSON(lsFirNIF, "")
                End If

                Dim laRespuesta As String() = ParsePresentacionJSON(Newtonsoft.Json.Linq.JObject.Parse(oRemotePost.RespuestaPostString)).Split("$")

                ' This branch exits with -1 even when a serial is given, so in a batch run a
                ' business error ends the whole process, unlike the success and exception paths.
                If laRespuesta(0) = "ERROR" Then
                    GuardaFicheroError(laRespuesta(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    EscribirLog("Llamada devuelve error -1")
                    Environment.Exit(-1)    ' Error de negocio
                ElseIf laRespuesta(0) = "OK" Then

                    Dim loRemotePostPDF As New RemotePost
                    ' The receipt URL is the sixth pipe-separated field (index 5) of the OK
                    ' payload; psSerieCert is passed as given, including when it is empty.
                    loRemotePostPDF.Url = laRespuesta(1).Split("|")(5)
                    loRemotePostPDF.PostWithCert_DownloadPDF(lsFirNIF, psSerieCert)

                    If loRemotePostPDF.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(loRemotePostPDF.RespuestaPostByte, IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' The OK file receives the whole payload, receipt URL field included.
                    GuardaFicheroOK(laRespuesta(1), IO.Path.GetDirectoryName(psFicheroValidar), IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then Exit Sub

                    EscribirLog("Llamada devuelve error 0")
                    Environment.Exit(0) ' Ok
                End If
            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then Exit Sub
                EscribirLog("Llamada devuelve error -9")
                Environment.Exit(-9)    'Error técnico
            End Try
        Else
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            ' Cancellation ends the process with -3 only when no serial is given; with one, the
            ' method simply returns.
            If psSerieCert = "" Then
                EscribirLog("Llamada devuelve error -3")
                Environment.Exit(-3)    'Cancelado por el usuario
            End If
        End If

    End Sub


End Module
