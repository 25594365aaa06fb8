Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports System.Diagnostics
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Friend Class AU7x5305
    Inherits AssignedUnitModel

#Region "Fields"
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox
#End Region

#Region "Overrides Methods"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Properties"
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            ' This exposes the base class's pioPaths under this project's Paths type. Getting
            ' or setting it reads or writes the base field directly.
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "Methodes"
    ''' <summary>
    ''' Pre-Initialization
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Vérifie que l'application soit telle qu'attendue.
            Dim loReadyState As ReadyState
            loReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            'Vérifie que la boite de dialogue soit bien fermée.
            loReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            'Créer l'ui du quick search si c'est vide ou si la version du dossier est différente de celle de l'ui du quicksearch
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            'Vérifie qu'il existe au moins une imprimante installée sur le poste
            loReadyState = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            loReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            ' Sauvegarde les paramètres Utilisateurs
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)


            ' This opens the calendar maximized, so the trainee starts from a known view. Init
            ' and the selection check in Test both rely on the calendar being the active
            ' folder.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Me.Resources)

            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException ' C'est une exception qui à déjà était catchée
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped once, with the error number for this phase, so
            ' callers can tell where it failed.
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5305_PreInit_Error
            Trace.TraceError("Error : " & loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialization
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim loFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim loFolderInfos As New FolderInfos

            'Récupération du path non visible
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            ' This redisplays the folder that PreInit put in the active explorer.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException ' C'est une exception qui à déjà était catchée
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5305_Init_Error
            Trace.TraceError("Error : " & loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loEx
        Finally
            loFolder = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim loFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim loAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Vérifie qu'il existe au moins une imprimante installée sur le poste
            Dim loReadyState As ReadyState
            ' Choosing the memo print style needs a printer, so without one the exercise
            ' cannot be done and PreTest stops.
            loReadyState = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            loReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            ' An explorer must be open, because Test reads its selection and window caption.
            loReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            'Optimisation de la stabilité :
            'Dans un contexte multi écrans avec des résolutions différentes, il peut y avoir des risques de comportements inattendu 
            'ex : les tailles des fenetres.
            My.Component.ApplicationManager.Activate(False)


            ' Vérifie que la branche Jalralor soit présente + qu'il existe l'item JALRALOR
            loReadyState = My.Component.PreTest.hasCorrectItemInFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar), Me.Resources, False)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

        Catch ex As WindowsApplicationException ' C'est une exception qui à déjà était catchée
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5305_PreTest_Error
            Trace.TraceError("Error : " & loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim lsMessage As String = ""

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result

        Try

            'Vérifie si on a choisit le fichier JALRALOR dans la liste des rendez-vous
            If Not getSelectedAppointment() Then
                ' The selection check runs before the print-style check, so a trainee who
                ' fails both gets Html_Response_B. The score is only ever 0 or 100.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                'Remontée des erreurs
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification si la mémo est ouverte
            If Not isMemoSelected() Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'Remontée des erreurs
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As WindowsApplicationException ' C'est une exception qui à déjà était catchée
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5305_Test_Error
            Trace.TraceError("Error : " & loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Fermeture des objets 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Dim loAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim loReadyState As ReadyState
            ' If the common tasks do not return Continue, the settings are not restored and
            ' the tagged item is not removed.
            loReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)

            'Si l'item existe dans la branche Jalralor
            loAppointment = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))
            ' This is Nothing when no tagged appointment is found in the calendar. Cleanup
            ' then just skips the delete.
            If loAppointment IsNot Nothing Then
                ' Fermeture de l'inspector s'il est ouvert
                If pioCommon.isInspectorOpened(loAppointment.GetInspector) Then
                    ' The open inspector is closed with olDiscard, so pending edits are
                    ' dropped without a save prompt before the item is deleted.
                    loAppointment.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                End If

                'le rendez-vous sera sauvegardé mais " marqué pour suppression" et le meme rendez-vous créé dans la branche Jalralor sera supprimé.
                pioJalralorManager.deleteJalralorItem(loAppointment, Me.Resources)
            End If

            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException ' C'est une exception qui à déjà était catchée
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5305_TestComplete_Error
            Trace.TraceError("Error : " & loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Methode qui récupére le rendez-vous selectionné
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getSelectedAppointment() As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "getSelectedAppointment")

        Try

            'Si l'exporateur ne pointe pas sur le calendrier, alors pas de selection
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower <> My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar).FolderPath.ToLower Then
                Return False
            End If

            'Si il n'y a pas de selection
            If My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Count = 0 Then
                Return False
            End If

            'Dans la selection on vérifie s'il existe le fichier JALRALOR 
            For i As Integer = 1 To My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Count
                ' Outlook's Selection collection is 1-based, so the loop runs from 1 to Count
                ' inclusive. Items that are not appointments, such as notes or meetings shown
                ' in other views, are skipped.
                If TypeOf (My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(i)) Is Microsoft.Office.Interop.Outlook.AppointmentItem Then
                    If CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(i), Microsoft.Office.Interop.Outlook.AppointmentItem).UserProperties.Item("JALRALOR") IsNot Nothing Then
                        ' The first selected appointment carrying the JALRALOR user property
                        ' is enough. Other selected items do not matter.
                        Return True
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException ' C'est une exception qui à déjà était catchée
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getSelectedAppointment")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getSelectedAppointment de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5305_getSelectedAppointment_Error
            Trace.TraceError("Error : " & loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getSelectedAppointment")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getSelectedAppointment")
        ' The loop ended without a match, so no tagged appointment was selected.
        Return False
    End Function

    ''' <summary>
    ''' Methode qui permet de vérifier si l'option Mémo est selectionnée
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function isMemoSelected() As Boolean

        Dim loAccMSAAProxy As Accessibility.IAccessible
        Dim liNewApproach As IntPtr
        Dim liHwnd As IntPtr
        Dim lioUiManager As New Tools.UIManager(Me.Resources)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isMemoSelected")

        Try
            'Récupération du hwnd de la boite de dialogue.
            liHwnd = pioDialogBox.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption, "rctrl_renwnd32", 0)

            'Bloc activex de la boite de dialogue.
            liNewApproach = pioDialogBox.getHwndWindow("", "FullpageUIHost", liHwnd.ToInt32)
            'Panneau nommé du sous-formulaire d'approche.
            liNewApproach = pioDialogBox.getHwndWindow("", "NetUIHWND", liNewApproach.ToInt32)
            'Création de l'objet Acc du sous formualire d'approche.
            loAccMSAAProxy = lioUiManager.getAccPrintPane(liNewApproach)

            ' The trace is closed here because the Return below leaves the method before the
            ' closing trace after the Try block.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isMemoSelected")

            Return lioUiManager.isMemoPrintSelected(loAccMSAAProxy)
        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isMemoSelected")
        Finally
            lioUiManager = Nothing
        End Try

        Return False
    End Function

#End Region

    ''' <summary>
    ''' These numbers identify the failing phase in wrapped exceptions, so each value must stay
    ''' unique.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5305_PreInit_Error = 2224407
        AU7x5305_Init_Error = 2224408
        AU7x5305_InitComplete_Error = 2224414
        AU7x5305_PreTest_Error = 2224410
        AU7x5305_Test_Error = 2224411
        AU7x5305_TestComplete_Error = 2224412
        AU7x5305_getSelectedAppointment_Error = 2224413
    End Enum

End Class
