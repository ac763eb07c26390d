' Sends a Modelo 131 tax declaration file to a remote service, either to validate it or to file it
' signed with a certificate, and turns each reply into files beside the input plus a process exit
' code. The two Validar overloads post the file text to the same validation endpoint with
' different field sets and save either an error report or a VAL_ PDF. Presentar posts the file
' with values from a parameter file, parses the reply with ParsePresentacion, and on success
' downloads a PRE_ receipt PDF and writes an OK file.
Imports System.IO

Module Modelo131

    ''' <summary>
    ''' Every path ends the process: 0 after the VAL_ PDF is saved, and -1 on a read failure, an
    ''' HTML reply, an unrecognised reply or an exception while posting or saving. Passing pbValida
    ''' as False adds an empty SINVL field.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, _
                       ByVal pbValida As Boolean)
        Dim oRemotePost As New RemotePost
        Dim sFileContent As String = ""

        Try
            ' The file is decoded as ISO-8859-15 and each CRLF pair is removed, so the multi-line
            ' record reaches FIC as one continuous string; a lone CR or LF stays.
            sFileContent = _
                File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
        oRemotePost.AddParamEncoded("MOD", "131")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("FIC", sFileContent)
        oRemotePost.AddParamEncoded("IDI", "ES")
        If Not pbValida Then oRemotePost.AddParamEncoded("SINVL", "")

        Try
            oRemotePost.Post()
            ' Si se produce algun error catastrofico 
            Select Case oRemotePost.TipoDevuelto
                ' An HTML reply is taken as the error listing; the text from
                ' ParseErroresValidacionGenerico is saved under the input's base name in its
                ' folder, e.g. C:\dec\m131.txt gives m131 in C:\dec.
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
    ''' Posts to the same endpoint with a longer field set (fixed LEV, empty RUT, PRG and FIN) and
    ''' no SINVL option; reading, reply handling and exit codes match the first overload.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)

        Dim oRemotePost As New RemotePost
        Dim sFileContent As String = ""

        Try
            sFileContent = _
                File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
        oRemotePost.AddParamEncoded("IDI", "ES")

        ' Leveles
        oRemotePost.AddParamEncoded("LEV", "000000000000")

        oRemotePost.AddParamEncoded("FIC", sFileContent)
        oRemotePost.AddParamEncoded("RUT", "")
        oRemotePost.AddParamEncoded("PRG", "")
        oRemotePost.AddParamEncoded("FIN", "")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("MOD", "131")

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
    ''' psServidores picks the PresBasica host, TEST or REAL. With psSerieCert empty, every outcome
    ''' ends the process (0 on success, -1 on failure, -3 on cancel); with it set, the method logs
    ''' and returns instead.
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
            ' Lines are read in a fixed order: signer NIF, declarant NIF, declarant name, then a
            ' fourth line sent as NRC. Only the first and fourth reach the server; the second and
            ' third feed only the confirmation dialog.
            Dim sr As New IO.StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))

            sFirmNif = sr.ReadLine
            sDeclNif = sr.ReadLine
            sDeclNom = sr.ReadLine

            oRemotePost.AddParamEncoded("FIRNIF", sFirmNif)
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

        ' This starts at OK so that skipping the dialog files straight away.
        Dim nSalida As Integer = DialogResult.OK
        ' Para poder saltar mensajes interactivos mediante parámetros
        If Not gbSaltarConfirmPresentacion Then
            ' Any dialog result other than OK, including closing the window, takes the cancel
            ' branch; Preproduccion is True only for TEST.
            nSalida = New ConfirmPresentacion With {.Modelo = "131", _
                                                    .Preproduccion = (psServidores = "TEST"), _
                                                    .PresentadorNIF = sFirmNif, _
                                                    .DeclaranteNIF = sDeclNif, _
                                                    .DeclaranteNombre = sDeclNom _
                                                    }.ShowDialog()
        End If

        If nSalida = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    ' ParsePresentacion always returns a string starting OK# or ERROR#, so after
                    ' the split sResultado(0) is the status and sResultado(1) the payload.
                    oRemotePost.PostWithCert_Modelos(sFirmNif, psSerieCert)
                Else
                    oRemotePost.PostWithCert_Modelos(sFirmNif, "")
                End If

                Dim sResultado() As String = ParsePresentacion(oRemotePost.RespuestaPostString).Split("#"c)
                If sResultado(0) = "ERROR" Then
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

                    ' The CSV value is the first |-separated payload field, the CEL tag: a payload
                    ' ABC|…| gives CSV=ABC, next to the signer NIF.
                    oRemotePost2.Url = sUrlPDF & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc" & _
                                       "?COMPLETA=SI&ORIGEN=E&NIF=" & sFirmNif & "&CSV=" & _
                                       sResultado(1).Split("|"c)(0)
                    If psSerieCert <> "" Then
                        oRemotePost2.PostWithCert_DownloadPDF(sFirmNif, psSerieCert)
                    Else
                        oRemotePost2.PostWithCert_DownloadPDF(sFirmNif, "")
                    End If
                    ' A reply other than a PDF just skips the PRE_ file; the OK file is still
                    ' written and success reported.
                    If oRemotePost2.TipoDevuelto = "PDF" Then _
                        GuardaFicheroPDF(oRemotePost2.RespuestaPostByte, System.IO.Path.GetDirectoryName(psFicheroValidar), _
                                         "PRE_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar))

                    ' Obtenemos los datos almacenados en el fichero y le añadimos la url de visualización
                    sResultado(1) &= oRemotePost2.Url

                    ' The payload already ends in |, so the appended URL becomes a sixth field:
                    ' CEL|FEC|HOR|REG|JUS|url.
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
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then Environment.Exit(-3)
        End If
    End Sub

    ''' <summary>
    ''' With no &lt;E00&gt; tag the reply counts as accepted and the contents of the CEL, FEC, HOR,
    ''' REG and JUS tags follow OK#, each ending in |; otherwise the E-tag messages follow ERROR#,
    ''' one per line.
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
                ' The +5 skips the five-character opening tag, and the closing tag is searched
                ' only in what follows, so <CEL>AB1</CEL> yields AB1.
                nPos = psHtmlToParse.IndexOf("<" & sEtiq & ">") + 5
                sAux = psHtmlToParse.Substring(nPos)
                nPos2 = sAux.IndexOf("</" & sEtiq & ">")
                sReturn &= sAux.Substring(0, nPos2) & "|"
            Next

        Else
            sReturn = "ERROR#"

            For n As Integer = 0 To 99

                ' Tags are built as E00, E01 and so on, and the first missing number ends the
                ' loop: <E00>x</E00><E02>z</E02> returns only x.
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
