Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports System.IO
Imports Microsoft.Win32
Imports System.Environment


Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component

    ''' <summary>Classe regroupant tout ce qui concerne les chemins systèmes et ceux du plugin</summary>
    ''' <remarks></remarks>
    Public Class Paths : Inherits Base.V1.Component.Paths
        ''' <summary>
        ''' Cache of the templates folder. It is refilled from the registry on every read of
        ''' TemplatePath.
        ''' </summary>
        Dim pisModeles As String = ""

        ''' <summary>Recuperation ou definition du dossier de modèles</summary>
        ''' <value>Dossier de modèles</value>
        ''' <returns>Dossier de modèles</returns>
        ''' <remarks></remarks>
        Public Property TemplatePath() As String
            Get
                ' Every Get reloads the value from the registry, so a value assigned through Set
                ' is lost at the next read.
                ReturnTemplatePath()
                Return pisModeles
            End Get
            Set(ByVal value As String)
                pisModeles = value
            End Set
        End Property

        ''' <summary>
        ''' Proprieté indicatrice du chemin de sauvegarde du composant
        ''' </summary>
        ''' <param name="oresource">gestionnaire de resource</param>
        ''' <value>Chemin de sauvegarde du document</value>
        ''' <returns>Chemin de sauvegarde du document</returns>
        ''' <remarks></remarks>
        Default Public Overloads ReadOnly Property FullPersonalPath(ByVal oresource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' Path.Combine returns the second part alone when it is rooted. An absolute
                ' JalralorExercise_Folder value therefore replaces PersonalFolder entirely.
                Return IO.Path.GetFullPath((IO.Path.Combine(PersonalFolder, oresource.GetStringValue("JalralorExercise_Folder"))))
            End Get
        End Property

        ''' <summary>
        ''' Proprieté indicatrice du chemin du dossier de modèles
        ''' </summary>
        ''' <param name="oresource">gestionnaire de resource</param>
        ''' <value>Chemin du dossier de modèles</value>
        ''' <returns>Chemin du dossier de modèles</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FullTemplatePath(ByVal oresource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' On verifie ques l'on rajoute pas plusieurs fois le meme chemin 
                If TemplatePath.ToLower.IndexOf(oresource.GetStringValue("Templates_Folder").ToLower) = -1 Then
                    ' The test is case-insensitive and matches anywhere in the path. With
                    ' TemplatePath "C:\X\templates" and Templates_Folder "Templates", the path is
                    ' returned unchanged instead of "C:\X\templates\Templates".
                    Return IO.Path.GetFullPath((IO.Path.Combine(TemplatePath, oresource.GetStringValue("Templates_Folder"))))
                Else
                    Return TemplatePath
                End If

            End Get
        End Property

        ''' <summary>
        ''' Proprieté indicatrice du chemin des thèmes selon la config du poste
        ''' </summary>
        ''' <param name="oresource">gestionnaire de resource</param>
        ''' <value>Chemin des thèmes selon la config du poste</value>
        ''' <returns>Chemin des thèmes selon la config du poste</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FullThemesPath(ByVal oresource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' Themes sit under TemplatePath with no check for a repeated folder, unlike
                ' FullTemplatePath.
                Return IO.Path.GetFullPath((IO.Path.Combine(TemplatePath, oresource.GetStringValue("Themes_Folder"))))
            End Get
        End Property

        ''' <summary>
        ''' Proprieté indicatrice du chemin des styles rapides selon la config du poste
        ''' </summary>
        ''' <param name="oresource">gestionnaire de resource</param>
        ''' <value>Chemin des styles rapides selon la config du poste</value>
        ''' <returns>Chemin des styles rapides selon la config du poste</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FullQuickStylesPath(ByVal oresource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' Quick styles are resolved under ApplicationData\Microsoft, independently of the
                ' Word templates option.
                Return IO.Path.GetFullPath((IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft", oresource.GetStringValue("QuickStyles_Folder"))))
            End Get
        End Property


        ''' <summary>
        ''' Propriete indicatrice du chemin de sauvegarde des galleries
        ''' </summary>
        ''' <param name="oresource">gestionnaire de resource</param>
        ''' <param name="IsFolderBackup">true -> dossier backup, false -> dossier galeries (optionel par defaut false)</param>
        ''' <value>Chemin des galeries selon la config du poste</value>
        ''' <returns>Chemin des galeries selon la config du poste</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FullGalleriesFolder(ByVal oresource As Base.V1.AssignedUnit.ResourceManager, Optional ByVal IsFolderBackup As Boolean = False) As String
            Get
                ' The backup folder is a subfolder of the galleries folder,
                ' ApplicationData\Microsoft\Word.
                If IsFolderBackup Then
                    Return IO.Path.GetFullPath((IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Word", oresource.GetStringValue("Galleries_BackupFolder"))))
                Else
                    Return IO.Path.GetFullPath(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Word")
                End If
            End Get
        End Property


        ''' <summary>Obtenir le chemin parent du dossiet passer en paramètre</summary>
        ''' <param name="FullPath">Chemin du doosier</param>
        ''' <returns>le chemin parent du dossiet passer en paramètre</returns>
        ''' <remarks>
        ''' </remarks>
        Public Overloads Function GetParentFolder(ByVal FullPath As String) As String
            Dim Position As Integer = -1
            TraceHelp.DebutTrace("Paths", "GetParentFolder")
            If FullPath.Length > 2 Then
                ' Starting at Length - 2 skips a trailing backslash. "C:\A\B\" and "C:\A\B" both
                ' give "C:\A".
                Position = FullPath.LastIndexOf("\", FullPath.Length - 2)
                ' With no earlier backslash the input comes back unchanged, so "C:\" gives "C:\".
                If Position = -1 Then
                    TraceHelp.FinTrace("Paths", "GetParentFolder")
                    Return FullPath
                Else
                    TraceHelp.FinTrace("Paths", "GetParentFolder")
                    Return FullPath.Substring(0, Position)
                End If
            Else
                ' Paths of two characters or fewer, such as "C:", are returned as they are.
                TraceHelp.FinTrace("Paths", "GetParentFolder")
                Return FullPath
            End If
        End Function


        ''' <summary>
        ''' Retourne le chemin indiqué dans les options Word.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Private Sub ReturnTemplatePath()
            Dim oRegistryCU As RegistryKey = Nothing
            Dim StrTemplates As String = ""
            Dim StrPath As String = ""

            TraceHelp.DebutTrace("Paths", "ReturnTemplatePath")

            ' The key is opened read-only because it is only read here.
            oRegistryCU = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\General", False)


            ' UserTemplates takes precedence and is used exactly as stored. Only the Templates
            ' fallback is combined and normalized.
            If oRegistryCU Is Nothing OrElse oRegistryCU.GetValue("UserTemplates") Is Nothing Then

                ' Templates is combined under ApplicationData\Microsoft. A value of "Templates"
                ' gives ApplicationData\Microsoft\Templates, while a rooted value is used as it
                ' stands.
                StrTemplates = If(oRegistryCU Is Nothing, "Templates", oRegistryCU.GetValue("Templates", "Templates").ToString)
                ' On assemble donc les 2 cheimns
                pisModeles = (IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetFullPath(IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString, "Microsoft")).ToString, StrTemplates))).ToString
            Else
                pisModeles = oRegistryCU.GetValue("UserTemplates").ToString()
            End If

            If oRegistryCU IsNot Nothing Then oRegistryCU.Close()
            TraceHelp.FinTrace("Paths", "ReturnTemplatePath")
        End Sub
    End Class
End Namespace
