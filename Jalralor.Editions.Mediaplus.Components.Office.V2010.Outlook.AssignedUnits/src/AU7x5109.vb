' Drives one Outlook exercise through the assigned-unit lifecycle. PreInit checks the application,
' saves the user's settings and records the kind of default store. Init copies a source file and
' builds a dedicated folder of items under the Inbox, and InitComplete opens the item tagged
' "mail-4", stores its subject and maximises it. PreTest confirms the folder still holds the
' expected items, and Test grades the single open response window by its To and CC recipients;
' TestComplete restores the saved settings and closes response windows. Three fields carry state
' between phases (pioUserParameters, the store type on the nested ResourceManager, and
' mailsubject), so the phases must run in that order after SetResource.
#Region "Imports Directives"

Imports OutlookApi = Microsoft.Office.Interop.Outlook
Imports OfficeCore = Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
#End Region


Friend Class AU7x5109
    Inherits AssignedUnitModel

#Region " Class Variables & properties "
    ''' <summary>
    ''' Filled by QuickSearchDialogBox and SaveParamUser in PreInit and handed back to
    ''' RestoreParamUser in TestComplete; the restore only sees what was saved because this same
    ''' instance lives across all phases.
    ''' </summary>
    Private pioUserParameters As UserParameters = New UserParameters()
    ''' <summary>
    ''' Init, InitComplete and PreTest all reach the dedicated Inbox subfolder through this manager,
    ''' each time with the same Inbox argument and resources, so they all address the same folder.
    ''' </summary>
    Private pioJalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private pioCommon As Tools.Common = New Tools.Common()
    Private pioDialogBox As DialogBox = New DialogBox()
    ''' <summary>
    ''' Set at the end of InitComplete and used by Test to build the expected response caption; if
    ''' InitComplete has not run it is Nothing, and the caption lookup throws as soon as any
    ''' inspector window is open.
    ''' </summary>
    Private mailsubject As String
#End Region

#Region "Class Module Variables and Procerties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with a typed view of the base field pioPaths; reading it throws
    ''' InvalidCastException if that field holds an object that is not a Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Phase d'initialisation d'une AssignedUnit"


    ''' <summary>
    ''' The order matters: QuickSearchDialogBox fills pioUserParameters before SaveParamUser stores
    ''' them, and the store type is decided before Test reads it. Each check's state is returned
    ''' unchanged when not Ok, so every later step, including the parameter save, is skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        'Declenchement du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        'Enregistrer les paramètres utilisateurs.
        Try
            Dim ioReadyState As ReadyState
            ioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            ioReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            'Test if My INbox is an ExchangeStore
            'use the MyInboxExchangeStoreType to set the assignedUnitType
            If CType(ApplicationManager.Application.Session.DefaultStore, OutlookApi.Store).ExchangeStoreType = OutlookApi.OlExchangeStoreType.olNotExchange And CType(ApplicationManager.Application.Session.Accounts, OutlookApi.Accounts).Count = 0 Then
                CType(Me.pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If
            ' Together with the test above, this splits a non-Exchange default store by account
            ' count: zero accounts gives None, one or more gives OtherAccount. An Exchange default
            ' store matches neither test and keeps the field's initial value, Exchange.
            If CType(ApplicationManager.Application.Session.DefaultStore, OutlookApi.Store).ExchangeStoreType = OutlookApi.OlExchangeStoreType.olNotExchange And CType(ApplicationManager.Application.Session.Accounts, OutlookApi.Accounts).Count > 0 Then
                CType(Me.pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If

            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' InitComplete later reads ActiveExplorer and PreTest checks hasExplorer, and both
            ' depend on an explorer like this one being open.
            pioCommon.displayExplorer(CType(OutlookApi.OlDefaultFolders.olFolderInbox, OutlookApi.OlDefaultFolders), _
                                CType(OutlookApi.OlWindowState.olMaximized, OutlookApi.OlWindowState), _
                                Me.Resources)

            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la " & _
                                                        "classe : " & Me.GetType().ToString(), ex)
            ioEx.ErrorNumber = CType(enuExceptionNumber.AU7x5109_PreInit_Error, System.Int32)
            Trace.TraceError("Error : " & ioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ioEx
        End Try

        'Arret du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' This is reached only when every check returned Ok. An earlier return hands back
        ' the failing state instead.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim FolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim ioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim ioFolder As OutlookApi.MAPIFolder = Nothing
        'declenchement du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try

            'Faire une copy des fichiers sources nécessaires
            'pour le testcomplete.
            FolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The one source file is copied into the personal path before the Outlook items
            ' are built, since createJalralorItems receives the same Paths.
            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            FolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' FileInfosList holds a single pair, built from the File_SourceName_1 and
            ' File_DestinationName_1 resources.
            ioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                                        Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(ioFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            ' Creation and lookup are separate calls. createJalralorFolder makes the subfolder,
            ' and the MAPIFolder used afterwards comes from a fresh getJalralorFolder call with
            ' the same arguments.
            pioJalralorManager.createJalralorFolder(CType(OutlookApi.OlDefaultFolders.olFolderInbox, OutlookApi.OlDefaultFolders), Me.Resources)
            ioFolder = CType(pioJalralorManager.getJalralorFolder(CType(OutlookApi.OlDefaultFolders.olFolderInbox, OutlookApi.OlDefaultFolders), Me.Resources), OutlookApi.MAPIFolder)
            ' The items created here are the ones PreTest later counts and the ones InitComplete
            ' and PreTest search for the "mail-4" tag.
            pioJalralorManager.createJalralorItems(ioFolder, Me.Resources, Me.Paths)

            pioCommon.displayFolder(ioFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la " & _
                                                        "classe : " & Me.GetType().ToString(), ex)
            ioEx.ErrorNumber = CType(enuExceptionNumber.AU7x5109_Init_Error, System.Int32)
            Trace.TraceError("Error : " & ioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ioEx
        Finally
            'Lib de la mémoire
            FolderInfos = Nothing
            ioFileInfos = Nothing
        End Try
        'finir le trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the screen for the exercise. Leftover response windows are closed first, then the
    ''' "mail-4" item is opened and the explorer view is briefly swapped while one of two
    ''' command-bar controls runs. Finally the mail's inspector is maximised and its subject is kept
    ''' for Test.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim resultat As Boolean
        Dim outlookButton As OfficeCore.CommandBarControl = Nothing
        Dim ioFolder As OutlookApi.MAPIFolder = Nothing
        Dim ioMailItem As OutlookApi.MailItem = Nothing
        'Declenchement du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Runs before the mail is opened so that a response window left open from an earlier
            ' run is not there for Test to count. Matching uses the mail-4 subject resource,
            ' because mailsubject is not set yet.
            Me.closeAllResponseWindow()
            ioFolder = CType(pioJalralorManager.getJalralorFolder(CType(OutlookApi.OlDefaultFolders.olFolderInbox, OutlookApi.OlDefaultFolders), Me.Resources), OutlookApi.MAPIFolder)
            ' If the tagged lookup returns Nothing, Display throws a NullReferenceException, which
            ' is reported under the InitComplete error number.
            ioMailItem = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-4", ioFolder), OutlookApi.MailItem)

            ioMailItem.Display()

            'récupération de la vue avant modif
            Dim explorerView As String = CType(ApplicationManager.Application.ActiveExplorer(), OutlookApi.Explorer).CurrentFolder.CurrentView.Name
            'creation d'un vue specifique
            CType(ApplicationManager.Application.ActiveExplorer(), OutlookApi.Explorer).CurrentFolder.CurrentView.Copy("JALRALOR", OutlookApi.OlViewSaveOption.olViewSaveOptionThisFolderEveryone)
            ' The copy is saved under the name JALRALOR in the current folder's Views, which is
            ' why Views().Item can find it by that name here.
            CType(ApplicationManager.Application.ActiveExplorer(), OutlookApi.Explorer).CurrentFolder.Views().Item("JALRALOR").Apply()

            'recuperation de mise en page courant
            outlookButton = CType(ApplicationManager.Application.ActiveExplorer(), OutlookApi.Explorer).CommandBars.FindControl(, 7623)
            ' The control with the second ID is tried only when the first control exists and
            ' executeControl reports False for it. When the first control is not found, neither
            ' control runs.
            If Not (outlookButton Is Nothing) Then
                resultat = pioCommon.executeControl(outlookButton)
                If (resultat = False) Then
                    outlookButton = CType(ApplicationManager.Application.ActiveExplorer(), OutlookApi.Explorer).CommandBars.FindControl(, 7626)
                    If Not outlookButton Is Nothing Then
                        pioCommon.executeControl(outlookButton)
                    End If
                End If
            End If


            ' This restores the view that was active before the JALRALOR view was applied.
            CType(ApplicationManager.Application.ActiveExplorer(), OutlookApi.Explorer).CurrentFolder.Views().Item(explorerView).Apply()
            ' Activate is called both before and after WindowState is set to maximised, so the
            ' resized inspector ends up in front.
            ioMailItem.GetInspector.Activate()
            ioMailItem.GetInspector.WindowState = OutlookApi.OlWindowState.olMaximized
            ioMailItem.GetInspector.Activate()
            ' Test rebuilds the response caption from this subject, while closeAllResponseWindow
            ' matches on the mail-4_property_subject resource instead.
            mailsubject = ioMailItem.Subject

            'Empty the item folder
            pioCommon.emptyTheFolder(Me.Resources, Me.Paths)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la " & _
                                                        "classe : " & Me.GetType().ToString(), ex)
            ioEx.ErrorNumber = CType(enuExceptionNumber.AU7x5109_InitComplete_Error, System.Int32)
            Trace.TraceError("Error : " & ioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ioEx
        Finally
            ioFolder = Nothing
            ioMailItem = Nothing
        End Try
        'Arret du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Phase d'execution de l'exercice d'une AssignedUnit"


    ''' <summary>
    ''' Checks run from general to specific: common tasks, an open explorer, then the folder's
    ''' existence, its item count and the "mail-4" item. The first state that is not Ok is returned
    ''' unchanged.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim ioFolder As OutlookApi.MAPIFolder = Nothing
        Dim ioMailItem As OutlookApi.MailItem = Nothing
        'declenchement du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        'Tester les points communs à tous les exercices
        Try
            Dim ioReadyState As ReadyState

            ioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            ApplicationManager.Activate(False)

            'Acceder au répertoire dédié à cette AU.
            ioFolder = CType(pioJalralorManager.getJalralorFolder(CType(OutlookApi.OlDefaultFolders.olFolderInbox, OutlookApi.OlDefaultFolders), Me.Resources), OutlookApi.MAPIFolder)

            ' The folder from the lookup goes unchanged into three checks. Existence is checked
            ' first, ahead of the two checks that read the folder's contents.
            ioReadyState = My.Component.PreTest.JalralorFolderExists(ioFolder, Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(ioFolder, Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            ' Uses the same tag that InitComplete opened, so the item the user answers is the one
            ' confirmed here.
            ioReadyState = My.Component.PreTest.hasCorrectItemInFolder("mail-4", ioFolder, Me.Resources, True)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la " & _
                                                        "classe : " & Me.GetType().ToString(), ex)
            ioEx.ErrorNumber = CType(enuExceptionNumber.AU7x5109_PreTest_Error, System.Int32)
            Trace.TraceError("Error : " & ioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ioEx
        End Try

        'end of the process
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the one response window the user has open. Every graded outcome, pass or fail,
    ''' returns Ok; the verdict lives only in result.Score (0 or 100) and result.Message, and the
    ''' first rule that fails picks the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim responses As List(Of OutlookApi.MailItem)
        Dim ioMailItem As OutlookApi.MailItem = Nothing
        Dim mailItem As OutlookApi.MailItem = Nothing
        Dim strReponse As String = ""
        Dim strSubject As String = ""
        Dim adrMails As New List(Of String)
        'declenchement du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Assigned before the Try, so the caller's reference already points to a fresh Result even
        ' if a later step throws.
        result = New Plugin.Interfaces.AssignedUnit.Result()
        Try
            ' When PreInit found a non-Exchange default store with no accounts, the score is 0
            ' with the NotExchange message, and no window is looked at.
            If CType(Me.pioResources, ResourceManager).DefaultStoreType = enuStoreType.None Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotExchange")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Zero matching windows gives message A and more than one gives message C. Only
            ' exactly one match goes on to the recipient checks.
            responses = getResponseMailFromInspector(mailsubject)
            If responses.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            If responses.Count > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            mailItem = responses(0)
            mailItem.GetInspector.Activate()
            ' To is lowercased, stripped of every space and split on semicolons, so "Ann Lee; Bob
            ' Roy" becomes the entries "annlee" and "bobroy". The resource names are normalised
            ' the same way before Contains, so case and spacing never affect the match.
            adrMails.AddRange(mailItem.To.ToLower.Replace(" ", "").Split(";"c))
            ' Contacts 1, 3, 2 and 5 must all be present. Extra recipients are allowed and order
            ' does not matter. Or evaluates every Contains, and any single miss gives score 0 with
            ' message B.
            If Not adrMails.Contains(Me.Resources.GetStringValue("contact-1_property_name").ToLower.Replace(" ", "")) Or Not _
                adrMails.Contains(Me.Resources.GetStringValue("contact-3_property_name").ToLower.Replace(" ", "")) Or Not _
                adrMails.Contains(Me.Resources.GetStringValue("contact-2_property_name").ToLower.Replace(" ", "")) Or Not _
                adrMails.Contains(Me.Resources.GetStringValue("contact-5_property_name").ToLower.Replace(" ", "")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' CC must equal contact 4 alone after the same normalisation, and OrElse stops before
            ' ToLower when CC is Nothing. A CC such as "x;" followed by contact 4 differs from the
            ' lone name and fails with the same message B as a wrong To.
            If mailItem.CC Is Nothing OrElse mailItem.CC.ToLower.Replace(" ", "") <> Me.Resources.GetStringValue("contact-4_property_name").ToLower.Replace(" ", "") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Everthing is all right
            result.Score = 100
            ' Reached only when exactly one response has all four required contacts in To and
            ' contact 4 alone in CC.
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la " & _
                                                        "classe : " & Me.GetType().ToString(), ex)
            ioEx.ErrorNumber = CType(enuExceptionNumber.AU7x5109_Test_Error, System.Int32)
            Trace.TraceError("Error : " & ioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ioEx
        Finally
            ioMailItem = Nothing
            adrMails = Nothing
            responses = Nothing
        End Try
        'finir le trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Restores the user parameters saved in PreInit from the same field, closes response windows
    ''' so none carry over, then runs the final tasks. If CommonTasks is not Ok, the method returns
    ''' early and the restore never happens.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim ioFolder As OutlookApi.MAPIFolder = Nothing
        Dim oInspector As OutlookApi.Inspector = Nothing
        'declenchement du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim ioReadyState As ReadyState
            ioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)

            closeAllResponseWindow()
            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la " & _
                                                        "classe : " & Me.GetType().ToString(), ex)
            ioEx.ErrorNumber = CType(enuExceptionNumber.AU7x5109_TestComplete_Error, System.Int32)
            Trace.TraceError("Error : " & ioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ioEx
        Finally
            'Lib de la mémoire
            oInspector = Nothing
        End Try
        'arret du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns every open inspector holding a MailItem whose lowercased caption starts with the
    ''' lowercased var_responseCaption resource, a space and the lowercased sSubject. Because this
    ''' is a prefix test, extra text after the subject still matches; an empty list means nothing
    ''' matched.
    ''' </summary>
    Private Function getResponseMailFromInspector(ByVal sSubject As String) As List(Of OutlookApi.MailItem)
        Dim io_MAPIFolder As OutlookApi.MAPIFolder
        Dim m_Inspector As OutlookApi.Inspector = Nothing
        Dim ioList As New List(Of OutlookApi.MailItem)
        'declenchement du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "getResponseMailFromInspector")

        Try
            For Each m_Inspector In ApplicationManager.Application.Inspectors
                If m_Inspector.Caption.ToLower.StartsWith(Me.Resources.GetStringValue("var_responseCaption").ToLower & " " & sSubject.ToLower) Then
                    If TypeOf m_Inspector.CurrentItem Is OutlookApi.MailItem Then
                        ' Save writes the window's current content to the item before it is
                        ' listed. This happens even for windows that Test then rejects for being
                        ' one of several.
                        CType(m_Inspector.CurrentItem, OutlookApi.MailItem).Save()
                        ioList.Add(CType(m_Inspector.CurrentItem, OutlookApi.MailItem))
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "getResponseMailFromInspector")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getResponseMailFromInspector de la " & _
                                                        "classe : " & Me.GetType().ToString(), ex)
            ioEx.ErrorNumber = CType(enuExceptionNumber.AU7x5109_getResponseMailFromInspector_Error, System.Int32)
            Trace.TraceError("Error : " & ioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "getResponseMailFromInspector")
            Throw ioEx
        Finally
            'Lib de la mémoire
            io_MAPIFolder = Nothing
            m_Inspector = Nothing
        End Try
        'arret du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "getResponseMailFromInspector")

        Return ioList

    End Function

    ''' <summary>
    ''' Closes, discarding changes, every inspector whose caption starts with the response caption
    ''' and the mail-4 subject resource. The scan runs twice because closing a window removes it
    ''' from the Inspectors collection being walked, which can make For Each step past the next
    ''' window; the second pass catches those.
    ''' </summary>
    Public Sub closeAllResponseWindow()
        Dim m_Inspector As OutlookApi.Inspector = Nothing
        'declenchement du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "closeAllResponseWindow")
        Try
            For cpt As Integer = 1 To 2
                For Each m_Inspector In ApplicationManager.Application.Inspectors
                    If m_Inspector.Caption.ToLower.StartsWith(Me.Resources.GetStringValue("var_responseCaption").ToLower & " " & Me.Resources.GetStringValue("mail-4_property_subject").ToLower) Then
                        m_Inspector.Close(OutlookApi.OlInspectorClose.olDiscard)
                    End If
                Next
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "closeAllResponseWindow")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du closeAllResponseWindow de la " & _
                                                        "classe : " & Me.GetType().ToString(), ex)
            ioEx.ErrorNumber = CType(enuExceptionNumber.AU7x5109_closeAllResponseWindow_Error, System.Int32)
            Trace.TraceError("Error : " & ioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "closeAllResponseWindow")
            Throw ioEx
        Finally
            m_Inspector = Nothing
        End Try

        'arret du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "closeAllResponseWindow")
    End Sub


#End Region

#Region "Localisation des AssignedUnit"
    ''' <summary>
    ''' Creates the nested ResourceManager keyed by this class's name. The casts to ResourceManager
    ''' in PreInit and Test depend on this having run first.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
    End Sub


    ''' <summary>
    ''' Adds the store type found in PreInit and chooses the query text from it. Because it lives on
    ''' pioResources, every phase that reads the resources sees the same value.
    ''' </summary>
    Public Class ResourceManager
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Starts at Exchange. PreInit sets it to None or OtherAccount for a non-Exchange default
        ''' store and leaves it unchanged otherwise.
        ''' </summary>
        Private pieStateStore As enuStoreType = enuStoreType.Exchange
        Public Property DefaultStoreType() As enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(ByVal Value As enuStoreType)
                pieStateStore = Value
            End Set
        End Property
        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' None gives the Html_Query_NotExchange text; Exchange and OtherAccount both fall through
        ''' to Case Else and get Html_Query.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                Select Case Me.DefaultStoreType
                    Case enuStoreType.None
                        Return MyBase.GetStringValue("Html_Query_NotExchange")
                    Case Else
                        Return MyBase.GetStringValue("Html_Query")
                End Select
            End Get
        End Property
    End Class
#End Region

#Region " Enumération de gestion d'erreur."


    ''' <summary>
    ''' Each member is the ErrorNumber that the named method's catch block sets when it wraps an
    ''' exception that is not already a WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x5109_PreInit_Error = 2224189

        AU7x5109_Init_Error = 2224190

        AU7x5109_InitComplete_Error = 2224191

        AU7x5109_PreTest_Error = 2224192

        AU7x5109_Test_Error = 2224193

        AU7x5109_TestComplete_Error = 2224195

        AU7x5109_getResponseMailFromInspector_Error = 2224196

        AU7x5109_closeAllResponseWindow_Error = 2224197

    End Enum

    ''' <summary>
    ''' Values of ResourceManager.DefaultStoreType: None for a non-Exchange default store without
    ''' accounts, OtherAccount for a non-Exchange store with accounts, Exchange otherwise.
    ''' </summary>
    Friend Enum enuStoreType

        None = 0

        Exchange = 1

        OtherAccount = 2

    End Enum

#End Region

End Class
