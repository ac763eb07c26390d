Imports System.IO
Imports Xunit

''' <summary>RATDOM: whether the taxpayer's tax address is confirmed.</summary>
Public Class RatificacionTests

    ''' <summary>
    ''' Used as a path relative to the working folder: "https:" and each segment become folders, and
    ''' the last segment, query included, becomes the file name.
    ''' </summary>
    Private Const Navegador As String = "https:/prewww1.aeat.es/wlpl/TOAG-JDIT/RatIdentificacion?COD_SERVICIO=MDAPL"

    ''' <summary>
    ''' Puts a stand-in browser where Mono starts the TEST confirmation page's address from: it
    ''' records the path it was started as, which spells the address, in navegador.log.
    ''' </summary>
    Private Shared Sub PonerNavegador(ByVal e As Ejecucion)
        Dim sRuta As String = Path.Combine(e.Carpeta, Navegador)
        Directory.CreateDirectory(Path.GetDirectoryName(sRuta))
        ' The script writes the path it was started as ($0) into navegador.log, in whatever folder
        ' it runs from.
        File.WriteAllText(sRuta, "#!/bin/sh" & vbLf & "echo ""$0"" > navegador.log" & vbLf)
        ' Without the execute bit the script could not be started.
        Process.Start("chmod", "+x """ & sRuta & """").WaitForExit()
    End Sub

    Private Shared Function Navegado(ByVal e As Ejecucion) As String
        ' Polls up to 20 times at 250 ms, about 5 seconds, since the page may open after the
        ' program has exited. Nothing means no launch was seen.
        For i As Integer = 1 To 20
            If e.Existe("navegador.log") Then Return e.Leer("navegador.log").Trim()
            Threading.Thread.Sleep(250)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub DomicilioRatificadoTerminaConCero()
        Dim e As New Ejecucion
        ' A confirmed address gives 0 without any dialog, so no keys are sent even though the
        ' warning flag is "True".
        Assert.Equal(0, e.Ejecutar("RATDOM", "2024", "12345678Z", "12345678Z", "GARCIA LOPEZ JUAN", "TEST", "True"))
        Assert.Contains("DOMICILIO RATIFICADO", e.Log)
    End Sub

    <Fact>
    Public Sub NoRatificadoSinAvisoGuardaLaNota()
        Dim e As New Ejecucion
        ' An unconfirmed address gives -4. With the warning off, a note is left in C:/AEAT/RATDOM,
        ' named after the checked NIF.
        Assert.Equal(-4, e.Ejecutar("RATDOM", "2024", "12345678Z", "87654321X", "MARTINEZ RUIZ ANA", "TEST", "False"))
        Assert.Equal("DOMICILIO NO RATIFICADO. NO se carga Servicio de ratificación de domicilios en navegador", e.Leer("C:/AEAT/RATDOM/87654321X.txt").Trim())
    End Sub

    <Fact>
    Public Sub NoRatificadoConAvisoAceptadoAbreLaPaginaDePreproduccion()
        Dim e As New Ejecucion
        PonerNavegador(e)
        ' Return accepts the Aviso window. The recorded path ends with the page address, which
        ' shows the program tried to open it.
        Assert.Equal(-4, e.Ejecutar({"RATDOM", "2024", "12345678Z", "87654321X", "MARTINEZ RUIZ ANA", "TEST", "True"}, "Aviso", "Return"))
        Assert.EndsWith("/https://prewww1.aeat.es/wlpl/TOAG-JDIT/RatIdentificacion?COD_SERVICIO=MDAPL", Navegado(e))
        Assert.StartsWith("DOMICILIO NO RATIFICADO. Cargando", e.Leer("C:/AEAT/RATDOM/87654321X.txt"))
    End Sub

    <Fact>
    Public Sub NoRatificadoConAvisoCanceladoNoAbreNada()
        Dim e As New Ejecucion
        PonerNavegador(e)
        ' "Tab Return" picks the other button. The exit code is still -4, but nothing is launched
        ' within the polling time.
        Assert.Equal(-4, e.Ejecutar({"RATDOM", "2024", "12345678Z", "87654321X", "MARTINEZ RUIZ ANA", "TEST", "True"}, "Aviso", "Tab Return"))
        Assert.Null(Navegado(e))
    End Sub

    <Fact>
    Public Sub NIFFueraDelCensoGuardaElRechazo()
        Dim e As New Ejecucion
        ' A NIF missing from the census gives -5, and its file holds the service's code and
        ' message.
        Assert.Equal(-5, e.Ejecutar("RATDOM", "2024", "12345678Z", "11111112L", "NADIE", "TEST", "False"))
        Assert.Equal("RAT01-El NIF 11111112L no consta en el censo", e.Leer("C:/AEAT/RATDOM/11111112L.txt").Trim())
    End Sub

    <Fact>
    Public Sub AvisoQueNoEsBooleanoTerminaConMenos9()
        Dim e As New Ejecucion
        ' "S" cannot be parsed as a Boolean, so the run ends with -9 and the exception is logged.
        Assert.Equal(-9, e.Ejecutar("RATDOM", "2024", "12345678Z", "87654321X", "MARTINEZ RUIZ ANA", "TEST", "S"))
        Assert.Contains("System.FormatException", e.Log)
    End Sub

End Class
