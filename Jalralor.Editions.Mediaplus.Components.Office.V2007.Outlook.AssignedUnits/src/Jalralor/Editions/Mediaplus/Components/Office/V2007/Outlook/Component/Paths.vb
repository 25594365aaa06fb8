' Builds the folder paths the Outlook components use for templates, themes, quick styles, Word
' galleries and the personal exercise folder. Folder names come from a resource manager passed to
' each property. Roots come from the user's application-data folder, the inherited PersonalFolder,
' or a template path read from the current user's Office registry settings. TemplatePath re-reads
' the registry on every get, so FullTemplatePath and FullThemesPath always start from the registry
' value.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Public Class Paths
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component.Paths

    ''' <summary>
    ''' Cache filled by ReturnTemplatePath and returned by TemplatePath.
    ''' </summary>
    Dim pisModeles As String = ""

#Region "Properties"

    ''' <summary>
    ''' Chemin du dossier des modèles
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TemplatePath() As String
        Get
            ' Every read overwrites the field from the registry first, so a value assigned through
            ' the setter is replaced at the next read.
            Call ReturnTemplatePath()
            Return pisModeles
        End Get
        Set(ByVal value As String)
            pisModeles = value
        End Set
    End Property

    ''' <summary>
    ''' retourne chemin complet du dossier des exercices dans le dossier personnel
    ''' </summary>
    ''' <remarks></remarks>
    Default Public ReadOnly Property FullPersonalPath(ByVal oresource As Client.Plugin.Base.V1.ResourceManager) As String
        Get
            ' Default indexed property: indexing a Paths object with a resource manager combines
            ' the JalralorExercise_Folder resource under the inherited PersonalFolder.
            Return IO.Path.Combine(Me.PersonalFolder, oresource.GetStringValue("JalralorExercise_Folder"))
        End Get
    End Property

#End Region


#Region "Get Template path"


    ''' <summary>
    ''' retourne chemin répertoire modèles avec chemin par défaut
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property FullTemplatePath(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String

        Get

            ' The check is case-insensitive and matches the resource folder name anywhere in the
            ' path, not only as the last segment. For example, with a resource value of Templates,
            ' a path ending in \Microsoft gets \Templates appended, while a path already
            ' containing \Templates\ is returned as is.
            If TemplatePath.ToLower.IndexOf(oresource.GetStringValue("Templates_Folder").ToLower) = -1 Then
                Return IO.Path.Combine(TemplatePath, oresource.GetStringValue("Templates_Folder"))

            End If

            Return TemplatePath
        End Get
    End Property

    ''' <summary>
    ''' retourne chemin Themes 2007 default
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property FullThemesPath(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
        Get
            ' Unlike FullTemplatePath, the themes folder name is appended without checking whether
            ' it is already present.
            Return IO.Path.Combine(TemplatePath, oresource.GetStringValue("Themes_Folder"))
        End Get
    End Property

#End Region

#Region "QuickStyle"

    ''' <summary>
    ''' The Microsoft folder under application data is built by string concatenation, then the
    ''' resource folder name is combined under it.
    ''' </summary>
    ReadOnly Property FullQuickStylesPath(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
        Get
            'C:\Documents and Settings\[userlogin]\Application Data\Microsoft'.
            Return IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Microsoft", oresource.GetStringValue("QuickStyles_Folder"))
        End Get
    End Property

    Public ReadOnly Property FullGalleriesFolder(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, Optional ByVal IsFolderBackup As Boolean = False) As String
        Get

            ' The backup flag selects a resource-named subfolder under Word. The plain result has
            ' no trailing separator.
            If IsFolderBackup Then
                'C:\Documents and Settings\[userlogin]\Application Data\Microsoft\Word\
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Microsoft\Word\" & oresource.GetStringValue("Galleries_BackupFolder")
            Else
                'C:\Documents and Settings\[userlogin]\Application Data\Microsoft\Word
                Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Microsoft\Word"
            End If

        End Get
    End Property


#End Region

    Public Function GetParentFolder(ByVal FullPath As String) As String

        Dim iiLastFoundPosition As Integer = -1

        ' Paths of two characters or fewer, and paths with no backslash before their last
        ' character, come back unchanged. A null argument fails on Length.
        If FullPath.Length > 2 Then
            ' Starting the backward search at Length - 2 ignores a trailing backslash. For C:\A\B\
            ' the search starts at index 5 and finds the separator at 4, giving C:\A; C:\A\B gives
            ' the same result.
            iiLastFoundPosition = FullPath.LastIndexOf("\", FullPath.Length - 2)

            If iiLastFoundPosition = -1 Then
                Return FullPath

            Else
                Return FullPath.Substring(0, iiLastFoundPosition)

            End If
        Else
            Return FullPath

        End If

    End Function

    Private Sub ReturnTemplatePath()
        Dim nav As Microsoft.Win32.RegistryKey = Nothing
        Dim ChaineUserModels As String = ""
        Dim chaineTemplates As String = ""

        nav = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\General", False)

        ' When the key or its UserTemplates value is missing, the Templates value is combined
        ' under AppData\Microsoft, or nothing is combined if the key itself is missing. Otherwise
        ' UserTemplates is used verbatim.
        If nav Is Nothing OrElse nav.GetValue("UserTemplates") Is Nothing Then
            'dossier modèle non renseigné dans policie utilsiateur

            If nav IsNot Nothing Then ChaineUserModels = nav.GetValue("Templates", "").ToString

            pisModeles = IO.Path.Combine(IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft"), ChaineUserModels)

        Else
            'Recup chemin templates
            pisModeles = nav.GetValue("UserTemplates").ToString


        End If

        If nav IsNot Nothing Then nav.Close()

    End Sub

End Class
End Namespace
