Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

''' <summary>
'''   Name : AU1x5102
''' </summary>
Friend Class AU1x5102
    Inherits AssignedUnitModel

#Region "Déclaration de variables"


    ''' <summary>
    ''' Set in PreInit only once the host application passes the compatibility check.
    ''' TestComplete hands it back to RestoreParamUser, so it stays Nothing when PreInit
    ''' returned early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Déclaration de constantes"

    ''' <summary>
    ''' Holds the field names of Var_TableSourceForm, captured in InitComplete before the
    ''' learner works and compared in PreTest by FieldTableOK. Only InitComplete adds to it and
    ''' nothing here clears it, so each call appends the full list again.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString


#End Region

#Region "Déclaration des properties"

    Public Overrides ReadOnly Property Guid As System.Guid

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            ' CType throws InvalidCastException when pioPaths holds a Paths of another type.
            ' Every phase that reads Me.Paths depends on it being the Access component's
            ' Paths.
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Déclaration des fonctions"

    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' Vérification que l'application "hôte" est compatible Access et que le traitement soit compatible avec la version de l'application
            Dim oReady As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here skips the settings save and the base PreInit, so
            ' pioUserParameters is left unset.
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Si le traitement n'est pas compatible avec Access, on sort de la fonction
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReady
            End If

            ' Début des tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Résoud les problèmes de sauvegarde d'un paramètre Utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            ' Actions finales
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

            ' Traite les exceptions
        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' WindowsApplicationException passes through unchanged and is not logged here.
            ' Only other exceptions are wrapped with an error number and traced. Every exit
            ' path calls FinTrace once, so each DebutTrace is closed.
            Throw
        Catch oEx As System.Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5102_PreInit_Error
            Trace.TraceError("Error : " & oNewEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oNewEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Déclaration
        Dim oFoldersInfos As FolderInfos
        Dim oFileInfos As FileInfos

        Try

            oFoldersInfos = New FolderInfos

            ' 1/ Copie des fichiers
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' File_DestinationName_1 is used to copy, open, check, close and hand over the
            ' file, so every phase must read the same key.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)

            FileSystem.FileCopy(oFoldersInfos)

            ' 2/ Ouverture de Access avec le fichier
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(oFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            ' Actions finales
            My.Component.Init.FinalTasks(Me.Resources)

            ' Traitement des exceptions d'JalralorLib en premier pour les remonter : ne rien modifier.
        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
            ' Traitement des exceptions systèmes pour les transformer en  "WindowsApplicationException".
        Catch oEx As System.Exception

            ' Déclaration d une nouvelle expceiotn personnalisée associée la nouvelle exception généérique d'initialisation rencontrée
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5102_Init_Error

            Trace.TraceError("Error : " & oNewEx.ToString)

            ' trace fin de trt
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            ' Renvoie de l exception
            Throw oNewEx
        Finally
            ' Clears the locals on every exit, including when FileCopy or OpenCurrentDatabase
            ' throws.
            oFileInfos = Nothing
            oFoldersInfos = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Dim oDb As Microsoft.Office.Interop.Access.Dao.DataBase = Nothing
        Dim i As Integer

        Try

            Try
                ' Sélection de l'objet "Table" : 0=Table, 1=Requôte, 2=Form
                My.Component.ApplicationManager.Application.DoCmd.SelectObject(0, Me.Resources.GetStringValue("Var_Table"), True)

                oDb = My.Component.ApplicationManager.Application.CurrentDb

                ' The upper bound is evaluated once when the loop starts. Each pass looks the
                ' table up again in TableDefs by name.
                For i = 0 To oDb.TableDefs(Me.Resources.GetStringValue("Var_TableSourceForm")).Fields.Count - 1
                    tInitFieldTable.Add(oDb.TableDefs(Me.Resources.GetStringValue("Var_TableSourceForm")).Fields(i).Name)

                Next

                ' Traitement des exceptions d'JalralorLib en premier pour les remonter : ne rien modifier.
            Catch oWAEx As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Throw
                ' Traitement des exceptions systèmes pour les transformer en  "WindowsApplicationException".
            Catch oEx As System.Exception

                ' Déclaration d une nouvelle expceiotn personnalisée associée la nouvelle exception généérique d'initialisation rencontrée
                Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oEx)
                oNewEx.ErrorNumber = enuExceptionNumber.AU1x5102_InitComplete_Error

                Trace.TraceError("Error : " & oNewEx.ToString)

                ' trace fin de trt
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

                ' Renvoie de l exception
                Throw oNewEx
            End Try

        Finally
            ' Cleared in the outer Finally, whether the inner block completes or rethrows.
            oDb = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' Début des test communs
            Dim oReady As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its first non-Ok state unchanged, so only the first failing
            ' condition is reported and the checks after it do not run.
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Si le traitement n'est pas compatible avec Access, on sort de la fonction
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReady
            End If

            ' Activer Access
            My.Component.ApplicationManager.Activate()

            ' Tour de TRT existence fichier
            ' Si le fichier existe
            oReady = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Si le fichier n'existe pas : sortie de la fonction
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReady
                ' Si le fichier existe => Il faudra le fermer après : voir testcomplete.
            End If

            ' Récupération du nom du formulaire, la table et requête
            'En tenant compte du nom en français éventuel
            oReady = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Form"), 2, Me.Resources)
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Si l'objet n'existe pas : sortie de la fonction
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReady
            End If

            'En tenant compte du nom en français éventuel
            oReady = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), 0, Me.Resources)
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Si l'objet n'existe pas : sortie de la fonction
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Si pas en mode édition : sortie de la fonction
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReady
            End If

            ' Si en mode SQL : sortie de la fonction
            oReady = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_TableSourceForm"), 0, Me.Resources)
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReady
            End If
            'Controler que les champs de la table sont renseignés dans la table de source form

            oReady = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_TableSourceForm"), tInitFieldTable, Me.Resources, "")
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReady
            End If


            ' Traitement des exceptions d'JalralorLib en premier pour les remonter : ne rien modifier.
        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
            ' Traitement des exceptions systèmes pour les transformer en  "WindowsApplicationException".
        Catch oEx As System.Exception

            ' Déclaration d une nouvelle expceiotn personnalisée associée la nouvelle exception généérique d'initialisation rencontrée
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5102_PreTest_Error

            Trace.TraceError("Error : " & oNewEx.ToString)

            ' trace fin de trt
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            ' Renvoie de l exception
            Throw oNewEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oApp As Microsoft.Office.Interop.Access.Application = Nothing
        ' result is replaced before anything can throw, so the caller's variable never keeps
        ' an earlier score, even when Test raises.
        result = New Result()
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try

            oApp = My.Component.ApplicationManager.Application
            ' Si l'utilisateur a fermé le formulaire : 
            If CInt(oApp.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources.GetStringValue("Var_Form"))) = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si c'est un formulaire ouvert
            If My.Component.ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acForm Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

                'Si forme Normale ou créer automatiquement Table ou Concep diag data ou forme modale
            ElseIf (My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form")).CurrentView = Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDesign Or My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form")).CurrentView = Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotTable Or My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form")).CurrentView = Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotChart) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If


            ' Bravo à l'élève
            result.Score = 100
            ' Reached only when the form is open, the active object is a form and the form's
            ' view is not 0, 3 or 4.
            result.Message = Me.Resources.HtmlWellDone

            ' Traitement des exceptions d'JalralorLib en premier pour les remonter : ne rien modifier.
        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
            ' Traitement des exceptions systèmes pour les transformer en  "WindowsApplicationException".
        Catch oEx As System.Exception

            ' Déclaration d une nouvelle expceiotn personnalisée associée la nouvelle exception généérique d'initialisation rencontrée
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5102_Test_Error

            Trace.TraceError("Error : " & oNewEx.ToString)

            ' trace fin de trt
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            ' Renvoie de l exception
            Throw oNewEx

        Finally
            oApp = Nothing
        End Try

        'Cloture Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Test returns its own Ok state instead of calling MyBase.Test, so score and message
        ' are set only in this method.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            ' Début des tâches communes
            Dim oReady As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' An early return here skips closing the working file and restoring the saved user
            ' settings.
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Si le traitement n'est pas compatible avec Access, on sort de la fonction
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReady
            End If

            '2. Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Rétablissement du Trust Center et remise dans le même état qu'avant le lancement des tests
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

            ' Gestion de la cible de l'exercice suivant
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Traitement des exceptions d'JalralorLib en premier pour les remonter : ne rien modifier.
        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
            ' Traitement des exceptions systèmes pour les transformer en  "WindowsApplicationException".
        Catch oEx As System.Exception

            ' Déclaration d une nouvelle expceiotn personnalisée associée la nouvelle exception généérique d'initialisation rencontrée
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5102_TestComplete_Error

            Trace.TraceError("Error : " & oNewEx.ToString)

            ' trace fin de trt
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            ' Renvoie de l exception
            Throw oNewEx
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Déclaration des tables"

    ''' <summary>
    ''' One number per phase, consecutive from 2246948. Each phase wraps foreign exceptions with
    ''' its own number, so the number identifies the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

#Region "Déclaration des exceptions utilisateur"
        AU1x5102_PreInit_Error = 2246948 '"Une erreur est survenue durant la phase de pré - initialisation de la classe : " 
        AU1x5102_Init_Error = 2246949 ' Une erreur est survenue durant la phase d'initialisation de la classe : 
        AU1x5102_InitComplete_Error = 2246950 '"Une erreur est survenue durant la phase d'initialisation de la classe : "
        AU1x5102_PreTest_Error = 2246951 '"Une erreur est survenue durant la phase de pré-test de la classe : "
        AU1x5102_Test_Error = 2246952 '"Une erreur est survenue durant la phase du test de la classe : "
        AU1x5102_TestComplete_Error = 2246953 '"Une erreur est survenue durant la phase du testcomplete de la classe : "

#End Region

    End Enum

#End Region

End Class
