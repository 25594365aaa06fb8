Option Explicit On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits
#Region " Namespaces internes "

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Win32

#End Region

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component

    ''' <summary>
    ''' Resolves the exercise, template and theme folders handed to PowerPoint, on top of the base
    ''' component paths.
    ''' </summary>
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths

#Region "Membres privés"

        ''' <summary>
        ''' gestion du chemin des modèles en stockage
        ''' </summary>
        ''' <remarks></remarks>
        Private pisModeles As String = ""
#End Region

#Region "Accesseurs"

        ''' <summary>
        ''' Propriété de gestion du chemin des modèles en stockage
        ''' </summary>
        ''' <remarks></remarks>
        Public Property TemplatePath() As String
            Get
                ' The registry is read only while no value has been assigned or read yet, so a value
                ' assigned through the setter is kept.
                If String.IsNullOrEmpty(pisModeles) Then Me.ReturnTemplatePath()
                Return pisModeles
            End Get
            Set(ByVal value As String)
                'permet d'affecter directement cette valeur, par exemple si l'utilisateur la sauvegarde dans la boite de dialogue des options
                pisModeles = value
            End Set
        End Property
        ''' <summary>
        ''' Gestion du chemin de l'exercice (dossier JalralorExercice) de la machine courante
        ''' </summary>
        ''' <value>aucune</value>
        ''' <returns>Le chemin local de l'exercice JalralorExercice</returns>
        ''' <remarks>Aucune</remarks>
        Default Public ReadOnly Property FullPersonalPath(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' GetFullPath normalises the combined path. If the resource value is rooted,
                ' Combine returns it alone and PersonalFolder is ignored.
                Return IO.Path.GetFullPath(IO.Path.Combine(MyBase.PersonalFolder, oresource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property
        ''' <summary>
        ''' Gestion du chemin donné à PowerPoint pour le dossier "Modèles"
        ''' </summary>
        ''' <value>aucune</value>
        ''' <returns>Le chemin complet du dossier des Modèles selon PowerPoint</returns>
        ''' <remarks>Aucune</remarks>
        Public ReadOnly Property FullTemplatePath(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' This is a case-insensitive substring test, so a match anywhere in the path
                ' counts. With a folder value of "Templates", "...\Microsoft\Templates" is
                ' returned unchanged and "D:\Modeles" becomes "D:\Modeles\Templates". Each access
                ' to TemplatePath queries the registry while no path is known yet.
                If Me.TemplatePath.ToLower.IndexOf(oresource.GetStringValue("Templates_Folder").ToLower) = -1 Then
                    Return IO.Path.GetFullPath(IO.Path.Combine(Me.TemplatePath, oresource.GetStringValue("Templates_Folder")))
                Else
                    Return Me.TemplatePath
                End If
            End Get
        End Property
        ''' <summary>
        ''' Gestion du chemin donné à PowerPoint pour le dossier "Thèmes"
        ''' </summary>
        ''' <value>aucune</value>
        ''' <returns>Le chemin complet du dossier des Thèmes selon PowerPoint</returns>
        ''' <remarks>Aucune</remarks>
        Public ReadOnly Property FullThemesPath(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' Unlike FullTemplatePath, the themes folder name is always appended, with no
                ' containment test.
                Return IO.Path.GetFullPath(IO.Path.Combine(Me.TemplatePath, oresource.GetStringValue("Themes_Folder")))
            End Get
        End Property
        ''' <summary>
        ''' Dossier temporaire du composant (sous le dossier temporaire de l'utilisateur, au nom du
        ''' dossier d'exercice), vidé en pré-initialisation
        ''' </summary>
        Public ReadOnly Property TempPath(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
            Get
                Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetTempPath(), oresource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property
        ''' <summary>
        ''' Dossier temporaire des fichiers source d'une unité assignée (dans TempPath)
        ''' </summary>
        Public ReadOnly Property SourceAssignedUnitTempPath(ByVal oresource As Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As String
            Get
                Return IO.Path.GetFullPath(IO.Path.Combine(Me.TempPath(oresource), "Sources"))
            End Get
        End Property
#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Retourne le chemin du dossier parent à partir d'un chemin complet donné
        ''' </summary>
        ''' <param name="FullPath">chemin complet</param>
        ''' <returns>Chemin du dossier parent</returns>
        ''' <remarks>Aucune</remarks>
        Public Function GetParentFolder(ByVal FullPath As String) As String
            ' The search starts one character before the end, so a trailing backslash is skipped.
            ' For example, "C:\a\b\" and "C:\a\b" both give "C:\a", and "C:\" comes back
            ' unchanged.
            Dim i As Integer = -1

            'si la chaîne ne fait pas moins de 2 caractères
            If (FullPath.Length > 2) Then
                'récupère l'avant dernière occurence de "\" (ou commence par la fin avce LastIndexOf(valeur à rechercher, index: le dernier caractère moins deux)
                'pour ne pas compter le backslash du dernier caractère
                i = FullPath.LastIndexOf("\", FullPath.Length - 2)
                If (i = -1) Then 'pas trouvé de backslash intermédiaire
                    Return FullPath
                Else
                    'retourner le chemin jusqu'à cet avant dernier backslash
                    Return FullPath.Substring(0, i)
                End If
            Else
                'Si le chemin donné fait 2 caractères ou moins, suppose déjà que c'est le chemin du dossier parent et le renvoie.
                Return FullPath
            End If
        End Function

        ''' <summary>
        ''' Retourne le chemin des modèles du stockage de l'utilisateur
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ReturnTemplatePath()
            Dim oRegKey As RegistryKey = Nothing
            Dim sUserTemplate As String = ""
            Dim sDir As String = ""

            TraceHelp.DebutTrace("Paths", "ReturnTemplatePath")
            'on cherche si l'utilisateur en cours a déjà lancé PowerPoint sur le poste
            'bien souvent l'utilisateur n'a pas lancé PowerPoint et donc aucune clé de registre n'existe (routine du setup natif qui fait cela)
            oRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\General", False)
            ' When either key is missing, pisModeles keeps its previous value, which is "" until
            ' the setter is used. FinTrace is still called so it pairs with DebutTrace.
            If oRegKey Is Nothing Then
                TraceHelp.FinTrace("Paths", "ReturnTemplatePath")
                Return
            End If
            ' Without UserTemplates, the folder becomes ApplicationData\Microsoft\<Templates
            ' value>. For example, a value of "Templates" gives
            ' "<ApplicationData>\Microsoft\Templates".
            If (oRegKey.GetValue("UserTemplates") Is Nothing) Then
                'la clé de registre n'existe pas alors récupère le lien entre la version et le nom du template(2007 = Templates, 2010 = Modèles)
                sUserTemplate = oRegKey.GetValue("Templates", 0).ToString
                'construit le chemin du dossier Modèles utilisateurs
                'Combine détecte automatiquement les backslash ne doit donc pas être utilisé 
                'sUserTemplate doit terminer par un "\" et Setup AssignedUnit ne le renverra pas
                Me.pisModeles = IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString, "Microsoft").ToString, sUserTemplate).ToString
            Else
                ' The value is stored exactly as read, without normalising it or adding a trailing
                ' backslash.
                Me.pisModeles = oRegKey.GetValue("UserTemplates").ToString
            End If
            oRegKey.Close()
            TraceHelp.FinTrace("Paths", "ReturnTemplatePath")
        End Sub

#End Region

    End Class

End Namespace
