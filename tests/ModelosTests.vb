Imports Xunit

''' <summary>VALnnn, PREnnn and PRELOTES: validation and filing of self-assessment models.</summary>
Public Class ModelosTests

    ''' <summary>A model file as the agency's rule here wants it: "&lt;T" + model + "0" + year + period.</summary>
    Private Shared Function Declaracion(ByVal psModelo As String, ByVal psPeriodo As String) As String
        ' The opening and closing tags are "T", the model, "0", the year, the period and "0000".
        ' Inside them come an AUX block of ten spaces, then a NIF and a name. The tag prefix is
        ' what the program compares against the expected model, year and period.
        Return "<T" & psModelo & "02024" & psPeriodo & "0000><AUX>" & Space(10) & "</AUX>12345678ZGARCIA LOPEZ JUAN</T" & psModelo & "02024" & psPeriodo & "0000>"
    End Function

    Private Shared Function Parametros(ByVal e As Ejecucion, ByVal psModelo As String, ByVal psFirmante As String) As String
        ' Lines: model, year, period 1T, signer NIF, taxpayer NIF, name, and an empty last line.
        ' psFirmante decides which certificate must sign.
        Return e.Fichero("p" & psModelo & ".par", psModelo, "2024", "1T", psFirmante, "87654321X", "MARTINEZ RUIZ ANA", "")
    End Function

    ''' <summary>Files a model 303 for 1T signed by psFirmante; psTeclas answers the confirmation.</summary>
    Private Shared Function Presentar303(ByVal e As Ejecucion, ByVal psFirmante As String, ByVal psPeriodoFichero As String, ByVal psTeclas As String) As Integer
        ' psPeriodoFichero only changes the period inside the model file, so a test can make it
        ' disagree with the 1T in the parameters.
        Return e.Ejecutar({"PRE303", "2024", Parametros(e, "303", psFirmante), e.Fichero("m303.mod", Declaracion("303", psPeriodoFichero)), "TEST"}, "Confirmar", psTeclas)
    End Function

    <Theory>
    <InlineData("VAL303", "1T")>
    <InlineData("VAL714", Nothing)>
    <InlineData("VAL200", Nothing)>
    Public Sub ValidarUnFicheroCorrectoGuardaElJustificante(ByVal psAccion As String, ByVal psPeriodo As String)
        Dim e As New Ejecucion
        ' The model is the action without "VAL". Models tested without a period (714, 200) get
        ' "0A" in the file and no period argument.
        Dim sFichero As String = e.Fichero("m.mod", Declaracion(psAccion.Substring(3), If(psPeriodo, "0A")))
        Dim lArgumentos As New List(Of String) From {psAccion, "2024"}
        ' Argument order: action, year, period only when given, file, validation flag.
        If psPeriodo IsNot Nothing Then lArgumentos.Add(psPeriodo)
        lArgumentos.AddRange({sFichero, "True"})
        Assert.Equal(0, e.Ejecutar(lArgumentos.ToArray()))
        Assert.StartsWith("%PDF", e.Leer("VAL_m.pdf"))
        ' On success no .txt named after the data file may exist.
        Assert.False(e.Existe("m.txt"))
    End Sub

    <Fact>
    Public Sub ValidarUnFicheroDeOtroModeloGuardaElError()
        Dim e As New Ejecucion
        ' A model 111 file checked as 303 gives -1, and the message names the prefix the file
        ' should start with.
        Assert.Equal(-1, e.Ejecutar("VAL303", "2024", "1T", e.Fichero("m.mod", Declaracion("111", "1T")), "True"))
        Assert.Contains("Error: El fichero no corresponde al modelo 303, ejercicio 2024 y periodo 1T: debe empezar por <T303020241T", e.Leer("m.txt"))
        Assert.False(e.Existe("VAL_m.pdf"))
    End Sub

    <Fact>
    Public Sub ValidarSinValidacionTerminaConMenos2ConAviso()
        Dim e As New Ejecucion
        ' With validation off, the mismatched file still yields a PDF. The run exits -2 and leaves
        ' a warning. In contrast, VALINF without validation exits 0 and leaves no .txt.
        Assert.Equal(-2, e.Ejecutar("VAL303", "2024", "1T", e.Fichero("m.mod", Declaracion("111", "1T")), "False"))
        Assert.StartsWith("%PDF", e.Leer("VAL_m.pdf"))
        Assert.StartsWith("AVISO: La declaracion no se ha validado", e.Leer("m.txt"))
    End Sub

    <Fact>
    Public Sub PresentarAceptadoGuardaLaRespuestaYElJustificante()
        Dim e As New Ejecucion
        Assert.Equal(0, Presentar303(e, "12345678Z", "1T", "space Tab space"))
        Dim sCampos As String() = e.Leer("m303.out").Split("|"c)
        ' Self-assessment answers have six fields. The query address sits in field 5 and differs
        ' from the informative-return one only in its ORIGEN value.
        Assert.Equal(6, sCampos.Length)
        Assert.Equal("https://prewww2.aeat.es/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.VisualizaSc?COMPLETA=SI&ORIGEN=E&CSV=" & sCampos(0), sCampos(5))
        Dim sPdf As String = e.Leer("PRE_m303.pdf")
        Assert.Contains("Presentacion modelo 303", sPdf)
        Assert.Contains("Firmante: 12345678Z Asesoria Ejemplo, SL", sPdf)
    End Sub

    <Fact>
    Public Sub PresentarCanceladoTerminaConMenos3()
        Dim e As New Ejecucion
        Assert.Equal(-3, Presentar303(e, "12345678Z", "1T", "Tab space"))
        Assert.False(e.Existe("m303.out"))
    End Sub

    <Fact>
    Public Sub PresentarSinCertificadoDelFirmanteTerminaConMenos2()
        Dim e As New Ejecucion
        ' No certificate in HOME matches this signer, so the run ends with -2 before any dialog
        ' and sends no keys.
        Assert.Equal(-2, Presentar303(e, "11111111H", "1T", Nothing))
        Assert.False(e.Existe("m303.out"))
    End Sub

    <Fact>
    Public Sub PresentarUnFicheroErroneoGuardaLosErrores()
        Dim e As New Ejecucion
        ' The file says 2T while the parameters say 1T. The run gives -1 even though keys are
        ' sent, and the message quotes the parameters' period.
        Assert.Equal(-1, Presentar303(e, "12345678Z", "2T", "space Tab space"))
        Assert.Contains("Error: El fichero no corresponde al modelo 303, ejercicio 2024 y periodo 1T", e.Leer("m303.txt"))
        Assert.False(e.Existe("m303.out"))
    End Sub

    <Fact>
    Public Sub PresentarLoteAceptadoPresentaCadaModeloConElCertificadoDelPresentador()
        Dim e As New Ejecucion
        ' First line: presenter NIF. Then one line per filing: order number; year; parameter file;
        ' model file; environment, separated by semicolons.
        Dim sLote As String = e.Fichero("lote.txt", "12345678Z",
            "1;2024;" & Parametros(e, "303", "87654321X") & ";" & e.Fichero("m303.mod", Declaracion("303", "1T")) & ";TEST",
            "2;2024;" & Parametros(e, "111", "87654321X") & ";" & e.Fichero("m111.mod", Declaracion("111", "1T")) & ";TEST")
        Assert.Equal(0, e.Ejecutar({"PRELOTES", sLote, "TEST"}, "Confirmar", "space Tab space"))
        For Each sModelo As String In {"303", "111"}
            ' Each model of the lot gets its own answer file and receipt. The receipt's signer is
            ' the NIF from that model's parameters.
            Assert.Equal(6, e.Leer("m" & sModelo & ".out").Split("|"c).Length)
            Assert.Contains("Firmante: 87654321X 87654321X MARTINEZ RUIZ ANA", e.Leer("PRE_m" & sModelo & ".pdf"))
        Next
        ' Only the log after "Certificado seleccionado" is searched. There it must show the
        ' presenter's certificate from the lot's first line, not the signers'.
        Assert.Contains("Certificado encontrado: CN=12345678Z", e.Log.Substring(e.Log.IndexOf("Certificado seleccionado")))
    End Sub

    <Fact>
    Public Sub PresentarLoteCanceladoNoPresentaNada()
        Dim e As New Ejecucion
        Dim sLote As String = e.Fichero("lote.txt", "12345678Z", "1;2024;" & Parametros(e, "303", "12345678Z") & ";" & e.Fichero("m303.mod", Declaracion("303", "1T")) & ";TEST")
        ' One confirmation covers the whole lot; cancelling it files nothing.
        Assert.Equal(-3, e.Ejecutar({"PRELOTES", sLote, "TEST"}, "Confirmar", "Tab space"))
        Assert.False(e.Existe("m303.out"))
    End Sub

End Class
