' Runs one scored Outlook task through the phases the base manager defines: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the environment and hands
' pioUserParameters to the quick-search and save steps, and TestComplete later passes the same
' instance to RestoreParamUser. Init copies a source file into the personal path and builds the
' Jalralor folder under the Inbox with its items; InitComplete runs a command-bar action and
' empties a folder. PreTest checks the folder and the item tagged "mail-4", then Test sets a score
' of 0 or 100. Each phase traces its entry and exit, rethrows WindowsApplicationException
' unchanged and wraps any other exception with that phase's number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Outlk = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces


Friend Class AU7x4109
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' This one instance is shared between PreInit, which passes it to QuickSearchDialogBox and
    ''' SaveParamUser, and TestComplete, which passes it to RestoreParamUser, so it must live for
    ''' the whole run of this object.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    ''' <summary>
    ''' This manager is used by Init, PreTest and Test, and each of them looks up the Jalralor
    ''' folder under the Inbox through it.
    ''' </summary>
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' This helper handles the window and folder display calls, the folder emptying in InitComplete
    ''' and the lookup of the item tagged in an inspector in Test.
    ''' </summary>
    Private pioCommon As New Tools.Common

#Region " Enumerations "

    ''' <summary>
    ''' These are the error numbers, one per phase, set on the wrapped exception when a phase fails
    ''' with anything other than a WindowsApplicationException; they are consecutive, from PreInit
    ''' up to TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x4109_PreInit_Error = 2043779
        AU7x4109_Init_Error = 2043780
        AU7x4109_InitComplete_Error = 2043781
        AU7x4109_PreTest_Error = 2043782
        AU7x4109_Test_Error = 2043783
        AU7x4109_TestComplete_Error = 2043784

    End Enum

#End Region

#Region " Base class Members "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region " Properties "

    ''' <summary>
    ''' Shadows hides the base member of the same name, so calls made through this class (Me.Paths
    ''' in Init and InitComplete) use this property, while code typed as the base manager still sees
    ''' the base member.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The checks run in a fixed order and the first result that is not Ok is returned at once,
    ''' which skips the rest of the setup and MyBase.PreInit; the Finally block still unindents and
    ''' logs the exit on those early returns.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreInit")
        Trace.Indent()
        Try
            'do the necessary tasks before processing preinit event
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If
            ' The quick-search step and SaveParamUser both receive pioUserParameters, and the save
            ' happens only after CommonTasks has returned Ok.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)
            oReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)
            ' The Inbox explorer is shown maximized before FinalTasks runs.
            pioCommon.displayExplorer(Outlk.OlDefaultFolders.olFolderInbox, Outlk.OlWindowState.olMaximized)
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x4109_PreInit_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Throw oWinAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreInit")
        End Try

        ' This is reached only when every check returned Ok and no exception was thrown.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Init")
        Trace.Indent()
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            ' A copy job is built with a single file pair whose names come from the resource keys
            ' File_SourceName_1 and File_DestinationName_1, going from Paths.SourceFilePath to the
            ' user's personal path. The copy runs before any folder or item is created.
            oFoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

            'do the necessary tasks before processing init event
            pioJalralorManager.createJalralorFolder(Outlk.OlDefaultFolders.olFolderInbox, Me.Resources)
            ' The folder is fetched right after it is created, and that same MAPIFolder reference
            ' is then passed to createJalralorItems and displayFolder.
            jalralorFolder = pioJalralorManager.getJalralorFolder(Outlk.OlDefaultFolders.olFolderInbox, Me.Resources)
            pioJalralorManager.createJalralorItems(jalralorFolder, Me.Resources, Me.Paths)
            pioCommon.displayFolder(jalralorFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oWinAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x4109_Init_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Throw oWinAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Init")
            ' The copy descriptors are cleared in Finally, so this happens on success and on
            ' failure alike.
            oFoldersInfos = Nothing
            oFileInfos = Nothing
        End Try
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommand As Microsoft.Office.Core.CommandBarControl = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".InitComplete")
        Trace.Indent()
        Try
            ' The control is found by ID in the active explorer's command bars and cast to a
            ' CommandBarPopup, and its first child is executed (Office control collections start
            ' at index 1). If FindControl returns Nothing, reading Controls throws, and that error
            ' is wrapped as AU7x4109_InitComplete_Error.
            objCommand = CType(My.Component.ApplicationManager.Application _
                .ActiveExplorer.CommandBars.FindControl _
                (, 31289), Microsoft.Office.Core.CommandBarPopup).Controls(1)
            objCommand.Execute()

            ' The folder is emptied only after the command has run.
            pioCommon.emptyTheFolder(Me.Resources, Me.Paths)
            'do the necessary tasks before processing initcomplete event

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oWinAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x4109_InitComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Throw oWinAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".InitComplete")
        End Try
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim mailItemToCheck As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreTest")
        Trace.Indent()
        Try
            'do the necessary tasks before processing pretest event
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each readiness check stops at the first result that is not Ok; later checks can rely
            ' on earlier ones, for example the Jalralor checks run only once an explorer is known
            ' to exist.
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If
            ' The application is brought to the foreground before the folder is looked up and
            ' inspected.
            My.Component.ApplicationManager.Activate()
            jalralorFolder = pioJalralorManager.getJalralorFolder(Outlk.OlDefaultFolders.olFolderInbox, Me.Resources)
            oReadyState = My.Component.PreTest.JalralorFolderExists(jalralorFolder, Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.isJalralorFolderActive(jalralorFolder, Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If
            'check the number of mails in this folder
            oReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder, Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' This check looks for the item tagged "mail-4" in the folder; it runs only after the
            ' item-count check has passed.
            oReadyState = My.Component.PreTest.hasCorrectItemInFolder("mail-4", jalralorFolder, Me.Resources, True)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oWinAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x4109_PreTest_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Throw oWinAppEx
        Finally
            'release all local resources
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Outlk.MAPIFolder = Nothing
        Dim mailItemToCheck As Outlk.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Test")
        Trace.Indent()
        ' The ByRef result is replaced with a fresh object before the Try block, so the caller
        ' never sees a score left over from an earlier run, even when an exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'do the necessary tasks for processing test event 
            jalralorFolder = pioJalralorManager.getJalralorFolder(Outlk.OlDefaultFolders.olFolderInbox, Me.Resources)
            ' The item is looked up by its "mail-4" tag among the open inspectors. If nothing is
            ' found, the score is 0 with Html_Response_A and the method returns Ok, since the
            ' ReadyState reports that the test ran and the score carries the outcome.
            mailItemToCheck = pioCommon.getObjectTaggedFromInspector("mail-4", Outlk.OlItemType.olMailItem)
            If (mailItemToCheck Is Nothing) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The item must be inside a MAPIFolder whose FolderPath matches the Jalralor folder's
            ' path, compared without regard to case through ToLower. For example, "\\Box\Inbox\X"
            ' and "\\box\inbox\x" count as a match.
            If (TypeOf (mailItemToCheck.Parent) Is Outlk.MAPIFolder) Then
                ' The empty Then branch lets a match fall through to the unread check; a parent
                ' that is not a folder and a path mismatch both score 0 with Html_Response_C.
                If CType(mailItemToCheck.Parent, Outlk.MAPIFolder).FolderPath.ToLower = jalralorFolder.FolderPath.ToLower Then
                Else
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'check if all mail are read
            For Each oItemInFolder As Object In jalralorFolder.Items
                ' Only MailItem entries are checked and any other item type is skipped; the first
                ' unread mail found gives a score of 0 with Html_Response_B. Because the location
                ' check comes first, a misplaced item reports C even when there are unread mails.
                If TypeOf (oItemInFolder) Is Outlk.MailItem Then
                    Dim oMailInFolderToCheck As Outlk.MailItem = CType(oItemInFolder, Outlk.MailItem)
                    If oMailInFolderToCheck.UnRead Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next
            ' The item's inspector is activated and maximized only after all the checks have
            ' passed, just before the full score is set.
            mailItemToCheck.GetInspector.Activate()
            mailItemToCheck.GetInspector.WindowState = Outlk.OlWindowState.olMaximized
            ' A score of 100 is given only when the tagged item is in the right folder and no mail
            ' in that folder is unread.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oWinAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x4109_Test_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Throw oWinAppEx
        Finally
            jalralorFolder = Nothing
            mailItemToCheck = Nothing
            'release all local resources
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Test")
        End Try
        ' Every path that ends normally returns Ok, and MyBase.Test is never called.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Outlk.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".TestComplete")
        Trace.Indent()
        Try
            ' The common tasks, the parameter restore and the final tasks run only when the ProgID
            ' lookup returns an object; otherwise the method goes straight to MyBase.TestComplete.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return oReadyState
                End If
                ' This restores from the same pioUserParameters instance that PreInit filled and
                ' saved, so it depends on PreInit having run on this object.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)
                'do the necessary tasks before processing testcomplete event
                My.Component.TestComplete.FinalTasks(Me.Resources)
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oWinAppEx As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x4109_TestComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Throw oWinAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".TestComplete")
        End Try
        ' This is reached when the ProgID lookup returns nothing, or when CommonTasks returned Ok
        ' and the restore and final tasks finished.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
