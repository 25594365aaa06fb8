''' <summary>
''' Runs one Outlook exercise through the plugin's lifecycle overrides. PreInit readies Outlook and
''' records user settings, Init and PreTest bring the explorer forward, Test scores the result by
''' which listed dialog windows are open, and TestComplete restores the settings and closes those
''' dialogs. Each phase runs its checks in order and returns the first ReadyState that is not Ok, in
''' which case the base method is not called. Dialog titles come from the semicolon-separated
''' resource var_dialogboxnames, which is read again in each phase that needs it. The single
''' pioUserParameters instance carries state from PreInit to TestComplete, so both phases must run
''' on the same object.
''' </summary>
Friend Class AU7x4119
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumérations "

    ' Rappel des numéros d'exception de cette assignedunits 
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One number per lifecycle phase, running consecutively from PreInit to TestComplete. It
        ''' is set on ErrorNumber only when a phase wraps an unexpected exception. A
        ''' WindowsApplicationException that is rethrown as is keeps its own number.
        ''' </summary>
        AU7x4119_PreInit_Error = 2043855
        AU7x4119_Init_Error = 2043856
        AU7x4119_InitComplete_Error = 2043857
        AU7x4119_PreTest_Error = 2043858
        AU7x4119_Test_Error = 2043859
        AU7x4119_TestComplete_Error = 2043860
    End Enum

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base Paths with a typed view of the same pioPaths field. Callers holding
    ''' this object as the base type still reach the base member. The getter fails if pioPaths holds
    ''' an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Constructeur(s) "
#End Region

#Region " Variables de classe "

    ''' <summary>
    ''' The same instance is passed to QuickSearchDialogBox and SaveParamUser in PreInit and to
    ''' RestoreParamUser in TestComplete, which links those phases.
    ''' </summary>
    Private pioUserParameters As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.UserParameters
    Private pioJalralorManager As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.JalralorFolderManager
    Private pioCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.Common
    ''' <summary>
    ''' Every window lookup in this class goes through this helper. A returned handle of zero is
    ''' treated as "window not found".
    ''' </summary>
    Private pioDialogBox As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.DialogBox
    Private lDayArchiveInit As Integer = 0
    Private bKeyModified As Boolean = False

#End Region

#Region " Variables Properties "
#End Region

#Region " Méthodes "
#End Region

#Region " Pre - Tests "
#End Region

#Region " Fonctions Abstraites "
#End Region

#Region " Fonctions Virtuelles "

    ''' <summary>
    ''' Steps run in a fixed order: validate the application, close leftover dialogs, confirm none
    ''' remain, set up quick search, run the common tasks, save user parameters, show the maximized
    ''' inbox, then run the final tasks.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Dim hwndWindows As System.IntPtr
        Try

            ' RQM Validation de la version d'Outlook
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An early Return inside Try still runs Finally, so the trace indentation stays
            ' balanced, but MyBase.PreInit is skipped.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            Dim dialogBoxNames() As String
            Dim iIndexCount As Integer

            ' récupération et stockage des titres des dialogs dans un tableau afin d'etre traités en boucle
            dialogBoxNames = Me.Resources.GetStringValue("var_dialogboxnames").Split(";")
            ' Any listed dialog that is already open is closed first, so the IsDialogBoxClosed
            ' check below can pass instead of failing on a leftover window.
            For iIndexCount = 0 To dialogBoxNames.Length - 1

                ' recherche si la fenêtre existe avant toute chose
                hwndWindows = pioDialogBox.getHwndWindow(dialogBoxNames(iIndexCount))
                ' si window trouvée alors on referme cette derniere
                If hwndWindows.ToInt32() <> 0 Then
                    pioDialogBox.closeWindow(hwndWindows)
                End If

            Next

            ' RQM : Assure qu'il n'y aucune fenêtre DialogBox ouverte
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' DO : Quick Search dialogBox
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' RQM Arrêter l'application Outlook et effectuer les tâches communes de pre-initialisation
            oReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' SaveParamUser runs only after CommonTasks reports Ok.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' DO : Save Params
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)
            ' Opens the inbox in a maximized explorer so the exercise starts from a known view.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' Arret de l'application et fin.
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' The specific catch must stay before the general one. Otherwise an already numbered
            ' WindowsApplicationException would be wrapped a second time and lose its number.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the class name and this phase's error number,
            ' traced, and thrown to the caller.
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x4119_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Throw ex2

        Finally
            ' Runs on normal exit, early return and exception alike, so every DEBUT trace line
            ' gets a matching FIN.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")

        End Try

        ' Reached only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Builds a FolderInfos from the typed Paths, shows the folder currently open in the active
    ''' explorer, and runs the component's final init tasks. There is no ReadyState check, so the
    ''' method always ends with MyBase.Init unless it throws.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objSourceFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos, folderInfos2 As Client.Plugin.Base.Component.FolderInfos
        Try

            folderInfos = New Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' Requires an active explorer. Without one, the resulting exception is wrapped with
            ' the Init error number.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x4119_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Throw ex2

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            folderInfos = Nothing
            fileInfos = Nothing
            folderInfos2 = Nothing

        End Try

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Does nothing of its own beyond tracing. It passes straight to the base InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Try


        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x4119_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Throw ex2

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")

        End Try

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks the application status, then that an explorer window exists, before activating the
    ''' application. The first check that fails stops the method.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objSourceFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim objMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try

            ' RQM Validation du statut de l'application
            Dim oReadystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadystate
            End If

            ' RQM Validation de la présence de la fenêtre de captivation
            oReadystate = My.Component.PreTest.hasExplorer(Me.Resources)
            If oReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadystate
            End If

            ' DO : Activation de la fiche
            My.Component.ApplicationManager.Activate()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x4119_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Throw ex2

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")

        End Try

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores by two window lookups: entry 0 of var_dialogboxnames is the dialog that should be
    ''' closed, and entry 1 is the window that should be open.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        Dim hwndWindows As System.IntPtr
        Dim hwndVue As IntPtr
        Dim dialogBoxNames() As String


        ' The Result is created before Try, so the caller's ByRef variable holds a new object even
        ' if a lookup throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' récupération et stockage des titres des dialogs dans un tableau afin d'etre traités en boucle
            dialogBoxNames = Me.Resources.GetStringValue("var_dialogboxnames").Split(";")
            ' Needs at least two names in the resource. With fewer, indexing throws and the error
            ' surfaces as AU7x4119_Test_Error.
            hwndVue = pioDialogBox.getHwndWindow(dialogBoxNames(1))

            ' recherche si la fenêtre existe avant toute chose
            hwndWindows = pioDialogBox.getHwndWindow(dialogBoxNames(0))
            ' With names "X;Y": neither X nor Y open gives score 0 and Html_Response_A. X open
            ' gives score 0 and Html_Response_B, whatever Y is. Only X closed with Y open reaches
            ' score 100.
            If hwndWindows.ToInt32() = 0 And hwndVue.ToInt32() = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when at least one of the two windows exists, so an open first dialog
            ' alone decides the failure.
            If (hwndWindows.ToInt32() <> 0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' globalement ok
            result.Score = 100
            ' Falls through to the Ok return after Finally.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x4119_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Throw ex2

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")

        End Try

        ' Test always answers Ok, whatever the score, and never calls MyBase.Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after the test: restores user parameters, maximizes the explorer, closes any
    ''' listed dialog still open, then runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Dim hwndWindows As System.IntPtr
        Dim dialogBoxNames() As String
        ' All cleanup is guarded by the ProgID lookup. When it returns Nothing, the block is
        ' skipped and only MyBase.TestComplete runs.
        Try

            ' RQM Validation que l'application est présents sur la machine
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then

                ' RQM Validation du statut de l'application
                Dim oReadystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If oReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return oReadystate
                End If

                ' Restores the settings saved into the same pioUserParameters during PreInit,
                ' before any window is touched.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                Dim iIndexCount As Integer
                ' récupération et stockage des titres des dialogs dans un tableau afin d'etre traités en boucle
                dialogBoxNames = Me.Resources.GetStringValue("var_dialogboxnames").Split(";")
                For iIndexCount = 0 To dialogBoxNames.Length - 1
                    ' On the first pass only, the active explorer's own window is found by its
                    ' caption and maximized, and then the dialogs are closed.
                    If iIndexCount = 0 Then
                        hwndWindows = pioDialogBox.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption)
                        pioDialogBox.showHwndWindow(hwndWindows, Tools.DialogBox.enuWindowShowStyle.ShowMaximized)
                    End If

                    ' recherche si la fenêtre existe avant toute chose
                    hwndWindows = pioDialogBox.getHwndWindow(dialogBoxNames(iIndexCount))
                    ' si window trouvée alors on referme cette derniere
                    If hwndWindows.ToInt32() <> 0 Then
                        pioDialogBox.closeWindow(hwndWindows)
                    End If
                Next


                ' fermeture de la fenetre 
                My.Component.TestComplete.FinalTasks(Me.Resources)

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x4119_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Throw ex2

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")

        End Try

        ' Reached when cleanup ran with Ok or when the ProgID was absent. A non-Ok CommonTasks
        ' result returns earlier without calling the base.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Overrides "
#End Region

End Class
