' Checks a batch of NIF and name pairs against the VNifV2 web service and writes the results next
' to the input file. The first input line holds a certificate serial number or is empty, and each
' further line holds "NIF|Nombre". The output file, with extension .out, starts with the serial
' number of the certificate used, then lists "NIF|Nombre|Resultado" for each result. Any exception
' is logged by its message and ends the process with exit code -1.
Imports System.IO
Imports System.Text
Imports System.Web.Services.Protocols


Module VerificaNIF
    Public Sub Verificar(ByVal psFichero As String)

        Try
            ' Created only for its certificate lookup functions; it sends no request.
            Dim myWebClient = New SecureWebClient()
            Dim VNIF As wsVerificaNIF.VNifV2Service = New wsVerificaNIF.VNifV2Service
            Dim Cabecera As wsVerificaNIF.VNifV2EntContribuyente
            ' The upper bound is the line count minus 2, giving one slot per line after the first;
            ' e.g. 4 lines give bound 2 and three entries.
            Dim CabeceraArray(File.ReadAllLines(psFichero).Length() - 2) As wsVerificaNIF.VNifV2EntContribuyente
            Dim sLinea As String
            Dim sNumSerieCert As String = ""

            Dim objReader As New StreamReader(psFichero, System.Text.Encoding.Default)

            ' La primera línea contiene el número de serie del certificado
            sLinea = objReader.ReadLine()

            ' Si está vacía, el usuario selecciona el certificado
            If sLinea = "" Then
                VNIF.ClientCertificates.Add(myWebClient.ObtenerCertificado())
            Else
                VNIF.ClientCertificates.Add(myWebClient.ObtenerCertificadoBySN(sLinea))
            End If
            ' Records the serial of the certificate actually attached, including one chosen in the
            ' dialog, as the first output line.
            sNumSerieCert = VNIF.ClientCertificates.Item(0).GetSerialNumberString()

            ' Recorremos fichero original para extraer datos de contribuyentes
            Dim i As Integer = 0
            Do While objReader.Peek() > -1
                sLinea = objReader.ReadLine()
                Cabecera = New wsVerificaNIF.VNifV2EntContribuyente
                ' A line without "|" makes index 1 fail, and through the Catch this ends the
                ' process.
                Cabecera.Nif = sLinea.Split("|"c)(0)
                Cabecera.Nombre = sLinea.Split("|"c)(1)
                CabeceraArray.SetValue(Cabecera, i)
                i = i + 1
            Loop
            objReader.Close()

            Dim retorno As wsVerificaNIF.VNifV2SalContribuyente()
            retorno = VNIF.VNifV2(CabeceraArray)

            ' For example, "datos.txt" becomes "datos.out"; an existing file is overwritten.
            Dim sw As StreamWriter = New StreamWriter(IO.Path.ChangeExtension(psFichero, "out"), False, System.Text.Encoding.Default)
            sw.AutoFlush = True
            sw.WriteLine(sNumSerieCert)
            For Each item As wsVerificaNIF.VNifV2SalContribuyente In retorno
                sw.WriteLine(item.Nif & "|" & item.Nombre & "|" & item.Resultado)
            Next
            sw.Close()

        Catch exc As Exception
            Funciones.EscribirLog(exc.Message)
            Environment.Exit(-1)
        End Try

    End Sub

End Module
