' Runs one Outlook exercise as a sequence of phase overrides. PreInit and Init check that Outlook
' is usable, save the user's settings, copy a sample file and fill a Jalralor folder under the
' Inbox. InitComplete runs a command bar control, empties the folder and clears any search.
' PreTest confirms that the explorer and the folder exist, and Test scores the attempt from the
' search dialog text and the explorer's current folder. TestComplete clears the search and
' restores the settings, which pioUserParameters carries over from PreInit. Each phase traces its
' start and end with indentation, passes WindowsApplicationException through unchanged and wraps
' any other exception with that phase's number from enuExceptionNumber.
Option Explicit On
Option Compare Binary
Option Strict On

Imports Jalralor.Editions.Common
Imports OutlookComponent = Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component

Friend Class AU7x4118
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Attributes "
    ''' <summary>
    ''' Holds the user's settings across phases: QuickSearchDialogBox and SaveParamUser fill it
    ''' during PreInit, and RestoreParamUser reads it back during TestComplete.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates the Jalralor folder and its items in Init, and looks the folder up again in Init,
    ''' PreTest and Test.
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Shows an explorer on a default folder or on a given folder, and empties the exercise folder
    ''' in InitComplete.
    ''' </summary>
    Private pioCommon As New Tools.Common()
    ''' <summary>
    ''' Used only by Test, to find the dialog window and read its search text.
    ''' </summary>
    Private pioDialogBox As New Tools.DialogBox
#End Region

#Region " Methods "
    ''' <summary>
    ''' Each phase's catch block puts its own value here into ErrorNumber. The values run
    ''' consecutively from PreInit (2043849) to TestComplete (2043854), in the same order as the
    ''' phases.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4118_PreInit_Error = 2043849
        AU7x4118_Init_Error = 2043850
        AU7x4118_InitComplete_Error = 2043851
        AU7x4118_PreTest_Error = 2043852
        AU7x4118_Test_Error = 2043853
        AU7x4118_TestComplete_Error = 2043854
    End Enum
#End Region


    ''' <summary>
    ''' Le guid de l'unité assistée
    ''' </summary>
    ''' <remarks>$CATALOGAUDIT$</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Stockage des paths
    ''' </summary>
    Protected Property Paths() As OutlookComponent.Paths
        Get
            ' Paths is stored in the base field pioPaths and handed out as the Outlook component's
            ' Paths type through CType.
            Return CType(pioPaths, OutlookComponent.Paths)
        End Get
        Set(ByVal Value As OutlookComponent.Paths)
            pioPaths = Value
        End Set
    End Property


    ''' <summary>
    ''' Each readiness check returns its own non-OK ReadyState straight away, so a failing check
    ''' skips everything after it, including SaveParamUser and the Inbox display.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        System.Diagnostics.Trace.Indent()
        Try

            'Lancement de outlook si necessaire
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' The ReadyState returned here comes from the component, so the caller sees the exact
            ' reason the application check failed.
            If (objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Return objReadyState
            End If

            ' This check runs only once the application check has passed.
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Return objReadyState
            End If

            'Paramétrage du comportement de outlook sur le menu
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' CommonTasks receives the process name from Resources as well as Resources itself.
            objReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If (objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Return objReadyState
            End If

            ' The settings are saved only after QuickSearchDialogBox has run on the same object
            ' and every check has returned OK.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' Opens the Inbox maximized, which gives the later phases an active explorer to work
            ' with.
            Me.pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            ' Rethrowing a WindowsApplicationException as it stands keeps its original ErrorNumber
            ' instead of wrapping it a second time.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException, so
            ' the original stack trace is kept.
            Dim objNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            objNewException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU7x4118_PreInit_Error)
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Throw objNewException
        Finally
            ' Finally also runs on the early returns above, so Indent and Unindent always stay
            ' paired.
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        ' Reached only when every check returned OK and no exception was thrown.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Prepares the exercise data: the file copy, then the folder, then the items, then the folder
    ''' display. The items are created from objEmailFolder, so the folder lookup has to come before
    ''' them.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objEmailFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        System.Diagnostics.Trace.Indent()

        Dim _FileInfos As Client.Plugin.Base.Component.FileInfos
        Dim _FolderInfos As Client.Plugin.Base.Component.FolderInfos

        Try

            _FolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source is the Paths source file path, and the destination comes from the Paths
            ' indexer called with Resources.
            _FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            _FolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The source and destination file names both come from resource keys, so changing the
            ' copied file means changing the resources and not this code.
            _FileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            _FolderInfos.FileInfosList.Add(_FileInfos)
            ' The sample file is copied into the destination path before the Jalralor folder and
            ' its items are created.
            Client.Plugin.Base.Component.FileSystem.FileCopy(_FolderInfos)

            'Création du folder Jalralor
            Me.pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            ' Fetches the folder that was just created, because createJalralorItems and
            ' displayFolder need the folder reference.
            objEmailFolder = Me.pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)

            'Copie des items dans le dossier de test de réception de mail
            Me.pioJalralorManager.createJalralorItems(objEmailFolder, Me.Resources, Me.Paths)

            'Affiche de l'explorer sur le dossier
            Me.pioCommon.displayFolder(objEmailFolder)

            ' Runs only after the folder is shown, so FinalTasks sees the explorer already on the
            ' Jalralor folder.
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            objNewException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU7x4118_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Throw objNewException
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            ' The locals are cleared on every exit path, including exceptions.
            _FolderInfos = Nothing

            _FileInfos = Nothing
        End Try

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Runs a command bar control, empties the folder and clears the explorer's search. A failure
    ''' at any step is reported with the InitComplete error number.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim cmdTriCrit As Microsoft.Office.Core.CommandBarControl = Nothing

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        System.Diagnostics.Trace.Indent()

        Try
            'Changement du critére de tri des mails
            cmdTriCrit = CType(CType(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer().CommandBars, Microsoft.Office.Core._CommandBars).FindControl(, 31289, Type.Missing, Type.Missing), Microsoft.Office.Core.CommandBarPopup).Controls(3), Microsoft.Office.Core.CommandBarControl)
            cmdTriCrit.Execute()

            ' The explorer is already on the Jalralor folder from Init when the sort control is
            ' executed and the folder is emptied.
            Me.pioCommon.emptyTheFolder(Me.Resources, Me.Paths)

            ' Clearing the search after emptying the folder means the explorer shows no filter
            ' when the test starts.
            CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer.ClearSearch()

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            objNewException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU7x4118_InitComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Throw objNewException
        Finally
            ' Releases the command bar control reference on every exit path.
            cmdTriCrit = Nothing
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Runs three checks in order, returning the first non-OK state: the common tasks, an existing
    ''' explorer, then the Jalralor folder. The folder is looked up only after the explorer check
    ''' has passed and Outlook has been activated.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim objMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        System.Diagnostics.Trace.Indent()

        Try

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If (objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Return objReadyState
            End If

            ' Brings Outlook forward before the folder lookup and before the user works in it.
            My.Component.ApplicationManager.Activate()

            objFolder = Me.pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            ' The folder reference may be Nothing here; JalralorFolderExists decides the ready
            ' state from it.
            objReadyState = My.Component.PreTest.JalralorFolderExists(objFolder, Me.Resources)
            If (objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                Return objReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            objNewException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU7x4118_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Throw objNewException
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        ' Reached only when all three checks returned OK.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Whatever the score, the returned ReadyState is OK. The outcome is carried only by
    ''' result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        System.Diagnostics.Trace.Indent()

        ' result is assigned before the Try, so the caller holds a fresh Result even when an
        ' exception is thrown afterwards.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Finds the dialog window by the active explorer's Caption, so the dialog has to be
            ' linked to that caption for its handle to be found.
            Dim hWndDialogBox As System.IntPtr = Me.pioDialogBox.getHwndWindow(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer, Microsoft.Office.Interop.Outlook._Explorer).Caption)

            ' The search text is checked before the folder. Without the expected text from
            ' var_searchcriteria, the folder is never examined and the score is 0 with
            ' Html_Response_A.
            If (Me.pioDialogBox.hasSearchText(hWndDialogBox, Me.Resources.GetStringValue("var_searchcriteria"))) Then

                ' With the search text found but no current folder, the score is 0 with
                ' Html_Response_B.
                If Not (CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer().CurrentFolder Is Nothing) Then
                    ' The folder counts as correct only when its FolderPath matches the Jalralor
                    ' folder under the Inbox, ignoring case. Any other folder scores 0 with
                    ' Html_Response_B.
                    If Not (CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer().CurrentFolder.FolderPath.ToLower() = Me.pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources).FolderPath.ToLower()) Then
                        ' An early return here skips the full-score lines below, while the Finally
                        ' block still closes the trace.
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                    End If
                Else
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                End If

                ' Reached only when the search text matched and the current folder path equals the
                ' Jalralor folder path.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            Else

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

            End If

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            objNewException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU7x4118_Test_Error)
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Throw objNewException
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        ' Reached only on the full-score path, because every zero-score branch returns earlier.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

    ''' <summary>
    ''' Cleans up after the test: it clears the search and restores the settings saved in PreInit.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        System.Diagnostics.Trace.Indent()

        Try

            ' All cleanup is skipped when Tools.ProgIdType.Get returns Nothing for this ProgId,
            ' and the base result is returned as it is.
            If Not (Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing) Then

                Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If (objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                    Return objReadyState
                End If

                ' Checking Explorers.Count first avoids calling ClearSearch on the result of
                ' ActiveExplorer when Outlook has no explorer window open.
                If CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).Explorers.Count > 0 Then
                    CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer().ClearSearch()
                End If

                ' Restores from the same pioUserParameters instance that PreInit saved into.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                My.Component.TestComplete.FinalTasks(Me.Resources)

            End If

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            objNewException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU7x4118_TestComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Throw objNewException
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        ' Reached when cleanup finished or was skipped.
        Return MyBase.TestComplete

    End Function

End Class
