' Plain stand-in for the DevExpress skin libraries, which no registry serves: the forms keep
' their standard look, and the skin name is only kept.
Namespace DevExpress.Skins
    Public NotInheritable Class SkinManager
        Private Sub New()
        End Sub

        Public Shared Sub EnableFormSkins()
        End Sub
    End Class
End Namespace

Namespace DevExpress.LookAndFeel
    Public Class UserLookAndFeel
        Public Shared ReadOnly Property [Default] As New UserLookAndFeel()

        Public Property SkinName As String

        Public Sub SetSkinStyle(skinName As String)
            Me.SkinName = skinName
        End Sub
    End Class
End Namespace
