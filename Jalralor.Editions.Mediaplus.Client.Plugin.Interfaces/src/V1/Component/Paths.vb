Namespace V1.Component

    Public Interface IPaths
        Property BaseVideoUri As String
        Property UseCDRomForVideos As Boolean
        Property BaseComponentUri As String
        Property BaseAnimatedAusUri As String
        Property UseCDRomForAnimatedAus As Boolean
        Property PersonalFolder As String
        Property MainPluginHelpUri As String
    End Interface

    ''' <summary>The locations the caller gives the component (videos, animated units, help, personal folder).</summary>
    <Serializable()>
    Public Class Paths
        Implements IPaths

        Public Property BaseVideoUri As String = "" Implements IPaths.BaseVideoUri
        Public Property UseCDRomForVideos As Boolean Implements IPaths.UseCDRomForVideos
        Public Property BaseComponentUri As String = "" Implements IPaths.BaseComponentUri
        Public Property BaseAnimatedAusUri As String = "" Implements IPaths.BaseAnimatedAusUri
        Public Property UseCDRomForAnimatedAus As Boolean Implements IPaths.UseCDRomForAnimatedAus
        ''' <summary>Where the exercises are copied for the learner: the user's documents unless the caller sets it.</summary>
        Public Property PersonalFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) Implements IPaths.PersonalFolder
        Public Property MainPluginHelpUri As String = "" Implements IPaths.MainPluginHelpUri

    End Class

End Namespace
