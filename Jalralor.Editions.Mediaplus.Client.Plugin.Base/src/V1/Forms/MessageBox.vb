Namespace V1.Forms

    ''' <summary>
    ''' Message box of the 6.9 interface, filled by MessageBoxManager: the message in a panel under
    ''' FlatForm's title bar and up to three buttons, Button1 on the right, each closing the box
    ''' with its DialogResult.
    ''' </summary>
    Public Class MessageBox

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

    End Class

End Namespace
