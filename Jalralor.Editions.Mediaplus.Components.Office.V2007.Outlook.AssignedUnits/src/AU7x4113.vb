' Runs one Outlook exercise through the base manager's phases: it checks and prepares Outlook,
' builds a dedicated mail folder with items, confirms that folder before testing, scores what the
' user set up in a print dialog, and then closes dialogs and restores settings. Each phase returns
' the first ReadyState that is not Ok. If every check passes, it returns the base class result.
' Unexpected exceptions are wrapped in a WindowsApplicationException carrying a phase-specific
' number, while ones already of that type pass through unchanged. The user parameters saved during
' pre-initialisation are the same instance restored at test completion, so both phases must run on
' the same object.
Imports dbg = System.Diagnostics.Trace
Imports System.Runtime.InteropServices
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

#Region "AU7x4113"

Friend Class AU7x4113
    Inherits Plugin.Base.V1.AssignedUnit.Manager

    ' Attributs
    Private pioUserParameters As New UserParameters
    ''' <summary>
    ''' Shared by Init, PreTest and isCorrectMailsSelected, which all locate the same folder under
    ''' the Inbox through it.
    ''' </summary>
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Helper used to show the explorer and the folder, and to empty the working folder once setup
    ''' is done.
    ''' </summary>
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Window helper for the dialog box. A handle of zero from getHwndWindow means no matching
    ''' window was found.
    ''' </summary>
    Private pioDialogBox As New DialogBox

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get

    End Property

    ' Répertoires
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads and writes the base class's path storage directly, so this property and the
            ' base code always see the same Paths object.
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Each check runs in a fixed order, and any non-Ok state is returned at once. Because these
    ''' returns happen inside the Try, the Finally still unindents and logs the exit.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        dbg.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        dbg.Indent()

        Try
            ' OUTLOOK 2003 - VÉRIFICATIONS --------------------------------------------------------------------------

            Dim iclRdyState As Plugin.Base.AssignedUnit.ReadyState

            ' Office 2003 - IsValidApplication
            iclRdyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Stops before touching any windows when the running application is not the expected
            ' one.
            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return (iclRdyState)
            End If

            ' Office 2003 - CommonTasks
            Dim hwnd As IntPtr = pioDialogBox.getHwndWindow(Resources.GetStringValue("var_dialogboxnames"))

            ' Closes any leftover instance of the dialog first. The IsDialogBoxClosed check that
            ' follows would otherwise report a non-Ok state.
            If (hwnd.ToInt32() <> 0) Then
                pioDialogBox.closeWindow(hwnd)
            End If

            ' Office 2003 - IsDialogBoxClosed
            iclRdyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return (iclRdyState)
            End If

            ' Office 2003 - QuickSearchDialogBox
            ' Activation du paramètre "Recherche rapide" de la boite de dialogue
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' Vérifie la présence d'une imprimante
            iclRdyState = My.Component.ApplicationManager.IsPrinterExist(Resources)

            ' A missing printer stops setup here, because the exercise depends on a print dialog.
            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iclRdyState
            End If

            ' Office 2003 - CommonTasks

            iclRdyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' SaveParamUser runs only after every check has passed, so the values stored in
                ' pioUserParameters are the ones TestComplete later restores.
                Return (iclRdyState)
            End If

            ' Office 2003 - SaveParamUser
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Lance Outlook
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            ' OUTLOOK 2003 - ACTIONS FINALES  ----------------------------------------------------------------------

            ' Office 2003 - FinalTasks
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            ' On relance l'erreur si c'est une erreur déjà gérée
            Throw

        Catch ex As Exception

            ' Any failure not already wrapped is reported with this phase's number and traced, so
            ' callers only ever see WindowsApplicationException.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber() = enuExceptionNumber.AU7x4113_PreInit_Error
            dbg.TraceError("Error : " & wae.ToString)
            Throw wae

        Finally

            dbg.Unindent()
            dbg.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")

        End Try

        ' Reached only when every check returned Ok and no exception was thrown.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Setup order matters: the file is copied first, because createJalralorItems receives the same
    ''' Paths. The folder is created before it is fetched, and fetched before items are added to it
    ''' and it is displayed.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        Dim jalralorFolder As OutlookInterop.MAPIFolder
        dbg.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        dbg.Indent()

        Try

            ' Copie de fichier(s)

            Dim folderInfos As New Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            ' Indexes the Paths object with Resources to get the destination, while the source
            ' comes from its SourceFilePath.
            folderInfos.DestinationFolder = Paths(Resources)

            ' Copies a single file, whose source and destination names come from resource keys
            ' ending in _1.
            Dim fileInfos As New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' Création du dossier outlook
            pioJalralorManager.createJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)
            ' Récupération du dossier
            jalralorFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)

            ' Création des éléments offlook
            pioJalralorManager.createJalralorItems(jalralorFolder, Resources, Paths)

            ' Affichage du dossier JALRALOR
            pioCommon.displayFolder(jalralorFolder)

            ' FINAL TASKS
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            ' On relance l'erreur si c'est une erreur déjà gérée
            Throw

        Catch ex As Exception

            ' Uses the same message text as InitComplete, so ErrorNumber is what tells the two
            ' phases apart.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber() = enuExceptionNumber.AU7x4113_Init_Error
            dbg.TraceError("Error : " & wae.ToString)
            Throw wae

        Finally

            dbg.Unindent()
            dbg.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

        End Try

        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"


    ''' <summary>
    ''' Runs after initialisation. It executes the first control of a command bar popup found by ID,
    ''' then empties the working folder through pioCommon.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Dim myCtlBarPopup As CommandBarControl = Nothing

        dbg.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        dbg.Indent()

        Try
            ' If FindControl returns Nothing, or the control is not a popup, the cast or the
            ' Controls access throws. The catch below then wraps that as an InitComplete error.
            ' Controls.Item is 1-based, so Item(1) is the popup's first entry.
            myCtlBarPopup = CType(My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 31289), CommandBarPopup).Controls.Item(1)
            myCtlBarPopup.Execute()

            pioCommon.emptyTheFolder(Resources, Paths)

        Catch ex As WindowsApplicationException
            ' On relance l'erreur si c'est une erreur déjà gérée
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber() = enuExceptionNumber.AU7x4113_InitComplete_Error
            dbg.TraceError("Error : " & wae.ToString)
            Throw wae

        Finally

            dbg.Unindent()
            dbg.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")

        End Try

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' The checks must pass in order before the user is tested: printer, common tasks, an open
    ''' explorer, then the folder's existence, activity, item count and the item tagged "mail-2".
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        Dim myJalralorFolder As OutlookInterop.MAPIFolder = Nothing
        Dim myItem As OutlookInterop.MailItem = Nothing

        dbg.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        dbg.Indent()

        Try
            ' Activate brings Outlook forward only after the explorer is confirmed, and before the
            ' folder is read.
            Dim iclRdyState As Plugin.Base.AssignedUnit.ReadyState

            ' 2003 - IsPrinterExist
            'Vérifie la présence d'une imprimante
            iclRdyState = My.Component.ApplicationManager.IsPrinterExist(Resources)

            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iclRdyState
            End If

            ' ...suite...CommonTasks
            iclRdyState = My.Component.PreTest.CommonTasks(Resources)

            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iclRdyState
            End If

            ' outlook in explorer
            iclRdyState = My.Component.PreTest.hasExplorer(Resources)

            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iclRdyState
            End If

            ' activate
            My.Component.ApplicationManager.Activate()

            ' récupération du folder jalralor
            myJalralorFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)

            ' Test présence + Active du folder jalralor
            iclRdyState = My.Component.PreTest.JalralorFolderExists(myJalralorFolder, Resources)

            ' The existence check comes before the active check, because the folder fetched above
            ' is passed to both.
            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iclRdyState
            End If

            iclRdyState = My.Component.PreTest.isJalralorFolderActive(myJalralorFolder, Resources)

            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iclRdyState
            End If

            ' Présence d'un élément
            iclRdyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(myJalralorFolder, Resources)

            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iclRdyState
            End If

            ' Element 'mail-2'
            iclRdyState = My.Component.PreTest.hasCorrectItemInFolder("mail-2", myJalralorFolder, Resources, True)

            ' The item tagged "mail-2" is checked with the True flag, matching the tag that
            ' isCorrectMailsSelected later looks for.
            If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iclRdyState
            End If

        Catch ex As WindowsApplicationException
            ' On relance l'erreur si c'est une erreur déjà gérée
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber() = enuExceptionNumber.AU7x4113_PreTest_Error
            dbg.TraceError("Error : " & wae.ToString)
            Throw wae

        Finally

            dbg.Unindent()
            dbg.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")

        End Try

        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' The ByRef result is always replaced with a new Result, so any value passed in is discarded.
    ''' Every scored outcome returns Ok; a failed exercise is shown only through Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        dbg.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        dbg.Indent()
        ' Created before the Try so that every early return carries a Result object.
        result = New Plugin.Interfaces.AssignedUnit.Result
        Try

            'Check if mails are selected
            If Not Me.isCorrectMailsSelected Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim hwnd As IntPtr = pioDialogBox.getHwndWindow(Resources.GetStringValue("var_dialogboxnames"))

            ' A zero handle means the dialog is not open, so nothing further can be inspected.
            If (hwnd.ToInt32() = 0) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verify print style
            If Not pioDialogBox.isMemoPrintStyle(hwnd, Resources.GetStringValue("var_printStyle")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verify attachment addon
            If Not pioDialogBox.isCheckedOption(hwnd, Resources.GetStringValue("var_attachmentCheckBox")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only reached when all four checks pass, which gives the full score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' On relance l'erreur si c'est une erreur déjà gérée
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber() = enuExceptionNumber.AU7x4113_Test_Error
            dbg.TraceError("Error : " & wae.ToString)
            Throw wae

        Finally

            dbg.Unindent()
            dbg.WriteLine("FIN function " & Me.GetType.ToString & ".Test")

        End Try

        ' Returned after a full pass. The early returns above produce an equal Ok state.
        Return New PlugIn.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Cleanup runs only when the "Outlook.Application.12" ProgId lookup returns an object.
    ''' Otherwise everything is skipped and the base result is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        dbg.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        dbg.Indent()

        Try

            Dim hwnd As IntPtr

            ' Ferme toutes les fenêtres restantes
            If Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing = False Then
                ' The resource holds several dialog names separated by semicolons; for example
                ' "A;B" gives two names, and each is looked up and closed if present.
                Dim DialogBoxes() As String = Resources.GetStringValue("var_dialogboxnames").Split(";"c)

                For i As Integer = 0 To DialogBoxes.Length() - 1
                    ' On the first pass only, the main explorer window is found by its caption and
                    ' shown maximised. It is therefore restored once before any dialogs are
                    ' closed.
                    If i = 0 Then
                        hwnd = pioDialogBox.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption)
                        pioDialogBox.showHwndWindow(hwnd, DialogBox.enuWindowShowStyle.ShowMaximized)
                    End If
                    hwnd = pioDialogBox.getHwndWindow(DialogBoxes(i))
                    If (hwnd.ToInt32() <> 0) Then
                        pioDialogBox.closeWindow(hwnd)
                    End If
                Next

                ' testcomplete-commontasks
                Dim iclRdyState As Plugin.Base.AssignedUnit.ReadyState
                ' A non-Ok state here returns before user settings are restored and FinalTasks
                ' run.
                iclRdyState = My.Component.TestComplete.CommonTasks(Resources)

                If iclRdyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return (iclRdyState)
                End If

                ' restore paramètre utilisateur
                ' Utilisation du wordmail comme éditeur par défaut
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch ex As WindowsApplicationException
            ' On relance l'erreur si c'est une erreur déjà gérée
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber() = enuExceptionNumber.AU7x4113_TestComplete_Error
            dbg.TraceError("Error : " & wae.ToString)
            Throw wae

        Finally

            dbg.Unindent()
            dbg.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")

        End Try

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "isCorrectMailsSelected"

    ''' <summary>
    ''' Returns True only when exactly two items are selected in the active explorer. Both must be
    ''' mail items whose parent is a folder with the same path as the working folder, compared
    ''' case-insensitively. At least one of them must also carry the "mail-2" user property.
    ''' </summary>
    Private Function isCorrectMailsSelected() As Boolean

        Dim mail_2 As OutlookInterop.MailItem = Nothing
        Dim myJalralorFolder As OutlookInterop.MAPIFolder = Nothing

        dbg.WriteLine("DEBUT function " & Me.GetType.ToString & ".isCorrectMailsSelected")
        dbg.Indent()

        Try


            'Retrieve item 'mail_2'
            myJalralorFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)
            ' Casts the item tagged "mail-2" in the working folder to a mail item; the cast throws
            ' if that item is not a mail.
            mail_2 = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-2", myJalralorFolder), OutlookInterop.MailItem)

            'Check selection
            If My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Count <> 2 Then
                ' Any count other than 2 fails, including an empty selection.
                Return False
            End If

            ' Selection indexes are 1-based, so Item(1) and Item(2) are the two selected items.
            ' Because Or evaluates both sides, both casts below run only after both items are
            ' known to be mail items.
            If (TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(1) Is OutlookInterop.MailItem) = False Or (TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(2) Is OutlookInterop.MailItem) = False Then
                Return False
            End If

            If (TypeOf CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(1), OutlookInterop.MailItem).Parent Is OutlookInterop.MAPIFolder) = False Or (TypeOf CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(2), OutlookInterop.MailItem).Parent Is OutlookInterop.MAPIFolder) = False Then
                Return False
            End If

            ' ToLower on both sides makes the path comparison case-insensitive. Both mails must
            ' sit in the working folder, not merely in a folder with a similar name.
            If Not (CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(1), OutlookInterop.MailItem).Parent, OutlookInterop.MAPIFolder).FolderPath.ToLower = myJalralorFolder.FolderPath.ToLower) Or Not (CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(2), OutlookInterop.MailItem).Parent, OutlookInterop.MAPIFolder).FolderPath.ToLower = myJalralorFolder.FolderPath.ToLower) Then
                Return False
            End If

            ' The And means this fails only when neither selected mail carries "mail-2". For
            ' example, one tagged mail plus one untagged mail from the same folder still passes.
            If (CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(1), OutlookInterop.MailItem).UserProperties("mail-2") Is Nothing And CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Item(2), OutlookInterop.MailItem).UserProperties("mail-2") Is Nothing) Then
                Return False
            End If

        Catch ex As WindowsApplicationException
            ' On relance l'erreur si c'est une erreur déjà gérée
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectMailsSelected de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber() = enuExceptionNumber.AU7x4113_isCorrectMailsSelected_Error
            dbg.TraceError("Error : " & wae.ToString)
            Throw wae

        Finally
            ' On libère les objets
            mail_2 = Nothing
            ' Releases the local references in every outcome, including the early False returns.
            myJalralorFolder = Nothing

            dbg.Unindent()
            dbg.WriteLine("FIN function " & Me.GetType.ToString & ".isCorrectMailsSelected")

        End Try

        ' Reached only when no check above returned False.
        Return True

    End Function

#End Region

    ''' <summary>
    ''' Gives each phase its own error number, assigned to ErrorNumber before the wrapped exception
    ''' is thrown.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x4113_PreInit_Error = 2043808
        AU7x4113_Init_Error = 2043809
        AU7x4113_InitComplete_Error = 2043811
        AU7x4113_PreTest_Error = 2043812
        AU7x4113_Test_Error = 2043813
        AU7x4113_TestComplete_Error = 2043814
        AU7x4113_isCorrectMailsSelected_Error = 2043815
    End Enum

End Class

#End Region
