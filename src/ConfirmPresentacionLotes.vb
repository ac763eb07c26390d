Imports System.Security.Cryptography.X509Certificates

Public Class ConfirmPresentacionLotes

    Private msPresentadorNIF As String
    Private mbPre As Boolean

    Public WriteOnly Property PresentadorNIF As String
        Set(value As String)
            msPresentadorNIF = value
        End Set
    End Property

    Public WriteOnly Property Preproduccion As Boolean
        Set(value As Boolean)
            mbPre = value
        End Set
    End Property

    Private Sub chkConforme_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConforme.CheckedChanged
        ' The send button starts disabled, and ticking this box is the only thing that enables it.
        btnFirmaEnvio.Enabled = chkConforme.Checked
    End Sub

    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnFirmaEnvio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirmaEnvio.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Function ObtenerNombreCertificado() As String
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        Dim certificadoValido As New X509Certificate2
        ' Only certificates that pass validation are returned, and the first match is used.
        Dim coleccionCertificados As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySubjectName, msPresentadorNIF, True)

        If coleccionCertificados.Count = 0 Then
            EscribirLog("ERROR: No se ha encontrado ningún certificado válido para CIF " & msPresentadorNIF)
            EscribirLog("Llamada devuelve error -2")
            ' Ends the whole process with exit code -2, so the dialog never appears when no
            ' certificate matches.
            Environment.Exit(-2)
        End If
        EscribirLog("Certificado encontrado: " & coleccionCertificados(0).Subject)
        certificadoValido = coleccionCertificados.Item(0)

        Dim iP, iP2 As Integer
        ' Takes the O= value from the subject read one part a line and unquoted, e.g.
        ' "CN=X, O=Example Org, C=ES" gives "Example Org" and O="Example, SL" gives "Example, SL".
        ' Without O= the holder's common name is shown.
        Dim sSujeto As String = vbLf & certificadoValido.SubjectName.Decode(X500DistinguishedNameFlags.UseNewLines Or X500DistinguishedNameFlags.DoNotUseQuotes).Replace(vbCr, "") & vbLf
        If sSujeto.IndexOf(vbLf & "O=") = -1 Then Return certificadoValido.GetNameInfo(X509NameType.SimpleName, False)
        iP = sSujeto.IndexOf(vbLf & "O=") + 3
        iP2 = sSujeto.IndexOf(vbLf, iP)
        Return sSujeto.Substring(iP, iP2 - iP)
    End Function

    ''' <summary>
    ''' PresentadorNIF and Preproduccion must be set before the form is shown, because they are read
    ''' here.
    ''' </summary>
    Private Sub ConfirmPresentacion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblPresentador.Text = msPresentadorNIF & " - " & ObtenerNombreCertificado()
        lblPreproduccion.Visible = mbPre
    End Sub
End Class
