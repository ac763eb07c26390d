' Sends a model 216 tax form to the tax agency's web services, either for validation or for signed
' submission, and reports the outcome through files written next to the input file and through the
' process exit code. Validar and Presentar both read the form file as ISO-8859-15, drop its CR LF
' pairs and post it through RemotePost. Presentar also reads presenter and declarant data from a
' parameter file, may ask the user to confirm, and on success fetches a receipt PDF with a second
' request. ParsePresentacion turns the submission reply into an "OK#" or "ERROR#" string that
' Presentar splits. Without a certificate serial, Presentar ends the process with 0 on success, -1
' on error and -3 on cancel; with a serial it returns to the caller instead.
Imports System
Imports System.IO

Module Modelo216

    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)
        Dim rq As New RemotePost
        Dim sDatosFormulario As String = ""

        Try
            ' Any read failure is logged with the file name and ends the process with -1 before
            ' any request is built.
            Dim sr As StreamReader = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            Dim sData As String = sr.ReadToEnd()
            sr.Close()
            ' Only CR LF pairs are removed, so a file with bare LF line endings keeps them inside
            ' the posted form data.
            sDatosFormulario = sData.Replace(vbCrLf, "")
        Catch e As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(e.ToString())
            Environment.Exit(-1)
        End Try

        ' Validation always goes to the pre-production host, whatever environment a later
        ' submission would use.
        rq.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
        rq.AddParamEncoded("MOD", "216")
        rq.AddParamEncoded("EJF", psAnoFiscal)
        rq.AddParamEncoded("FIC", sDatosFormulario)
        rq.AddParamEncoded("IDI", "ES")
        ' SINVL is sent, empty, only when pbValida is False; when it is True, only MOD, EJF, FIC
        ' and IDI are posted.
        If Not pbValida Then
            rq.AddParamEncoded("SINVL", "")
        End If

        Try
            rq.Post()

            ' Any other response type is logged and exits with -1.
            Select Case rq.TipoDevuelto
                Case "HTML"
                    ' An HTML reply carries the form errors, which are parsed and written to an
                    ' error file named after the input file in the same folder.
                    GuardaFicheroError(ParseErroresValidacionGenerico(rq.RespuestaPostString, 99), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    ' --- error de formulario ---
                    Environment.Exit(-1)
                Case "PDF"
                    ' A PDF reply is saved with the prefix VAL_, so C:\d\m216.txt gives the base
                    ' name VAL_m216 in C:\d.
                    GuardaFicheroPDF(rq.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
                Case Else
                    EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select
        Catch ex As Exception
            EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try
    End Sub

    Public Sub Presentar(ByVal piAnoFiscal As Short, ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")
        Dim rq As New RemotePost
        Dim sDatosFormulario As String
        Dim sDatosPresentador As String
        Dim sDatosDeclarante As String
        Dim sNombreDeclarante As String

        ' TEST selects the pre-production submission host and REAL the production one.
        Select Case psServidores
            Case "TEST"
                rq.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                rq.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        '--- leer datos del formulario a validar ----
        sDatosFormulario = ""
        Try
            Dim sr As StreamReader = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            Dim sData As String = sr.ReadToEnd()
            sr.Close()
            sDatosFormulario = sData.Replace(vbCrLf, "")
        Catch e As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(e.ToString())
            ' Here and in every later failure path, the process ends only when psSerieCert is
            ' empty; with a serial the sub returns quietly, and the log is the only trace.
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End Try

        '--- leer datos del presentador ----
        sDatosPresentador = ""
        sDatosDeclarante = ""
        sNombreDeclarante = ""
        Try
            ' The parameter file is read line by line: presenter NIF, then declarant NIF, then
            ' declarant name, followed by lines that depend on the year.
            Dim sr As New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sDatosPresentador = sr.ReadLine()
            sDatosDeclarante = sr.ReadLine()
            sNombreDeclarante = sr.ReadLine()

            Select Case piAnoFiscal
                ' For 2018 and 2019, the next three lines fill TIA, NRC and ING in that order, and
                ' every other field is sent with a fixed value.
                Case 2018, 2019
                    rq.AddParamEncoded("HID", "IE52160A")
                    rq.AddParamEncoded("FIRNIF", sDatosPresentador)
                    rq.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sDatosPresentador))         'Tambien se puede llamar con psSerieCert
                    rq.AddParamEncoded("TIA", sr.ReadLine())
                    rq.AddParamEncoded("NDC", sDatosDeclarante)
                    rq.AddParamEncoded("NRC", sr.ReadLine())
                    rq.AddParamEncoded("ING", sr.ReadLine())
                    rq.AddParamEncoded("NRR", "")
                    rq.AddParamEncoded("ICO", "")
                    rq.AddParamEncoded("NR1", "")
                    rq.AddParamEncoded("IN1", "")
                    rq.AddParamEncoded("NR2", "")
                    rq.AddParamEncoded("IN2", "")
                    rq.AddParamEncoded("NR3", "")
                    rq.AddParamEncoded("IN3", "")
                    rq.AddParamEncoded("NR4", "")
                    rq.AddParamEncoded("IN4", "")
                    rq.AddParamEncoded("NR5", "")
                    rq.AddParamEncoded("IN5", "")
                    rq.AddParamEncoded("NR6", "")
                    rq.AddParamEncoded("IN6", "")
                    rq.AddParamEncoded("NR7", "")
                    rq.AddParamEncoded("IN7", "")
                    rq.AddParamEncoded("CMN", "")
                    rq.AddParamEncoded("LOT", "0")
                    rq.AddParamEncoded("IDI", "ES")
                    rq.AddParamEncoded("LEV", "000000000000")
                    rq.AddParamEncoded("F01", sDatosFormulario) 'F01216 '--- fichero F01 con los datos del líquido ---
                    rq.AddParamEncoded("PUN", "00000000")       '--- No hay papel de trabajo ----
                    rq.AddParamEncoded("TXT", "")
                    rq.AddParamEncoded("FIR", "FirmaBasica")
                    rq.AddParamEncoded("FIN", "F")
                ' From 2020 on, only a fourth line is read, as NRC, and far fewer fields are
                ' posted.
                Case Is >= 2020
                    rq.AddParamEncoded("FIRNIF", sDatosPresentador)
                    rq.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sDatosPresentador))         'Tambien se puede llamar con psSerieCert
                    rq.AddParamEncoded("NRC", sr.ReadLine())
                    rq.AddParamEncoded("IDI", "ES")
                    rq.AddParamEncoded("F01", sDatosFormulario) 'F01216 '--- fichero F01 con los datos del líquido ---
                    rq.AddParamEncoded("FIR", "FirmaBasica")
            End Select
        Catch e As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(e.ToString())
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End Try

        '--- Comprobar continuidad de proceso de presentacion ---
        Dim intConfirmar As Integer = DialogResult.OK
        If Not gbSaltarConfirmPresentacion Then
            Dim f = New ConfirmPresentacion With {
                .Modelo = "216",
                .Preproduccion = (psServidores = "TEST"),
                .PresentadorNIF = sDatosPresentador,
                .DeclaranteNIF = sDatosDeclarante,
                .DeclaranteNombre = sNombreDeclarante
            }
            intConfirmar = f.ShowDialog()
        End If

        If intConfirmar = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    rq.PostWithCert_Modelos(sDatosPresentador, psSerieCert)
                Else
                    rq.PostWithCert_Modelos(sDatosPresentador, "")
                End If

                ' ParsePresentacion gives either "ERROR#" followed by the messages, or "OK#"
                ' followed by five fields each ending in "|", so index 1 is always the payload.
                Dim sRespuesta() As String = ParsePresentacion(rq.RespuestaPostString).Split("#"c)
                If sRespuesta(0) = "ERROR" Then
                    GuardaFicheroError(sRespuesta(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(-1)
                    End If
                ElseIf sRespuesta(0) = "OK" Then
                    Dim rq2 As New RemotePost
                    ' The receipt host also follows psServidores, but for TEST it is a different
                    ' pre-production host from the one used for the submission.
                    Dim sUrl As String = "https://"
                    Select Case psServidores
                        Case "TEST"
                            sUrl &= "prewww2.aeat.es"
                        Case "REAL"
                            sUrl &= "www1.agenciatributaria.gob.es"
                    End Select
                    ' The CSV value is the first pipe-separated field of the OK payload, which is
                    ' the CEL value.
                    rq2.Url = sUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sDatosPresentador & "&CSV=" & sRespuesta(1).Split("|"c)(0)
                    If psSerieCert <> "" Then
                        rq2.PostWithCert_DownloadPDF(sDatosPresentador, psSerieCert)
                    Else
                        rq2.PostWithCert_DownloadPDF(sDatosPresentador, "")
                    End If
                    ' A reply that is not a PDF is skipped without error, and the OK file is still
                    ' written.
                    If rq2.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(rq2.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The payload already ends with "|", so the appended URL becomes a sixth field
                    ' after the JUS value.
                    sRespuesta(1) &= rq2.Url
                    GuardaFicheroOK(sRespuesta(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(0)
                    End If
                End If
            Catch ex As Exception
                EscribirLog(ex.ToString())
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(-1)
                End If
            End Try
        Else
            ' With a serial, a cancelled run only logs this and returns to the caller.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If
        End If
    End Sub

    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim sNodo As String
        Dim iPos As Integer
        Dim sLineaTemp As String
        Dim iPosEnd As Integer
        Dim sResultado As String = ""

        ' The absence of an <E00> tag is taken as success. Every tag searched for is five
        ' characters long, hence the +5 used to skip past the opening tag.
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            Dim lst As New ArrayList
            lst.Add("CEL")
            lst.Add("FEC")
            lst.Add("HOR")
            lst.Add("REG")
            lst.Add("JUS")
            sResultado = "OK#"
            For Each sNodo In lst
                ' For example, with "<CEL>ABC</CEL>" at index 0, iPos is 5, the remainder starts
                ' with "ABC</CEL>", iPosEnd is 3, and "ABC|" is appended.
                iPos = psHtmlToParse.IndexOf("<" & sNodo & ">") + 5
                sLineaTemp = psHtmlToParse.Substring(iPos)
                iPosEnd = sLineaTemp.IndexOf("</" & sNodo & ">")
                sResultado &= sLineaTemp.Substring(0, iPosEnd) & "|"
            Next
        Else
            sResultado = "ERROR#"
            ' Error tags are read in order from E00 up to E99, stopping at the first missing
            ' number, so messages after a gap are not collected. Each message ends with CR LF.
            For i As Integer = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") = -1 Then
                    Exit For
                End If
                iPos = psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") + 5
                sLineaTemp = psHtmlToParse.Substring(iPos)
                iPosEnd = sLineaTemp.IndexOf("</E" & Format(i, "00") & ">")
                sResultado &= sLineaTemp.Substring(0, iPosEnd) & vbCrLf
            Next
        End If

        ParsePresentacion = sResultado
    End Function

End Module
