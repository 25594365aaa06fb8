' Holds three user settings as plain get/set properties with no validation or side effects: a
' previous file path, a tooltip setting kept as text, and an Excel comment display mode.
Namespace Tools
    Public Class UserParameters
        ''' <summary>
        ''' Both strings start as empty rather than Nothing, so their getters return Nothing only if
        ''' Nothing is assigned.
        ''' </summary>
        Private pisOldFilePath As String = ""
        Private pisShowToolTips As String = ""
        ''' <summary>
        ''' Not initialised, so until CommentStatus is set it holds the enum's default rather than a
        ''' mode read from Excel.
        ''' </summary>
        Private pieCommentStatus As Microsoft.Office.Interop.Excel.XlCommentDisplayMode

        Public Sub New()


        End Sub

        Public Property OldFilePath() As String
            Get
                Return pisOldFilePath
            End Get
            Set(ByVal Value As String)
                pisOldFilePath = Value

            End Set


        End Property
        Public Property ShowToolTips() As String
            Get
                Return pisShowToolTips
            End Get
            Set(ByVal Value As String)
                pisShowToolTips = Value
            End Set


        End Property
        Public Property CommentStatus() As Microsoft.Office.Interop.Excel.XlCommentDisplayMode

            Get
                Return pieCommentStatus
            End Get
            Set(ByVal Value As Microsoft.Office.Interop.Excel.XlCommentDisplayMode)
                pieCommentStatus = Value
            End Set


        End Property

    End Class
End Namespace
