' Validates and presents "353" model files against a remote web service, following the same flow
' as the 322 module. Validar posts the file and saves an error text or a VAL_ PDF, then exits.
' Presentar reads signer data, confirms with the user, posts with a certificate and fetches the
' receipt PDF. Here Presentar also takes the fiscal year, which decides the set of form fields
' posted and how many lines of the parameter file are read. psSerieCert only decides whether
' Presentar returns or ends the process; both certificate calls pass an empty serial.
Imports System.IO
Imports System.IO.Directory
Imports System.IO.File
Imports System.IO.Path

Module Modelo353

    ''' <summary>
    ''' Exits with 0 when the service returns a PDF. It exits with -1 on a read failure, a network
    ''' failure, an HTML error page or any other response type.
    ''' </summary>
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)

        Dim oRemotePost As RemotePost = New RemotePost
        Dim lsContFich As String = ""

        Try
            ' Each CR LF pair is dropped so the file is sent as one field value. A read failure
            ' logs the path and the exception and exits with -1.
            lsContFich = File.ReadAllText(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15")).Replace(vbCrLf, "")
        Catch ex As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

        ' The endpoint is fixed because Validar takes no server argument.
        oRemotePost.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"

        oRemotePost.AddParamEncoded("MOD", "353")
        oRemotePost.AddParamEncoded("EJF", psAnoFiscal)
        oRemotePost.AddParamEncoded("FIC", lsContFich)
        oRemotePost.AddParamEncoded("IDI", "ES")
        ' SINVL is added, with an empty value, only when pbValida is False.
        If Not pbValida Then
            oRemotePost.AddParamEncoded("SINVL", "")
        End If

        Try
            oRemotePost.Post()
            ' For an input of D:\x\f353.txt, an HTML reply becomes an error file under the base
            ' name f353, and a PDF becomes VAL_f353, both in D:\x. Any other type is logged, and
            ' every branch exits.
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
            ' Environment.Exit does not throw, so only failures from Post, the parser or the save
            ' helpers land here.
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

    End Sub

    ''' <summary>
    ''' piAnoFiscal is only used to choose fields: 2018 and 2019 share a long field list, while 2020
    ''' onward uses a short one. The exit codes are 0, -1 and -3, or a plain return when psSerieCert
    ''' is set.
    ''' </summary>
    Public Sub Presentar(ByVal piAnoFiscal As Int16, ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional ByVal psSerieCert As String = "")

        Dim oRemotePost As RemotePost = New RemotePost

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
            ' With a serial the caller keeps control, so the method returns rather than ending the
            ' process.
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
            ' The first three lines are signer NIF, declarant NIF and name. Later lines are read
            ' inside the year branch, so how many are read depends on the year.
            loSR = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))
            lsFIRNIF = loSR.ReadLine
            lsRLNIF = loSR.ReadLine
            lsRazonSoc = loSR.ReadLine

            ' A year below 2018 matches no case, so no field is added, yet the flow still goes on
            ' to the confirmation and the post.
            Select Case piAnoFiscal
                Case 2018, 2019
                    ' The two years differ only in the HID value sent.
                    If piAnoFiscal = 2018 Then
                        oRemotePost.AddParamEncoded("HID", "IE83530A")
                    End If
                    If piAnoFiscal = 2019 Then
                        oRemotePost.AddParamEncoded("HID", "IE93530A")
                    End If
                    oRemotePost.AddParamEncoded("FIRNIF", lsFIRNIF)
                    oRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(lsFIRNIF))
                    ' Each loSR.ReadLine runs when its field is added. The order of these calls
                    ' therefore gives the fourth, fifth and sixth lines of the parameter file to
                    ' TIA, NRC and ING, and moving a call changes which line a field gets. NDC
                    ' takes the declarant NIF read earlier.
                    oRemotePost.AddParamEncoded("TIA", loSR.ReadLine)
                    oRemotePost.AddParamEncoded("NDC", lsRLNIF)
                    oRemotePost.AddParamEncoded("NRC", loSR.ReadLine)
                    oRemotePost.AddParamEncoded("ING", loSR.ReadLine)
                    ' The remaining fields are added with empty or fixed values and do not come
                    ' from the input files.
                    oRemotePost.AddParamEncoded("NRR", "")
                    oRemotePost.AddParamEncoded("ICO", "")
                    oRemotePost.AddParamEncoded("NR1", "")
                    oRemotePost.AddParamEncoded("IN1", "")
                    oRemotePost.AddParamEncoded("NR2", "")
                    oRemotePost.AddParamEncoded("IN2", "")
                    oRemotePost.AddParamEncoded("NR3", "")
                    oRemotePost.AddParamEncoded("IN3", "")
                    oRemotePost.AddParamEncoded("NR4", "")
                    oRemotePost.AddParamEncoded("IN4", "")
                    oRemotePost.AddParamEncoded("NR5", "")
                    oRemotePost.AddParamEncoded("IN5", "")
                    oRemotePost.AddParamEncoded("NR6", "")
                    oRemotePost.AddParamEncoded("IN6", "")
                    oRemotePost.AddParamEncoded("NR7", "")
                    oRemotePost.AddParamEncoded("IN7", "")
                    oRemotePost.AddParamEncoded("CMN", "")
                    oRemotePost.AddParamEncoded("LOT", "0")
                    oRemotePost.AddParamEncoded("IDI", "ES")
                    oRemotePost.AddParamEncoded("LEV", "000000000000")
                    oRemotePost.AddParamEncoded("F01", lsContFich)
                    oRemotePost.AddParamEncoded("PUN", "00000000")
                    oRemotePost.AddParamEncoded("TXT", "")
                    oRemotePost.AddParamEncoded("FIR", "FirmaBasica")
                    oRemotePost.AddParamEncoded("FIN", "F")

                ' From 2020 on, only a fourth line is read, as NRC, and none of the fixed fields
                ' of the older branch are added.
                Case Is >= 2020
                    oRemotePost.AddParamEncoded("FIRNIF", lsFIRNIF)
                    oRemotePost.AddParamEncoded("FIRNOMBRE", ObtenerNombreCertificado(lsFIRNIF))
                    oRemotePost.AddParamEncoded("FIR", "FirmaBasica")
                    oRemotePost.AddParamEncoded("NRC", loSR.ReadLine)
                    oRemotePost.AddParamEncoded("IDI", "ES")
                    oRemotePost.AddParamEncoded("F01", lsContFich)
            End Select

        Catch ex As Exception
            ' The message names the parameter file, since a failed read or field lookup in either
            ' branch ends up here.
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
            lfConf.Modelo = "353"
            lfConf.Preproduccion = (psServidores = "TEST")
            lfConf.PresentadorNIF = lsFIRNIF
            lfConf.DeclaranteNIF = lsRLNIF
            lfConf.DeclaranteNombre = lsRazonSoc
            liResult = lfConf.ShowDialog
        End If
        If liResult = DialogResult.OK Then

            Try
                ' The serial is passed empty here whatever psSerieCert holds.
                oRemotePost.PostWithCert_Modelos(lsFIRNIF, "")
                ' With no <E00> in the reply, laResp(0) is "OK" and laResp(1) holds the five
                ' values joined by |. Otherwise laResp(0) is "ERROR" and laResp(1) holds the
                ' messages.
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

                    ' The CEL value, the first | field of laResp(1), becomes the CSV query value;
                    ' for "B7|f|h|r|j|" the query ends in CSV=B7.
                    oRemotePostDoc.Url = lsSubUrl & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & lsFIRNIF & "&CSV=" & laResp(1).Split("|")(0)
                    oRemotePostDoc.PostWithCert_DownloadPDF(lsFIRNIF, "")

                    ' PRE_ plus the base name is written only for a PDF reply, and the OK file is
                    ' written either way.
                    If oRemotePostDoc.TipoDevuelto = "PDF" Then
                        GuardaFicheroPDF(oRemotePostDoc.RespuestaPostByte, GetDirectoryName(psFicheroValidar), "PRE_" & GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' The URL lands after the trailing |, giving B7|f|h|r|j| followed by the URL
                    ' in the saved text.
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
            ' With a serial the cancel is only logged and the method returns, with nothing posted
            ' and no file written.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every tag looked up is five characters, so position plus 5 is the first character of the
    ''' value. A reply without &lt;E00&gt; yields "OK#" followed by the CEL, FEC, HOR, REG and JUS
    ''' values, each ended by |.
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

            ' Format(liEtiq, "00") turns 7 into "07" to build tags from E00 to E99. Reading stops
            ' at the first missing number, so with E00 and E02 present but E01 absent, only the
            ' E00 message is kept.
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
