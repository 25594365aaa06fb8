' Runs one Outlook exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each an override of AssignedUnitModel. PreInit checks the environment, saves user
' parameters into pioUserParameters and shows the Inbox maximized. InitComplete opens a new mail
' filled from resource strings, tags it with the JALRALOR user property and records a window
' handle in hwndTopMost. PreTest finds the tagged mail again and checks that it is open and that
' the recorded window is active, and Test scores it on its importance. TestComplete restores the
' parameters saved in PreInit, so the phases depend on running in this order on one instance.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Class AU7x5208
    Inherits AssignedUnitModel

#Region " Variables "
    ''' <summary>
    ''' Filled in PreInit by QuickSearchDialogBox and SaveParamUser, then handed to RestoreParamUser
    ''' in TestComplete; the same instance has to live across both phases for the restore to see
    ''' what was saved.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Helper used by several phases: it shows the Inbox explorer in PreInit and the current folder
    ''' in Init, and it looks up the tagged mail in PreTest and Test.
    ''' </summary>
    Private pioCommon As New Tools.Common

    Private sEntryId As String = ""
    ''' <summary>
    ''' Set at the end of InitComplete from the Outlook process main window handle and read by the
    ''' isActiveWindow check in PreTest, so InitComplete has to run before PreTest on this instance.
    ''' </summary>
    Private hwndTopMost As IntPtr
    Private pioDialogBox As DialogBox = New DialogBox()
#End Region

#Region " Constructeur "
    Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = New Guid
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with an Outlook-specific type but stores into the inherited pioPaths
    ''' field, so base code reading pioPaths sees the same object. The getter's CType throws if
    ''' pioPaths holds another Paths type, and code holding a base-typed reference gets the base
    ''' property, because Shadows does not override.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Phase de preInit "
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' DebutTrace and FinTrace bracket each phase; every catch calls FinTrace before
        ' rethrowing, so the end trace is also written on error paths.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'Test la validité des applications utilisées dans l'UA
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check assigns the function's return variable. Any state other than Ok leaves at
            ' once with that state, skipping the later steps and MyBase.PreInit.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            'Test si la fenetre de dialogue est fermée

            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            'Recherche
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'Partie commune de la phase de preInit
            PreInit = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            'Sauvegarder les paramètres utilisateurs si c'est la première étape
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Runs after SaveParamUser, so whatever that call saves is captured before the
            ' explorer is switched to a maximized Inbox.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            'Partie final de la phase de preInit
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException pass through unchanged; the
            ' bare Throw keeps their original stack trace.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception and given the
            ' phase's own number from enuExceptionNumber, so callers always receive one exception
            ' type that tells them which phase failed.
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x5208_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " + AppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw AppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' On success the Ok states from the checks above are discarded, and the base class decides
        ' the returned state.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Phase Init "

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim folderJalralor As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            Dim oRes As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oRes.SourceFolder = Me.Paths.SourceFilePath
            oRes.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' The active explorer's current folder is cast to Folder before display; a failing
            ' cast or any other exception that is not a WindowsApplicationException is wrapped
            ' with AU7x5208_Init_Error.
            pioCommon.displayFolder(CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Microsoft.Office.Interop.Outlook.Folder))
            'partie final de la phase de l'init
            My.Component.Init.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x5208_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " + AppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw AppEx
        Finally
            'Libèration des ressources décrites ci-dessus (bonne pratique)
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " Phase Init Complete "

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' CreateItem returns an Object, hence the CType. The mail is not saved in this method,
            ' and later phases find it through its inspector by the JALRALOR tag.
            oMailItem = CType(My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)

            oMailItem.Body = Me.Resources.GetStringValue("mail-A_body")
            oMailItem.To = Me.Resources.GetStringValue("mail-A_to")
            oMailItem.Subject = Me.Resources.GetStringValue("mail-A_subject")
            ' The "JALRALOR" user property tags this mail so that PreTest and Test can find it
            ' again through getObjectTaggedFromInspector. The name must match in all three
            ' places.
            oMailItem.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)

            ' Display opens the inspector window that the next two lines bring forward and
            ' maximize; hwndTopMost is read only after these steps.
            oMailItem.Display()

            oMailItem.GetInspector.Activate()
            oMailItem.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            'Récupération  de handel de la fenêtre MAIL
            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x5208_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + AppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw AppEx
        Finally
            'Libèration des ressources décrites ci-dessus (bonne pratique)
            oMailItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        ' As in PreInit, the base class supplies the returned state once this phase succeeds.
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Phase Pre Test "

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMsg As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' The checks run in a fixed order: common tasks, then an explorer, then the tagged
            ' mail, then the active window. The first state that is not Ok is returned, and the
            ' later checks are not run.
            PreTest = My.Component.PreTest.CommonTasks(Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            PreTest = My.Component.PreTest.hasExplorer(Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            ' Outlook is activated before the tagged mail is looked up and before isActiveWindow
            ' compares against hwndTopMost.
            My.Component.ApplicationManager.Activate(False)
            oMsg = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)

            ' The looked-up mail goes to isObjectOpened before any of its members is used, so the
            ' WindowState line below runs only after that check returns Ok.
            PreTest = My.Component.PreTest.isObjectOpened(oMsg, Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            PreTest = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            'Mettre la fenêtre sur la fenêtre Maximized
            oMsg.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x5208_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + AppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw AppEx
        Finally
            'Libèration des ressources décrites ci-dessus (bonne pratique)
            oMsg = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Phase de Test "

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is replaced before the Try, so the caller's variable holds a fresh Result as soon
        ' as Test starts, even if an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' The mail is used without a separate check. If the lookup gives Nothing, reading
            ' Importance throws, and that exception is wrapped as AU7x5208_Test_Error.
            oMail = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)

            ' Only olImportanceHigh passes. A mail left at olImportanceNormal or set to
            ' olImportanceLow scores 0 with the Html_Response_A message. The early Return still
            ' runs Finally but skips the FinTrace after End Try.
            If oMail.Importance <> Microsoft.Office.Interop.Outlook.OlImportance.olImportanceHigh Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' A wrong answer still returns Ok, because the test itself ran. The
                ' outcome is carried only by result.Score and result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when Importance is High: full score with the common well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x5208_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " + AppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw AppEx
        Finally
            'Libèration des ressources décrites ci-dessus (bonne pratique)
            oMail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        ' Unlike the other stages, Test returns its own Ok and does not call
        ' MyBase.Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " Phase de Test Complète "

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' A state other than Ok from the common tasks returns at once, so the user parameters
            ' are not restored in that case.
            TestComplete = My.Component.TestComplete.CommonTasks(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Exit Function

            'Restoration des parametres softwares
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            'Partie final de la phase de Test Complete
            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU7x5208_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + AppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw AppEx
        Finally
            'Libèration des ressources décrites ci-dessus (bonne pratique)
            oMail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' The base class supplies the final state after the parameters saved in PreInit have been
        ' restored.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Numéro d'exception réservés pour cette classe"

    ''' <summary>
    ''' Values run consecutively, one for each overridden phase, and each is set on
    ''' AppEx.ErrorNumber only in the generic catch of the matching phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5208_PreInit_Error = 2224321            'Numéro d'exception défini pour le PreInit
        AU7x5208_Init_Error = 2224322               'Numéro d'exception défini pour le Init
        AU7x5208_InitComplete_Error = 2224323       'Numéro d'exception défini pour le InitComplete
        AU7x5208_PreTest_Error = 2224324            'Numéro d'exception défini pour le PreTest
        AU7x5208_Test_Error = 2224325               'Numéro d'exception défini pour le Test
        AU7x5208_TestComplete_Error = 2224326       'Numéro d'exception défini pour le TestComplete 
    End Enum

#End Region

End Class
