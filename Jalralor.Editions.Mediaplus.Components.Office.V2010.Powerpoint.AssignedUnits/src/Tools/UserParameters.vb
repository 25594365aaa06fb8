' Holds one set of user settings as plain get/set properties: five paths, a tooltip setting kept
' as text, four Boolean proofing and display flags, and a paragraph count. None of the accessors
' validates, converts or acts on a value, so the object only carries the values between the code
' that fills it and the code that reads them. Setting one property never changes another.
Namespace Tools
    Public Class UserParameters

#Region "Variables"

        ''' <summary>
        ''' The string fields start as empty strings rather than Nothing, so a getter read before
        ''' any set returns an empty string.
        ''' </summary>
        Private pisOldDefaultPath As String = ""
        Private pisOldTemplatePath As String = ""
        Private pisOldPicturePath As String = ""
        Private pisOldMultimediaPath As String = ""
        Private pisOldSoundPath As String = ""
        Private pisDisplayToolTips As String = ""
        ''' <summary>
        ''' The Boolean fields have no initializer, so each starts False until it is set.
        ''' </summary>
        Private pibShowSpelling As Boolean
        Private pibShowGrammatical As Boolean
        Private pibDisplayVerticalScrollBar As Boolean
        Private pibDisplayScreenTips As Boolean
        ''' <summary>
        ''' Starts at 0; the setter accepts any Integer, including negatives, because it has no
        ''' range check.
        ''' </summary>
        Private piiNumberParagraph As Integer = 0

#End Region

#Region "Properties"

        ''' <summary>
        ''' Each setter stores its value unchanged, so assigning Nothing replaces the empty-string
        ''' default with Nothing.
        ''' </summary>
        Public Property OldDefaultPath() As String
            Get                
                Return pisOldDefaultPath
            End Get
            Set(ByVal Value As String)
                pisOldDefaultPath = Value
            End Set
        End Property

        Public Property OldTemplatePath() As String
            Get                
                Return pisOldTemplatePath
            End Get
            Set(ByVal Value As String)
                pisOldTemplatePath = Value
            End Set
        End Property

        Public Property OldSoundPath() As String
            Get                
                Return pisOldSoundPath
            End Get
            Set(ByVal Value As String)
                pisOldSoundPath = Value
            End Set
        End Property

        Public Property OldMultimediaPath() As String
            Get                
                Return pisOldMultimediaPath
            End Get
            Set(ByVal Value As String)
                pisOldMultimediaPath = Value
            End Set
        End Property

        Public Property OldPicturePath() As String
            Get                
                Return pisOldPicturePath
            End Get
            Set(ByVal Value As String)
                pisOldPicturePath = Value
            End Set
        End Property

        ''' <summary>
        ''' DisplayToolTips is typed String, unlike the Boolean display flags that follow, so
        ''' callers store and compare it as text.
        ''' </summary>
        Public Property DisplayToolTips() As String
            Get                
                Return pisDisplayToolTips
            End Get
            Set(ByVal Value As String)
                pisDisplayToolTips = Value
            End Set
        End Property

        ''' <summary>
        ''' Each Boolean property passes straight through to its field; setting one has no effect
        ''' outside this object.
        ''' </summary>
        Public Property ShowSpelling() As Boolean
            Get                
                Return pibShowSpelling
            End Get
            Set(ByVal Value As Boolean)
                pibShowSpelling = Value
            End Set
        End Property

        Public Property ShowGrammatical() As Boolean
            Get                
                Return pibShowGrammatical
            End Get
            Set(ByVal Value As Boolean)
                pibShowGrammatical = Value
            End Set
        End Property

        Public Property DisplayVerticalScrollBar() As Boolean
            Get                
                Return pibDisplayVerticalScrollBar
            End Get
            Set(ByVal Value As Boolean)
                pibDisplayVerticalScrollBar = Value
            End Set
        End Property

        Public Property DisplayScreenTips() As Boolean
            Get                
                Return pibDisplayScreenTips
            End Get
            Set(ByVal Value As Boolean)
                pibDisplayScreenTips = Value
            End Set
        End Property

        Public Property NumberParagraph() As Integer

            Get                
                Return piiNumberParagraph
            End Get
            Set(ByVal Value As Integer)
                piiNumberParagraph = Value
            End Set
        End Property

#End Region

    End Class
End Namespace
