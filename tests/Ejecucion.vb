Imports System.IO
Imports System.Text
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the built AEATCom.exe as the calling application does: with its arguments, in a working
''' folder of its own that holds C:/AEAT (and C:/AEAT/RATDOM), under Mono with MONO_IOMAP=all, with
''' the HOME that stubs/setup.sh filled with certificates, on the Xvfb display and without proxy
''' variables. The stand-in (stubs/AEATStub) must be running, as tests/run.sh leaves it.
''' </summary>
Public Class Ejecucion

    Public Shared ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Shared ReadOnly Trabajo As String = If(Environment.GetEnvironmentVariable("AEATCOM_STUB_DIR"), Path.Combine(Raiz, "stubs", ".work"))

    Private Shared ReadOnly Pantalla As String = If(Environment.GetEnvironmentVariable("DISPLAY"), ":99")

    Public ReadOnly Carpeta As String

    Public Sub New()
        Carpeta = Path.Combine(Path.GetTempPath(), "aeatcom-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Carpeta, "C:", "AEAT", "RATDOM"))
    End Sub

    ''' <summary>The serial number of the client certificate that setup.sh made for the NIF.</summary>
    Public Shared Function Serie(ByVal psNif As String) As String
        Return File.ReadAllText(Path.Combine(Trabajo, "certs", psNif & ".serial")).Trim()
    End Function

    ''' <summary>Writes a file in the working folder, its lines ended by CRLF, and returns its path.</summary>
    Public Function Fichero(ByVal psNombre As String, ByVal ParamArray psLineas As String()) As String
        Dim sRuta As String = Path.Combine(Carpeta, psNombre)
        File.WriteAllText(sRuta, String.Join(vbCrLf, psLineas) & vbCrLf, Encoding.GetEncoding("iso-8859-15"))
        Return sRuta
    End Function

    Public Function Leer(ByVal psNombre As String) As String
        Return File.ReadAllText(Path.Combine(Carpeta, psNombre))
    End Function

    Public Function Existe(ByVal psNombre As String) As Boolean
        Return File.Exists(Path.Combine(Carpeta, psNombre))
    End Function

    Public ReadOnly Property Log As String
        Get
            Return Leer(Path.Combine("C:", "AEAT", "AEATCom.log"))
        End Get
    End Property

    Public Function Ejecutar(ByVal ParamArray psArgumentos As String()) As Integer
        Return Ejecutar(psArgumentos, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Runs the program and returns its exit code as a signed byte (-3 comes back from Mono as 253).
    ''' When psTeclas is given, waits for a window whose title holds psVentana and types psTeclas there
    ''' (xdotool key names, separated by spaces).
    ''' </summary>
    Public Function Ejecutar(ByVal psArgumentos As String(), ByVal psVentana As String, ByVal psTeclas As String) As Integer
        Dim oInicio As New ProcessStartInfo("mono", """" & Path.Combine(Raiz, "src", "bin", Configuracion(), "net48", "AEATCom.exe") & """ " &
                                            String.Join(" ", psArgumentos.Select(Function(s) """" & s & """"))) With {
            .UseShellExecute = False, .WorkingDirectory = Carpeta}
        For Each sVariable As String In {"http_proxy", "https_proxy", "no_proxy", "HTTP_PROXY", "HTTPS_PROXY", "NO_PROXY"}
            oInicio.EnvironmentVariables.Remove(sVariable)
        Next
        oInicio.EnvironmentVariables("HOME") = Path.Combine(Trabajo, "client-home")
        oInicio.EnvironmentVariables("MONO_IOMAP") = "all"
        oInicio.EnvironmentVariables("HOMEDRIVE") = "C:"
        oInicio.EnvironmentVariables("DISPLAY") = Pantalla
        Using oProceso As Process = Process.Start(oInicio)
            If psTeclas IsNot Nothing Then
                Dim sVentana As String = Xdotool("search --sync --onlyvisible --name " & psVentana).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                If sVentana IsNot Nothing Then
                    Threading.Thread.Sleep(1000)
                    Xdotool("windowfocus " & sVentana & " sleep 0.5 key --delay 300 " & psTeclas)
                End If
            End If
            Dim bTerminado As Boolean = oProceso.WaitForExit(120000)
            If Not bTerminado Then oProceso.Kill()
            Assert.True(bTerminado, "AEATCom no terminó")
            Dim iCodigo As Integer = oProceso.ExitCode And &HFF
            Return If(iCodigo > 127, iCodigo - 256, iCodigo)
        End Using
    End Function

    Private Shared Function Configuracion() As String
        Return New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)).Parent.Name
    End Function

    Private Shared Function Xdotool(ByVal psOrden As String) As String
        Dim oInicio As New ProcessStartInfo("timeout", "60 xdotool " & psOrden) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        oInicio.EnvironmentVariables("DISPLAY") = Pantalla
        Using oProceso As Process = Process.Start(oInicio)
            Dim sSalida As String = oProceso.StandardOutput.ReadToEnd()
            oProceso.WaitForExit()
            Return sSalida
        End Using
    End Function

End Class
