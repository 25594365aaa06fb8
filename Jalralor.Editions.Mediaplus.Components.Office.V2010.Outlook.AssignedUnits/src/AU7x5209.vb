' Runs one Outlook exercise that the host drives through six phases in order. PreInit checks that
' the expected Outlook is running with no dialog box open, saves the user's settings and shows the
' Inbox maximized. Init shows the explorer's current folder, and InitComplete opens a prepared
' high-importance draft with read receipt and delivery report both switched off and tags it.
' PreTest and Test find that draft again by its tag, and Test scores 100 only when a read receipt
' has been turned on and a delivery report has stayed off; TestComplete restores the settings
' saved in PreInit. Two fields carry state across phases: pioUserParameters, which is saved and
' then restored, and hwndTopMost, which is captured in InitComplete and checked in PreTest.
Option Explicit On
Option Strict On

Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Every phase follows the same error pattern: a WindowsApplicationException is rethrown untouched,
''' and any other exception is wrapped with that phase's number from enuExceptionNumber, logged with
''' Trace.TraceError and thrown.
''' </summary>
Friend Class AU7x5209
    Inherits AssignedUnitModel

#Region " Enumerations "


    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''     The exception numbers of AU7x5209
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Friend Enum enuExceptionNumber
        '         
        AU7x5209_PreInit_Error = 2224327
        '
        AU7x5209_Init_Error = 2224328
        '
        AU7x5209_InitComplete_Error = 2224329
        '
        AU7x5209_PreTest_Error = 2224330
        '
        AU7x5209_Test_Error = 2224331
        '
        AU7x5209_TestComplete_Error = 2224332
        '
    End Enum

#End Region

#Region " Variables membres "

    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Objet permettant l'accés aux paramètres utilisateurs
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Dim pioUserParameters As Tools.UserParameters = New Tools.UserParameters
    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    ''' Gestionnaire de la structure de dossiers   
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Dim pioJalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager
    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Bibliothèque de fonctions commune
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Dim pioCommon As Tools.Common = New Tools.Common
    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    ''' Entryid de l'objet
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Dim sEntryId As String = ""
    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Handle de la fenetre topmost
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Dim hwndTopMost As IntPtr
    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Gestionnaire de boite de dialogue 
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Dim pioDialogBox As Tools.DialogBox = New Tools.DialogBox()


#End Region

#Region " Propriétés "

    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Retourne le Guid de l'Exerice
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property [Guid]() As Guid
        Get
            [Guid] = New Guid()
        End Get
    End Property

    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Dossier Emails personnels
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            ' DirectCast requires the object in pioPaths to be a Component.Paths or a subtype; any
            ' other object raises InvalidCastException, which Init's catch block would wrap as
            ' AU7x5209_Init_Error.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' The setter stores the value as given, with no check, into the same field the getter
            ' casts.
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " Méthodes publiques "

    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Pré-initialisation de l'unité assignée
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' The trace opened here is closed by FinTrace in both catch blocks and at the normal end
        ' of the method.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Vérifie si Microsoft Outlook 2010 est la version lancée par MEDIAplus
            Dim ocResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check yields a ReadyState, and anything other than Ok is returned to the host
            ' at once, so none of the later steps runs.
            If ocResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ocResult

            'Vérifie si aucune boite de dialogue n'est ouverte
            ocResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ocResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ocResult

            'Rapide recherche dans Jalralor avant instanciation Outlook SR1.HLP.HM.26
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'Tâches communes à tous les PreInit
            ocResult = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Only when CommonTasks returns Ok are the user parameters saved in the next step;
            ' TestComplete later restores them from this same pioUserParameters instance.
            If ocResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ocResult

            'Sauvegarde les paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'SR1.HLP.HM.08 SR1.HLP.HM.14 SR1.HLP.HM.23
            'SR1.HLP.HM.39 SR1.HLP.HM.53 SR1.HLP.HM.71 
            'SR1.HLP.HM.120 SR1.HLP.HM.141 SR1.HLP.HM.152
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)

            'Tâches finales à tous les PreInit
            My.Component.PreInit.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace, and leaving the exception unwrapped
            ' preserves any ErrorNumber set deeper in the call chain.
            Throw
        Catch ex As Exception
            Dim exf As WindowsApplicationException
            ' The caught exception becomes the inner exception, so the real cause stays reachable
            ' from the logged wrapper.
            exf = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Value 2224327 marks a failure in this phase; the other phases use the next five
            ' numbers in the enum.
            exf.ErrorNumber = enuExceptionNumber.AU7x5209_PreInit_Error
            Trace.TraceError("Error : " & exf.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exf
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' After a normal run, the ready state returned to the host comes from the base class's
        ' PreInit, not from the checks above.
        PreInit = MyBase.PreInit
    End Function

    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Initialise l'unité assignée
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim ocSource As MAPIFolder = Nothing
        Dim ocDestination As MAPIFolder = Nothing
        Dim ocFolderInfos As FolderInfos

        Try
            ' FolderInfos pairs the exercise's source path with the personal folder path built
            ' from Paths and Resources.
            ocFolderInfos = New FolderInfos
            ocFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' Paths goes through the property getter, so an unexpected type in pioPaths fails here
            ' and gets the Init error number.
            ocFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' ''Initialise l'AU dans Outlook
            pioCommon.displayFolder(DirectCast(My.Component.ApplicationManager.Application, Application).ActiveExplorer.CurrentFolder)

            'Tâches finales à tous les Init
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exf As WindowsApplicationException
            exf = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exf.ErrorNumber = enuExceptionNumber.AU7x5209_Init_Error
            Trace.TraceError("Error : " & exf.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exf

        Finally
            'Détruit les objets temporaires
            ocSource = Nothing
            ' The Finally block runs on success and on every exception path, clearing the local
            ' references either way.
            ocDestination = Nothing
            ocFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' As in PreInit, the final ready state comes from the base class.
        Init = MyBase.Init
    End Function

    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Intialisation complete de l'unité assignée
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim ocItem As MailItem = Nothing

        Try
            ' Both DirectCast calls assume that ApplicationManager holds an Outlook Application
            ' and that CreateItem with olMailItem gives a MailItem; either failing would be
            ' wrapped as AU7x5209_InitComplete_Error.
            ocItem = DirectCast(DirectCast(My.Component.ApplicationManager.Application, Application).CreateItem(OlItemType.olMailItem), MailItem)
            ' Body, recipient and subject all come from resource keys, so the draft's text can
            ' change without touching this code.
            ocItem.Body = Resources.GetStringValue("mail-A_body")
            ocItem.To = Resources.GetStringValue("mail-A_to")
            ocItem.Subject = Resources.GetStringValue("mail-A_subject")
            ' Both receipt flags start as False. Test grades against exactly these two properties,
            ' so the learner must switch the read receipt on and leave the delivery report off;
            ' changing these defaults changes what counts as a correct answer.
            ocItem.ReadReceiptRequested = False
            ocItem.OriginatorDeliveryReportRequested = False
            ocItem.Importance = OlImportance.olImportanceHigh
            ' The "JALRALOR" user property marks this draft. PreTest and Test find it again with
            ' getObjectTaggedFromInspector("JALRALOR", ...), so the name must stay identical in
            ' all three places.
            ocItem.UserProperties.Add("JALRALOR", OlUserPropertyType.olText, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
            ' Display is called with Missing.Value, so its optional argument keeps its default.
            ocItem.Display(System.Reflection.Missing.Value)
            ' Activating and then maximizing the draft's inspector puts the draft window in front
            ' before the handle below is read.
            ocItem.GetInspector.Activate()
            ocItem.GetInspector.WindowState = OlWindowState.olMaximized

            ' The Outlook process's main window handle is read only after the draft is displayed;
            ' PreTest passes it to isActiveWindow, so PreTest depends on InitComplete having run
            ' first.
            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exf As WindowsApplicationException
            exf = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exf.ErrorNumber = enuExceptionNumber.AU7x5209_InitComplete_Error
            Trace.TraceError("Error : " & exf.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exf

        Finally
            'Détruit les objets temporaires
            ocItem = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        InitComplete = MyBase.InitComplete
    End Function


    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Pré-test de l'unité assignée
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim ocFolder As MAPIFolder = Nothing
        Dim ocItem As MailItem = Nothing

        Try
            ' Both shared checks must return Ok before the application is activated and the draft
            ' is looked up.
            Dim ocResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ocResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ocResult

            ocResult = My.Component.PreTest.hasExplorer(Resources)
            If ocResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ocResult

            ' Outlook is activated before the tagged draft is looked up and before the window
            ' checks below.
            My.Component.ApplicationManager.Activate(False)

            'Récupère le message tag "JALRALOR"
            ocItem = DirectCast(pioCommon.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem), MailItem)

            ' The looked-up item is checked before anything touches it, so GetInspector further
            ' down runs only once isObjectOpened has returned Ok.
            ocResult = My.Component.PreTest.isObjectOpened(ocItem, Resources)
            If ocResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ocResult

            ' hwndTopMost is the handle stored in InitComplete; if that phase never ran, the field
            ' still has its default value.
            ocResult = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            If ocResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ocResult


            'SR1.HLP.Pt.09
            ocItem.GetInspector.WindowState = OlWindowState.olMaximized

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exf As WindowsApplicationException
            exf = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exf.ErrorNumber = enuExceptionNumber.AU7x5209_PreTest_Error
            Trace.TraceError("Error : " & exf.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exf

        Finally
            'Détruit les objets temporaires
            ocItem = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' On success the base class's PreTest decides the ready state.
        PreTest = MyBase.PreTest
    End Function

    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Test de l'unité assignée
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced with a new Result before any lookup, so the caller always gets a
        ' fresh object, even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Dim ocItem As MailItem = Nothing

        Try
            ' The draft is found by the same "JALRALOR" tag that InitComplete added.
            ocItem = DirectCast(pioCommon.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem), MailItem)

            ' The checks run in this order. Example: the learner changes nothing, so
            ' ReadReceiptRequested is still False and the score is 0 with Html_Response_A,
            ' whatever the delivery report flag holds.
            If ocItem.ReadReceiptRequested = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This branch is reached only when a read receipt is requested. Example: both options
            ' switched on gives score 0 with Html_Response_B.
            If ocItem.OriginatorDeliveryReportRequested = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only with the read receipt on and the delivery report off, which is the
            ' single combination that scores 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exf As WindowsApplicationException
            exf = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exf.ErrorNumber = enuExceptionNumber.AU7x5209_Test_Error
            Trace.TraceError("Error : " & exf.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exf

        Finally
            'Détruit les objets temporaires
            ocItem = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Test always reports Ok, both here and in the two failing branches, so the result is
        ' carried by result.Score and result.Message and not by the ready state.
        Test = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' ----------------------------------------------------------------------------------------------------------------
    '''<summary>
    '''Test complete de l'unité assignée
    '''</summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim ocFolder As MAPIFolder = Nothing
        Dim ocItem As MailItem = Nothing

        Try
            ' If CommonTasks returns anything other than Ok, the method returns early and the user
            ' parameters saved in PreInit are not restored.
            Dim ocResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ocResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ocResult

            ' The settings are restored from the same pioUserParameters object that PreInit filled
            ' through SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            'Tâches finales à tous les Test
            My.Component.TestComplete.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exf As WindowsApplicationException
            exf = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exf.ErrorNumber = enuExceptionNumber.AU7x5209_TestComplete_Error
            Trace.TraceError("Error : " & exf.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exf

        Finally
            'Détruit les objets temporaires
            ocItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After a normal run, the base class's TestComplete supplies the ready state returned to
        ' the host.
        TestComplete = MyBase.TestComplete
    End Function
#End Region

End Class
