' Stand-in for the host program's SAFCompNET library: the messages dialog, a read-only list and a button that closes it.

Namespace SAFCompNET

    Public Class frmImpMessagesBase
        Inherits Form

        Private ReadOnly txtMessages As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
        Private ReadOnly btnClose As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

        Public Sub New()
            Controls.Add(txtMessages)
            Controls.Add(btnClose)
            AcceptButton = btnClose
        End Sub

        Public Property Messages As String
            Get
                Return txtMessages.Text
            End Get
            Set(ByVal value As String)
                txtMessages.Text = value
            End Set
        End Property

    End Class

End Namespace
