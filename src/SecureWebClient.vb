' Sends WebClient requests that each carry one client certificate from the current user's personal
' store. Callers set NumSerieCertificado or NIFCIF before sending; GetWebRequest then looks the
' certificate up by serial number when one is set, and by subject name otherwise. The lookup
' functions are public, so other code can use them without sending through this client. If no
' certificate is found or the user cancels a selection dialog, the process ends: exit code -1 when
' nothing matches the NIF/CIF, -2 for a cancelled dialog or an unknown serial number.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates


Public Class SecureWebClient
    Inherits WebClient

    ''' <summary>
    ''' Write-only settings, read only in GetWebRequest.
    ''' </summary>
    Private msNIFCIF As String
    Private msNumSerieCert As String

    WriteOnly Property NIFCIF() As String
        Set(ByVal value As String)
            msNIFCIF = value
        End Set
    End Property

    WriteOnly Property NumSerieCertificado() As String
        Set(ByVal value As String)
            msNumSerieCert = value
        End Set
    End Property

    ''' <summary>
    ''' Sets TLS 1.2 process-wide, as RemotePost's constructor does.
    ''' </summary>
    Public Sub New()
        ' Asignamos TLS 1.2
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' WebClient calls this for every request, so the store is searched, and a dialog may appear,
    ''' on each request.
    ''' </summary>
    Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
        Dim httpWebRequest As HttpWebRequest = CType(MyBase.GetWebRequest(address), HttpWebRequest)
        'Add the client certificate to the request.
        If msNumSerieCert <> "" Then
            httpWebRequest.ClientCertificates.Add(ObtenerCertificadoBySN(msNumSerieCert))
        Else
            httpWebRequest.ClientCertificates.Add(ObtenerCertificado(msNIFCIF))
        End If
        Return httpWebRequest
    End Function


    ''' <summary>
    ''' Shows a Windows dialog over all certificates in the store; used when no serial number is
    ''' known.
    ''' </summary>
    Public Function ObtenerCertificado() As X509Certificate
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        Dim oCert As X509Certificate2 = New X509Certificate2()
        Dim sLeyenda = "Seleccione el certificado"
        Dim collection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(store.Certificates, "Seguridad de Windows", sLeyenda, X509SelectionFlag.SingleSelection)

        If (collection.Count > 0) Then
            oCert = collection.Item(0)
            Funciones.EscribirLog("Certificado seleccionado: " & oCert.Subject)
        Else
            Funciones.EscribirLog("Se canceló la selección de certificado.")
            Funciones.EscribirLog("Llamada devuelve error -2")
            Environment.Exit(-2)
        End If
        Return oCert
    End Function

    Public Function ObtenerCertificado(ByVal psNIFCIF As String) As X509Certificate
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        Dim oCert As X509Certificate2 = New X509Certificate2()
        ' The subject-name search matches any subject containing the text, and validOnly False
        ' also returns expired or untrusted certificates, so one NIF can yield several matches.
        Dim collection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySubjectName, psNIFCIF, False)
        If (collection.Count = 0) Then
            Funciones.EscribirLog("ERROR: No se ha encontrado ningún certificado válido para el NIF/CIF: " & psNIFCIF)
            Environment.Exit(-1)
        End If
        Funciones.EscribirLog("Certificados encontrados: " & collection.Count)
        For Each x509Certificate2 As X509Certificate2 In collection
            Funciones.EscribirLog("Certificado encontrado: " & x509Certificate2.Subject & "-" & x509Certificate2.SerialNumber)
        Next
        ' With several matches the user picks one; a single match is used directly.
        If collection.Count > 1 Then
            Dim sLeyenda = "Se encontraron varios certificados para el NIF " & psNIFCIF & ". Seleccione el correspondiente a la persona física."
            Dim coll As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(collection, "Seguridad de Windows", sLeyenda, X509SelectionFlag.SingleSelection)
            If (coll.Count > 0) Then
                oCert = coll.Item(0)
            Else
                Funciones.EscribirLog("Se canceló la selección de certificado.")
                Funciones.EscribirLog("Llamada devuelve error -2")
                Environment.Exit(-2)
            End If
        Else
            oCert = collection.Item(0)
        End If
        Funciones.EscribirLog("Certificado seleccionado: " & oCert.Subject)
        Return oCert
    End Function

    Public Function ObtenerCertificadoBySN(ByVal psSerialNumber As String) As X509Certificate
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        Dim oCert As X509Certificate2 = New X509Certificate2()
        ' validOnly True keeps only certificates that pass chain validation.
        Dim collection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySerialNumber, psSerialNumber, True)
        If (collection.Count = 0) Then
            Funciones.EscribirLog("ERROR: No se ha encontrado ningún certificado válido. Número de serie: " & psSerialNumber)
            Funciones.EscribirLog("Llamada devuelve error -2")
            Environment.Exit(-2)
        End If

        'asumimos que solo existe un certificado
        oCert = collection.Item(0)
        Funciones.EscribirLog("Certificado encontrado: " & oCert.Subject)

        Return oCert
    End Function


End Class
