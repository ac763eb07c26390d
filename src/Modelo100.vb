' Asks a JSON web service whether a taxpayer's address has been ratified for a fiscal year, and
' reports the answer through log lines, error files and the process exit code.
' RatificacionDomicilio posts the year and NIF under the adviser's certificate and branches on the
' reply's status field. For an unratified address it can show a dialog and then open the
' ratification service in the default browser. The private ParsePresentacion reads tag values the
' same way as its namesake in Informativas, using $ instead of # after OK or ERROR.
Imports System.IO
Imports Newtonsoft.Json.Linq

Module Modelo100
    ''' <summary>
    ''' Returns OK$ and the CEL, FEC, HOR, REG and JUS values, each followed by a pipe. Otherwise it
    ''' returns ERROR$ and the text of each tag from E00 onward with a CRLF, stopping at the first
    ''' missing number.
    ''' </summary>
    Private Function ParsePresentacion(ByVal psHtmlToParse As String) As String
        Dim lsRes As String = ""
        Dim lPos As Integer
        Dim lsCodigo As String
        Dim lsCadena As String
        Dim lPosFinal As Integer
        Dim lilist As ArrayList
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            lilist = New ArrayList()
            lilist.Add("CEL")
            lilist.Add("FEC")
            lilist.Add("HOR")
            lilist.Add("REG")
            lilist.Add("JUS")
            lsRes = "OK$"
            For Each lsCodigo In lilist
                lPos = psHtmlToParse.IndexOf("<" & lsCodigo & ">") + 5
                lsCadena = psHtmlToParse.Substring(lPos)
                lPosFinal = lsCadena.IndexOf("</" & lsCodigo & ">")
                lsRes &= lsCadena.Substring(0, lPosFinal) & "|"
            Next
        Else
            lsRes = "ERROR$"
            For i = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") = -1 Then Exit For
                lPos = psHtmlToParse.IndexOf("<E" & Format(i, "00") & ">") + 5
                lsCadena = psHtmlToParse.Substring(lPos)
                lPosFinal = lsCadena.IndexOf("</E" & Format(i, "00") & ">")
                lsRes &= lsCadena.Substring(0, lPosFinal) & ControlChars.CrLf

            Next
        End If
        Return lsRes
    End Function

    ''' <summary>
    ''' Exit codes are 0 for ratified, -4 for not ratified, -5 for a KO reply whose code and message
    ''' are saved, and -1 for any exception. Error files go to an AEAT\RATDOM folder on HOMEDRIVE
    ''' and are named after psNIF.
    ''' </summary>
    Public Sub RatificacionDomicilio(psAnoFiscal As Integer, psNIFAsesor As String, psNIF As String, psANR As String, psServidores As String, psAviso As Boolean)
        Dim poster As RemotePost = New RemotePost()
        Dim lsFolderExportacion As String = My.Application.GetEnvironmentVariable("HOMEDRIVE") + "\AEAT\RATDOM"
        Directory.CreateDirectory(lsFolderExportacion)

        ' Only TEST and REAL set the URL. Any other value leaves it unset.
        Select Case psServidores
            Case "TEST"
                poster.Url = "https://prewww1.aeat.es/wlpl/TOAG-JDIT/IsRatificadoExJson"
            Case "REAL"
                poster.Url = "https://www1.agenciatributaria.gob.es/wlpl/TOAG-JDIT/IsRatificadoExJson"
        End Select
        poster.AddParamEncoded("EJERCICIO", psAnoFiscal)
        poster.AddParamEncoded("NIF", psNIF)
        Try
            poster.PostWithCert(psNIFAsesor)
            Dim lJSon As JObject
            lJSon = JObject.Parse(poster.RespuestaPostString)
            Dim lStatus As JToken = lJSon("status")
            If lStatus = "OK" Then
                EscribirLog("OK")
                Dim lDomRat As JToken = lJSon("respuesta")("domicilioRatificado")
                If CBool(lDomRat) = True Then
                    EscribirLog("DOMICILIO RATIFICADO")
                    Environment.Exit(0)
                Else
                    EscribirLog("DOMICILIO NO RATIFICADO. Cargando Servicio de ratificación de domicilios en navegador")
                    ' psAviso decides whether the dialog and browser are offered. Either way the
                    ' not-ratified message is saved and the exit code is -4.
                    If psAviso = True Then
                        GuardaFicheroError("DOMICILIO NO RATIFICADO. Cargando Servicio de ratificación de domicilios en navegador", lsFolderExportacion, psNIF)
                        Dim lForm = New AvisoRatDom
                        lForm.Preproduccion = psServidores = "TEST"
                        lForm.Contribuyente = psNIF & " - " & psANR
                        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            Dim lsUrl = ""
                            If psServidores = "TEST" Then
                                lsUrl = "https://prewww1.aeat.es/wlpl/TOAG-JDIT/RatIdentificacion?COD_SERVICIO=MDAPL"
                            Else
                                ' In production, the dialog's TipoAcceso chooses the certificate
                                ' or reference host. Any other value leaves lsUrl empty, so
                                ' Process.Start throws and the Catch exits with -1.
                                Select Case lForm.TipoAcceso
                                    Case "CERTIFICADO"
                                        lsUrl = "https://www1.agenciatributaria.gob.es/wlpl/TOAG-JDIT/RatIdentificacion?COD_SERVICIO=MDAPL"
                                    Case "REFERENCIA"
                                        lsUrl = "https://www9.agenciatributaria.gob.es/wlpl/TOAG-JDIT/RatIdentificacion?COD_SERVICIO=MDAPL"
                                End Select
                            End If
                            Dim p As New Process()
                            ' UseShellExecute lets the URL open in the default browser.
                            p.StartInfo.UseShellExecute = True
                            p.StartInfo.FileName = lsUrl
                            p.Start()
                        End If
                    Else
                        GuardaFicheroError("DOMICILIO NO RATIFICADO. NO se carga Servicio de ratificación de domicilios en navegador", lsFolderExportacion, psNIF)
                    End If
                    Environment.Exit(-4)
                End If
            ElseIf lStatus = "KO" Then
                Dim lCodigoError As String = lJSon("codigo_error").ToString()
                Dim lMensajeError As String = lJSon("mensaje").ToString()
                Dim lError As String = lCodigoError & "-" & lMensajeError
                GuardaFicheroError(lError, lsFolderExportacion, psNIF)
                EscribirLog("ERROR. " & Environment.NewLine & lError)
                Environment.Exit(-5)
            End If
        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

End Module
