Imports Client = Jalralor.Editions.Mediaplus.Client
Imports Common = Jalralor.Editions.Common
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Namespace My.Component

	''' <summary>
	''' This class holds shared helpers only; the private constructor prevents instances.
	''' </summary>
	Friend NotInheritable Class Init

#Region "Enumérations"

        ''' <summary>
        ''' Enumeration des erreurs du module
        ''' </summary>
        ''' <remarks>Aucune</remarks>
        Friend Enum enuExceptionNumber
			''' <summary>
			''' These numbers are set on the wrapping exception so callers can tell which step
			''' failed. Keep them distinct from each other.
			''' </summary>
			Init_FinalTasks_Error = 2214643
			Init_SaveParamPresentation_Error = 2214644
		End Enum

#End Region

#Region "Constructeur"

		Private Sub New()
		End Sub

#End Region

#Region "Méthodes"

		''' <summary>
		''' Exécution des tâches de fermeture de l'évènement d'initialisation
		''' </summary>
		''' <param name="resources">Accès aux ressources localisées du composant</param>
		''' <param name="oPath">Accès aux chemin données au composant</param>
		''' <param name="userParameters">Les paramètres modifiés par l'utilisateur</param>
		''' <remarks>Aucune</remarks>
		Friend Shared Sub FinalTasks(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal oPath As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths, ByVal userParameters As Tools.UserParameters)
			Dim oRegKey As Microsoft.Win32.RegistryKey = Nothing

			TraceHelp.DebutTrace("Init", "FinalTasks")
			Try
				'récupère la valeur retournée dans Tools saveparam powerpoint 
                oRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Powerpoint\RecentFolderList", True)
				' When PowerPoint 2010's RecentFolderList key is absent, nothing is written and no
				' error is raised.
				If (oRegKey IsNot Nothing) Then
					' oPath(resources) is the default property FullPersonalPath, so Default and
					' every value below point at the exercise folder.
					oRegKey.SetValue("Default", oPath(resources))
					' Each folder value is redirected only when the user parameters hold a
					' previous value for it. An empty old path leaves that registry value
					' untouched.
					If userParameters.OldMultimediaPath <> "" Then
						'sauvegarde de paramètre dont le fichier sera exécuté par l'intermédiaire de PowerPoint, donc avec le chemin des modèles PowerPoint et NON pas celui sélectionné par l'utilisateur
                        'MultimediaDir= "C:\Documents and Settings\Utilisateur\Application Data\Microsoft\Templates\JalralorExercice\Assets\"
						oRegKey.SetValue("MultimediaDir", oPath(resources))
					End If

					If userParameters.OldSoundPath <> "" Then
                        'SoundDir= "%TEMPLATES%\JalralorExercice\Assets\" 
                        'Le "%Templates%" correspond au chemin des documents menés par le modèles PowerPoint et NON pas au chemin des documents menés par le modèle de setup
						oRegKey.SetValue("SoundDir", oPath(resources), Microsoft.Win32.RegistryValueKind.ExpandString)
                    End If

                    If userParameters.OldPicturePath <> "" Then
                        'restaurer le chemin de donnée par PowerPoint dans la base de registre 
                        'PictureDir= "C:\Documents and Settings\Utilisateur\Application Data\Microsoft\Templates\JalralorExercice\Assets\"
                        oRegKey.SetValue("PictureDir", oPath(resources))
                    End If

                    If userParameters.OldTemplatePath <> "" Then
                        'récupérer le chemin des modèles powerpoint du stockage de l'utilisateur
                        'TemplateDir= "C:\Documents and Settings\Utilisateur\Application Data\Microsoft\Templates\"
                        oRegKey.SetValue("TemplateDir", oPath(resources))
                    End If
                    oRegKey.Close()
                End If
                'mise à jour pour le ScreenTips
                oRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars", True)
                ' ScreenTipScheme is reset to 0 only when it already exists under Office 14.0; it
                ' is never created here.
                If (oRegKey IsNot Nothing) AndAlso oRegKey.GetValue("ScreenTipScheme") IsNot Nothing Then
                    oRegKey.SetValue("ScreenTipScheme", 0, Microsoft.Win32.RegistryValueKind.DWord)
                    oRegKey.Close()
                End If
                'fin de la mise à jour
            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Exceptions that are already wrapped are rethrown as they are, which keeps their
                ' error number. Anything else is wrapped below with Init_FinalTasks_Error, and
                ' both paths close the trace.
                TraceHelp.FinTrace("Init", "FinalTasks")
                Throw
            Catch ex As Exception
				Dim exceptionAssignedUnit As Common.Exceptions.WindowsApplicationException
				exceptionAssignedUnit = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
				exceptionAssignedUnit.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
				Trace.TraceError("Error : " & exceptionAssignedUnit.ToString)
				TraceHelp.FinTrace("Init", "FinalTasks")
				Throw exceptionAssignedUnit
			Finally
				If oRegKey IsNot Nothing Then oRegKey.Close()
				oRegKey = Nothing
			End Try

		End Sub

        ''' <summary>
        ''' Sauvegarde des paramètres de l'utilisateur espace de nom "User"
        ''' </summary>
        ''' <param name="userparameters">Tools.presentation à sauvegarder</param>
        ''' <remarks>Aucune</remarks>
        Friend Shared Sub SaveParamPresentation(ByVal userparameters As Tools.UserParameters)
            Try
                TraceHelp.DebutTrace("Init", "SaveParamPresentation")
                TraceHelp.FinTrace("Init", "SaveParamPresentation")
            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("Init", "SaveParamPresentation")
                Throw
            Catch ex As Exception
                ' This uses the same wrapping as FinalTasks, tagged with
                ' Init_SaveParamPresentation_Error.
                Dim objException As Common.Exceptions.WindowsApplicationException
                objException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés au Presentation", ex)
                objException.ErrorNumber = enuExceptionNumber.Init_SaveParamPresentation_Error
                TraceHelp.FinTrace("Init", "SaveParamPresentation")
                Throw objException
            End Try
        End Sub
        
#End Region

    End Class

End Namespace
