' Validates or submits a model 115 tax file with the tax agency's services, then writes the
' outcome as files beside the input and as a process exit code. The file is read as ISO-8859-15
' with its CR+LF pairs removed and sent as one parameter. Validar saves either the parsed HTML
' errors or the returned PDF. Presentar also reads a parameter file and asks for confirmation. It
' then submits, reads the reply through ParsePresentacion and tries to download the receipt PDF.
Imports System.IO
Imports System.Web
Imports System.Text

Module Modelo115

    ''' <summary>
    ''' Once Post runs, every branch ends the process through Environment.Exit, so the caller never
    ''' gets control back. A read failure sits outside the Try and propagates to the caller.
    ''' pbValida defaults to False, which adds the empty SINVL parameter.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, Optional ByVal pbValida As Boolean = False)
        Dim oEnviar As New RemotePost

        Dim sFicheroValidacion As String = ""

        'Lectura del fichero
        sFicheroValidacion = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
        sFicheroValidacion = sFicheroValidacion.Replace(vbCrLf, "")

        'Carga del fichero y envío a web de validación
        If psAnoFiscal >= 2021 Then
            oEnviar.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
            'Carga de parametros
            oEnviar.AddParamEncoded("MOD", "115")
            oEnviar.AddParamEncoded("EJF", psAnoFiscal)
            oEnviar.AddParamEncoded("FIC", sFicheroValidacion)
            oEnviar.AddParamEncoded("IDI", "ES")
            If Not pbValida = True Then
                oEnviar.AddParamEncoded("SINVL", "")
            End If
        Else
            oEnviar.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
            'Carga de parametros
            oEnviar.AddParamEncoded("IDI", "ES")
            oEnviar.AddParamEncoded("LEV", "000000000000")
            oEnviar.AddParamEncoded("FIC", sFicheroValidacion)
            oEnviar.AddParamEncoded("RUT", "")
            oEnviar.AddParamEncoded("PRG", "")
            oEnviar.AddParamEncoded("FIN", "")
            oEnviar.AddParamEncoded("EJF", psAnoFiscal)
            oEnviar.AddParamEncoded("MOD", "115")

        End If

        Try
            oEnviar.Post()
            Select Case oEnviar.TipoDevuelto
                Case "HTML"
                    ' An HTML reply is treated as validation errors and written to an error file
                    ' named after the input, in the input's folder.
                    GuardaFicheroError(ParseErroresValidacionGenerico(oEnviar.RespuestaPostString, 99), System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    System.Environment.Exit(-1)
                Case "PDF"
                    ' A PDF reply is saved with a VAL_ prefix; for example, m115.txt gives
                    ' VAL_m115.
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

        ' A non-empty psSerieCert also changes how the method ends. Errors, success and
        ' cancellation then return to the caller. With it empty, every outcome ends the process: 0
        ' for success, -1 for an error, -3 for a cancellation.
        Dim oEnviar As New RemotePost
        Dim sFicheroValidacion As String
        Dim sFicheroParametros As StreamReader
        Dim sNIFPresentador As String
        Dim sNIFDeclarante As String
        Dim sNombreDeclarante As String
        Dim iContinuar As Integer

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
            ' The parameter file is read by line: presenter NIF, declarant NIF, declarant name,
            ' then the NRC value read below. ReadLine gives Nothing past the end of the file.
            sFicheroParametros = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))

            sNIFPresentador = sFicheroParametros.ReadLine
            sNIFDeclarante = sFicheroParametros.ReadLine
            sNombreDeclarante = sFicheroParametros.ReadLine

            oEnviar.AddParamEncoded("FIRNIF", sNIFPresentador)
            oEnviar.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sNIFPresentador))
            oEnviar.AddParamEncoded("FIR", "FirmaBasica")
            oEnviar.AddParamEncoded("NRC", sFicheroParametros.ReadLine)
            oEnviar.AddParamEncoded("IDI", "ES")
            oEnviar.AddParamEncoded("F01", sFicheroValidacion)

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then Exit Sub
            System.Environment.Exit(-1)
        End Try

        'Pedir confirmación
        iContinuar = DialogResult.OK 'Si/Aceptar
        If gbSaltarConfirmPresentacion = False Then
            Dim frmpresentacionForm As New AEATCom.ConfirmPresentacion With {
                .Modelo = "115",
                .Preproduccion = psServidores = "TEST",
                .PresentadorNIF = sNIFPresentador,
                .DeclaranteNIF = sNIFDeclarante,
                .DeclaranteNombre = sNombreDeclarante
            }
            ' Only DialogResult.OK continues; closing the dialog counts as cancelling.
            iContinuar = frmpresentacionForm.ShowDialog
        End If

        If iContinuar = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    oEnviar.PostWithCert_Modelos(sNIFPresentador, psSerieCert)
                Else
                    oEnviar.PostWithCert_Modelos(sNIFPresentador, "")
                End If


                ' ParsePresentacion always starts with OK# or ERROR#. For example, "OK#A|B|C|D|E|"
                ' splits into "OK" and "A|B|C|D|E|".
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

                    If oEnviarPDF.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(oEnviarPDF.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), "PRE_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' The URL follows the trailing "|", so the OK file holds the five fields and
                    ' then the URL, whether or not a PDF came back.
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
    ''' Pulls values out of the reply by tag position, with no XML parsing. Without &lt;E00&gt; it
    ''' returns "OK#" followed by the CEL, FEC, HOR, REG and JUS values, each ending in "|".
    ''' Otherwise it returns "ERROR#" followed by the E00 to E99 messages, one per line.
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
                ' The +5 skips an opening tag, five characters for every name here. For
                ' "x<CEL>ABC</CEL>", IndexOf gives 1 and i is 6. The remainder then starts at
                ' "ABC</CEL>", j is 3 and "ABC|" is appended.
                i = psHtmlToParse.IndexOf("<" & sElem & ">") + 5
                sError = psHtmlToParse.Substring(i)
                j = sError.IndexOf("</" & sElem & ">")
                sResp &= sError.Substring(0, j) & "|"
            Next

        Else

            sResp = "ERROR#"
            For k = 0 To 99
                ' An absent tag makes IndexOf return -1, so i is 4; i > 4 keeps only the tags
                ' found, and gaps in the numbering are skipped.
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
