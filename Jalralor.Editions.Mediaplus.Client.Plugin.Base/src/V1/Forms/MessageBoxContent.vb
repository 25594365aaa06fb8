Imports System.Windows.Forms

Namespace V1.Forms

    ''' <summary>
    ''' What a message box shows: the text, the caption, the icon and the buttons. The message box
    ''' managers read it in ShowDialog; the units hand it back inside an AssignedUnit.ReadyState.
    ''' </summary>
    <Serializable()>
    Public Class MessageBoxContent

        Public Property Message As String = ""

        Public Property Title As String = ""

        Public Property Icon As MessageBoxIcon = MessageBoxIcon.None

        Public Property Buttons As MessageBoxButtons = MessageBoxButtons.OK

    End Class

End Namespace
