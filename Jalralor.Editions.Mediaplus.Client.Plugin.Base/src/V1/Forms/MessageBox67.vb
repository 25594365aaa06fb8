Namespace V1.Forms

    ''' <summary>
    ''' Message box of the 6.7 interface, filled by MessageBoxManager67: a read-only text, an icon
    ''' and up to three buttons, each closing the box with its DialogResult.
    ''' </summary>
    Public Class MessageBox67

    End Class

End Namespace
