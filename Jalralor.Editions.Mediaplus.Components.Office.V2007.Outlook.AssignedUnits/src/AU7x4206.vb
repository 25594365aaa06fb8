' Drives one assessed Outlook calendar-printing unit through the lifecycle phases of its base
' manager. PreInit prepares Outlook, Init and InitComplete show the calendar folder in month view,
' PreTest re-checks the environment, Test grades the open print dialog, and TestComplete restores
' the user's settings and closes the windows. Every phase has the same shape: nested trace
' logging, an early return of any non-Ok ReadyState, and wrapping of unexpected exceptions with a
' phase-specific error number. The pioUserParameters instance links PreInit, which saves the
' settings, to TestComplete, which restores them, so both must run on the same object in that
' order.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop.Office
Imports Microsoft.Vbe.Interop.Forms
Imports offMso = Microsoft.Office.Core


Class AU7x4206
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Member Variables"

    'Objets communs
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' pioDialogBox finds top-level windows by title and closes or shows them, and PreInit, Test
    ''' and TestComplete all reuse it.
    ''' </summary>
    Private pioDialogBox As New DialogBox

    ''' <summary>
    ''' There is one error number per phase, rising in call order from 2043927 for PreInit to
    ''' 2043932 for TestComplete, so a caller can tell from ErrorNumber which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        '20439xx plugin
        AU7x4206_PreInit_Error = 2043927
        AU7x4206_Init_Error = 2043928
        AU7x4206_InitComplete_Error = 2043929
        AU7x4206_PreTest_Error = 2043930
        AU7x4206_Test_Error = 2043931
        AU7x4206_TestComplete_Error = 2043932

    End Enum

#End Region

#Region "Identification properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Composite properties"

    ''' <summary>
    ''' Wraps pioPaths; Init reads its SourceFilePath.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Overriden Methods"

    ''' <summary>
    ''' Each check returns a ReadyState, and the first one that is not Ok is returned at once, so
    ''' the later steps and the call to MyBase.PreInit are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()

        Try

            Dim oState As ReadyState

            'Etape 1 : suppression des boites de dialogue inutiles
            oState = My.Component.PreInit.IsValidApplication(Resources)
            ' An early return inside Try still runs Finally, so Trace.Unindent stays paired with
            ' the Indent above.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oState

            'Recuperation de la liste des boites de dialogues a supprimer
            DialogBox.getResources = Resources
            ' var_dialogboxnames holds window titles separated by semicolons; with a value such as
            ' "A;B", windows titled A and then B are looked up.
            Dim dialogBoxNames() As String = Resources.GetStringValue("var_dialogboxnames").Split(";")
            Dim i As Int32
            For i = 0 To dialogBoxNames.Length - 1
                'Permet de savoir si la fenetre existe
                Dim hwndWindow As IntPtr = pioDialogBox.getHwndWindow(dialogBoxNames(i))
                'Si la fenetre est ouverte on la ferme
                If hwndWindow.ToInt32 <> 0 Then pioDialogBox.closeWindow(hwndWindow)
            Next
            ' The print preview window is located by its own helper rather than by title from the
            ' list.
            Dim hwndPrint As IntPtr = pioDialogBox.getHwndPrintViewWindow1
            If hwndPrint.ToInt32 <> 0 Then pioDialogBox.closeWindow(hwndPrint)

            'On check si les boites de dialogues existent encore, pas possible de les fermer par le programme
            oState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' This check follows the closing attempts, so a non-Ok state here means a window was
            ' still open afterwards and the unit does not start.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oState

            'Etape 2 : paramétrage de la recherche avancee
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            'Etape 3 : verification de la pressence d'une imprimante
            oState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oState

            'Etape 4 : verifie si l'utilisateur a bien ete desinscrit et inscrit de la formation
            oState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Once this check passes, SaveParamUser stores pioUserParameters after
            ' QuickSearchDialogBox has used it, and TestComplete later restores from that same
            ' instance.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oState

            'Etape 5 : Sauvegarde du parametrage utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'Etape 6 : configuration de l'application
            pioCommon.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized)

            'Etape 7 : taches finales
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own ErrorNumber
            ' and is rethrown unchanged instead of being wrapped a second time.
            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Tags the wrapped exception with the PreInit number, and the full text is traced
            ' before it is thrown.
            e.ErrorNumber = enuExceptionNumber.AU7x4206_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")

        End Try

        ' This is reached only when every step above passed.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Init shows the active explorer's current folder and runs the shared final tasks, with the
    ''' same wrapping and trace pattern as PreInit.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oJalralor As MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Dim oFileInfos As FileInfos
        Dim oInit As FolderInfos
        Dim oFolderInfos As FolderInfos

        Try

            'Etape 1 : remise des fichiers source avant l'initialisation
            oInit = New FolderInfos
            With oInit
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths(Resources)
            End With

            'Etape 2 : affichage du dossier en cours
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            'Etape 3 : Taches finales
            My.Component.Init.FinalTasks(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4206_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            'Fonctions de traitement / Set others objects
            oInit = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        ' The base result is returned only if no exception escaped.
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Applies the named calendar view to the current folder, then moves it to today in month mode.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oView As CalendarView = Nothing
        Dim oItem As AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        ' If the folder has no view with the calendarviewname resource, or its current view is not
        ' a CalendarView, the exception is wrapped with the InitComplete number.
        Try

            'Etape 1 : application de la vue calendrier
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item(Resources.GetStringValue("calendarviewname")).Apply()

            'On stocke la vue en cours dans un objet CalendarView
            oView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView
            'Go to today's date.
            oView.GotoDate(Today)
            'Set the calendar view mode to month view.
            oView.CalendarViewMode = OlCalendarViewMode.olCalendarViewMonth
            ' The changes to date and mode on the view object show in the explorer only after this
            ' second Apply.
            oView.Apply()

        Catch ex As Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4206_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")

        End Try

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Checks the printer, the user's settings and that the explorer is still open, stopping at the
    ''' first non-Ok state, and only then brings Outlook to the front.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oJalralor As MAPIFolder = Nothing
        Dim oItem As AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try

            'Etape 1 : verifie si une imprimante est installee
            Dim oState As ReadyState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            ' Outlook is not activated unless all three checks pass.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oState

            'Etape 2 : verifie si l'utilisateur n'a pas modifie le parametrage
            oState = My.Component.PreTest.CommonTasks(Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oState

            'Etape 3 : verifie si l'utilisateur n'a pas quitte l'explorer
            oState = My.Component.PreTest.hasExplorer(Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oState

            'Etape 4 : application du focus outlook si la fenetre est ouverte
            My.Component.ApplicationManager.Activate()

        Catch ex As Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4206_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")

        End Try

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades the attempt from the state of the print dialog, and every graded outcome returns Ok,
    ''' so the score alone carries the verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        ' Assigned before Try, so the caller's ByRef variable always holds a new Result, even when
        ' an exception leaves the method.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' The first entry of var_dialogboxnames is taken as the print dialog's title; with
            ' "A;B" only a window titled A counts here.
            Dim hwndPrintView As IntPtr = pioDialogBox.getHwndWindow(Resources.GetStringValue("var_dialogboxnames").Split(";")(0))
            ' A zero handle means no window has that title, so the dialog was never opened and the
            ' score is 0 with response A.
            If hwndPrintView.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The dialog is open but the option named by var_checkoption_name is not checked, so
            ' the score is 0 with response B.
            If Not pioDialogBox.isCheckedPrintWorkingDays(hwndPrintView, Resources.GetStringValue("var_checkoption_name")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Both conditions held, so the full score of 100 is given with the standard success
            ' message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4206_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")

        End Try

        ' Test builds its own Ok state and never calls MyBase.Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the user's settings and closes every window the exercise may have left open.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim hwndUnit As IntPtr
        Dim oItem As AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        ' All cleanup depends on the Outlook.Application.12 ProgID resolving; when it does not,
        ' nothing here runs and only MyBase.TestComplete is returned.
        Try

            'On upgrade seulement si Outlook 2007 est present sur le poste
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                'Etape 1 : verifie si l'utilisateur n'a pas quitte l'explorer
                Dim oState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
                ' A non-Ok state here also skips RestoreParamUser, so the saved settings are not
                ' put back.
                If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oState

                'Restaure le parametrage utilisateur
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                'Etape 3 : suppression de toutes les boites de dialogues ouvertes
                Dim dialogBoxNames() As String = Resources.GetStringValue("var_dialogboxnames").Split(";")
                Dim i As Int32
                ' The loop covers every listed title, as in PreInit, but closes the windows it
                ' finds through closeHwnd.
                For i = 0 To dialogBoxNames.Length - 1
                    'Recuperation de la premiere fenetre de type Outlook afin de la maximiser
                    If i = 0 Then
                        ' The first pass first finds the explorer window by its caption and
                        ' maximizes it, once, before any dialog is closed.
                        hwndUnit = pioDialogBox.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption)
                        pioDialogBox.showHwndWindow(hwndUnit, DialogBox.enuWindowShowStyle.ShowMaximized)
                    End If
                    hwndUnit = pioDialogBox.getHwndWindow(dialogBoxNames(i))
                    ' Titles with no open window give a zero handle and are skipped.
                    If hwndUnit.ToInt32 <> 0 Then pioDialogBox.closeHwnd(hwndUnit)
                Next
                'Si l'apercu avant impression est ouvert on le ferme
                Dim hwndPrintView As IntPtr = pioDialogBox.getHwndPrintViewWindow1
                ' The print preview is closed separately, as in PreInit.
                If hwndPrintView.ToInt32 <> 0 Then pioDialogBox.closeWindow(hwndPrintView)

                'Etape 5 : taches finales
                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch ex As Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4206_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")

        End Try

        ' Also returned when the Outlook 2007 check fails.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
