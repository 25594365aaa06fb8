' Runs one Outlook exercise through the plugin's lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, with each phase building on what the earlier ones left behind.
' PreInit checks that Outlook can be used and saves the user's settings into pioUserParameters,
' and TestComplete restores them from that same object. Init copies a file and builds the exercise
' folder and its items, and InitComplete then opens the tagged mail and stores its subject in
' mailSubject. Test uses that subject to find the learner's forward window and score it, so
' InitComplete must run first. Every method rethrows WindowsApplicationException unchanged and
' wraps any other exception with its own code from enuExceptionNumber.
Imports Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Friend Class AU7x5110
    Inherits AssignedUnitModel

    ''' <summary>
    ''' SaveParamUser fills this object in PreInit and RestoreParamUser reads it back in
    ''' TestComplete, so both phases must run on the same instance.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    ''' <summary>
    ''' Creates and fetches the exercise folder under the Inbox; Init, InitComplete and PreTest all
    ''' go through it.
    ''' </summary>
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Stays Nothing until InitComplete has run; Test passes it to getForwardMailFromInspector as
    ''' the caption suffix to match.
    ''' </summary>
    Private mailSubject As String
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    'Propriétée ajoutée
    Protected Property Paths() As Outlook.Component.Paths
        Get
            ' Init and InitComplete read the paths through this property, so the value here
            ' decides where the file is copied and where items and folder clean-up point.
            Return pioPaths
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Each check returns its own non-Ok ReadyState at once. Saving the settings and showing
        ' the Inbox therefore happen only when every check has passed.
        Try

            Dim r As ReadyState
            'Vérification que l'application est bien disponible et lancable
            r = My.Component.PreInit.IsValidApplication(Me.Resources)
            If (r.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Return r

            End If

            r = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (r.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Return r

            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            r = My.Component.PreInit.CommonTasks( _
              Me.Resources.ApplicationProcessName, _
              Me.Resources)

            If (r.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Return r

            End If

            'Sauvegarde des paramètres outlook                
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            'Affichage du dossier réception mail
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Me.Resources)


            'Actions communes de fin de PreINIT
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            ' An exception already of the application's type keeps its own error number and is
            ' rethrown as is. Anything else is wrapped below with the PreInit code.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ee As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ee.ErrorNumber = enuExceptionNumber.AU7x5110_PreInit_Error
            Trace.TraceError("Error : " & ee.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ee
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after every step succeeded, so the base class decides the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim pioFolderInfosOfPersonalPath As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Dim pioSourceFolder As MAPIFolder

        Dim pioDestinationFolder As MAPIFolder

        Try
            ' Builds a single source/destination pair. The file named by File_SourceName_1 in
            ' SourceFilePath is copied as File_DestinationName_1 into the personal path.
            pioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            pioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
              Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)


            ' The folder must exist before getJalralorFolder fetches it for item creation.
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)

            ' Items are created in this fetched folder, and the same folder is then shown to the
            ' learner.
            pioSourceFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)

            pioJalralorManager.createJalralorItems(pioSourceFolder, Me.Resources, Paths)

            pioCommon.displayFolder(pioSourceFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim ee As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ee.ErrorNumber = enuExceptionNumber.AU7x5110_Init_Error
            Trace.TraceError("Error : " & ee.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ee

        Finally
            ' Runs on every exit, including a rethrow, and only drops the local references.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioFolderInfosOfPersonalPath = Nothing

            pioSourceFolder = Nothing

            pioDestinationFolder = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioNewMail As MailItem = Nothing
        Dim pioFolder As MAPIFolder = Nothing
        Dim pioViewButton As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim bMeButtonFound As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Fermeture de toutes les fenêtres de type Réponse à l'exeption de la fenêtre courante
            closeAllForwardWindow()
            ' This must follow the clean-up above: forward windows matching the mail-1 subject are
            ' discarded before the tagged mail is opened.
            pioFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
            ' Looks up the item tagged "mail-1" that createJalralorItems placed in the folder
            ' during Init.
            pioNewMail = pioJalralorManager.getObjectTaggedFromFolder("mail-1", pioFolder)

            pioNewMail.Display()

            ' The current view name is kept so the learner's view can be reapplied after the
            ' temporary "JALRALOR" view is used.
            Dim pioCurrentViewName As String
            ' The current view's name is read before the copy, because the copy is applied in its
            ' place and the name is needed to switch back.
            pioCurrentViewName = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name
            ' Saves a copy of the view as "JALRALOR" on this folder for everyone, then applies it.
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Copy("JALRALOR", OlViewSaveOption.olViewSaveOptionThisFolderEveryone)
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views("JALRALOR").Apply()

            ' The control with id 7626 is tried only when the one with id 7623 is found but
            ' executeControl returns False. If 7623 is not found at all, no fallback is tried.
            pioViewButton = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(Id:=7623)
            If Not pioViewButton Is Nothing Then
                bMeButtonFound = pioCommon.executeControl(pioViewButton)
                If Not bMeButtonFound Then
                    pioViewButton = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(Id:=7626)
                    If Not pioViewButton Is Nothing Then
                        pioCommon.executeControl(pioViewButton)
                    End If
                End If
            End If

            ' Reapplies the learner's original view by the name captured earlier.
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views(pioCurrentViewName).Apply()
            ' Brings the mail's window to the front maximized, after the view switch on the
            ' explorer.
            pioNewMail.GetInspector.Activate()
            pioNewMail.GetInspector.WindowState = OlWindowState.olMaximized

            'Récupération de l'objet de la réponse
            mailSubject = pioNewMail.Subject

            'Vide la Boite de Réception
            pioCommon.emptyTheFolder(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim ee As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ee.ErrorNumber = enuExceptionNumber.AU7x5110_InitComplete_Error
            Trace.TraceError("Error : " & ee.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ee
        Finally
            pioFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioJalralorFolder As MAPIFolder = Nothing
        Dim pioApntMail As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in a fixed order and the first non-Ok state is returned. For example,
            ' if the folder exists but holds the wrong number of items, the tagged-item check
            ' never runs.
            Dim r As ReadyState
            r = My.Component.PreTest.CommonTasks(Me.Resources)
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return r
            End If

            r = My.Component.PreTest.hasExplorer(Me.Resources)
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return r
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Fetched once and reused by all three folder checks below.
            pioJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)

            'Contrôle qu'il existe un dossier Stagiaire
            r = My.Component.PreTest.JalralorFolderExists(pioJalralorFolder, Me.Resources)
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return r
            End If

            'Contrôle que le nombre d'item est correct
            r = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(pioJalralorFolder, Me.Resources)
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return r
            End If


            'Contrôle qu'il existe l'element (item) dans le dossier
            r = My.Component.PreTest.hasCorrectItemInFolder("mail-1", pioJalralorFolder, Me.Resources, True)

            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return r
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ee As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ee.ErrorNumber = enuExceptionNumber.AU7x5110_PreTest_Error
            Trace.TraceError("Error : " & ee.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ee
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioApntMail As MailItem = Nothing
        Dim pioFwdMail As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's Result is replaced at entry, so it never carries a score from an earlier
        ' call.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            'Récupération de la réponse de l'apprenant
            pioFwdMail = getForwardMailFromInspector(mailSubject)
            ' With no matching forward window open, the learner scores 0 and gets message A, while
            ' the phase still reports Ok.
            If pioFwdMail Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            pioFwdMail.GetInspector.Activate()
            'verification que la réponse ne contient pas de pièce jointe
            For Each pioAttachment As Attachment In pioFwdMail.Attachments
                If pioAttachment.Type = OlAttachmentType.olEmbeddeditem And _
                         pioAttachment.FileName.ToLower = Me.Resources.GetStringValue(Me.Resources.GetStringValue("item-1") & "_property_subject").ToLower & ".msg" Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Reached when no attachment matched, so the learner scores 100 with the shared
            ' well-done message.
            result.Score = 100
            'Récupère le message de fin déjà mis dans les fichiers de langues du stagiaire 
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw



        Catch ex As Exception
            Dim ee As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ee.ErrorNumber = enuExceptionNumber.AU7x5110_Test_Error
            Trace.TraceError("Error : " & ee.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ee
        Finally
            pioApntMail = Nothing
            pioFwdMail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' The phase state is Ok whatever the score; only exceptions signal failure.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim r As ReadyState
            ' If the common tasks are not Ok, the user's settings are not restored and forward
            ' windows stay open.
            r = My.Component.TestComplete.CommonTasks(Me.Resources)

            If (r.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Return r

            End If

            'Restauration de la configuration d'origine user
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)

            'Fermeture de tous les forward
            closeAllForwardWindow()

            'Actions communes de fin de TESTCOMPLETE
            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim ee As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ee.ErrorNumber = enuExceptionNumber.AU7x5110_TestComplete_Error
            Trace.TraceError("Error : " & ee.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ee

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Ferme toutes les fenétres de renvois
    ''' </summary>
    Public Sub closeAllForwardWindow()
        Dim pioCurrentInspector As Inspector = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "closeAllForwardWindow")
        Try
            Dim pioInspectors As Inspectors = My.Component.ApplicationManager.Application.Inspectors
            ' Walks backwards because closing an inspector removes it from the 1-based collection.
            ' Going forwards over 3 windows, closing item 2 would shift item 3 into slot 2, and it
            ' would be skipped.
            For iIndex As Integer = pioInspectors.Count To 1 Step -1
                pioCurrentInspector = pioInspectors.Item(iIndex)
                ' Both the caption and the prefix are lowercased. The prefix is the forward
                ' caption resource, a space, then the mail-1 subject resource. olDiscard closes
                ' the window without saving the draft.
                If pioCurrentInspector.Caption.ToLower.StartsWith(Me.Resources.GetStringValue("var_forwardCaption").ToLower & " " & Me.Resources.GetStringValue("mail-1_property_subject").ToLower) Then
                    pioCurrentInspector.Close(OlInspectorClose.olDiscard)
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "closeAllForwardWindow")
            Throw

        Catch ex As Exception
            Dim ee As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase du closeAllForwardWindow de la classe : " & Me.GetType.ToString, ex)
            ee.ErrorNumber = enuExceptionNumber.AU7x5110_closeAllForwardWindow_Error
            Trace.TraceError("Error : " & ee.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "closeAllForwardWindow")
            Throw ee
        Finally
            pioCurrentInspector = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "closeAllForwardWindow")
    End Sub

    ''' <summary>
    ''' Returns the first open inspector whose caption starts with the forward caption, a space and
    ''' sSubject, compared in lower case, and whose current item is a MailItem. Inspectors whose
    ''' caption matches but that hold another item type are skipped. The result is typed Object, so
    ''' the caller's MailItem assignment is checked at run time, and Nothing comes back when nothing
    ''' matches. If sSubject is Nothing and any inspector is open, ToLower throws and the error is
    ''' wrapped with this method's code.
    ''' </summary>
    Private Function getForwardMailFromInspector(ByVal sSubject As String) As Object
        Dim pioCurrentInspector As Inspector = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getForwardMailFromInspector")
        Try
            For Each pioCurrentInspector In My.Component.ApplicationManager.Application.Inspectors
                If pioCurrentInspector.Caption.ToLower.StartsWith(Me.Resources.GetStringValue("var_forwardCaption").ToLower & " " & sSubject.ToLower) Then
                    If TypeOf pioCurrentInspector.CurrentItem Is MailItem Then
                        Return pioCurrentInspector.CurrentItem
                    End If
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getForwardMailFromInspector")
            Throw

        Catch ex As Exception
            Dim ee As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase du getForwardMailFromInspector de la classe : " & Me.GetType.ToString, ex)
            ee.ErrorNumber = enuExceptionNumber.AU7x5110_getForwardMailFromInspector_Error
            Trace.TraceError("Error : " & ee.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getForwardMailFromInspector")
            Throw ee
        Finally
            pioCurrentInspector = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getForwardMailFromInspector")
        ' Reached only when no inspector matched.
        Return Nothing
    End Function

    ''' <summary>
    ''' Sequential error numbers, one per method of this class, set on each wrapped
    ''' WindowsApplicationException so a logged error can be traced back to the phase that raised
    ''' it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5110_PreInit_Error = 2224199
        AU7x5110_Init_Error = 2224200
        AU7x5110_InitComplete_Error = 2224201
        AU7x5110_PreTest_Error = 2224202
        AU7x5110_Test_Error = 2224203
        AU7x5110_TestComplete_Error = 2224204
        AU7x5110_closeAllForwardWindow_Error = 2224205
        AU7x5110_getForwardMailFromInspector_Error = 2224206
    End Enum


End Class
