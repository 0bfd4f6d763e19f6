Namespace DrabeVia.Customer.Mgmnt
''' <summary>
''' Asks for the settings password: a masked box, OK and Cancel.
''' </summary>
Public Class frmEnterPassword
    Inherits Form

    ''' <summary>
    ''' The masked box still gives the typed text through Password.
    ''' </summary>
    Friend WithEvents txtPassword As New TextBox With {.Location = New Point(12, 32), .Size = New Size(260, 20), .UseSystemPasswordChar = True}
    ''' <summary>
    ''' The DialogResult of each button closes the form, and ShowDialog returns it; no click handler
    ''' is needed.
    ''' </summary>
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(116, 64), .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(197, 64), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "DrabeVia"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(284, 99)
        Controls.Add(New Label With {.Text = "Settings password:", .Location = New Point(12, 12), .AutoSize = True})
        Controls.AddRange({txtPassword, btnOK, btnCancel})
        ' Enter acts as OK and Esc as Cancel.
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' This is read after ShowDialog returns, while the caller's Using block still holds the form.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            Return txtPassword.Text
        End Get
    End Property
End Class
End Namespace
