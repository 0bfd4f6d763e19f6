Namespace DrabeVia.Customer.Mgmnt
''' <summary>
''' Product, version and this machine's hardware key, as clsIntelliLockLicense last made it.
''' </summary>
Public Class illAboutBox
    Inherits Form

    ''' <summary>
    ''' Read-only, so the key can be selected and copied but not edited.
    ''' </summary>
    Friend WithEvents txtHardwareKey As New TextBox With {.Location = New Point(12, 76), .Size = New Size(300, 20), .ReadOnly = True}
    ''' <summary>
    ''' In a ShowDialog call, the OK DialogResult closes the box without the click handler;
    ''' AcceptButton below lets Enter press it too.
    ''' </summary>
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(237, 108), .DialogResult = DialogResult.OK}

    Public Sub New()
        Text = "About " & My.Application.Info.ProductName
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(324, 143)
        Controls.Add(New Label With {.Text = My.Application.Info.ProductName, .Location = New Point(12, 12), .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)})
        Controls.Add(New Label With {.Text = $"Version {My.Application.Info.Version}", .Location = New Point(12, 34), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Hardware key:", .Location = New Point(12, 58), .AutoSize = True})
        ' The key is read once, when the form is built, so a later change shows only in a newly
        ' created box.
        txtHardwareKey.Text = CStr(clsIntelliLockLicense.ValidationCode)
        Controls.AddRange({txtHardwareKey, btnOK})
        AcceptButton = btnOK
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Close is what dismisses a box opened with Show, since DialogResult ends only a modal
        ' ShowDialog.
        Close()
    End Sub
End Class
End Namespace
