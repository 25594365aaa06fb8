Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Imports MSOutlook = Microsoft.Office.Interop.Outlook

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Constantes.Components


''' <summary>
''' Checks one mail client exercise: it creates a tagged task, then passes only if the notes folder
''' is the current folder and at least one note was created after set-up. Cleanup deletes the tagged
''' task and those notes.
''' </summary>
Friend Class AU7x4210
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Permet de stocker les informations des balises utilisateurs de l'intrinsèque
    ''' <see cref="UserParameters"/>
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As New UserParameters()

    ''' <summary>
    ''' Permet de stocker les informations des objets JalraLor <see cref="JalralorFolderManager"/>
    ''' </summary>
    ''' <remarks></remarks>
    Private pioJalralorManager As New JalralorFolderManager()
    
    ''' <summary>
    ''' Permet de stocker les informations des fonctions mutualisées intrinsèques des composants <see cref="Tools.Common"/>
    ''' </summary>
    ''' <remarks></remarks>
    Private pioCommon As New Tools.Common()

    ''' <summary>
    ''' Permet de stocker les informations des BB de l'intrinsèque <see cref="DialogBox"/>
    ''' </summary>
    ''' <remarks></remarks>
    Private pioDialogBox As New DialogBox()

    ''' <summary>
    ''' Définit la date d'initialisation de l'application (fonction init et/ou initcomplete)
    ''' </summary>
    ''' <remarks></remarks>
    Private dDateInit As Date
    ''' <summary>
    ''' Définit l'Inspector courant de la note dite de référence
    ''' </summary>
    ''' <remarks></remarks>
    Private oCurrentNote As MSOutlook.NoteItem = Nothing
    ''' <summary>
    ''' Définit les NoteItem ajoutés
    ''' </summary>
    ''' <remarks></remarks>
    Private oListNote As New List(Of MSOutlook.NoteItem)

    ''' <summary>
    ''' Identifiant unique
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths() _
        As Office.V2007.Outlook.Component.Paths
        Get
            ' The base holds the paths untyped. The cast fails if it holds another Paths type.
            Return CType(MyBase.pioPaths, Office.V2007.Outlook.Component.Paths)
        End Get
        Set(ByVal aoValue As Office.V2007.Outlook.Component.Paths)
            MyBase.pioPaths = aoValue
        End Set
    End Property

    ''' <summary>
    ''' Numéro d'exception
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own consecutive error number so a trace shows where the failure
        ''' happened.
        ''' </summary>
        AU7x4210_PreInit_Error = 2043952
        AU7x4210_Init_Error = 2043953
        AU7x4210_InitComplete_Error = 2043954
        AU7x4210_PreTest_Error = 2043955
        AU7x4210_Test_Error = 2043956
        AU7x4210_TestComplete_Error = 2043957
        AU7x4210_getListOfNewNote_Error = 2043958
    End Enum

#Region " PRE-INITIALISATION "
    ''' <summary>
    ''' Verification de l'environnement
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreInit")
        Trace.Indent()

        Try

            'On vérifie que Outlook est installé
            PreInit = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' The early exits return the not-ready state from the failing check. The Finally block
            ' still runs, and the base PreInit is not called.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si l'environnement n'est pas conforme, on arrete le testeur
                Exit Function
            End If


            'Détection si une boite de dialogue ouverte !
            'Le testeur n'est pas arreté donc n'est pas visible dans la liste du testeur
            'Pour continuer à tester,il faut à l'utilisateur fermer la boite de dialogue
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            ' An open dialog box stops set-up here until the user closes it.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si l'environnement n'est pas conforme, on arrete le testeur
                Exit Function
            End If

            'Si aucune boite de dialogue n'est ouverte
            'On affecte les réponses aux variables internes aux intrinsèques

            'Gestion des boites de dialogue
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            'Vérification des tâches communes
            PreInit = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Only when the common tasks also report Ready are the user settings saved and the
            ' tasks folder shown.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            'Sauvegarde des paramètres utilisateurs à modifier par rapport à l'énoncé ('RestoreParamUser' dans TestComplete)
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            'Affichage du dossier Tâches
            pioCommon.displayExplorer(MSOutlook.OlDefaultFolders.olFolderTasks, MSOutlook.OlWindowState.olMaximized)

            'Traitements post condition du pre-initialise
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception that is already wrapped is rethrown unchanged, so its error number is
            ' kept.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the number for this phase.
            Dim lo_ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            lo_ex.ErrorNumber = enuExceptionNumber.AU7x4210_PreInit_Error
            Trace.TraceError("Error : " & lo_ex.ToString)
            Throw lo_ex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreInit")
        End Try

        ' This is reached only when every check above reported Ready.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " INITIALISATION "
    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFolder As MSOutlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Init")
        Trace.Indent()

        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFolderInfosDest As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            'Récupération des chemins d'accès aux fichiers/dossiers sources et destination
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Affiche le dossier courant
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            'Traitement post condition de l'initialise
            'Message CBT global si aucun message Error ou Fatal
            My.Component.Init.FinalTasks(Me.Resources)

        Catch whae As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim woe As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            woe.ErrorNumber = enuExceptionNumber.AU7x4210_Init_Error
            Trace.TraceError("Error : " & woe.ToString)
            Throw woe
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Init")
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosDest = Nothing
        End Try

        Return MyBase.Init()

    End Function
#End Region

#Region " INIT COMPLET "
    ''' <summary>
    ''' Traitements effectués après l'initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oOEItemBase As MSOutlook.Inspector = Nothing
        Dim oTask As MSOutlook.TaskItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".InitComplete")
        Trace.Indent()

        Try

            'Une tache et un contact sont ajoutés à leurs dossiers respectifs 
            'l'utilisateur doit modifier les champs obligatoires des questions posées de l'énoncé
            'Les valeurs des ces objets doivent être comparées à celles des objets modifiés lors du TestComplete
            'La liste de différences est générée par la fonction Test

            oTask = My.Component.ApplicationManager.Application.CreateItem(MSOutlook.OlItemType.olTaskItem)
            ' The task is saved once empty and again after its fields are set. The second Save is
            ' what stores the subject, dates, importance and tag.
            oTask.Save()
            oTask.Subject = Me.Resources.GetStringValue("subject_task")
            ' Dates are relative to the run day. Run on day D, the task starts on D+1 and is due
            ' on D+3.
            oTask.StartDate = Today.AddDays(1)
            oTask.DueDate = Today.AddDays(3)
            oTask.Importance = MSOutlook.OlImportance.olImportanceHigh
            ' TestComplete finds this task by the JALRALOR property in the tasks folder, so the
            ' tag must stay on it.
            oTask.UserProperties.Add("JALRALOR", MSOutlook.OlUserPropertyType.olText)
            oTask.Save()

            'On stocke la date et l'heure du createitem pour réaliser une comparaison avec les items créés par l'utilisateur
            dDateInit = Now()

            'il faut recupérer la liste des clés (NoteItem) qui sont ouvertes et qui ne sont pas 
            'affecté à la proprieté UserProperty["JALRALOR"]
            For Each oOEItemBase In My.Component.ApplicationManager.Application.Inspectors
                ' Notes already open at set-up are tagged with JALRALOR so that getListOfNewNote
                ' leaves them out. The tag is added to ItemProperties and is not saved here.
                If TypeOf oOEItemBase.CurrentItem Is MSOutlook.NoteItem Then
                    If pioCommon.isInspectorOpened(oOEItemBase) Then
                        CType(oOEItemBase.CurrentItem, MSOutlook.NoteItem).ItemProperties.Add("JALRALOR", MSOutlook.OlUserPropertyType.olText)
                    End If
                End If
            Next oOEItemBase

        Catch whae As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim woe As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            woe.ErrorNumber = enuExceptionNumber.AU7x4210_InitComplete_Error
            Trace.TraceError("Error : " & woe.ToString)
            Throw woe
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".InitComplete")
        End Try

        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PRE-TEST "
    ''' <summary>
    ''' Verification de l'environnement utilisateur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oFolder As MSOutlook.MAPIFolder = Nothing
        Dim ofileSource As MSOutlook.AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreTest")
        Trace.Indent()

        Try

            'Traitements post condition du pretest
            PreTest = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The explorer check runs only after the common tasks report Ready.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            PreTest = My.Component.PreTest.hasExplorer(Me.Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            'Fenetre de Office 
            My.Component.ApplicationManager.Activate()

        Catch whae As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim woe As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            woe.ErrorNumber = enuExceptionNumber.AU7x4210_PreTest_Error
            Trace.TraceError("Error : " & woe.ToString)
            Throw woe
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreTest")

        End Try

        Return MyBase.PreTest()

    End Function
#End Region

#Region " TEST "
    ''' <summary>
    ''' Test de l'environnement utilisateur
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oNoteItem As MSOutlook.NoteItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Test")
        Trace.Indent()
        ' The result is created before any check, so the caller always receives one, even on the
        ' early returns.
        result = New AssignedUnit.Result()

        Try

            'On vérifie que l'utilisateur a afficher l'explorer Notes dans la fenêtres Explorer de la tâche
            If My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.FolderPath.ToLower <> My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderNotes).FolderPath.ToLower Then


                ' Folder paths are compared in lower case, so a difference in case alone does not
                ' fail this check. This check comes first, so its message wins over the
                ' missing-note message.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


            End If

            'récpération de la liste des notes créées aprés le lancement de l'application
            oListNote = getListOfNewNote()
            ' No note created since set-up gives a score of 0.
            If oListNote.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Afichage d'une note créée par l'uitlisateur 
            oNoteItem = oListNote.Find(AddressOf inspectorOpenened)

            ' Find returns Nothing when no new note has an open window. The attempt still scores
            ' 100, and nothing is brought to the front.
            If Not oNoteItem Is Nothing Then
                oNoteItem.GetInspector.Activate()
            End If

            ' The score is either 0 or 100, with no partial credit.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch whae As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim woe As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            woe.ErrorNumber = enuExceptionNumber.AU7x4210_Test_Error
            Trace.TraceError("Error : " & woe.ToString)
            Throw woe
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Test")

        End Try

        ' Only the scoring path reaches this line. The early returns above also report Ready, with
        ' a score of 0.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TESTCOMPLETE "

    ''' <summary>
    ''' Traitement overrides précédents
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oFolder As MSOutlook.MAPIFolder = Nothing
        Dim oItem As MSOutlook.NoteItem = Nothing
        Dim oOeItem As MSOutlook.Inspector = Nothing
        Dim ereadyState As AssignedUnit.ReadyState
        Dim oTask As MSOutlook.TaskItem = Nothing
        Dim iLoop As Integer
        Dim iItemCount As Integer = 0

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".TestComplete")
        Trace.Indent()

        Try

            'Traitements post condition du testcomplete
            'Restoration des paramètres mutualisés de GS pour les autres travaux didactiques

            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then

                ' Everything in this block runs only when the Outlook.Application.12 ProgID
                ' resolves. Otherwise nothing is restored or deleted, and only the base
                ' TestComplete runs.
                ereadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If ereadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return ereadyState
                End If

                'Rétablissement des paramètres utilisateur
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                ' If the learner deleted the tagged task, nothing is found and this step is
                ' skipped.
                oTask = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderTasks))
                If Not oTask Is Nothing Then
                    If Not oTask.GetInspector Is Nothing Then
                        ' The edit window is closed without saving before the task is deleted.
                        CType(oTask.GetInspector, MSOutlook.Inspector).Close(MSOutlook.OlInspectorClose.olDiscard)
                    End If
                    pioJalralorManager.deleteJalralorItem(oTask, Me.Resources)
                End If

                oFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderNotes)

                ' The count is taken once and the loop walks it from the last item down to 1.
                ' Deleting an item therefore does not shift the 1-based indexes still to be
                ' visited.
                iItemCount = oFolder.Items.Count

                'récpération de la liste des notes créé aprés le lancement de l'application
                oListNote = getListOfNewNote()


                'suppression des notes créées par le candidat
                For iLoop = iItemCount To 1 Step -1
                    If TypeOf oFolder.Items(iLoop) Is MSOutlook.NoteItem = True Then
                        ' equalItem reads oCurrentNote, so this field must be set before each
                        ' Exists call.
                        oCurrentNote = CType(oFolder.Items(iLoop), MSOutlook.NoteItem)
                        ' Matching is by CreationTime only. Any note in the folder whose creation
                        ' time equals that of a listed note is deleted.
                        If oListNote.Exists(AddressOf equalItem) Then
                            If Not oCurrentNote.GetInspector Is Nothing Then
                                CType(oCurrentNote.GetInspector, MSOutlook.Inspector).Close(MSOutlook.OlInspectorClose.olDiscard)
                            End If
                            pioJalralorManager.deleteJalralorItem(oCurrentNote, Me.Resources)
                        End If
                    End If
                   
                Next


                'fermeture des fenetres editions des noteItem
                For iInsp As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    oOeItem = My.Component.ApplicationManager.Application.Inspectors.Item(iInsp)
                    ' This second pass closes edit windows of new notes that the folder pass did
                    ' not reach, discarding their content.
                    If TypeOf oOeItem.CurrentItem Is MSOutlook.NoteItem Then
                        oCurrentNote = CType(oOeItem.CurrentItem, MSOutlook.NoteItem)
                        If oListNote.Exists(AddressOf equalItem) Then
                            oOeItem.Close(MSOutlook.OlInspectorClose.olDiscard)
                        End If

                    End If
                Next

                My.Component.TestComplete.FinalTasks(Me.Resources)

            End If

        Catch whae As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim woe As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            woe.ErrorNumber = enuExceptionNumber.AU7x4210_TestComplete_Error
            Trace.TraceError("Error : " & woe.ToString)
            Throw woe
        Finally

            oTask = Nothing
            oOeItem = Nothing
            oFolder = Nothing
            oItem = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".TestComplete")
        End Try

        Return MyBase.TestComplete()

    End Function
#End Region

#Region " METHODES NON OVERRIDES "

    ''' <summary>
    ''' récupération de la liste des notes créées apres le lancement de l'application
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getListOfNewNote() As List(Of MSOutlook.NoteItem)
        Dim olistItem As New List(Of MSOutlook.NoteItem)
        Dim oInspector As MSOutlook.Inspector = Nothing
        Dim oNoteItem As MSOutlook.NoteItem = Nothing
        Dim oFolder As MSOutlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".getListOfNewNote")
        Trace.Indent()

        Try
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf oInspector.CurrentItem Is MSOutlook.NoteItem Then
                    If pioCommon.isInspectorOpened(oInspector) Then
                        oNoteItem = CType(oInspector.CurrentItem, MSOutlook.NoteItem)
                        ' Only notes opened after dDateInit and lacking the JALRALOR property
                        ' count. InitComplete adds that property to notes already open. VB "And"
                        ' does not short-circuit, so ItemProperties.Item is evaluated for every
                        ' open note, even older ones.
                        If oNoteItem.CreationTime > dDateInit And oNoteItem.ItemProperties.Item("JALRALOR") Is Nothing Then
                            olistItem.Add(CType(oInspector.CurrentItem, MSOutlook.NoteItem))
                        End If
                    End If
                End If
            Next oInspector

            oFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderNotes)

            ' Every folder item is treated as a NoteItem here. Any other item type raises an error
            ' that is wrapped with the getListOfNewNote error number.
            For Each oNoteItem In oFolder.Items
                ' This overwrites the shared oCurrentNote field that equalItem compares against.
                ' The folder pass skips notes already taken from an open window, judged by equal
                ' CreationTime.
                oCurrentNote = oNoteItem
                If Not olistItem.Exists(AddressOf equalItem) Then
                    ' The folder pass checks only creation time, not the JALRALOR property.
                    If oNoteItem.CreationTime > dDateInit Then
                        olistItem.Add(oNoteItem)
                    End If
                End If
            Next



        Catch whae As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim woe As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewNote de la classe : " & Me.GetType().ToString(), ex)
            woe.ErrorNumber = enuExceptionNumber.AU7x4210_getListOfNewNote_Error
            Trace.TraceError("Error : " & woe.ToString)
            Throw woe
        Finally
            oFolder = Nothing
            oNoteItem = Nothing
            oInspector = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".getListOfNewNote")
        End Try

        Return olistItem
    End Function

    ''' <summary>
    ''' Predicate for List.Exists that compares against the oCurrentNote field, not a parameter. Two
    ''' notes with the same CreationTime are treated as the same note.
    ''' </summary>
    Private Function equalItem(ByVal item As MSOutlook.NoteItem) As Boolean
        If item.CreationTime = oCurrentNote.CreationTime Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Predicate for List.Find: it picks the first listed note whose edit window is open.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As MSOutlook.NoteItem) As Boolean


        If pioCommon.isInspectorOpened(item.GetInspector) Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

End Class
