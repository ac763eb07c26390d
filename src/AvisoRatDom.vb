''' <summary>
''' Dialog configured by its caller before it is shown. The caller sets the taxpayer text and the
''' pre-production flag, Load applies them, either button closes the dialog with OK or Cancel, and
''' TipoAcceso then reports which access option was chosen.
''' </summary>
Public Class AvisoRatDom

    Private msContribuyente As String
    Private mbPre As Boolean
    Private msTipoAcceso As String

    Public WriteOnly Property Contribuyente() As String
        Set(ByVal Value As String)
            msContribuyente = Value
        End Set
    End Property
    Public WriteOnly Property Preproduccion() As Boolean
        Set(ByVal Value As Boolean)
            mbPre = Value
        End Set
    End Property
    ''' <summary>
    ''' Worked out again from the radio buttons on each read. When neither button is checked, it
    ''' returns whatever the previous read stored, which is initially Nothing.
    ''' </summary>
    Public ReadOnly Property TipoAcceso() As String
        Get
            If rbtCertificado.Checked() Then
                msTipoAcceso = "CERTIFICADO"
            ElseIf rbtReferencia.Checked() Then
                msTipoAcceso = "REFERENCIA"
            End If
            TipoAcceso = msTipoAcceso
        End Get
    End Property

    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAceptar.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub AvisoRatDom_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The designer text holds the placeholder XXX, so Contribuyente must be set before the
        ' form is shown.
        txtDatosContribuyente.Text = txtDatosContribuyente.Text.Replace("XXX", msContribuyente)
        lblPreproduccion.Visible = mbPre
    End Sub

End Class
