''' <summary>
''' A modal confirmation dialog whose caller sets PresentadorNIF and Preproduccion before showing
''' it, since Load reads both once to fill the labels. Checking chkConforme enables btnFirmaEnvio,
''' and the two buttons close the dialog with OK or Cancel.
''' </summary>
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
        btnFirmaEnvio.Enabled = chkConforme.Checked
    End Sub

    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnFirmaEnvio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirmaEnvio.Click
        ' On a form shown with ShowDialog, setting DialogResult closes it and returns OK to the
        ' caller.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub ConfirmPresentacionLotes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The same lookup as for filing: the first valid certificate for the NIF, or exit -2.
        lblPresentador.Text = msPresentadorNIF & " - " & Funciones.ObtenerNombreCertificado(msPresentadorNIF)
        ' The label stays hidden unless Preproduccion was set True, since the Boolean field
        ' defaults to False.
        lblPreproduccion.Visible = mbPre
    End Sub
End Class
