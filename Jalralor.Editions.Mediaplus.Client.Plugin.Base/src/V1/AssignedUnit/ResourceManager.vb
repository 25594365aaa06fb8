Namespace V1.AssignedUnit

    ''' <summary>
    ''' Strings of one unit: the table named after the unit's class in the component's resource
    ''' assembly, falling back on its Base table (see V1.ResourceManager.GetStringValue).
    ''' </summary>
    Public Class ResourceManager
        Inherits V1.ResourceManager

        ''' <summary>
        ''' The unit's lesson and solution video file names, relative to Paths.BaseVideoUri.
        ''' </summary>
        Public Class VideoFiles
            Private ReadOnly pioResources As ResourceManager

            Friend Sub New(ByVal resources As ResourceManager)
                pioResources = resources
            End Sub

            Public ReadOnly Property Lesson() As String
                Get
                    Return pioResources.GetStringValue("Video_Lesson")
                End Get
            End Property

            Public ReadOnly Property Solution() As String
                Get
                    Return pioResources.GetStringValue("Video_Solution")
                End Get
            End Property
        End Class

        Private ReadOnly pioVideos As VideoFiles

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
            pioVideos = New VideoFiles(Me)
        End Sub

        ''' <summary>
        ''' The exercise's question (HTML), shown in the main form.
        ''' </summary>
        Public Overridable ReadOnly Property HtmlQuery() As String
            Get
                Return Me.GetStringValue("Html_Query")
            End Get
        End Property

        Public Overridable ReadOnly Property Title() As String
            Get
                Return Me.GetStringValue("Title")
            End Get
        End Property

        Public Overridable ReadOnly Property Videos() As VideoFiles
            Get
                Return pioVideos
            End Get
        End Property

        ''' <summary>
        ''' The process name of the exercise's application (EXCEL, WINWORD...).
        ''' </summary>
        Public Overridable ReadOnly Property ApplicationProcessName() As String
            Get
                Return Me.GetStringValue("ApplicationProcessName")
            End Get
        End Property

        Public Overridable ReadOnly Property HtmlWellDone() As String
            Get
                Return Me.GetStringValue("Html_WellDone")
            End Get
        End Property

        ''' <summary>
        ''' The learner's exercise folder name, under Paths.PersonalFolder.
        ''' </summary>
        Public Overridable ReadOnly Property JalralorExerciseFolder() As String
            Get
                Return Me.GetStringValue("JalralorExercise_Folder")
            End Get
        End Property

    End Class

End Namespace
