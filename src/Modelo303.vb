' Validates and files model 303 tax returns through the tax agency's web services, and reports
' each outcome by writing files beside the input and setting the process exit code. Both Validar
' overloads read the return file, post it to the preproduction validation service through
' RemotePost, and save either parsed error text or a VAL_ PDF. Presentar reads the return and a
' parameter file, and asks for confirmation unless Funciones.gbSaltarConfirmPresentacion is set.
' It then posts with a certificate and turns the reply into an OK$ or ERROR$ string with
' ParsePresentacion. On success it downloads a PRE_ receipt PDF and writes an OK file. Exit codes
' are 0 for success, -1 for failure and -3 for cancellation, but Presentar returns to its caller
' instead when a certificate serial is given.
Imports System
Imports System.IO
Imports System.Text
Imports System.Collections
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms

Module Modelo303


    ' VALIDAR MODELO 303 CON PARAMETROS --------------------------------------------------------------------------------------------------
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String, ByVal pbValida As Boolean)


        ' Posts MOD, EJF, FIC and IDI, plus an empty SINVL parameter only when pbValida is False.
        ' Every path, a failed file read included, ends the process, so code placed after a call
        ' to this overload never runs.
        Dim cRP = New RemotePost
        Dim sFic As String = ""

        ' Obtenemos el contenido para la generación del modelo a validar. 
        Try
            ' The file is read as ISO-8859-15 and only CR+LF pairs are removed, so a multi-line
            ' return becomes one string for FIC. A failed read logs the path and the exception,
            ' then exits with -1 before anything is posted.
            Dim sReader As StreamReader = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFic = sReader.ReadToEnd().Replace(vbCrLf, "")
            sReader.Close()
        Catch ex As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroValidar)
            Funciones.EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try

        ' This overload only ever validates against the preproduction host; no server choice
        ' applies here.
        cRP.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali" ' PREPRODUCCIÓN


        cRP.AddParamEncoded("MOD", "303")
        cRP.AddParamEncoded("EJF", psAnoFiscal)
        cRP.AddParamEncoded("FIC", sFic)
        cRP.AddParamEncoded("IDI", "ES")
        If pbValida = False Then
            cRP.AddParamEncoded("SINVL", "")
        End If


        Try

            cRP.Post()
            ' An HTML reply carries validation errors and a PDF reply means the return passed. Any
            ' other reply type is logged and exits with -1.
            Select Case cRP.TipoDevuelto
                Case "HTML"
                    ' The parsed error text goes into the input's folder under the input's base
                    ' name, so C:\d\303.txt gives folder C:\d and name 303.
                    Funciones.GuardaFicheroError(Funciones.ParseErroresValidacionGenerico(cRP.RespuestaPostString, 99), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(-1)
                Case "PDF"
                    ' The PDF keeps the input's folder and gets a VAL_ prefix, so C:\d\303.txt
                    ' yields VAL_303 in C:\d.
                    Funciones.GuardaFicheroPDF(cRP.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "VAL_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    Environment.Exit(0)
                Case Else
                    Funciones.EscribirLog("Respuesta del validador no reconocida")
                    Environment.Exit(-1)
            End Select

        Catch ex As Exception
            ' Failures while posting, parsing or saving are logged and end with -1, the same code
            ' as rejected validation.
            Funciones.EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try

    End Sub


    ' VALIDAR MODELO 303 SIN PARAMETROS --------------------------------------------------------------------------------------------------
    Public Sub Validar(ByVal psAnoFiscal As Integer, ByVal psFicheroValidar As String)

        ' Same flow as the overload above, but it sends a fixed set of parameters: IDI, LEV as
        ' twelve zeros, FIC, empty RUT, PRG and FIN, then EJF and MOD. It never sends SINVL, and
        ' every path ends the process.
        Dim cRP = New RemotePost
        Dim sFic As String = ""

        Try
            Dim sReader As StreamReader = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
            sFic = sReader.ReadToEnd().Replace(vbCrLf, "")
            sReader.Close()
        Catch ex As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroValidar)
            Funciones.EscribirLog(ex.ToString())
            Environment.Exit(-1)
        End Try

        cRP.Url = "https://prewww2.aeat.es/wlpl/PFTW-PICW/ServVali" ' PREPRODUCCIÓN

        cRP.AddParamEncoded("IDI", "ES")
        cRP.AddParamEncoded("LEV", "000000000000")
        cRP.AddParamEncoded("FIC", sFic)
        cRP.AddParamEncoded("RUT", "")
        cRP.AddParamEncoded("PRG", "")
        cRP.AddParamEncoded("FIN", "")

        cRP.AddParamEncoded("EJF", psAnoFiscal)
        cRP.AddParamEncoded("MOD", "303")

        Try

            cRP.Post()
            ' Reply handling matches the first overload: HTML exits with -1 after saving errors,
            ' PDF exits with 0 after saving VAL_, and anything else exits with -1.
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

    ' PRESENTAR MODELO 303 --------------------------------------------------------------------------------------------------
    Public Sub Presentar(ByVal psFicheroParam As String, ByVal psFicheroValidar As String, ByVal psServidores As String, Optional psSerieCert As String = "")

        ' Only TEST and REAL set an address; any other psServidores value leaves Url unset.
        ' Without a serial, every ending calls Environment.Exit. With a serial, each ending
        ' returns to the caller instead, and the files written record the outcome.
        Dim cRP = New RemotePost

        Select Case psServidores
            Case "TEST"
                cRP.Url = "https://prewww1.aeat.es/wlpl/PFTW-PICW/PresBasica" ' PREPRODUCCIÓN
            Case "REAL"
                cRP.Url = "https://www1.agenciatributaria.gob.es/wlpl/PFTW-PICW/PresBasica" ' PRODUCCIÓN
        End Select

        ' Obtenemos el contenido para la generación del modelo a validar. 
        Dim sFic As String = ""
        Try
            ' The return is read as in Validar; on failure, whether a serial was passed decides
            ' between exiting with -1 and returning.
            Dim sReader As StreamReader = New StreamReader(psFicheroValidar, System.Text.Encoding.GetEncoding("iso-8859-15"))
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

            ' The parameter file is read by line position: signer NIF, declarant NIF, declarant
            ' name, then NRC. The declarant lines only feed the confirmation dialog. The signer
            ' NIF yields FIRNOMBRE through ObtenerNombreCertificado and is passed again to every
            ' posting call.
            Dim sReaderParam As StreamReader = New StreamReader(psFicheroParam, System.Text.Encoding.GetEncoding("iso-8859-15"))

            sNifFirmante = sReaderParam.ReadLine()
            sNifDeclarante = sReaderParam.ReadLine()
            sNombreDeclarante = sReaderParam.ReadLine()
            cRP.AddParamEncoded("FIRNIF", sNifFirmante)
            cRP.AddParamEncoded("FIRNOMBRE", Funciones.ObtenerNombreCertificado(sNifFirmante))

            ' The fourth line is read straight into NRC, so the four ReadLine calls must keep this
            ' order.
            cRP.AddParamEncoded("NRC", sReaderParam.ReadLine())
            cRP.AddParamEncoded("IDI", "ES")

            ' The whole return text is sent as F01, together with FIR set to FirmaBasica.
            cRP.AddParamEncoded("F01", sFic)
            cRP.AddParamEncoded("FIR", "FirmaBasica")

        Catch ex As Exception
            Funciones.EscribirLog("Fichero:" & psFicheroParam)
            Funciones.EscribirLog(ex.ToString())
            If psSerieCert = "" Then
                Environment.Exit(-1)
            Else
                Exit Sub
            End If

        End Try

        ' Starting at OK, the submission goes ahead when the confirmation dialog is skipped.
        Dim iResultPres As Int32 = DialogResult.OK

        ' gbSaltarConfirmPresentacion is shared state in Funciones; when it is True, no window
        ' opens and iResultPres stays OK.
        If Funciones.gbSaltarConfirmPresentacion = False Then

            ' Preproduccion is True only when psServidores is TEST; both declarant values are used
            ' only by this dialog.
            Dim dialogoConfirmPresentacion As New ConfirmPresentacion() With {
                .Modelo = "303",
                .Preproduccion = psServidores = "TEST",
                .PresentadorNIF = sNifFirmante,
                .DeclaranteNIF = sNifDeclarante,
                .DeclaranteNombre = sNombreDeclarante
            }

            iResultPres = dialogoConfirmPresentacion.ShowDialog

        End If

        ' Any dialog result other than OK, such as Cancel or closing the window, leads to the
        ' cancellation branch.
        If iResultPres = System.Windows.Forms.DialogResult.OK Then

            Try

                If psSerieCert <> "" Then
                    cRP.PostWithCert_Modelos(sNifFirmante, psSerieCert)
                Else
                    cRP.PostWithCert_Modelos(sNifFirmante, "")
                End If

                ' ParsePresentacion returns a status and a payload joined by $, so index 0 is OK
                ' or ERROR and index 1 is the payload. On OK the payload is CEL|FEC|HOR|REG|JUS|
                ' with a trailing separator.
                Dim ArrayResPres As String() = Modelo303.ParsePresentacion(cRP.RespuestaPostString).Split("$")
                If ArrayResPres(0) = "ERROR" Then
                    ' On ERROR the payload is the CR+LF-joined message list, saved under the
                    ' input's base name like a validation error.
                    Funciones.GuardaFicheroError(ArrayResPres(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert = "" Then
                        Environment.Exit(-1)
                    Else
                        Exit Sub
                    End If
                ElseIf ArrayResPres(0) = "OK" Then
                    ' Recuperamos el PDF de presentación
                    Dim cValPre As New RemotePost

                    ' The receipt is fetched from a different host than the submission: the
                    ' preproduction validation host for TEST and the production host for REAL. Any
                    ' other value leaves only the scheme prefix.
                    Dim urltmp As String = "https://"
                    Select Case psServidores
                        Case "TEST"
                            urltmp = urltmp & "prewww2.aeat.es"
                        Case "REAL"
                            urltmp = urltmp & "www1.agenciatributaria.gob.es"
                    End Select

                    ' CSV is the first payload field, the CEL value: from OK$c|f|h|r|j| the split
                    ' on | gives c.
                    cValPre.Url = urltmp & "/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.vis.VisualizaSc?COMPLETA=SI&ORIGEN=E&NIF=" & sNifFirmante & "&CSV=" & ArrayResPres(1).Split("|")(0)

                    If psSerieCert <> "" Then
                        cValPre.PostWithCert_DownloadPDF(sNifFirmante, psSerieCert)
                    Else
                        cValPre.PostWithCert_DownloadPDF(sNifFirmante, "")
                    End If

                    ' A reply that is not a PDF is simply not saved, and the OK file is still
                    ' written below.
                    If cValPre.TipoDevuelto = "PDF" Then
                        Funciones.GuardaFicheroPDF(cValPre.RespuestaPostByte, Path.GetDirectoryName(psFicheroValidar), "PRE_" & Path.GetFileNameWithoutExtension(psFicheroValidar))
                    End If

                    ' Because the payload ends in |, appending the download address makes it a
                    ' sixth field: c|f|h|r|j| followed by the address.
                    ArrayResPres(1) &= cValPre.Url

                    ' The OK file uses the same folder and base name as the error file, so each
                    ' submission leaves one of the two.
                    Funciones.GuardaFicheroOK(ArrayResPres(1), Path.GetDirectoryName(psFicheroValidar), Path.GetFileNameWithoutExtension(psFicheroValidar))
                    If psSerieCert = "" Then
                        Environment.Exit(0)
                    Else
                        Exit Sub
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
            ' Cancellation exits with -3 only when no serial was given; with a serial the method
            ' just returns after logging.
            If psSerieCert = "" Then
                Environment.Exit(-3)
            End If

        End If


    End Sub



    ' -------------------------------------------------------------------------------------------------------------------------
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String

        ' Parses a tag-delimited reply. If no E00 tag is present the filing counts as accepted,
        ' and the text inside CEL, FEC, HOR, REG and JUS is collected in that order, each followed
        ' by a |, after an OK$ prefix.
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

                ' Adding 5 skips the opening tag, which is five characters long for every tag
                ' here. In x, CEL tag, abc, closing CEL tag, the tag starts at 1, so iPos is 6,
                ' and cutting up to the closing tag yields abc.
                iPos = psHtmlToParse.IndexOf("<" & sCampo & ">") + 5
                sTemp = psHtmlToParse.Substring(iPos)
                iPosFinal = sTemp.IndexOf("</" & sCampo & ">")
                sRes &= sTemp.Substring(0, iPosFinal) & "|"

            Next

        Else
            'cuando la validación ha sido NOK
            'Para todas las posibles etiquetas <Enn></Enn>

            sRes = "ERROR$"

            ' Error tags are read as E00, E01 and so on up to E99, stopping at the first missing
            ' number. Replies holding A in E00 and B in E01 give ERROR$ followed by A, CR+LF, B,
            ' CR+LF; an E03 after a missing E02 is ignored.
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
