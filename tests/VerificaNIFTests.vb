Imports System.IO
Imports Xunit

''' <summary>VNIF: the NIFs of the input file checked against the agency's VNifV2 service.</summary>
Public Class VerificaNIFTests

    <Fact>
    Public Sub CadaNIFSaleConElResultadoDelCensoEnElMismoOrden()
        Dim e As New Ejecucion
        Dim sSerie As String = Ejecucion.Serie("12345678Z")
        ' The first line is the certificate serial number, then NIF|name lines. A lowercase name
        ' with a trailing space comes back upper-cased and trimmed, with the census result as a
        ' third field.
        Dim sFichero As String = e.Fichero("nifs.in", sSerie, "12345678Z|garcia lopez juan ", "11111112L|NADIE", "87654321X|MARTINEZ RUIZ ANA")
        Assert.Equal(0, e.Ejecutar("VNIF", sFichero))
        Assert.Equal({sSerie, "12345678Z|GARCIA LOPEZ JUAN|IDENTIFICADO", "11111112L|NADIE|NO IDENTIFICADO", "87654321X|MARTINEZ RUIZ ANA|IDENTIFICADO"},
                     File.ReadAllLines(Path.Combine(e.Carpeta, "nifs.out")))
    End Sub

    <Fact>
    Public Sub UnNumeroDeSerieSinCertificadoTerminaConMenos2()
        Dim e As New Ejecucion
        ' A serial number that matches no certificate gives -2 and writes no output.
        Assert.Equal(-2, e.Ejecutar("VNIF", e.Fichero("nifs.in", "0123456789ABCDEF", "12345678Z|GARCIA LOPEZ JUAN")))
        Assert.False(e.Existe("nifs.out"))
    End Sub

    <Fact>
    Public Sub UnaLineaSinSeparadorTerminaConMenos1SinResultado()
        Dim e As New Ejecucion
        ' One line without '|' fails the whole run with -1, with no output even for the valid
        ' lines before it.
        Assert.Equal(-1, e.Ejecutar("VNIF", e.Fichero("nifs.in", Ejecucion.Serie("12345678Z"), "12345678Z|GARCIA LOPEZ JUAN", "87654321X")))
        Assert.False(e.Existe("nifs.out"))
    End Sub

End Class
