Option Explicit On
Option Strict On
Option Infer Off

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


Friend Class AU7x5117
    Inherits AssignedUnitModel

#Region " Membres "

#Region "Objets locaux : Bar/Window/Menus/Objets etc "
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

#End Region
    ''' <summary>
    ''' Cutoff set in InitComplete. A note created at this exact time or earlier is not new
    ''' because the comparisons are strict.
    ''' </summary>
    Private dDateInit As DateTime
    ''' <summary>
    ''' The value equalItem compares against. It is overwritten by every loop that calls
    ''' equalItem.
    ''' </summary>
    Private oCurrentNote As Microsoft.Office.Interop.Outlook.NoteItem = Nothing
    ''' <summary>
    ''' Reassigned by Test and again by TestComplete with a fresh result of getListOfNewNote.
    ''' </summary>
    Private oListNote As New List(Of Microsoft.Office.Interop.Outlook.NoteItem)

#End Region

    '''-----------------------------------------------------------------------------
    ''' <summary>
    '''     Retourne le GUID de l'unité assignée.
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property with a typed view of pioPaths. CType throws
    ''' InvalidCastException if pioPaths holds an incompatible type, and the setter stores the
    ''' value unchecked.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode que doivent avoir toutes les unités assignées.
    ''' 
    ''' Cette méthode effectue les opérations suivantes : Préinitialisation de chaque
    ''' Unité Assignée. Le but est de vérifier les pré-conditions. Ex: Visibilité de
    ''' l'application. Vérification de la non - visibilité de la boite de dialogue
    ''' de la composante.
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        'Opérations spécifiques à l'unité assignée

        Try
            'Controle de la pre-condition de la composante : Application Outlook
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check returns its own non-ready state at once, so later checks and setup
            ' never run on a failed precondition.
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return (oReadyState)
            End If

            'Controle de la pre-condition de la composante: BoiteDeDialogueFermee()
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return (oReadyState)
            End If

            'S'assurer que la boite de dialogue est bien referencée
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'Controle de la pre-condition de la composante
            oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return (oReadyState)
            End If
            ' Settings are saved here only after every check has passed, and TestComplete
            ' restores them.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            ' Opens the Tasks folder maximized, so the learner starts outside Notes. Test then
            ' requires the default Notes folder to be the current one.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim specificException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            specificException.ErrorNumber = CInt(enuExceptionNumber.AU7x5117_PreInit_Error)
            Trace.TraceError("Error : " + specificException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw specificException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every check above is ready.
        Return MyBase.PreInit

    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet l'initilisation de l'unité assignée.
    ''' 
    ''' Cette méthode doit faire entrer l'unité assignée dans l'état initialisé.
    ''' L'unité assignée est initialisée après que les documents spécifiés (La
    ''' procédure est stockée sous la forme d'un ou plusieurs documents, par
    ''' exemple un document Word, un document PowerPoint et un document Excel) aient
    ''' été affichés dans une application hôte. Aucune interaction avec les données
    ''' de la procédure (lecteur de code Visual Basic) ne doit avoir lieu avant que
    ''' l'état Initialisé n'ait été atteint, de sorte que les utilisateurs puissent
    ''' être invités à entrer des données. Cette méthode peut donc être utilisée afin
    ''' de définir l'état initial des documents. Par exemple, la cellule A1 de la
    ''' feuille de calcul 1 peut être sélectionnée, une formule peut être appliquée à
    ''' une cellule pour fournir le résultat désiré via macro ou script.
    ''' 
    ''' Cette méthode effectue les opérations suivantes : Initialisation de la
    ''' composante, des paramètres d'utilisation, de la boite de dialogue, passage
    ''' dans l’état initialisé.
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oCurrentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Base.Component.FileInfos
        Dim pioFolderInfos As Base.Component.FolderInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        '************************************************************************
        Try
            'Opérations spécifiques à l'unité assignée
            pioFolderInfos = New Base.Component.FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' Shows the explorer's current folder as it is. PreInit already selected the Tasks
            ' folder.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            My.Component.Init.FinalTasks(Resources)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Throw the exception to the upper level
            Throw
        Catch ex As Exception
            'Catch unexpected exceptions
            Dim specificException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            specificException.ErrorNumber = CInt(enuExceptionNumber.AU7x5117_Init_Error)
            Trace.TraceError("Error : " + specificException.ToString())
            'Throw it to the upper level
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw specificException
        Finally
            'Libération des objets et dispose des objets
            pioFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        '************************************************************************

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    '''<Summary>
    ''' Cette methode est définie comme le point d'entrée où la CT doit préparer le
    ''' scénario dans l’état désiré. Au moment où cette méthode est appelée,
    ''' l'information correste doit être présente dans la fenêtre à état connu. Cette
    ''' information peut provenir directement des propriétés du fichier de
    ''' configuration ou bien des paramètres de l’appel
    '''</Summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim oTaskItem As Microsoft.Office.Interop.Outlook.TaskItem = Nothing


        Try

            ' The task is built in two saves. The subject, dates, importance and tag only
            ' become stored with the second Save.
            oTaskItem = CType(My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem), Microsoft.Office.Interop.Outlook.TaskItem)
            oTaskItem.Save()
            oTaskItem.Subject = Resources.GetStringValue("subject_task")
            ' Relative to the day InitComplete runs: run on day D, the task starts on D+1 and
            ' is due on D+3.
            oTaskItem.StartDate = Today().AddDays(1)
            oTaskItem.DueDate = Today().AddDays(3)
            oTaskItem.Importance = Microsoft.Office.Interop.Outlook.OlImportance.olImportanceHigh
            ' The JALRALOR user property is the tag TestComplete searches for with
            ' getObjectTaggedFromFolder to find and delete this task.
            oTaskItem.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            oTaskItem.Save()

            Dim oNotesOL As Microsoft.Office.Interop.Outlook.MAPIFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes), Microsoft.Office.Interop.Outlook.MAPIFolder)
            Dim oNoteOL As Microsoft.Office.Interop.Outlook.NoteItem

            ' Removes notes in the Notes folder that carry the JALRALOR property. Any open
            ' inspector on such a note is closed with olDiscard first, so no window stays open
            ' on a deleted item.
            For iNote As Integer = oNotesOL.Items.Count To 1 Step -1
                oNoteOL = CType(oNotesOL.Items.Item(iNote), Microsoft.Office.Interop.Outlook.NoteItem)
                If oNoteOL.ItemProperties("JALRALOR") IsNot Nothing Then
                    If pioCommon.isInspectorOpened(oNoteOL.GetInspector) Then CType(oNoteOL.GetInspector, Microsoft.Office.Interop.Outlook.Inspector).Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    oNoteOL.Delete()
                End If
            Next

            'Initialisation de la date : calcul de la date minimum pour la recherche des ITEMS
            dDateInit = Now

            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf oInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.NoteItem Then
                    ' Tagging notes already open in an inspector marks them as existing before
                    ' the exercise, so getListOfNewNote skips them. The loop above only
                    ' reached tagged notes stored in the Notes folder.
                    If pioCommon.isInspectorOpened(oInspector) Then DirectCast(oInspector.CurrentItem, Microsoft.Office.Interop.Outlook.NoteItem).ItemProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
                End If
            Next

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim specificException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            specificException.ErrorNumber = CInt(enuExceptionNumber.AU7x5117_InitComplete_Error)
            Trace.TraceError("Error : " + specificException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw specificException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function


    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        'Réactivation de l'application
        Dim oNotesOL As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return (oReadyState)
            End If

            ' Test reads ActiveExplorer, so a missing explorer must stop the attempt here with
            ' the returned state.
            oReadyState = My.Component.PreTest.hasExplorer(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return (oReadyState)
            End If
            'Activation de l'application
            My.Component.ApplicationManager.Activate(False)


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim specificException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            specificException.ErrorNumber = CInt(enuExceptionNumber.AU7x5117_PreTest_Error)
            Trace.TraceError("Error : " + specificException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw specificException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result
        Dim oInspectorOpenedFind As Microsoft.Office.Interop.Outlook.NoteItem = Nothing
        Try
            '............Le bon dossier notes Outlook est il ouvert
            If Not (My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.FolderPath.ToLower = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes).FolderPath.ToLower) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return (New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok))
            End If
            ' No note created after dDateInit, open or stored, gives response B with score 0.
            oListNote = getListOfNewNote()
            If oListNote.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return (New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok))
            End If

            'Activation de la fenetre listant les notes ... 
            oInspectorOpenedFind = oListNote.Find(AddressOf inspectorOpenened)
            If Not oInspectorOpenedFind Is Nothing Then
                oInspectorOpenedFind.GetInspector.Activate()
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim specificException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            specificException.ErrorNumber = CInt(enuExceptionNumber.AU7x5117_Test_Error)
            Trace.TraceError("Error : " + specificException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw specificException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Every completed test returns Ok. Success or failure is carried only by
        ' result.Score and result.Message.
        Return (New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok))
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim i As Integer = 0
        Dim oNotesOL As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oNoteOL As Microsoft.Office.Interop.Outlook.NoteItem = Nothing
        '****************
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        '****************
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim oReadyState As Base.AssignedUnit.ReadyState
        Dim item As Microsoft.Office.Interop.Outlook.TaskItem = Nothing
        Try

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return (oReadyState)
            End If
            ' Puts back the user settings stored by SaveParamUser in PreInit.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            ' Removes the task created in InitComplete, closing any open inspector on it with
            ' olDiscard first. When no tagged task is found, this step is skipped.
            item = CType(pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)), Microsoft.Office.Interop.Outlook.TaskItem)
            If Not item Is Nothing Then
                If pioCommon.isInspectorOpened(item.GetInspector) Then CType(item.GetInspector, Microsoft.Office.Interop.Outlook.Inspector).Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                pioJalralorManager.deleteJalralorItem(item, Resources)
            End If

            oNotesOL = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes)

            ' The list is rebuilt rather than reusing the one from Test, so notes created
            ' after Test also get cleaned up.
            oListNote = getListOfNewNote()

            ' oCurrentNote must hold the stored note before equalItem is called through
            ' Exists. Inspectors on matching notes are closed with olDiscard before Delete.
            For i = oNotesOL.Items.Count To 1 Step -1
                oNoteOL = CType(oNotesOL.Items.Item(i), Microsoft.Office.Interop.Outlook.NoteItem)
                oCurrentNote = oNoteOL
                If oListNote.Exists(AddressOf equalItem) Then
                    If pioCommon.isInspectorOpened(oCurrentNote.GetInspector) Then CType(oCurrentNote.GetInspector, Microsoft.Office.Interop.Outlook.Inspector).Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    oNoteOL.Delete()
                End If
            Next


            ' A note open in an inspector that was never saved is not in the Notes folder, so
            ' the loop above cannot reach it. Closing it with olDiscard removes it without
            ' saving.
            For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)
                If TypeOf oInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.NoteItem Then
                    oCurrentNote = CType(oInspector.CurrentItem, Microsoft.Office.Interop.Outlook.NoteItem)
                    If oListNote.Exists(AddressOf equalItem) Then oInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                End If
            Next


            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim specificException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            specificException.ErrorNumber = CInt(enuExceptionNumber.AU7x5117_TestComplete_Error)
            Trace.TraceError("Error : " + specificException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw specificException
        Finally
            item = Nothing
            oNotesOL = Nothing
            oNoteOL = Nothing
            '*******************************************************************
            oInspector = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function


    Private Function getListOfNewNote() As List(Of Microsoft.Office.Interop.Outlook.NoteItem)
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewNote")
        Dim ListOfNewItem As New List(Of Microsoft.Office.Interop.Outlook.NoteItem)
        Dim oCurrentInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oCurrentItem As Microsoft.Office.Interop.Outlook.NoteItem = Nothing
        Dim oNotesOL As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oNoteOL As Microsoft.Office.Interop.Outlook.NoteItem = Nothing
        Try


            ' Only notes in inspectors that isInspectorOpened accepts are examined, so unsaved
            ' notes in open windows are included.
            For Each oCurrentInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf oCurrentInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.NoteItem AndAlso pioCommon.isInspectorOpened(oCurrentInspector) Then
                    oCurrentItem = CType(oCurrentInspector.CurrentItem, Microsoft.Office.Interop.Outlook.NoteItem)
                    ' A note counts as new only if created after dDateInit and not tagged
                    ' JALRALOR. Notes already open when InitComplete ran were tagged there, so
                    ' they never count even if saved later.
                    If oCurrentItem.CreationTime > dDateInit And oCurrentItem.ItemProperties.Item("JALRALOR") Is Nothing Then ListOfNewItem.Add(CType(oCurrentInspector.CurrentItem, Microsoft.Office.Interop.Outlook.NoteItem))

                End If
            Next

            ' Stored notes are scanned after the open inspectors, so an open note takes
            ' precedence over its stored copy in the list.
            oNotesOL = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes)

            For Each oNoteOL In oNotesOL.Items
                oCurrentNote = oNoteOL
                ' equalItem reads oCurrentNote, so it must be assigned above before this
                ' Exists call. This skips a stored note already added from an open inspector
                ' with the same CreationTime, so such a note is not counted twice.
                If Not ListOfNewItem.Exists(AddressOf equalItem) Then
                    If oNoteOL.CreationTime > dDateInit Then ListOfNewItem.Add(oNoteOL)
                End If
            Next

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewNote")
            Throw
        Catch ex As Exception
            Dim specificException As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewNote de la classe : " + Me.GetType.ToString, ex)
            specificException.ErrorNumber = CInt(enuExceptionNumber.AU7x5117_getListOfNewNote_Error)
            Trace.TraceError("Error : " + specificException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewNote")
            Throw specificException
        Finally
            oNotesOL = Nothing
            oNoteOL = Nothing
            oCurrentInspector = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewNote")


        Return ListOfNewItem
    End Function

    ''' <summary>
    ''' Predicate for List.Exists, which passes only one argument, so the other side is the
    ''' oCurrentNote field. Callers must set oCurrentNote first. Notes are matched by
    ''' CreationTime alone, and any exception while reading the times counts as no match.
    ''' </summary>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.NoteItem) As Boolean
        Try
            If item.CreationTime = oCurrentNote.CreationTime Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Predicate for List.Find that selects notes whose inspector is currently open.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As Microsoft.Office.Interop.Outlook.NoteItem) As Boolean
        If pioCommon.isInspectorOpened(item.GetInspector) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Consecutive numbers, one per phase, carried by the wrapped exception to identify the
    ''' phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5117_PreInit_Error = 2224253
        AU7x5117_Init_Error = 2224254
        AU7x5117_InitComplete_Error = 2224255
        AU7x5117_PreTest_Error = 2224256
        AU7x5117_Test_Error = 2224257
        AU7x5117_TestComplete_Error = 2224258
        AU7x5117_getListOfNewNote_Error = 2224259
    End Enum
End Class
