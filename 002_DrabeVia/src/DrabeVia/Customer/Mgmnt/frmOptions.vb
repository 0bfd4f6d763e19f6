Namespace DrabeVia.Customer.Mgmnt
''' <summary>
''' The settings dialog over App.Configuration. OK writes the settings; Cancel reads them back from
''' the file, so the file and the settings in force stay as they were.
''' </summary>
Public Class frmOptions
    Inherits Form

    Friend WithEvents gridSettings As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    ''' <summary>
    ''' The menu passes False after the password check, which gives this full, editable dialog.
    ''' </summary>
    Public Sub New(restricted As Boolean)
        Text = "Settings"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(484, 461)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        buttons.Controls.AddRange({btnCancel, btnOK})
        Controls.Add(gridSettings)
        Controls.Add(buttons)
        AcceptButton = btnOK
        CancelButton = btnCancel
        gridSettings.SelectedObject = App.Configuration
    End Sub

    Private Sub frmOptions_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If DialogResult = DialogResult.OK Then
            App.Configuration.Write()
        Else
            App.Configuration.Read()
        End If
    End Sub
End Class
End Namespace
