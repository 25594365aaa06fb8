''' <summary>
''' One exercise unit. PreInit saves the user's Outlook settings into pioUserParameters and
''' TestComplete restores them from that same field, so both phases must run on the same
''' instance or the restore has nothing saved to work from.
''' </summary>
Friend Class AU7x4101
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ' INITIALISATION DES VARIABLES
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private hwndTopMost As IntPtr
    Private pioDialogBox As New Tools.DialogBox

#Region "Enum"
    ''' <summary>
    ''' Enumeration des numéros d'erreur propres à cette classe
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase wraps unexpected errors with its own number, so a logged number
        ''' identifies both the class and the phase.
        ''' </summary>
        AU7x4101_PreInit_Error = 2044029
        AU7x4101_Init_Error = 2044030
        AU7x4101_InitComplete_Error = 2044031
        AU7x4101_PreTest_Error = 2044032
        AU7x4101_Test_Error = 2044033
        AU7x4101_TestComplete_Error = 2044034
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member rather than overriding it. Code holding this object
    ''' through a base-class reference reaches the base Paths; only calls through an AU7x4101
    ''' reference use this property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Paths = pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "Step 0 - PreInit"
    ''' <summary>
    ''' Classe de première intensité pour vérifier si l’application cliente est fermée
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "PreInit"

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        ' --------------------------------------------
        Try

            ' Dans ce test, il faut que DBOX soit fermée. On test la fermeture
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            ' Exit Function returns the value last assigned to PreInit. The caller therefore
            ' receives this helper's non-ready state, and none of the later steps run.
            If Not PreInit.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            ' on test si la boite de dialogue est fermée
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not PreInit.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            ' --> précisement ici vu qu’il faut fermer DBOx, perdre le focus n’est pas grave
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' On test la présence et le bon état de fonctionnement de l'application
            ' Penser à modifier le paramètre 2 pour l'application
            PreInit = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not PreInit.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            ' Settings are saved only after every readiness check has passed, and before the
            ' Inbox explorer is opened maximised below. The saved copy therefore holds the
            ' learner's own state, not the one this unit sets up.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Opens the Inbox in a maximised explorer as the starting view for the exercise.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' On ferme les ressources. 
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Already-wrapped errors pass through unchanged, so the error number set where
            ' they were raised is kept instead of being replaced by this phase's number.
            Throw

        Catch ex As Exception
            ' Any other error is wrapped with this class name and the PreInit number, then
            ' traced and rethrown. The original error stays available as the inner exception.
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4101_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            ' Runs on success, error and early exit alike, so every Trace.Indent above is
            ' matched and later trace output keeps its indentation.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

        End Try
        ' -----------------------
        ' Retour en cas de succes
        Return MyBase.PreInit

    End Function


#End Region

#Region "Step 2 - Initialisation"

    ''' <summary>Classe de seconde intensité qui prépare le test.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "Init"

        Dim oUnitFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFolderInfos_TO_DESTINATION As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        ' --------------
        Try
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)
            ' The source and destination file names come from the resource keys
            ' File_SourceName_1 and File_DestinationName_1. The source is taken from
            ' Paths.SourceFilePath and the copy goes to the unit's folder given by
            ' Paths.FullPersonalPath(Resources).
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The single file listed above is copied before any folder is shown. The display
            ' step that follows reads ActiveExplorer; if Outlook has no explorer window, that
            ' access throws and the error is raised with the Init number.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' AFFICHE LA FENETRE EXPLORER + REMISE EN CONTENTE DU DOSSIER JALRALOR
            pioCommon.displayFolder(CType(My.Component.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook.Explorer).CurrentFolder)
            ' --------------------------------------------------------------------------
            ' On ferme les ressources. Ne pas oublier de fermer tous les objets ouverts!
            ' --------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4101_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            ' -----------------------
            ' Unloading of the assigned unit
            ' - release ressource(s) : variable(s), object(s), ..
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

            ' Destroy all created objects (ex: object = nothing)
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos_TO_DESTINATION = Nothing

        End Try
        ' -----------------------
        ' Retour en cas de Succes
        Return MyBase.Init

    End Function


#End Region

#Region "Step 3 - InitComplete"
    ''' <summary>
    ''' The mail of the exercise: a new mail tagged "JALRALOR" (PreTest finds it in its open window,
    ''' TestComplete deletes it from the Drafts), saved, shown, and the window then in front noted for
    ''' PreTest's isActiveWindow.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = CType(My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)
        oMailItem.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
        oMailItem.Save()
        oMailItem.Display()
        hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle
        Return MyBase.InitComplete
    End Function
#End Region

#Region "Step 4 - PreTest"
    ''' <summary>Classe de quatrième intensité qui met la cible en condition pour le test.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "PreTest"

        Dim oUnitFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim oPages As Microsoft.Office.Interop.Outlook.Pages = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        ' On test la présence et le bon état de fonctionnement de l'application
        ' Penser à modifier le paramètre 2 pour l'application
        Try

            PreTest = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its own non-ready state at once, so a later check runs only
            ' when every earlier one reported Ready.
            If Not PreTest.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return PreTest

            PreTest = My.Component.PreTest.hasExplorer(Resources)
            If Not PreTest.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return PreTest

            ' Outlook is brought to the front before the open-item and active-window checks
            ' below.
            My.Component.ApplicationManager.Activate()

            ' On s'assure de fermer le message si il est ouvert
            oMailItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)
            ' The same tagged item is passed to isObjectOpened and isCheckBoxOk. If the tagged
            ' object is not a MailItem, the CType throws and the error is raised with the
            ' PreTest number.
            PreTest = My.Component.PreTest.isObjectOpened(oMailItem, Resources)
            If Not PreTest.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return PreTest

            PreTest = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            If Not PreTest.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return PreTest

            PreTest = My.Component.PreTest.isCheckBoxOk(oMailItem, Resources)
            If Not PreTest.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return PreTest

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4101_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

        End Try
        ' -----------------------
        ' Retour en cas de succes
        Return MyBase.PreTest

    End Function

#End Region

#Region "Step 8 - TestComplete"
    ''' <summary>Classe de huitème intensité qui a pour but de nettoyer la machine de façon automatique.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "TestComplete"

        Dim oUnitFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        Try

            ' GetTypeFromProgID returns Nothing when the Outlook.Application.12 ProgID is not
            ' registered. The whole clean-up, including the settings restore, is then skipped
            ' and only the base result is returned.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then

                TestComplete = My.Component.TestComplete.CommonTasks(Resources)
                If Not TestComplete.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestComplete

                ' Restores what PreInit saved into pioUserParameters. This runs before the
                ' item clean-up below, and is skipped entirely when CommonTasks does not
                ' report Ready.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                ' On s'assure de fermer le message si il est ouvert
                oMailItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)
                If Not oMailItem Is Nothing Then
                    ' olDiscard closes the window without saving and without asking, so any
                    ' edits left in the tagged message are dropped rather than written back.
                    oMailItem.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                End If

                ' On recupère le dossier Brouillons
                oMailItem = CType(pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts)), Microsoft.Office.Interop.Outlook.MailItem)
                ' Searches the Drafts default folder for the item tagged "JALRALOR" and
                ' deletes it. This comes after the inspector is closed, so the item is no
                ' longer shown in an open window when it is removed.
                pioJalralorManager.deleteJalralorItem(oMailItem, Resources)

                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4101_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

        End Try
        ' -----------------------
        ' Retour en cas de succes
        Return MyBase.TestComplete

    End Function
#End Region

End Class

''' <summary>
''' Second unit. It opens the root folder of the default store and scores 100 only when the
''' active explorer shows Sent Items. As in AU7x4101, its saved settings live in
''' pioUserParameters and are restored by TestComplete on the same instance.
''' </summary>
Friend Class AU7x4102
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ' INITIALISATION DES VARIABLES
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common

#Region "Enum"
    ''' <summary>
    ''' Enumeration des numéros d'erreur propres à cette classe
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' The PreInit to TestComplete error numbers for this class run from 2043724 to
        ''' 2043729, one per phase, in the same order as in AU7x4101.
        ''' </summary>
        AU7x4102_PreInit_Error = 2043724
        AU7x4102_Init_Error = 2043725
        AU7x4102_InitComplete_Error = 2043726
        AU7x4102_PreTest_Error = 2043727
        AU7x4102_Test_Error = 2043728
        AU7x4102_TestComplete_Error = 2043729
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows, as in AU7x4101: only calls through an AU7x4102 reference reach this property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Paths = pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "Step 0 - PreInit"
    ''' <summary>
    ''' Classe de première intensité pour vérifier si l’application cliente est fermée
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "PreInit"

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        ' --------------------------------------------
        Try

            ' Dans ce test, il faut que DBOX soit fermée. On test la fermeture
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            ' As in AU7x4101, Exit Function hands back the non-ready state of the failed check
            ' and skips the remaining steps.
            If Not PreInit.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            ' on test si la boite de dialogue est fermée
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not PreInit.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            ' --> précisement ici vu qu’il faut fermer DBOx, perdre le focus n’est pas grave
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' On test la présence et le bon état de fonctionnement de l'application
            ' Penser à modifier le paramètre 2 pour l'application
            PreInit = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not PreInit.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            ' Saved after all readiness checks and before the Inbox is shown, so TestComplete
            ' restores the learner's own settings.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' On ferme les ressources. 
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Already-wrapped errors keep their original number; only other errors get this
            ' phase's number.
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4102_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

        End Try
        ' -----------------------
        ' Retour en cas de succes
        Return MyBase.PreInit

    End Function


#End Region

#Region "Step 2 - Initialisation"

    ''' <summary>Classe de seconde intensité qui prépare le test.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "Init"

        Dim oUnitFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFolderInfos_TO_DESTINATION As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        ' --------------
        Try
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            ' Shows the root of the default store, so the exercise starts outside Sent Items
            ' and the learner has to open it.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRootFolder())

            ' --------------------------------------------------------------------------
            ' On ferme les ressources. Ne pas oublier de fermer tous les objets ouverts!
            ' --------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4102_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            ' -----------------------
            ' Unloading of the assigned unit
            ' - release ressource(s) : variable(s), object(s), ..
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

            ' Destroy all created objects (ex: object = nothing)
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos_TO_DESTINATION = Nothing

        End Try
        ' -----------------------
        ' Retour en cas de Succes
        Return MyBase.Init

    End Function

#End Region

#Region "Step 3 - InitComplete"
    ''' <summary>Classe de troisième intensité qui a pour but de modifier les informations sur la machine cible et le serveur en relation avec celle-ci
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "InitComplete"

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        Try

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4102_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

        End Try
        ' -----------------------
        ' Retour en cas de Succes
        Return MyBase.InitComplete

    End Function
#End Region

#Region "Step 4 - PreTest"
    ''' <summary>Classe de quatrième intensité qui met la cible en condition pour le test.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "PreTest"

        Dim oUnitFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        ' On test la présence et le bon état de fonctionnement de l'application
        ' Penser à modifier le paramètre 2 pour l'application
        Try

            PreTest = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its own non-ready state at once; Activate runs only when both
            ' report Ready.
            If Not PreTest.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return PreTest

            PreTest = My.Component.PreTest.hasExplorer(Resources)
            If Not PreTest.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return PreTest

            ' Brings Outlook to the front before the Test phase. This unit makes no item or
            ' window checks beyond this.
            My.Component.ApplicationManager.Activate()

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4102_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

        End Try
        ' -----------------------
        ' Retour en cas de succes
        Return MyBase.PreTest

    End Function

#End Region

#Region "Step 6 - Test"
    ''' <summary>Classe de sixième intensité qui évalue les compétences de l’apprenant au niveau d’une tache.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "Test"

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        ' A fresh Result is handed back through the ByRef parameter before any check, so the
        ' caller never holds a result left over from an earlier call.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' Compares the full FolderPath strings after lowercasing, so a difference in
            ' letter case alone does not fail the learner. A Sent Items folder in another
            ' store has a different path and scores 0. If Outlook has no active explorer, the
            ' access throws and the error is raised with the Test number.
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower <> My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail).FolderPath.ToLower Then
                ' A wrong folder is a failed answer, not an error: the score is 0, the message
                ' comes from Html_Response_A, and the state returned is still Ready.
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' There is no partial score: the result is either 0 or 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4102_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

        End Try
        ' -----------------------
        ' Retour en cas de Succes
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Step 8 - TestComplete"
    ''' <summary>Classe de huitème intensité qui a pour but de nettoyer la machine de façon automatique.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cntCurrentMethod As String = "TestComplete"

        Dim oUnitFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & "." + cntCurrentMethod)
        Trace.Indent()

        Try

            ' As in AU7x4101, nothing is restored when this ProgID is not registered, and only
            ' the base result is returned.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then

                TestComplete = My.Component.TestComplete.CommonTasks(Resources)
                ' Returning here also skips RestoreParamUser, so the settings saved in PreInit
                ' stay unrestored whenever CommonTasks is not Ready.
                If Not TestComplete.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestComplete

                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4102_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            Throw newEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & "." & cntCurrentMethod)

        End Try
        ' -----------------------
        ' Retour en cas de succes
        Return MyBase.TestComplete

    End Function
#End Region

End Class
