Imports DrabeVia.DorreLio.TagStructure
Imports NorthernApex.MEdwards.Core

Namespace DrabeVia.Customer.Mgmnt
''' <summary>
''' Serial Numbers: the tags typed or scanned into the box, one a line (EPC hex with the PC word
''' first, raw URI or tag URI), listed with their serial numbers, and the state of the core link.
''' </summary>
Public Class FrmReport
    Inherits Form

    Private ReadOnly mCoreCtrl As CoreClientControl
    Friend WithEvents lblCore As New Label With {.Location = New Point(12, 12), .AutoSize = True}
    Friend WithEvents txtTags As New TextBox With {.Location = New Point(12, 56), .Size = New Size(560, 120), .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    Friend WithEvents lstSerials As New ListBox With {.Location = New Point(12, 184), .Size = New Size(560, 200), .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Friend WithEvents btnClose As New Button With {.Text = "Close", .Location = New Point(497, 392), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}

    Public Sub New(coreCtrl As CoreClientControl)
        mCoreCtrl = coreCtrl
        Text = "Serial Numbers"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(584, 427)
        Controls.Add(New Label With {.Text = "Tags, one a line:", .Location = New Point(12, 36), .AutoSize = True})
        Controls.AddRange({lblCore, txtTags, lstSerials, btnClose})
        CancelButton = btnClose
        lblCore.Text = If(mCoreCtrl IsNot Nothing AndAlso mCoreCtrl.IsConnected, "Core link: connected", "Core link: not connected")
    End Sub

    Private Sub txtTags_TextChanged(sender As Object, e As EventArgs) Handles txtTags.TextChanged
        lstSerials.BeginUpdate()
        lstSerials.Items.Clear()
        For Each line As String In txtTags.Lines.Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0)
            lstSerials.Items.Add(DescribeTag(line))
        Next
        lstSerials.EndUpdate()
    End Sub

    ''' <summary>
    ''' "serial: display string" for a DorreLio-128 tag; otherwise says that the line is none.
    ''' </summary>
    Friend Shared Function DescribeTag(line As String) As String
        Dim tag As DorreLio128 = Nothing
        Try
            If Not DorreLio128.TryParseTagEncodingURI(line, tag) Then
                tag = If(DorreLio128.TryConvertRawURItoDorreLio128(line), DorreLio128.TryConvertTagHexToDorreLio128(line))
            End If
            If tag IsNot Nothing AndAlso tag.IsValid() Then Return $"{tag.UniqueID}: {tag.GetDisplayString()}"
        Catch ex As Exception
            ' An AFI outside 0x08 to 0x0A, or a field that does not decode.
        End Try
        Return $"{line}: not a DorreLio-128 tag"
    End Function
End Class
End Namespace
