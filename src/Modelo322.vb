' Sends a "322" model file to a remote web service, either to validate it or to present it signed,
' and turns each reply into output files beside the input file. Validar posts the file contents,
' saves either an error text or a returned PDF, and then ends the process with an exit code.
' Presentar reads signer data from a parameter file and asks for confirmation unless
' gbSaltarConfirmPresentacion is set. It then posts with a certificate and passes the reply to
' ParsePresentacion, whose "OK#" or "ERROR#" string drives a second request for the receipt PDF.
' When a certificate serial is given, Presentar returns instead of ending the process, so its
' caller keeps control.
Imports System.IO
Imports System.IO.Directory
Imports System.IO.File
Imports System.IO.Path

Module Modelo322

    ''' <summary>
    ''' Exits with 0 when the service returns a PDF. It exits with -1 on a read failure, a network
    ''' failure, an HTML error page or any other response type.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)

        Dim oRemotePost As RemotePost = New RemotePost
        Dim lsContFich As String = ""

        Try
            ' The file is read as ISO-8859-15 and each CR LF pair is removed, so the whole file
            ' travels as one field value; a lone CR or LF stays. A read failure logs the path and
            ' the exception and exits with -1 before any request is built.
            lsContFich = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        ' Validar takes no server argument, so every validation goes to this one fixed endpoint.
        oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"

        oRemotePost.AddParamEncoded("MOD", "322")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("FIC", lsContFich)
        oRemotePost.AddParamEncoded("IDI", "ES")
        ' When pbValida is False the extra SINVL field is added with an empty value; when it is
        ' True only the four fields above are sent.
        If Not pbValida Then
            oRemotePost.AddParamEncoded("SINVL", "")
        End If

        Try
            oRemotePost.Post()
            ' TipoDevuelto, set by Post, picks the outcome. For an input of C:\in\m322.txt, an
            ' HTML reply is parsed and saved under the base name m322 through GuardaFicheroError,
            ' and a PDF is saved as VAL_m322, both in C:\in.
            Select Case oRemotePost.TipoDevuelto
                Case "HTML"
                    GuardaFicheroError(ParseErroresValidacionGenerico(oRemotePost.RespuestaPostString, 99), GetDirectoryName(psFicheroValidar), GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    GuardaFicheroPDF(oRemotePost.RespuestaPostByte, GetDirectoryName(psFicheroValidar), "VAL_" & GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
                Case Else
                    EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select

        Catch ex As Exception
            ' Environment.Exit ends the process without throwing, so this handler only sees
            ' failures from Post, the parser or the save helpers.
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

    End Sub

    ''' <summary>
    ''' When psSerieCert is empty the process exits with 0 after a saved receipt, -1 on a read, post
    ''' or service error, and -3 on a user cancel. With a serial, each of those points returns to
    ''' the caller instead.
    ''' </summary>
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim oRemotePost As RemotePost = New RemotePost

        ' The same server choice later also picks the host used for the receipt download.
        Select Case psServidores
            Case "TEST"
                oRemotePost.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                oRemotePost.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        Dim lsContFich As String = ""

        Try
            lsContFich = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            ' With a certificate serial the caller keeps control, so the method returns here
            ' rather than ending the process.
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-1)
        End Try

        Dim loSR As StreamReader
        Dim lsFIRNIF As String = ""
        Dim lsRLNIF As String = ""
        Dim lsRazonSoc As String = ""

        Try
            ' The parameter file's first three lines are read in order as signer NIF, declarant
            ' NIF and name. Only the signer NIF is posted; the other two values only feed the
            ' confirmation dialog.
            loSR = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            lsFIRNIF = loSR.ReadLine
            lsRLNIF = loSR.ReadLine
            lsRazonSoc = loSR.ReadLine

            oRemotePost.AddParamEncoded("FIRNIF", lsFIRNIF)
            ' FIRNOMBRE is looked up from the signer NIF through ObtenerNombreCertificado, not
            ' read from the parameter file.
            oRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(lsFIRNIF))
            oRemotePost.AddParamEncoded("FIR", "FirmaBasica")
            oRemotePost.AddParamEncoded("IDI", "ES")
            oRemotePost.AddParamEncoded("F01", lsContFich)

        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(ex.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            End If
            Environment.Exit(-1)
        End Try

        ' OK, ahora sí hay que dar la oportunidad al usuario para que pulse el 
        ' botón Cancelar si lo cree conveniente.
        Dim liResult As Integer = DialogResult.OK
        ' liResult starts at OK so that skipping the confirmation counts as accepted.
        If Not gbSaltarConfirmPresentacion Then
            Dim lfConf As New ConfirmPresentacion()
            lfConf.Modelo = "322"
            lfConf.Preproduccion = (psServidores = "TEST")
            lfConf.PresentadorNIF = lsFIRNIF
            lfConf.DeclaranteNIF = lsRLNIF
            lfConf.DeclaranteNombre = lsRazonSoc
            liResult = lfConf.ShowDialog
        End If
        If liResult = DialogResult.OK Then

            Try
                If psSerieCert <> "" Then
                    oRemotePost.PostWithCert_Modelos(lsFIRNIF, psSerieCert)
                Else
                    oRemotePost.PostWithCert_Modelos(lsFIRNIF, "")
                End If
                ' A reply with <CEL>A1</CEL>, <FEC>f</FEC>, <HOR>h</HOR>, <REG>r</REG>,
                ' <JUS>j</JUS> and no <E00> parses to "OK#A1|f|h|r|j|". So laResp(0) is "OK" and
                ' laResp(1) is "A1|f|h|r|j|".
                Dim laResp() As String = ParsePresentacion(oRemotePost.RespuestaPostString).Split("#"c)
                If laResp(0) = "ERROR" Then
                    GuardaFicheroError(laResp(1), GetDirectoryName(psFicheroValidar), GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Exit Sub
                    End If
                    Environment.Exit(-1)
                ElseIf laResp(0) = "OK" Then
                    Dim oRemotePostDoc As RemotePost = New RemotePost

                    Dim lsSubUrl As String = "https://"

                    Select Case psServidores
                        Case "TEST"
                            lsSubUrl = lsSubUrl & "prewww2.aeat.es"
                        Case "REAL"
                            lsSubUrl = lsSubUrl & "www1.agenciatributaria.gob.es"
                    End Select

                    ' The first |-separated field of laResp(1), the CEL value, becomes the CSV
                    ' query value, and the signer NIF becomes the NIF value; for "A1|f|..." the
                    ' query ends in CSV=A1.
                    oRemotePostDoc.Url = lsSubUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & lsFIRNIF & "&CSV=" & laResp(1).Split("|")(0)
                    If psSerieCert <> "" Then
                        oRemotePostDoc.PostWithCert_DownloadPDF(lsFIRNIF, psSerieCert)
                    Else
                        oRemotePostDoc.PostWithCert_DownloadPDF(lsFIRNIF, "")
                    End If

                    ' The receipt is written as PRE_ plus the base name only when the download
                    ' comes back as PDF; the OK file below is written either way.
                    If oRemotePostDoc.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(oRemotePostDoc.RespuestaPostByte, GetDirectoryName(psFicheroValidar), "PRE_" & GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' The download URL is appended after the trailing |, so the saved text reads
                    ' A1|f|h|r|j| followed by the URL.
                    laResp(1) &= oRemotePostDoc.Url

                    GuardaFicheroOK(laResp(1), GetDirectoryName(psFicheroValidar), GetFileNameWithoutExtension(psFicheroValidar))

                    If psSerieCert <> "" Then
                        Exit Sub
                    End If
                    Environment.Exit(0)
                End If
            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Exit Sub
                End If
                Environment.Exit(-1)
            End Try
        Else
            ' After a cancel with a serial, the method just returns, having posted nothing and
            ' written no file.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every tag searched here is five characters long, so adding 5 to its position lands on the
    ''' first character of its value. Without &lt;E00&gt; the reply counts as accepted, and the CEL,
    ''' FEC, HOR, REG and JUS values are joined after "OK#", each followed by |.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String

        Dim liPos As Integer
        Dim lsRest As String
        Dim liPos2 As Integer
        Dim lsResultParse As String = ""

        If psHtmlToParse.IndexOf("<E00>") = -1 Then

            Dim laValores As New ArrayList
            laValores.Add("CEL")
            laValores.Add("FEC")
            laValores.Add("HOR")
            laValores.Add("REG")
            laValores.Add("JUS")
            lsResultParse = "OK#"
            For Each lsValor As String In laValores
                liPos = psHtmlToParse.IndexOf("<" & lsValor & ">") + 5
                lsRest = psHtmlToParse.Substring(liPos)
                liPos2 = lsRest.IndexOf("</" & lsValor & ">")
                lsResultParse = lsResultParse & lsRest.Substring(0, liPos2) & "|"
            Next
        Else
            lsResultParse = "ERROR#"

            ' Error tags are read from E00 upward, and the loop stops at the first missing number,
            ' with at most 100 read. If E00 and E01 exist but E02 does not, the result is "ERROR#"
            ' followed by two messages, each ended by CR LF.
            For liEtiq As Integer = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(liEtiq, "00") & ">") = -1 Then
                    Exit For
                End If
                liPos = psHtmlToParse.IndexOf("<E" & Format(liEtiq, "00") & ">") + 5
                lsRest = psHtmlToParse.Substring(liPos)
                liPos2 = lsRest.IndexOf("</E" & Format(liEtiq, "00") & ">")
                lsResultParse = lsResultParse & lsRest.Substring(0, liPos2) & vbCrLf
            Next

        End If

        Return lsResultParse

    End Function

End Module
