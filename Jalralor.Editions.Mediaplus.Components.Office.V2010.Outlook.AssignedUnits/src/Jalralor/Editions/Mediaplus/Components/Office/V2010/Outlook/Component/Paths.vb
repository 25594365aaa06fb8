' Resolves per-user folder paths for templates, themes, quick styles and Word galleries. The
' folder names come from the resource manager's strings. The template folder is read from the
' current user's registry key by ReturnTemplatePath and cached in pisModeles. The default
' TemplatePath getter refreshes that cache on every read, and FullTemplatePath and FullThemesPath
' both build on it. GetParentFolder is a standalone string helper for trimming the last segment.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component

    Public Class Paths
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component.Paths

        ''' <summary>
        ''' Starts empty, so TemplatePath returns "" when the registry key cannot be opened and
        ''' nothing was assigned.
        ''' </summary>
        Private pisModeles As String = ""

#Region "Properties"

        ''' <summary>
        ''' Retourne le modèle par defaut
        ''' </summary>
        Default Public Overloads Property TemplatePath(ByVal oresource As AssignedUnit.ResourceManager) As String
            Get
                ' Runs on every read, so a value assigned through the setter survives only while
                ' the registry key fails to open.
                ReturnTemplatePath(oresource)
                Return pisModeles
            End Get
            Set(ByVal value As String)
                pisModeles = value
            End Set
        End Property

#End Region

#Region "Methods"

        Public Overloads ReadOnly Property FullPersonalPath(ByVal oresource As ResourceManager) As String
            Get
                Return System.IO.Path.Combine(DirectCast(Me, Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, oresource.GetStringValue("JalralorExercise_Folder"))
            End Get
        End Property

        Public Overloads ReadOnly Property FullTemplatePath(ByVal oresource As AssignedUnit.ResourceManager) As String
            Get
                ' The match is case-insensitive and anywhere in the path. With folder name
                ' "Templates", "...\Microsoft\Templates" comes back unchanged, while
                ' "...\Microsoft" gets "Templates" appended. Each TemplatePath call here reads the
                ' registry again.
                If TemplatePath(oresource).ToLower.IndexOf(oresource.GetStringValue("Templates_Folder").ToLower) = -1 Then
                    Return System.IO.Path.Combine(TemplatePath(oresource), oresource.GetStringValue("Templates_Folder"))

                Else
                    Return TemplatePath(oresource)
                End If
            End Get
        End Property

        Public Overloads ReadOnly Property FullThemesPath(ByVal oresource As AssignedUnit.ResourceManager) As String
            Get
                Return System.IO.Path.Combine(TemplatePath(oresource), oresource.GetStringValue("Themes_Folder"))

            End Get
        End Property

        Public Overloads ReadOnly Property FullQuickStylesPath(ByVal oresource As AssignedUnit.ResourceManager) As String
            Get
                ' The quick-styles folder name is joined under AppData\Microsoft.
                Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft", oresource.GetStringValue("QuickStyles_Folder"))

            End Get
        End Property

        ''' <summary>
        ''' With IsFolderBackup set, the resource's backup folder name is appended under
        ''' AppData\Microsoft\Word; otherwise the Word folder itself is returned.
        ''' </summary>
        Public Overloads ReadOnly Property FullGalleriesFolder(ByVal oresource As AssignedUnit.ResourceManager, Optional ByVal IsFolderBackup As Boolean = False) As String
            Get
                If (IsFolderBackup) Then
                    Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Microsoft\Word\" & oresource.GetStringValue("Galleries_BackupFolder")
                Else
                    Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Microsoft" & "\" & "Word"
                End If
            End Get
        End Property

        Public Function GetParentFolder(ByVal FullPath As String) As String
            Dim iMem As Integer = -1

            If FullPath.Length > 2 Then
                ' The search starts at Length - 2, so one trailing backslash is ignored. "C:\A\B\"
                ' and "C:\A\B" both yield "C:\A". Paths of two characters or fewer, or with no
                ' earlier backslash, are returned unchanged.
                iMem = FullPath.LastIndexOf("\", FullPath.Length - 2)
                If iMem = -1 Then
                    Return FullPath
                End If

                Return FullPath.Substring(0, iMem)
            End If

            Return FullPath
        End Function

        Private Sub ReturnTemplatePath(ByVal oresource As ResourceManager)
            Dim okey As Microsoft.Win32.RegistryKey = Nothing
            Dim iTemplate As String = ""
            Dim isControlKey As String = ""

            TraceHelp.DebutTrace("ApplicationManager", "ReturnTemplatePath")

            ' Opened read-only, and only under HKEY_CURRENT_USER, at the path named by the
            ' resource string.
            okey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(oresource.GetStringValue("Var_RegistryPath_GeneralCommon"), False)
            If okey IsNot Nothing Then
            'Chemin permettant de stocker les modèles utilisateur
            If okey.GetValue("UserTemplates") Is Nothing = True Then
                'Récupération du modèle par defaut
                iTemplate = okey.GetValue("Templates", 0).ToString
                ' When UserTemplates is absent, the Templates value is joined under
                ' AppData\Microsoft. Path.Combine returns an absolute Templates value as is.
                pisModeles = System.IO.Path.Combine(System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft"), iTemplate)
            Else
                pisModeles = okey.GetValue("UserTemplates").ToString
            End If
            ' The key is closed only inside the branch where it was opened.
            okey.Close()
            End If

            TraceHelp.FinTrace("ApplicationManager", "ReturnTemplatePath")
        End Sub


#End Region

    End Class
End Namespace
