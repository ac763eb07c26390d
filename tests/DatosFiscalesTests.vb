Imports Xunit

''' <summary>DFREF, DFCERT and DFSOC: the tax data file (.dfp) or the agency's refusal (.txt).</summary>
Public Class DatosFiscalesTests

    <Theory>
    <InlineData(2023)>
    <InlineData(2024)>
    Public Sub PorReferenciaCorrectaGuardaLosDatos(ByVal piEjercicio As Integer)
        Dim e As New Ejecucion
        ' The expected start is the stub's DatosFiscales header: for 2023 it is "0DDFF" & 2023 &
        ' "12345678Z" (already nine characters, so no padding), then the name from the stub's
        ' register, padded to 40.
        Assert.Equal(0, e.Ejecutar("DFREF", piEjercicio.ToString(), "K7M2P9", "12345678Z", "GARCIA", e.Carpeta, "TEST"))
        Assert.StartsWith("0DDFF" & piEjercicio & "12345678ZGARCIA LOPEZ JUAN", e.Leer("12345678Z.dfp"))
    End Sub

    <Theory>
    <InlineData(2023)>
    <InlineData(2024)>
    Public Sub PorReferenciaErroneaGuardaElRechazo(ByVal piEjercicio As Integer)
        Dim e As New Ejecucion
        ' A reference whose hash does not match makes the stub answer REF01 with its message; the
        ' assertions require "code - message" in the NIF's .txt, exit -1 and no .dfp.
        Assert.Equal(-1, e.Ejecutar("DFREF", piEjercicio.ToString(), "R4T8W1", "12345678Z", "GARCIA", e.Carpeta, "TEST"))
        Assert.Equal("REF01 - La referencia no corresponde al NIF 12345678Z", e.Leer("12345678Z.txt").TrimEnd())
        Assert.False(e.Existe("12345678Z.dfp"))
    End Sub

    <Fact>
    Public Sub PorCertificadoDelAsesorGuardaLosDatosDelContribuyente()
        Dim e As New Ejecucion
        ' 12345678Z is the advisor whose certificate is used and 87654321X the taxpayer, and the
        ' file is named after the taxpayer.
        Assert.Equal(0, e.Ejecutar("DFCERT", "2023", "12345678Z", "87654321X", "MARTINEZ", e.Carpeta))
        Assert.StartsWith("0DDFF202387654321XMARTINEZ RUIZ ANA", e.Leer("87654321X.dfp"))
    End Sub

    <Fact>
    Public Sub PorCertificado2014GuardaElContenidoDeFIC()
        Dim e As New Ejecucion
        ' For 2014 the stub's DescargarDatos2013 wraps the record in FIC tags inside HTML and
        ' accepts the surnames only as a prefix of the registered name; the saved file must hold
        ' just what lies between the tags.
        Assert.Equal(0, e.Ejecutar("DFCERT", "2014", "87654321X", "87654321X", "MARTINEZ RUIZ", e.Carpeta))
        Dim sDatos As String = e.Leer("87654321X.dfp")
        Assert.StartsWith("0DDFF201487654321X", sDatos)
        Assert.DoesNotContain("FIC>", sDatos)
    End Sub

    <Fact>
    Public Sub PorCertificadoSinDatosGuardaElRechazo()
        Dim e As New Ejecucion
        ' 11111112L is not in the stub's register, so the answer is the "No constan datos
        ' fiscales" page, which ends up as the rejection file.
        Assert.Equal(-1, e.Ejecutar("DFCERT", "2023", "12345678Z", "11111112L", "NADIE", e.Carpeta))
        Assert.Contains("para el NIF 11111112L", e.Leer("11111112L.txt"))
    End Sub

    <Fact>
    Public Sub PorCertificadoSinCertificadoDelAsesorTerminaConMenos1()
        Dim e As New Ejecucion
        ' No certificate is found for the advisor 11111111H, so the run ends at -1 with that
        ' message in the log and nothing is saved for the taxpayer.
        Assert.Equal(-1, e.Ejecutar("DFCERT", "2023", "11111111H", "87654321X", "MARTINEZ", e.Carpeta))
        Assert.Contains("No se ha encontrado ningún certificado válido para el NIF/CIF: 11111111H", e.Log)
        Assert.False(e.Existe("87654321X.dfp"))
    End Sub

    <Fact>
    Public Sub SociedadGuardaSusDatosOElRechazo()
        Dim e As New Ejecucion
        ' Companies get the 0DFIS marker; an unknown company on the same Ejecucion then gives -1
        ' and a .txt instead.
        Assert.Equal(0, e.Ejecutar("DFSOC", "2022", "12345678Z", "B12345674", e.Carpeta))
        Assert.StartsWith("0DFIS2022B12345674SOCIEDAD EJEMPLO SL", e.Leer("B12345674.dfp"))
        Assert.Equal(-1, e.Ejecutar("DFSOC", "2022", "12345678Z", "B00000000", e.Carpeta))
        Assert.Contains("para el NIF B00000000", e.Leer("B00000000.txt"))
    End Sub

End Class
