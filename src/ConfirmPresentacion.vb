''' <summary>
''' Confirmation shown before a single return is filed. The caller sets the properties before
''' ShowDialog and goes ahead only on DialogResult.OK.
''' </summary>
Public Class ConfirmPresentacion

    Private msModelo As String
    Private mbPre As Boolean
    Private msPresentadorNIF As String
    Private msDeclaranteNIF As String
    Private msDeclaranteNombre As String

    Public WriteOnly Property Modelo As String
        Set(value As String)
            msModelo = value
        End Set
    End Property

    Public WriteOnly Property Preproduccion As Boolean
        Set(value As Boolean)
            mbPre = value
        End Set
    End Property

    Public WriteOnly Property PresentadorNIF As String
        Set(value As String)
            msPresentadorNIF = value
        End Set
    End Property

    Public WriteOnly Property DeclaranteNIF As String
        Set(value As String)
            msDeclaranteNIF = value
        End Set
    End Property

    Public WriteOnly Property DeclaranteNombre As String
        Set(value As String)
            msDeclaranteNombre = value
        End Set
    End Property

    Private Sub chkConforme_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConforme.CheckedChanged
        btnFirmaEnvio.Enabled = chkConforme.Checked
    End Sub

    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnFirmaEnvio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirmaEnvio.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub ConfirmPresentacion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblTituloModelo.Text = "Confirmación PRESENTACIÓN modelo " & msModelo
        ' Without a valid certificate for the presenter the process ends here with -2.
        lblPresentador.Text = msPresentadorNIF & " - " & Funciones.ObtenerNombreCertificado(msPresentadorNIF)
        lblDeclarante.Text = "presentará la declaración de " & msDeclaranteNIF & " - " & msDeclaranteNombre
        lblPreproduccion.Visible = mbPre
    End Sub
End Class
