Imports System.IO
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Module PreLotes
    Private msNSerieCertPresentador As String
    ''' <summary>
    ''' Procesa el fichero que se le pasa y lanza la presentación de los modelos que contiene
    ''' </summary>
    ''' <param name="psFichero">fichero a procesar</param>
    Public Sub Procesar(ByVal psFichero As String, ByVal psServidores As String)
        Try
            ' With True, the reader takes the encoding from the file's byte order mark when there
            ' is one.
            Dim loStream As System.IO.StreamReader = New IO.StreamReader(psFichero, True)

            'Para cada modelo, se ejecuta el aplicativo con los datos corespondientes
            Dim lsNIFPresentador As String = loStream.ReadLine()
            Dim loResultadoConfirmacion As DialogResult

            Dim ofrmConfirmPresentacionLotes As New ConfirmPresentacionLotes
            ofrmConfirmPresentacionLotes.Preproduccion = psServidores = "TEST"
            ofrmConfirmPresentacionLotes.PresentadorNIF = lsNIFPresentador
            loResultadoConfirmacion = ofrmConfirmPresentacionLotes.ShowDialog()

            If loResultadoConfirmacion = DialogResult.OK Then
                ' The batch is confirmed once, so the per-model dialog in Presentar is skipped for
                ' every line.
                gbSaltarConfirmPresentacion = True
                ' Buscar certificado del presentador
                Dim loCert As New SecureWebClient

                ' El serie se va a utilizar para todos los modelos de esta sesión
                msNSerieCertPresentador = loCert.ObtenerCertificado(lsNIFPresentador).GetSerialNumberString

                ' Preparar objeto POST y firmar
                Dim lsLine As String = ""
                Do Until loStream.EndOfStream
                    lsLine = loStream.ReadLine()
                    Dim larrLine() As String = lsLine.Split(";")

                    ' The ";" fields 1 to 4 are year, parameter file, file to send and server;
                    ' field 0 is not used.
                    Modelos2021.Presentar(CInt(larrLine(1)), larrLine(2), larrLine(3), larrLine(4), msNSerieCertPresentador)

                Loop
                loStream.Close()
            Else
                EscribirLog("ERROR: Se canceló la confirmación de presentación masiva inicial")
                Environment.Exit(-3)    'Cancelado por el usuario
            End If

        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

    End Sub

End Module
