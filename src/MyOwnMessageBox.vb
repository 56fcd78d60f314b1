' A simple message dialog. The caller sets TituloMensagem and ConteudoMensagem, then calls
' PopulateForm to copy them onto the upper-cased form caption and the message label. BtFechar
' closes and disposes the form.
Imports Gizmox.WebGUI.Forms

Public Class MyOwnMessageBox

    Private _TituloMensagem As String
    Private _ConteudoMensagem As String

    <System.ComponentModel.Browsable(False)>
    Public Property TituloMensagem As String
        Get
            Return Me._TituloMensagem
        End Get
        Set(value As String)
            Me._TituloMensagem = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ConteudoMensagem As String
        Get
            Return Me._ConteudoMensagem
        End Get
        Set(value As String)
            Me._ConteudoMensagem = value
        End Set
    End Property


    Public Sub PopulateForm()
        Me.Cursor = Gizmox.WebGUI.Forms.Cursors.WaitCursor
        ' TituloMensagem must be set before this call, because ToUpper on a Nothing title throws.
        Me.Text = TituloMensagem.ToUpper
        Me.LblMessageText.Text = Me.ConteudoMensagem
        Me.Cursor = Gizmox.WebGUI.Forms.Cursors.Default
    End Sub

    Private Sub BtFechar_Click(sender As System.Object, e As System.EventArgs) Handles BtFechar.Click
        MyBase.Close()
        MyBase.Dispose()
    End Sub

End Class
