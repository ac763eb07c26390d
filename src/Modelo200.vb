' Sends a Modelo 200 tax declaration file to a remote service, either to validate it or to file it
' signed with a certificate, and records each reply as files beside the input plus a process exit
' code. The four-argument Validar chooses endpoint, HID and PRG by fiscal year and psServidores,
' while the three-argument Validar always uses the ServVali endpoint with a short field set.
' Presentar posts the file with values from a parameter file, parses the reply with
' ParsePresentacion, and on success fetches a PRE_ receipt PDF through a second request built from
' the parsed CSV field before writing an OK file.
Imports System.IO

Module Modelo200

    ''' <summary>
    ''' Two Select Case blocks on psAnoFiscal must agree: the first sets URL and HID, the second
    ''' PRG, and the fields in between are shared by every year.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, _
                       ByVal pbValida As Boolean, ByVal psServidores As String)

        Dim oRemotePost As New RemotePost
        ' The read sits outside any Try, so an unreadable file raises out of Validar rather than
        ' being logged; CRLF pairs are removed so the record travels as one string.
        Dim sFileContent As String = File.ReadAllText(psFicheroValidar, _
                                         System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")

        ' psServidores only matters for 2016 and later: 2013 and 2015 always use the host that
        ' REAL selects, and 2014 always the pre-production one. For example 2016 with TEST goes to
        ' pre-production; 2018 and later switch to the ServVali endpoint and send no HID.
        Select Case psAnoFiscal
            Case 2013
                oRemotePost.Url = "https://www2.agenciatributaria.gob.es/l/zi22zilk0022"
                oRemotePost.AddParamEncoded("HID", "SOV3200A")
            Case 2014
                oRemotePost.Url = "https://prewww2.aeat.es/l/zi22zilk0022"
                oRemotePost.AddParamEncoded("HID", "SOV4200A")
            Case 2015
                oRemotePost.Url = "https://www2.agenciatributaria.gob.es/l/zi22zilk0022"
                oRemotePost.AddParamEncoded("HID", "SOV5200A")
            Case 2016
                If psServidores = "REAL" Then
                    oRemotePost.Url = "https://www2.agenciatributaria.gob.es/l/zi22zilk0022"
                Else
                    oRemotePost.Url = "https://prewww2.aeat.es/l/zi22zilk0022"
                End If
                oRemotePost.AddParamEncoded("HID", "SOV6200A")
            Case 2017
                If psServidores = "REAL" Then
                    oRemotePost.Url = "https://www2.agenciatributaria.gob.es/l/zi22zilk0022"
                Else
                    oRemotePost.Url = "https://prewww2.aeat.es/l/zi22zilk0022"
                End If
                oRemotePost.AddParamEncoded("HID", "SOV7200A")
            Case Is >= 2018
                If psServidores = "REAL" Then
                    oRemotePost.Url = "https://www2.agenciatributaria.gob.es/wlpl/PFTW-PICW/ServVali"
                Else
                    oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
                End If
        End Select

        oRemotePost.AddParamEncoded("IDI", "ES")

        ' Leveles
        oRemotePost.AddParamEncoded("LEV", "000000000000")

        oRemotePost.AddParamEncoded("FIC", sFileContent)
        oRemotePost.AddParamEncoded("RUT", "")

        ' For 2013 to 2017 a program code goes in PRG only when pbValida is True, e.g. 2015 with
        ' pbValida False sends an empty PRG; from 2018 PRG is always empty and skipping validation
        ' is signalled by SINVL below.
        Select Case psAnoFiscal
            Case 2013
                If pbValida Then
                    oRemotePost.AddParamEncoded("PRG", "PTLINK3X")
                Else
                    oRemotePost.AddParamEncoded("PRG", "")
                End If
            Case 2014
                If pbValida Then
                    oRemotePost.AddParamEncoded("PRG", "PTLINK7J")
                Else
                    oRemotePost.AddParamEncoded("PRG", "")
                End If
            Case 2015
                If pbValida Then
                    oRemotePost.AddParamEncoded("PRG", "PTLINKA7")
                Else
                    oRemotePost.AddParamEncoded("PRG", "")
                End If
            Case 2016
                If pbValida Then
                    oRemotePost.AddParamEncoded("PRG", "PTLINKI7")
                Else
                    oRemotePost.AddParamEncoded("PRG", "")
                End If
            Case 2017
                If pbValida Then
                    oRemotePost.AddParamEncoded("PRG", "PTLINKP0")
                Else
                    oRemotePost.AddParamEncoded("PRG", "")
                End If
            Case Is >= 2018
                oRemotePost.AddParamEncoded("PRG", "")
        End Select

        oRemotePost.AddParamEncoded("FIN", "")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("MOD", "200")

        ' And evaluates both operands, which is harmless here; SINVL is added only for 2018 or
        ' later with pbValida False, e.g. 2017 with False adds nothing.
        If psAnoFiscal >= 2018 And Not pbValida Then oRemotePost.AddParamEncoded("SINVL", "")

        Try
            oRemotePost.Post()
            ' Si se produce algun error catastrofico 
            Select Case oRemotePost.TipoDevuelto
                ' The exit code is -1 even though the error report was saved, and 0 only after the
                ' VAL_ PDF is saved. A response that is neither HTML nor PDF is logged and
                ' exits with -1.
                Case "HTML"
                    ' The error text is saved under the input's base name in the input's folder,
                    ' so C:\dec\m200.txt produces its report named from m200 in C:\dec.
                    GuardaFicheroError(ParseErroresValidacionGenerico(oRemotePost.RespuestaPostString, 99), _
                                       System.IO.Path.GetDirectoryName(psFicheroValidar), _
                                       System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)

                Case "PDF"
                    GuardaFicheroPDF(oRemotePost.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), _
                                     "VAL_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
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
    ''' Esta versión está aquí únicamente para llamar a la última versión del algoritmo de validación.
    ''' </summary>
    ''' <param name="psAnoFiscal"></param>
    ''' <param name="psFicheroValidar"></param>
    ''' <param name="pbValida"></param>
    ''' <remarks></remarks>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, _
                       ByVal pbValida As Boolean)

        ' The fiscal year goes only into EJF and never changes the endpoint. The read is again
        ' unguarded, while every posting outcome ends the process with 0 or -1.
        Dim oRemotePost As New RemotePost
        Dim sFileContent As String = File.ReadAllText(psFicheroValidar, _
                                         System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")

        oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
        oRemotePost.AddParamEncoded("MOD", "200")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("FIC", sFileContent)
        oRemotePost.AddParamEncoded("IDI", "ES")
        If Not pbValida Then oRemotePost.AddParamEncoded("SINVL", "")

        Try
            oRemotePost.Post()
            ' Si se produce algun error catastrofico 
            Select Case oRemotePost.TipoDevuelto
                Case "HTML"
                    GuardaFicheroError(ParseErroresValidacionGenerico(oRemotePost.RespuestaPostString, 99), _
                                       System.IO.Path.GetDirectoryName(psFicheroValidar), _
                                       System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)

                Case "PDF"
                    GuardaFicheroPDF(oRemotePost.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), _
                                     "VAL_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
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
    ''' Files the declaration through PresBasica on the TEST or REAL host. An empty psSerieCert
    ''' makes each outcome end the process (0 success, -1 failure, -3 cancel); a non-empty one makes
    ''' failures and success log and return, and is passed to both signed requests.
    ''' </summary>
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, _
                     ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim oRemotePost As New RemotePost
        Dim sFileContent As String = ""

        Select Case psServidores
            Case "TEST"
                oRemotePost.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        Try
            sFileContent = _
                File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If
        End Try

        Dim sFirmNif As String = ""
        Dim sDeclNif As String = ""
        Dim sDeclNom As String = ""
        Try
            ' Expected layout: signer NIF, declarant NIF, declarant name, NRC, one per line;
            ' swapping lines changes what is sent, and only the first and fourth lines reach the
            ' server.
            Dim sr As New IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))

            sFirmNif = sr.ReadLine
            sDeclNif = sr.ReadLine
            sDeclNom = sr.ReadLine

            oRemotePost.AddParamEncoded("FIRNIF", sFirmNif)
            ' The signer name is not read from the file; it comes from ObtenerNombreCertificado
            ' for the first-line NIF.
            oRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(sFirmNif))
            oRemotePost.AddParamEncoded("NRC", sr.ReadLine)
            oRemotePost.AddParamEncoded("IDI", "ES")

            ' Fichero a presentar... lo pasamos tal cual, con caracteres especiales
            oRemotePost.AddParamEncoded("F01", sFileContent)
            oRemotePost.AddParamEncoded("FIR", "FirmaBasica")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Return
            Else
                Environment.Exit(-1)
            End If
        End Try

        ' This starts at OK, so skipping the dialog goes straight to filing.
        Dim nSalida As Integer = DialogResult.OK
        ' Para poder saltar mensajes interactivos mediante parámetros
        If Not gbSaltarConfirmPresentacion Then
            ' Setting gbSaltarConfirmPresentacion skips this form; otherwise only an OK result
            ' proceeds, and the form shows the signer and declarant values with Preproduccion True
            ' for TEST.
            nSalida = New ConfirmPresentacion With {.Modelo = "200", _
                                                    .Preproduccion = (psServidores = "TEST"), _
                                                    .PresentadorNIF = sFirmNif, _
                                                    .DeclaranteNIF = sDeclNif, _
                                                    .DeclaranteNombre = sDeclNom _
                                                    }.ShowDialog()
        End If

        If nSalida = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    ' The reply is HTML; ParsePresentacion turns it into OK#payload or
                    ' ERROR#messages, and splitting on # yields status and payload.
                    oRemotePost.PostWithCert_Modelos(sFirmNif, psSerieCert)
                Else
                    oRemotePost.PostWithCert_Modelos(sFirmNif, "")
                End If

                Dim sResultado() As String = ParsePresentacion(oRemotePost.RespuestaPostString).Split("#"c)
                If sResultado(0) = "ERROR" Then
                    ' For ERROR the payload holds the E-tag messages one per line, stored as the
                    ' error report for the input's base name.
                    GuardaFicheroError(sResultado(1), System.IO.Path.GetDirectoryName(psFicheroValidar), _
                                       System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Return
                    Else
                        Environment.Exit(-1)
                    End If
                ElseIf sResultado(0) = "OK" Then
                    Dim oRemotePost2 As New RemotePost

                    Dim sUrlPDF As String = "https://"
                    Select Case psServidores
                        Case "TEST"
                            sUrlPDF &= "prewww2.aeat.es"
                        Case "REAL"
                            sUrlPDF &= "www1.agenciatributaria.gob.es"
                    End Select

                    ' The receipt link takes the first |-separated payload field (the CEL value)
                    ' as CSV and adds the signer NIF; the host again follows psServidores.
                    oRemotePost2.Url = sUrlPDF & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc" & _
                                       "?COMPLETA=SI&ORIGEN=E&NIF=" & sFirmNif & "&CSV=" & _
                                       sResultado(1).Split("|"c)(0)
                    If psSerieCert <> "" Then
                        oRemotePost2.PostWithCert_DownloadPDF(sFirmNif, psSerieCert)
                    Else
                        oRemotePost2.PostWithCert_DownloadPDF(sFirmNif, "")
                    End If
                    ' A non-PDF reply only skips the PRE_ file; the OK file is still written.
                    If oRemotePost2.TipoDevuelto = "PDF" Then _
                        GuardaFicheroPDF(oRemotePost2.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), _
                                         "PRE_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    ' Obtenemos los datos almacenados en el fichero y le añadimos la url de visualización
                    sResultado(1) &= oRemotePost2.Url

                    ' The stored line has CEL, FEC, HOR, REG, JUS and the receipt URL,
                    ' |-separated, since the payload already ended with |.
                    GuardaFicheroOK(sResultado(1), System.IO.Path.GetDirectoryName(psFicheroValidar), _
                                    System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Return
                    Else
                        Environment.Exit(0)
                    End If
                End If
            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Return
                Else
                    Environment.Exit(-1)
                End If
            End Try
        Else
            ' With a certificate series the cancel is only logged and the method returns normally;
            ' -3 is used only in the interactive mode.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then Environment.Exit(-3)
        End If
    End Sub

    ''' <summary>
    ''' Returns OK# plus the CEL, FEC, HOR, REG and JUS tag contents, each followed by |, when the
    ''' reply has no &lt;E00&gt; tag; otherwise ERROR# plus each E-tag message followed by a
    ''' newline.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim nPos As Integer
        Dim sAux As String
        Dim nPos2 As Integer

        Dim sReturn As String = ""

        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            Dim listEtiq As New ArrayList
            listEtiq.Add("CEL")
            listEtiq.Add("FEC")
            listEtiq.Add("HOR")
            listEtiq.Add("REG")
            listEtiq.Add("JUS")

            sReturn = "OK#"

            For Each sEtiq As String In listEtiq
                ' Each tag name has three letters, so the opening tag is five characters and +5
                ' lands on the value's first character; the closing tag is found in the remaining
                ' text only.
                nPos = psHtmlToParse.IndexOf("<" & sEtiq & ">") + 5
                sAux = psHtmlToParse.Substring(nPos)
                nPos2 = sAux.IndexOf("</" & sEtiq & ">")
                sReturn &= sAux.Substring(0, nPos2) & "|"
            Next

        Else
            sReturn = "ERROR#"

            For n As Integer = 0 To 99

                ' Messages must be numbered without gaps from E00; given E00 and E01 only, the
                ' loop stops at n = 2 and returns ERROR# followed by two lines.
                If psHtmlToParse.IndexOf("<E" & Format(n, "00") & ">") = -1 Then Exit For

                nPos = psHtmlToParse.IndexOf("<E" & Format(n, "00") & ">") + 5
                sAux = psHtmlToParse.Substring(nPos)
                nPos2 = sAux.IndexOf("</E" & Format(n, "00") & ">")

                sReturn &= sAux.Substring(0, nPos2) & vbNewLine

            Next
        End If

        Return sReturn
    End Function

End Module
