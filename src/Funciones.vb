' Shared helpers for filing with the tax agency's web services. They write a log under C:\AEAT,
' cut tagged fields or numbered error lists out of server replies, save results beside the input
' file, look up the signer's name in a certificate, and turn JSON replies into flat strings. The
' parsers return strings whose prefix, such as "OK$" or "ERROR$", marks success or failure.
' EscribirLog does not create the C:\AEAT folder, so CrearLog must run before the first log line.
' The filing code reads gbSaltarConfirmPresentacion to decide whether to show its confirmation
' form.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq


Module Funciones

    ''' <summary>
    ''' When True, Presentar in the form 111 module goes straight to sending and does not show the
    ''' confirmation form.
    ''' </summary>
    Public gbSaltarConfirmPresentacion As Boolean = False

    ''' <summary>
    ''' Creates C:\AEAT if it is missing, then opens the log with append set to False. That empties
    ''' any log left from an earlier run, and the writer is closed at once so the file stays empty.
    ''' </summary>
    Public Sub CrearLog()
        If Not System.IO.Directory.Exists("C:\AEAT") Then
            System.IO.Directory.CreateDirectory("C:\AEAT")
        End If
        Dim psFichero As String = "C:\AEAT\AEATCom.log"
        Dim swLog As StreamWriter = New StreamWriter(psFichero, False)
        swLog.Close()
    End Sub

    ''' <summary>
    ''' The log is opened, appended to and closed on each call, so every entry is on disk before any
    ''' later Environment.Exit. Each line starts with the local short date and short time, then a
    ''' dash and the message.
    ''' </summary>
    Public Sub EscribirLog(ByVal psValor As String)
        Dim psFichero As String = "C:\AEAT\AEATCom.log"
        Dim swLog As StreamWriter = New StreamWriter(psFichero, True)
        swLog.AutoFlush = True
        swLog.WriteLine(Date.Now.ToShortDateString() & " " & Date.Now.ToShortTimeString() & "-" & psValor)
        swLog.Close()
    End Sub


    'Devuelve la declaracion formateada para la presentacion
    Public Function ParseDF_2013(ByVal psHtmlToParse As String) As String
        Dim iPosIni As Integer
        Dim sContenido As String
        Dim iPosFin As Integer
        ' Returns the text between the first <FIC> and the next </FIC> after it; the 5 is the
        ' length of "<FIC>". For example, "x<FIC>ABC</FIC>y" gives "ABC".
        iPosIni = psHtmlToParse.IndexOf("<FIC>")
        sContenido = psHtmlToParse.Substring(iPosIni + 5)
        iPosFin = sContenido.IndexOf("</FIC>")
        Return sContenido.Substring(0, iPosFin)
    End Function

    'Devuelve los errores en la declaracaion ( version 1.2 o inferior del catalogo)
    Public Function ParseErroresDF_2013(ByVal psHtmlToParse As String) As String
        Dim iPosIni As Integer
        Dim sContenido As String
        Dim iPosFin As Integer
        Dim ErrorParseado As String = ""
        ' A reply without <E01> is returned whole as the error text. Otherwise only the body of
        ' the first <E01>…</E01> pair is kept, followed by a CRLF, and <E00> and any later
        ' numbered tags are ignored.
        If psHtmlToParse.IndexOf("<E01>") = -1 Then
            ErrorParseado = psHtmlToParse
        Else
            iPosIni = psHtmlToParse.IndexOf("<E01>")
            sContenido = psHtmlToParse.Substring(iPosIni + 5)
            iPosFin = sContenido.IndexOf("</E01>")
            ErrorParseado = ErrorParseado & sContenido.Substring(0, iPosFin) & vbCrLf
        End If
        Return ErrorParseado
    End Function

    ''' <summary>
    ''' Builds one CRLF-ended line per numbered error from either of two reply styles: tag pairs
    ''' such as &lt;E00&gt;…&lt;/E00&gt;, or script lines such as var E00="…";. Numbers run from 0
    ''' up to piLimiteError inclusive, so the default 99 covers E00 to E99. A reply in neither style
    ''' is returned unchanged.
    ''' </summary>
    Public Function ParseErroresValidacionGenerico(ByVal psHtmlToParse As String, Optional ByVal piLimiteError As Integer = 99) As String
        Dim iPosIni As Integer
        Dim sContenido As String
        Dim iPosFin As Integer
        Dim ErrorParseado As String = ""

        If psHtmlToParse.IndexOf("<E00>") > 1 Then
            ' Si la cadena <E00> aparece más de una vez habrá varios errores , si aparece una ver es un error unico y el texto de devolucion es distinto
            For iContador As Integer = 0 To piLimiteError
                ' Tag names are padded to two digits: iContador 7 gives "<E07>", whose 5
                ' characters are skipped below. The list ends at the first missing number.
                iPosIni = psHtmlToParse.IndexOf("<E" & Format(iContador, "00") & ">")
                If iPosIni = -1 Then Exit For
                sContenido = psHtmlToParse.Substring(iPosIni + 5)
                iPosFin = sContenido.IndexOf("</E" & Format(iContador, "00") & ">")
                ErrorParseado = ErrorParseado & sContenido.Substring(0, iPosFin) & vbCrLf
            Next
        ElseIf psHtmlToParse.IndexOf("var E00=" & Chr(34)) > 1 Then
            For iContador As Integer = 0 To piLimiteError
                iPosIni = psHtmlToParse.IndexOf("var E" & Format(iContador, "00") & "=" & Chr(34))
                If iPosIni = -1 Then Exit For
                ' The 9 skipped characters are "var E", two digits, "=" and the opening quote, as
                ' in var E03=". Each value ends at the first quote followed by a semicolon after
                ' it.
                sContenido = psHtmlToParse.Substring(iPosIni + 9)
                iPosFin = sContenido.IndexOf(Chr(34) & ";")
                ErrorParseado = ErrorParseado & sContenido.Substring(0, iPosFin) & vbCrLf
            Next
        Else
            ErrorParseado = psHtmlToParse
        End If

        Return ErrorParseado
    End Function


    ''' <summary>
    ''' Returns the raw inner text of the first &lt;errores&gt; element, inner markup included,
    ''' after skipping the 9 characters of the opening tag. A reply without &lt;errores&gt; is
    ''' returned whole.
    ''' </summary>
    Public Function ParseErroresValidacionXML(ByVal psHtmlToParse As String) As String
        Dim iPosIni As Integer
        Dim sContenido As String
        Dim iPosFin As Integer
        Dim ErrorParseado As String = ""
        If psHtmlToParse.IndexOf("<errores>") = -1 Then
            ErrorParseado = psHtmlToParse
        Else
            iPosIni = psHtmlToParse.IndexOf("<errores>")
            sContenido = psHtmlToParse.Substring(iPosIni + 9)
            iPosFin = sContenido.IndexOf("</errores>")
            ErrorParseado = sContenido.Substring(0, iPosFin)
        End If
        Return ErrorParseado
    End Function

    ''' <summary>
    ''' The result is "OK" followed by the bodies of CEL, FEC, HOR, REG and JUS in that order, each
    ''' after a '#'. If &lt;E00&gt; appears anywhere, it is "ERROR#" followed instead by each
    ''' numbered error on its own line, up to the first missing number.
    ''' </summary>
    Public Function ParsePresentacionInformativas(ByVal psHtmlToParse As String) As String
        Dim iPosIni As Integer
        Dim sContenido As String
        Dim iPosFin As Integer
        Dim ErrorParseado As String = ""
        Dim ElCollection As ArrayList
        If psHtmlToParse.IndexOf("<E00>") = -1 Then
            ElCollection = New ArrayList
            ElCollection.Add("CEL")
            ElCollection.Add("FEC")
            ElCollection.Add("HOR")
            ElCollection.Add("REG")
            ElCollection.Add("JUS")
            ErrorParseado = "OK"
            For Each Elemento As String In ElCollection
                ' The fixed +5 works because each of these names has three letters, so every
                ' opening tag, such as "<CEL>", is five characters long.
                iPosIni = psHtmlToParse.IndexOf("<" & Elemento & ">") + 5
                sContenido = psHtmlToParse.Substring(iPosIni)
                iPosFin = sContenido.IndexOf("</" & Elemento & ">")
                ErrorParseado = ErrorParseado & "#" & sContenido.Substring(0, iPosFin)
            Next
        Else
            ErrorParseado = "ERROR#"
            For iContador As Integer = 0 To 99
                If psHtmlToParse.IndexOf("<E" & Format(iContador, "00") & ">") = -1 Then Exit For
                iPosIni = psHtmlToParse.IndexOf("<E" & Format(iContador, "00") & ">") + 5
                sContenido = psHtmlToParse.Substring(iPosIni)
                iPosFin = sContenido.IndexOf("</" & "E" & Format(iContador, "00") & ">")
                ErrorParseado = ErrorParseado & sContenido.Substring(0, iPosFin) & vbCrLf
            Next
        End If
        Return ErrorParseado
    End Function

    'Devuelve los errores en la validacion en la presentacion
    Public Function ParseErroresValidacion200_2013(ByVal psHtmlToParse As String) As String
        Dim iPosIni As Integer
        Dim sContenido As String
        Dim iPosFin As Integer
        Dim ErrorParseado As String = ""
        ' The error block is found by its exact markup, including a CRLF and three tabs before the
        ' heading, so any other whitespace in the page prevents a match.
        iPosIni = psHtmlToParse.IndexOf("<div class=" & Chr(34) & "AEAT_bloque_errores overflow_visible" & Chr(34) & ">" & vbCrLf & vbTab & vbTab & vbTab & "<h2>Incidencias detectadas:</h2>")
        ' 87 is the length of the whole search string: 50 for the div tag, 2 for the CRLF, 3 for
        ' the tabs and 32 for the h2 heading. The kept text therefore starts right after the
        ' heading and runs to the next </div>.
        sContenido = psHtmlToParse.Substring(iPosIni + 87)
        iPosFin = sContenido.IndexOf("</div>")
        ErrorParseado = ErrorParseado & sContenido.Substring(0, iPosFin)
        ' Each paragraph becomes one line: <p> is dropped, </p> becomes a CRLF, and all tabs are
        ' removed.
        ErrorParseado = ErrorParseado.Replace("<p>", "").Replace("</p>", vbCrLf).Replace(vbTab, "")
        Return ErrorParseado
    End Function


    'Guarda el fichero DFP
    Public Sub GuardaFicheroDFP(ByVal psContenido As String, ByVal psDirectorio As String, ByVal psNIF As String)
        ' Writes the declaration as <NIF>.dfp in the given folder, overwriting any earlier file.
        ' It uses ISO-8859-15, the encoding the form 111 code reads input files with, and
        ' WriteLine adds a trailing line break.
        Dim psFicheroDFP As String = psDirectorio & "\" & psNIF & ".dfp"
        Dim swDeclaracion As StreamWriter = New StreamWriter(psFicheroDFP, False, System.Text.Encoding.GetEncoding("iso-8859-15")) With {.AutoFlush = True}
        swDeclaracion.WriteLine(psContenido)
        swDeclaracion.Close()
    End Sub

    'Guarda un fichero Pdf
    Public Sub GuardaFicheroPDF(ByVal psContenido() As Byte, ByVal psDirectorio As String, ByVal psFichero As String)
        ' The name gets .pdf appended, and an existing file with that name is replaced. The
        ' callers add VAL_ or PRE_ in front of the input's base name.
        Dim psFicheroPDF As String = psDirectorio & "\" & psFichero & ".pdf"
        File.WriteAllBytes(psFicheroPDF, psContenido)
    End Sub

    Public Sub GuardaFicheroError(ByVal psContenido As String, ByVal psDirectorio As String, ByVal psFichero As String)
        ' Error text goes to <name>.txt in the given folder, replacing any earlier file, in
        ' StreamWriter's default UTF-8 encoding rather than ISO-8859-15.
        ' BorrarFicherosErrorValidacion deletes this same name.
        Dim psFicheroError As String = psDirectorio & "\" & psFichero & ".txt"
        Dim swError As StreamWriter = New StreamWriter(psFicheroError, False) With {.AutoFlush = True}
        swError.WriteLine(psContenido)
        swError.Close()
    End Sub


    'Guarda un fichero de presentacion OK
    Public Sub GuardaFicheroOK(ByVal psContenido As String, ByVal psDirectorio As String, ByVal psFichero As String)
        ' Unlike the .txt and .dfp writers, this uses Write, which adds no trailing line break, so
        ' the .out file holds exactly the given string.
        Dim psFicheroOK As String = psDirectorio & "\" & psFichero & ".out"
        Dim swOK As StreamWriter = New StreamWriter(psFicheroOK, False) With {.AutoFlush = True}
        swOK.Write(psContenido)
        swOK.Close()
    End Sub

    'Guarda un fichero temporal includo cadenas de texto Base64
    Public Sub GuardarFicheroTemporal(ByVal psContenido As String, ByVal psFichero As String)
        ' Here psFichero is a full path, not a folder plus a base name as in the other writers.
        Dim swTmp As StreamWriter = New StreamWriter(psFichero, False) With {.AutoFlush = True}
        swTmp.Write(psContenido)
        swTmp.Close()
    End Sub

    'Obtiene el nombre del certificado a partir del CIF/NIF 
    Public Function ObtenerNombreCertificado(ByVal psNIFAsesor As String) As String
        ' Searches the current user's personal store for certificates whose subject contains
        ' psNIFAsesor, and the True argument keeps only certificates that validate. With none
        ' found, the process logs and ends with exit code -2; with several, the first is used.
        Dim store As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Dim collection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySubjectName, psNIFAsesor, True)
        If (collection.Count = 0) Then
            EscribirLog("ERROR: No se ha encontrado ningún certificado válido para CIF " + psNIFAsesor)
            EscribirLog("Llamada devuelve error -2")
            System.Environment.Exit(-2)
        End If
        EscribirLog("Certificado encontrado: " + collection(0).Subject)
        Dim ElCertificado As X509Certificate2 = collection.Item(0)
        ' Returns the value of O= from the subject read one part a line and unquoted; the 3 skips
        ' the line break and "O=". For example, subject "CN=X, O=Nombre SL, C=ES" gives
        ' "Nombre SL" and O="Nombre, SL" gives "Nombre, SL". Without O= it is the common name.
        Dim sSujeto As String = vbLf & ElCertificado.SubjectName.Decode(X500DistinguishedNameFlags.UseNewLines Or X500DistinguishedNameFlags.DoNotUseQuotes).Replace(vbCr, "") & vbLf
        If sSujeto.IndexOf(vbLf & "O=") = -1 Then Return ElCertificado.GetNameInfo(X509NameType.SimpleName, False)
        Dim iPosIni As Integer = sSujeto.IndexOf(vbLf & "O=") + 3
        Dim iPosFin As Integer = sSujeto.IndexOf(vbLf, iPosIni)
        Return sSujeto.Substring(iPosIni, iPosFin - iPosIni)
    End Function

    ''' <summary>
    ''' Tries the success shape first. If respuesta.correcta has values, the result is "OK$"
    ''' followed by six fields joined by '|': verification code, date, time, file number, receipt
    ''' and PDF address. If correcta exists but is empty, the first block returns an empty string
    ''' without looking at errores.
    ''' </summary>
    Public Function ParsePresentacionJSON(ByVal psRespuesta As JObject) As String

        Dim ErrorParseado As String = ""
        Try
            ' A missing respuesta or correcta makes the indexer yield Nothing, so this line
            ' throws, and the empty Catch lets control fall through to the errores block.
            If psRespuesta("respuesta")("correcta").HasValues Then
                ErrorParseado = "OK$"
                ErrorParseado = ErrorParseado + psRespuesta("respuesta")("correcta")("CodigoSeguroVerificacion").ToString + "|"
                ErrorParseado = ErrorParseado + psRespuesta("respuesta")("correcta")("Fecha").ToString + "|"
                ErrorParseado = ErrorParseado + psRespuesta("respuesta")("correcta")("Hora").ToString + "|"
                ErrorParseado = ErrorParseado + psRespuesta("respuesta")("correcta")("Expediente").ToString + "|"
                ErrorParseado = ErrorParseado + psRespuesta("respuesta")("correcta")("Justificante").ToString + "|"
                ErrorParseado = ErrorParseado + psRespuesta("respuesta")("correcta")("urlPdf").ToString
            End If
            Return ErrorParseado
        Catch ex As Exception

        End Try

        Try
            ' Here errores must exist, or the outer Catch sends control to the last-resort result.
            ' The avisos and advertencias keys are optional: a missing key throws
            ' NullReferenceException, which the inner Catch ignores. Each element is written as
            ' its JSON text on its own line.
            If psRespuesta("respuesta")("errores").HasValues Then
                ErrorParseado = "ERROR$"
                For Each Elemento As Newtonsoft.Json.Linq.JToken In psRespuesta("respuesta")("errores")
                    ErrorParseado = ErrorParseado + "Error: " + Elemento.ToString() + Environment.NewLine
                Next
            End If
            Try
                For Each Elemento As Newtonsoft.Json.Linq.JToken In psRespuesta("respuesta")("avisos")
                    ErrorParseado = ErrorParseado + "Aviso: " + Elemento.ToString() + Environment.NewLine
                Next
            Catch ex As NullReferenceException

            End Try

            Try
                For Each Elemento As Newtonsoft.Json.Linq.JToken In psRespuesta("respuesta")("advertencias")
                    ErrorParseado = ErrorParseado + "Advertencia: " + Elemento.ToString() + Environment.NewLine
                Next
            Catch ex As NullReferenceException

            End Try

            Return ErrorParseado
        Catch ex As Exception

        End Try
        ' Reached only when both blocks threw. The whole JSON follows "ERROR$", so the result
        ' still reads as a failure.
        ErrorParseado = "ERROR$" + psRespuesta.ToString

        Return ErrorParseado


    End Function

    ''' <summary>
    ''' Errores is checked first and the function returns at once, so an empty errores array gives
    ''' an empty string. When errores is missing, the exception leads to the second block, which
    ''' builds "OK$", then each notice followed by '|', then "PDF: " and the first pdf item. For
    ''' example, avisos ["a"] and pdf ["X"] give "OK$AVISO: a|PDF: X".
    ''' </summary>
    Public Function ParseValidacionJSON(ByVal psRespuesta As JObject) As String

        Dim ErrorParseado As String = ""
        Try
            If psRespuesta("respuesta")("errores").HasValues Then
                ErrorParseado = "ERROR$"
                For Each Elemento As Newtonsoft.Json.Linq.JToken In psRespuesta("respuesta")("errores")
                    ErrorParseado = ErrorParseado + "Error: " + Elemento.ToString() + Environment.NewLine
                Next
            End If
            Return ErrorParseado
        Catch ex As Exception

        End Try

        Try
            If psRespuesta("respuesta")("pdf").HasValues OrElse psRespuesta("respuesta")("avisos").HasValues Then
                ErrorParseado = "OK$"

                Try
                    For Each Elemento As Newtonsoft.Json.Linq.JToken In psRespuesta("respuesta")("avisos")
                        ErrorParseado = ErrorParseado + "AVISO: " + Elemento.ToString() + "|"
                    Next
                Catch ex As NullReferenceException

                End Try

                ' Any exception in this block, such as a missing pdf key or an empty pdf array, is
                ' swallowed, and the full JSON is returned after "ERROR$".
                ErrorParseado = ErrorParseado + "PDF: " + psRespuesta("respuesta")("pdf").Item(0).ToString

            End If
            Return ErrorParseado
        Catch ex As Exception

        End Try
        ErrorParseado = "ERROR$" + psRespuesta.ToString
        Return ErrorParseado
    End Function

    'Borra los ficheros de error en la validacion, para el caso de que no tengan errores, o que en otra pasada si se hayan corregido.
    Public Sub BorrarFicherosErrorValidacion(psFicheroValidar As String)
        ' For C:\d\m.111, this deletes C:\d\m.txt, C:\d\m.out and C:\d\VAL_m.pdf. File.Delete does
        ' nothing when a file is absent; any other failure is only logged, so clean-up never stops
        ' the caller.
        Try
            System.IO.File.Delete(Path.Combine(System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar) & ".txt"))
            System.IO.File.Delete(Path.Combine(System.IO.Path.GetDirectoryName(psFicheroValidar), System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar) & ".out"))
            System.IO.File.Delete(Path.Combine(System.IO.Path.GetDirectoryName(psFicheroValidar), "VAL_" & System.IO.Path.GetFileNameWithoutExtension(psFicheroValidar) & ".pdf"))
        Catch ex As Exception
            EscribirLog(ex.ToString)
        End Try


    End Sub
End Module
