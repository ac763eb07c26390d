' Validates and submits tax form 123 files against the tax agency's services. Validar posts the
' file with its line breaks removed and saves either the error list or the returned PDF next to
' the input file. Presentar reads submitter and declarant data from a parameter file and may ask
' the user to confirm. It then posts the declaration with a certificate and turns the reply into
' an "OK$" or "ERROR$" string through ParsePresentacion. On success it downloads the receipt PDF
' by its verification code and records the result; when a certificate serial is given it returns
' to the caller instead of ending the process.
Imports System.IO
Imports System.Text

Module Modelo123
    Public Sub Validar(psAnoFiscal As Integer, psFicheroValidar As String, Optional pbValida As Boolean = False)
        Dim oService As New RemotePost
        ' The file is read as ISO-8859-15 and every CRLF is stripped, so the declaration travels
        ' as one continuous record in the FIC field.
        Dim sr As StreamReader = New StreamReader(psFicheroValidar, Encoding.GetEncoding("iso-8859-15"))
        Dim strFichero As String = sr.ReadToEnd()
        sr.Close()
        strFichero = strFichero.Replace(vbCrLf, "")

        ' From 2021 a shorter parameter set is sent, and SINVL is added only when pbValida is
        ' False. Earlier years send fixed LEV, RUT, PRG and FIN values instead.
        If psAnoFiscal >= 2021 Then
            oService.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
            oService.AddParamEncoded("MOD", "123")
            oService.AddParamEncoded("EJF", psAnoFiscal)
            oService.AddParamEncoded("FIC", strFichero)
            oService.AddParamEncoded("IDI", "ES")
            If pbValida = False Then
                oService.AddParamEncoded("SINVL", "")
            End If
        Else
            oService.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali"
            oService.AddParamEncoded("IDI", "ES")
            oService.AddParamEncoded("LEV", "000000000000")
            oService.AddParamEncoded("FIC", strFichero)
            oService.AddParamEncoded("RUT", "")
            oService.AddParamEncoded("PRG", "")
            oService.AddParamEncoded("FIN", "")
            oService.AddParamEncoded("EJF", psAnoFiscal)
            oService.AddParamEncoded("MOD", "123")
        End If

        Try
            oService.Post()
            ' An HTML reply carries validation errors and a PDF reply means the file passed. Any
            ' other type is logged and exits with -1.
            Select Case oService.TipoDevuelto
                Case "HTML"
                    ' Both outputs are written beside the input file and named from its base name.
                    ' The PDF gets a "VAL_" prefix, e.g. input M123.txt gives the name VAL_M123.
                    Funciones.GuardaFicheroError(Funciones.ParseErroresValidacionGenerico(oService.RespuestaPostString, 99), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    Funciones.GuardaFicheroPDF(oService.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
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
    ''' When psSerieCert is given, no path calls Environment.Exit, so the caller keeps running.
    ''' Without it, each outcome ends the process with an exit code.
    ''' </summary>
    Public Sub Presentar(psFicheroParam As String, psFicheroValidar As String, psServidores As String, Optional psSerieCert As String = "")
        Dim oService As New RemotePost
        Dim sr As StreamReader
        Dim strNifPresentador As String
        Dim strNifDeclarante As String
        Dim strNombreDeclarante As String

        Select Case psServidores
            Case "TEST"
                oService.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica"
            Case "REAL"
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica"
        End Select

        Dim strContenidoDeclaracion As String = ""
        Try
            strContenidoDeclaracion = File.ReadAllText(psFicheroValidar, Encoding.GetEncoding("iso-8859-15"))
            strContenidoDeclaracion = strContenidoDeclaracion.Replace(vbCrLf, "")
        Catch exDff As Exception
            EscribirLog("Fichero:" & psFicheroValidar)
            EscribirLog(exDff.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If

        End Try

        strNifPresentador = ""
        strNifDeclarante = ""
        strNombreDeclarante = ""
        Try
            ' The parameter file is read by position: presenter NIF, declarant NIF, declarant
            ' name, then the NRC on the fourth line, read further down. Its line order must
            ' therefore not change.
            sr = New StreamReader(psFicheroParam, Encoding.GetEncoding("iso-8859-15"))
            strNifPresentador = sr.ReadLine()
            strNifDeclarante = sr.ReadLine()
            strNombreDeclarante = sr.ReadLine()
            oService.AddParamEncoded("FIRNIF", strNifPresentador)
            oService.AddParamEncoded("FIRNOMBRE", Funciones.ObtenerNombreCertificado(strNifPresentador))
            oService.AddParamEncoded("FIR", "FirmaBasica")
            oService.AddParamEncoded("NRC", sr.ReadLine)
            oService.AddParamEncoded("IDI", "ES")
            oService.AddParamEncoded("F01", strContenidoDeclaracion)
        Catch exParams As Exception
            EscribirLog("Fichero:" & psFicheroParam)
            EscribirLog(exParams.ToString)
            If psSerieCert <> "" Then
                Exit Sub
            Else
                Environment.Exit(-1)
            End If
        End Try

        ' When gbSaltarConfirmPresentacion is True, no dialog is shown and submission goes ahead.
        Dim intResultado As Integer = DialogResult.OK
        If gbSaltarConfirmPresentacion = False Then
            Dim cFrmConfirm As New ConfirmPresentacion
            cFrmConfirm.Modelo = "123"
            cFrmConfirm.Preproduccion = psServidores = "TEST"
            cFrmConfirm.PresentadorNIF = strNifPresentador
            cFrmConfirm.DeclaranteNIF = strNifDeclarante
            cFrmConfirm.DeclaranteNombre = strNombreDeclarante
            intResultado = cFrmConfirm.ShowDialog
        End If

        If intResultado = DialogResult.OK Then
            Try
                If psSerieCert <> "" Then
                    oService.PostWithCert_Modelos(strNifPresentador, psSerieCert)
                Else
                    oService.PostWithCert_Modelos(strNifPresentador, "")
                End If
                ' The parsed reply is split on "$": index 0 is "OK" or "ERROR", and index 1 holds
                ' either the pipe-separated receipt fields or the error lines.
                Dim astrParsePresentacion As String() = ParsePresentacion(oService.RespuestaPostString).Split("$")
                If astrParsePresentacion(0) = "ERROR" Then
                    Funciones.GuardaFicheroError(astrParsePresentacion(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(-1)
                    End If
                ElseIf astrParsePresentacion(0) = "OK" Then
                    Dim oServicePDF As New RemotePost
                    oServicePDF.Url = "https://"
                    Select Case psServidores
                        Case "TEST"
                            oServicePDF.Url &= "prewww2.aeat.es"
                        Case "REAL"
                            oServicePDF.Url &= "www1.agenciatributaria.gob.es"
                    End Select

                    ' The first receipt field, CEL, serves as the CSV code, e.g. "OK$C1|F|H|R|J|"
                    ' gives CSV=C1. The presenter NIF and that code form the query of the download
                    ' URL.
                    oServicePDF.Url &= "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & strNifPresentador & "&CSV=" & astrParsePresentacion(1).Split("|")(0)
                    If psSerieCert <> "" Then
                        oServicePDF.PostWithCert_DownloadPDF(strNifPresentador, psSerieCert)
                    Else
                        oServicePDF.PostWithCert_DownloadPDF(strNifPresentador, "")
                    End If

                    If oServicePDF.TipoDevuelto = "PDF" Then
                        Funciones.GuardaFicheroPDF(oServicePDF.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If
                    ' The download URL is appended to the receipt fields. Because those fields end
                    ' with "|", the URL becomes the last field of the OK file, which is written
                    ' even when no PDF came back.
                    astrParsePresentacion(1) &= oServicePDF.Url
                    Funciones.GuardaFicheroOK(astrParsePresentacion(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert <> "" Then
                        Exit Sub
                    Else
                        Environment.Exit(0)
                    End If
                End If
            Catch ex As Exception
                EscribirLog(ex.ToString)
                If psSerieCert <> "" Then
                    Exit Sub
                Else
                    Environment.Exit(-1)
                End If
            End Try
        Else
            ' With a certificate serial, a cancel only logs and returns. Without one, the process
            ' exits with -3, which sets it apart from the -1 failures.
            EscribirLog("Proceso de Firma y Envio cancelado a petición del usuario.")
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns a submission reply into "OK$" followed by the CEL, FEC, HOR, REG and JUS values, each
    ''' ending in "|". When an &lt;E00&gt; tag is present, it instead returns "ERROR$" followed by
    ''' each error message on its own line.
    ''' </summary>
    Private Function ParsePresentacion(psHtmlToParse As String) As String
        Dim i As Integer
        Dim intPosInic As Integer
        Dim strHtmlTemp As String
        Dim intFin As Integer
        Dim strResult As String = ""
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            Dim aParams As New ArrayList
            aParams.Add("CEL")
            aParams.Add("FEC")
            aParams.Add("HOR")
            aParams.Add("REG")
            aParams.Add("JUS")
            strResult = "OK$"
            For Each strParam As String In aParams
                ' Adding 5 skips an opening tag with a three-letter name such as "<CEL>", and the
                ' value runs up to the matching closing tag.
                intPosInic = psHtmlToParse.IndexOf("<" & strParam & ">") + 5
                strHtmlTemp = psHtmlToParse.Substring(intPosInic)
                intFin = strHtmlTemp.IndexOf("</" & strParam & ">")
                strResult &= strHtmlTemp.Substring(0, intFin) & "|"
            Next
        Else
            strResult = "ERROR$"
            ' Error tags are read in order from E00 and reading stops at the first missing number.
            ' So "<E00>a</E00><E01>b</E01>" yields "ERROR$", then "a" and a line break, then "b"
            ' and a line break.
            For i = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") = -1 Then Exit For
                intPosInic = psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") + 5
                strHtmlTemp = psHtmlToParse.Substring(intPosInic)
                intFin = strHtmlTemp.IndexOf("</E" & Format(i, "00") & ">")
                strResult &= strHtmlTemp.Substring(0, intFin) & vbNewLine
            Next
        End If

        Return strResult
    End Function
End Module
