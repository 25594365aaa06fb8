' Declares the contract each message box manager fulfils: two ShowDialog overloads that return the
' clicked DialogResult, and a Friend Form property that exposes the dialog. The constructor takes
' the resource assembly but stores nothing.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms

Namespace V1.Forms
    Public MustInherit Class MessageBoxManagerBase

        Public MustOverride Function ShowDialog(ByVal content As MessageBoxContent) As Windows.Forms.DialogResult

        Public MustOverride Function ShowDialog(ByVal message As String, ByVal title As String, ByVal buttons As Windows.Forms.MessageBoxButtons, ByVal icon As Windows.Forms.MessageBoxIcon) As Windows.Forms.DialogResult

        Friend MustOverride ReadOnly Property Form() As Windows.Forms.Form

        Public Sub New(ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New()
        End Sub
    End Class
End Namespace
