''' <summary>
''' Confirmation shown before a single return is filed: the batch confirmation, which shows the
''' presenter, with the model and the declarant. The caller sets the properties before ShowDialog
''' and goes ahead only on DialogResult.OK.
''' </summary>
Public Class ConfirmPresentacion
    Inherits ConfirmPresentacionLotes

    Private msModelo As String
    Private msDeclaranteNIF As String
    Private msDeclaranteNombre As String

    Public WriteOnly Property Modelo As String
        Set(value As String)
            msModelo = value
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

    Private Sub ConfirmPresentacion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Confirmar Presentación"
        lblTituloModelo.Text = "Confirmación PRESENTACIÓN modelo " & msModelo
        lblDeclarante.Text = "presentará la declaración de " & msDeclaranteNIF & " - " & msDeclaranteNombre
    End Sub
End Class
