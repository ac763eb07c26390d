Imports Xunit

''' <summary>
''' VALINF and PRETGVI with a model 190 file: a type-1 record (declarant) and type-2 records (people
''' declared), 500 characters each.
''' </summary>
Public Class InformativasTests

    ''' <summary>
    ''' Joins type, model, the year and the NIFs, then right-pads with '0' to 500 characters. A
    ''' type-1 record has no declared NIF, so 1 + 3 + 4 + 9 = 17 characters are followed by 483
    ''' zeros. PadRight never cuts, so a longer input would stay longer than 500.
    ''' </summary>
    Private Shared Function Registro(ByVal psTipo As String, ByVal psModelo As String, ByVal psDeclarante As String, Optional ByVal psDeclarado As String = "") As String
        Return (psTipo & psModelo & "2024" & psDeclarante & psDeclarado).PadRight(500, "0"c)
    End Function

    ''' <summary>
    ''' Every type-2 record here carries the same declarant NIF as the type-1 record. The last one
    ''' also declares that same NIF, and the file is still expected to validate.
    ''' </summary>
    Private Shared ReadOnly Correcto As String() = {Registro("1", "190", "12345678Z"), Registro("2", "190", "12345678Z", "87654321X"), Registro("2", "190", "12345678Z", "12345678Z")}
    ''' <summary>
    ''' Matches Correcto except the third record, whose declarant NIF differs from the type-1
    ''' record's; the tests expect the program to report it as record 3.
    ''' </summary>
    Private Shared ReadOnly ConRegistroErroneo As String() = {Registro("1", "190", "12345678Z"), Registro("2", "190", "12345678Z", "87654321X"), Registro("2", "190", "87654321X", "12345678Z")}

    ''' <summary>
    ''' Writes the parameter file (model, year, period 0A, two NIFs, name) and the data file, runs
    ''' PRETGVI in TEST and answers the window titled Confirmar with psTeclas. Nothing sends no
    ''' keys, for runs expected to stop before that dialog.
    ''' </summary>
    Private Shared Function Presentar(ByVal e As Ejecucion, ByVal psRegistros As String(), ByVal psTeclas As String) As Integer
        Dim sParametros As String = e.Fichero("m190.par", "190", "2024", "0A", "12345678Z", "12345678Z", "GARCIA LOPEZ JUAN")
        Return e.Ejecutar({"PRETGVI", sParametros, e.Fichero("m190.190", psRegistros), "TEST"}, "Confirmar", psTeclas)
    End Function

    <Fact>
    Public Sub ValidarUnFicheroCorrectoGuardaElJustificante()
        Dim e As New Ejecucion
        ' The trailing "True" asks for validation. Exit 0 and a PDF whose text counts all three
        ' records.
        Assert.Equal(0, e.Ejecutar("VALINF", "2024", e.Fichero("m190.190", Correcto), "190", "True"))
        Dim sPdf As String = e.Leer("VAL_m190.pdf")
        Assert.StartsWith("%PDF", sPdf)
        Assert.Contains("Registros: 3", sPdf)
    End Sub

    <Fact>
    Public Sub ValidarUnRegistroErroneoLoListaSalvoSinValidacion()
        Dim e As New Ejecucion
        Dim sFichero As String = e.Fichero("m190.190", ConRegistroErroneo)
        ' With validation, the bad record gives -1, an error list in a .txt named after the data
        ' file, and no PDF. With "False" the same file gives 0 and the PDF, and no .txt is left.
        Assert.Equal(-1, e.Ejecutar("VALINF", "2024", sFichero, "190", "True"))
        Assert.Equal("Registro 3: el NIF del declarante no es 12345678Z", e.Leer("m190.txt").Trim())
        Assert.False(e.Existe("VAL_m190.pdf"))
        Assert.Equal(0, e.Ejecutar("VALINF", "2024", sFichero, "190", "False"))
        Assert.True(e.Existe("VAL_m190.pdf"))
        Assert.False(e.Existe("m190.txt"))
    End Sub

    <Fact>
    Public Sub ValidarUnDeclaranteErroneoGuardaLosErroresNumerados()
        Dim e As New Ejecucion
        ' Errors are numbered by record position: the model-180 type-1 record is record 1.
        Assert.Equal(-1, e.Ejecutar("VALINF", "2024", e.Fichero("m190.190", Registro("1", "180", "12345678Z"), Correcto(1)), "190", "True"))
        Assert.Equal("Registro 1: se esperaba tipo 1, modelo 190 y ejercicio 2024", e.Leer("m190.txt").Trim())
    End Sub

    <Fact>
    Public Sub PresentarAceptadoGuardaCSVYJustificante()
        Dim e As New Ejecucion
        ' The tests expect this key sequence to confirm, while "Tab space" cancels with -3.
        Assert.Equal(0, Presentar(e, Correcto, "space Tab space"))
        ' The answer holds four '|'-separated fields: 0 is the CSV code, 2 the record count, and 3
        ' a query address that ends with that CSV code.
        Dim sCampos As String() = e.Leer("m190.out").Split("|"c)
        Assert.Equal(4, sCampos.Length)
        Assert.Equal("3", sCampos(2))
        Assert.Equal("https://prewww2.aeat.es/wlpl/inwinvoc/es.aeat.dit.adu.eeca.catalogo.VisualizaSc?COMPLETA=SI&ORIGEN=C&CSV=" & sCampos(0), sCampos(3))
        Dim sPdf As String = e.Leer("PRE_m190.pdf")
        Assert.Contains("CSV: " & sCampos(0), sPdf)
        Assert.Contains("Firmante: 12345678Z Asesoria Ejemplo, SL", sPdf)
        Assert.False(e.Existe("m190.txt"))
    End Sub

    <Fact>
    Public Sub PresentarMasDe40000RegistrosPideDosBloques()
        Dim e As New Ejecucion
        Dim lRegistros As New List(Of String) From {Correcto(0)}
        ' One type-1 plus 40001 type-2 records makes 40002, above 40000; the reported count is
        ' still the whole total, not a per-block one.
        lRegistros.AddRange(Enumerable.Repeat(Correcto(1), 40001))
        Assert.Equal(0, Presentar(e, lRegistros.ToArray(), "space Tab space"))
        Assert.Equal("40002", e.Leer("m190.out").Split("|"c)(2))
    End Sub

    <Fact>
    Public Sub PresentarConRegistroRechazadoGuardaLosErrores()
        Dim e As New Ejecucion
        ' No keys are sent because rejection is expected before the confirmation window.
        Assert.Equal(-1, Presentar(e, ConRegistroErroneo, Nothing))
        Assert.Equal("Registro 3: el NIF del declarante no es 12345678Z", e.Leer("m190.txt").Trim())
        Assert.False(e.Existe("m190.out"))
    End Sub

    <Fact>
    Public Sub PresentarConDeclaradoFueraDelCensoGuardaAvisosYPresenta()
        Dim e As New Ejecucion
        ' A declared NIF missing from the census only produces a warning line in the .txt; filing
        ' still goes ahead and the .out is written.
        Assert.Equal(0, Presentar(e, {Registro("1", "190", "12345678Z"), Registro("2", "190", "12345678Z", "11111112L")}, "space Tab space"))
        Assert.Equal("Registro 2: el NIF declarado 11111112L no consta en el censo", e.Leer("m190.txt").Trim())
        Assert.True(e.Existe("m190.out"))
    End Sub

    <Fact>
    Public Sub PresentarCanceladoTerminaConMenos3SinPresentar()
        Dim e As New Ejecucion
        ' Cancelling exits with -3, and neither the answer nor the receipt is written.
        Assert.Equal(-3, Presentar(e, Correcto, "Tab space"))
        Assert.False(e.Existe("m190.out"))
        Assert.False(e.Existe("PRE_m190.pdf"))
    End Sub

    <Fact>
    Public Sub PresentarTipo1DeOtroModeloGuardaCodigoYMensaje()
        Dim e As New Ejecucion
        ' When filing, the error text starts with a code ("1 - "), unlike the plain "Registro n:"
        ' lines that VALINF writes.
        Assert.Equal(-1, Presentar(e, {Registro("1", "180", "12345678Z"), Registro("2", "190", "12345678Z", "87654321X")}, Nothing))
        Assert.StartsWith("1 - Registro de tipo 1 no admitido: se esperaba tipo 1, modelo 190", e.Leer("m190.txt"))
    End Sub

End Class
