Imports Xunit

''' <summary>Principal.Main rejects a start without a usable action with exit -9.</summary>
Public Class ArranqueTests

    <Fact>
    Public Sub SinAccionTerminaConMenos9YLoAnota()
        Dim e As New Ejecucion
        Assert.Equal(-9, e.Ejecutar())
        Assert.Contains("Arranque fallido. Faltan parámetros", e.Log)
    End Sub

    <Fact>
    Public Sub AccionDesconocidaTerminaConMenos9()
        Dim e As New Ejecucion
        Assert.Equal(-9, e.Ejecutar("NOEXISTE"))
        Assert.Contains("No se especificó ninguna acción reconocida", e.Log)
    End Sub

    <Fact>
    Public Sub AccionConParametrosDeMasOMenosTerminaConMenos9()
        Dim e As New Ejecucion
        ' DFREF gets only a year, a reference and a NIF here, while the passing DFREF call in
        ' DatosFiscalesTests gives six values after the action, so this count is wrong for the
        ' action.
        Assert.Equal(-9, e.Ejecutar("DFREF", "2023", "K7M2P9", "12345678Z"))
        Assert.Contains("DFRef - Arranque fallido. Parámetros incorrectos", e.Log)
    End Sub

    <Fact>
    Public Sub AccionSinTodosSusArgumentosTerminaConMenos9SinBorrarNada()
        Dim e As New Ejecucion
        Assert.Equal(-9, e.Ejecutar("VNIF"))
        Assert.Contains("VNIF - Arranque fallido", e.Log)
        ' A second start on the same Ejecucion, this time an action given no arguments at all.
        Assert.Equal(-9, e.Ejecutar("PRE303"))
        ' m.txt stands for the result of an earlier run; the VAL303 start below lacks arguments,
        ' and the test requires that rejecting it leaves this file in the folder.
        e.Fichero("m.txt", "errores de la validación anterior")
        Assert.Equal(-9, e.Ejecutar("VAL303", "2024", "1T", IO.Path.Combine(e.Carpeta, "m.mod")))
        Assert.True(e.Existe("m.txt"))
    End Sub

End Class
