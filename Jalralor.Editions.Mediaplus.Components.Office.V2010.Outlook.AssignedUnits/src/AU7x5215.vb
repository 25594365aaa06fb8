' Runs one Outlook exercise as a series of lifecycle phases and grades it by a file the user is
' expected to produce. PreInit checks that Outlook can be driven, saves the user's settings and
' opens the Inbox. Init copies a source file into the personal folder, rebuilds a named Inbox
' subfolder and fills a managed folder with items, and InitComplete moves one tagged mail item
' between those two folders. Test scores by the existence and exact byte length of an exported
' file, and TestComplete deletes the rebuilt folder, restores the saved settings and empties the
' personal folder. The phases share state through instance fields, so Init must run before
' InitComplete and PreInit before TestComplete.
Imports Jalralor.Editions.Common.Exceptions

Imports Microsoft.Office.Interop.Outlook

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

''' <summary>
''' Each phase except Test ends by returning the base implementation of the same phase, so on
''' success the base class decides the ready state; Test builds its own Ok state instead.
''' </summary>
Friend Class AU7x5215
    Inherits AssignedUnitModel


#Region "Members"

    ''' <summary>
    ''' SaveParamUser fills this object in PreInit and RestoreParamUser reads it back in
    ''' TestComplete, so the same instance must live across both phases; the shown code never
    ''' replaces it.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common

    Private hwndTopMost As IntPtr
    ''' <summary>
    ''' Init sets this to the folder returned by getJalralorFolder, and InitComplete uses it as the
    ''' source of the tagged item; it stays Nothing until Init reaches that step.
    ''' </summary>
    Private oJalralorFolder As MAPIFolder = Nothing
    ''' <summary>
    ''' This is the Inbox subfolder that Init adds under the var_folder_name resource, and
    ''' InitComplete moves the tagged item into it.
    ''' </summary>
    Private oNonUrgentFolder As MAPIFolder = Nothing
    Private dDateCreation As Date
    ''' <summary>
    ''' Holds the EntryID of that added subfolder as a string, so TestComplete can look the folder
    ''' up again through the MAPI namespace instead of using the stored reference.
    ''' </summary>
    Private pisFolderId As String
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Because this property is declared with Shadows, code here that says Paths reaches pioPaths,
    ''' while MyBase.Paths and any call made through a base-typed reference reach the base class
    ''' member.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs the checks in order and returns the first state that is not Ok, so the caller sees
    ''' which check failed; SaveParamUser runs only after the application, dialog and CommonTasks
    ''' checks have all returned Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Check the application exist on the computer
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Check no Dialog box is open
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            ' Search if a sapi.msf file is open if yes close it
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, MyBase.Resources)

            oReadyState = My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Enregistre les parametres de l'utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, MyBase.Resources)

            'Activate the outlook explorer window and change the current folder to outlook main folder=>inbox
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch exp As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with a bare
            ' Throw, which keeps their own ErrorNumber and stack; only other exceptions are
            ' wrapped with this phase's number, and the original becomes the inner exception.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5215_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' This line is reached only when no check returned early and nothing threw.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the exercise file first, then resets the named Inbox subfolder: existing subfolders
    ''' whose name matches var_folder_name are deleted, then a new one with that name is added and
    ''' the managed folder is filled.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFolder As MAPIFolder = Nothing
        Dim folderInfosCollection As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim folderInfosCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim elem As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Describes a single copy from Paths.SourceFilePath to the user's personal path, with
            ' one pair of source and destination file names read from resources.
            folderInfosCollection = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfosCollection.SourceFolder = Paths.SourceFilePath
            folderInfosCollection.DestinationFolder = Paths.FullPersonalPath(Me.Resources)
            elem = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfosCollection.FileInfosList.Add(elem)
            ' The copy has to happen before the folders and items are built, because
            ' createJalralorItems is given Paths.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfosCollection)

            '---------------------------------------------------------------------------------------------
            'Create a default jalralor folder in the Outlook Folder => new folder appear on the Outlook windows
            'When outlook has imported the sapi files. overwise nothing appear and no data.
            'It seems JALRALOR add new folder to solve this problem then delete the new folder and maj is successfull
            '---------------------------------------------------------------------------------------------

            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, MyBase.Resources)

            'I noticed that the new folder " - JALRALOR -" also exist in the sapi file. If I don't delete it
            'no new folder appears

            For Each oFolder In ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders

                ' Both names are lowered before comparing, so a folder whose name differs from the
                ' resource value only in case still matches and is deleted.
                If oFolder.Name.ToLower = Resources.GetStringValue("var_folder_name").ToLower Then
                    pioJalralorManager.deleteJalralorItem(oFolder, Resources)
                End If

            Next

            ' The folder is added directly under the Inbox and its EntryID is saved at once;
            ' TestComplete uses that ID to find, rename and delete the folder.
            oNonUrgentFolder = (ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders.Add(Resources.GetStringValue("var_folder_name")))
            pisFolderId = oNonUrgentFolder.EntryID
            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
            ' Items are created in the folder returned by getJalralorFolder, not in the folder
            ' added above.
            pioJalralorManager.createJalralorItems(oJalralorFolder, Resources, Paths)

            'Display the folder " - JALRALOR -" created In the Outlook explorer
            'Don't use the local variable "ofolder" because protection error can occured "can't access COM object"
            pioCommon.displayFolder(oJalralorFolder)

            My.Component.Init.FinalTasks(Resources)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5215_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' These lines run on every exit path, including when the body threw.
            folderInfosCollection = Nothing
            elem = Nothing
            folderInfosCopy = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Depends on Init having set both oJalralorFolder and oNonUrgentFolder; if
    ''' getObjectTaggedFromFolder returns Nothing, the Move call raises a NullReferenceException,
    ''' which is wrapped with the InitComplete number.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim olMailItem As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' This line passes MyBase.Paths, the base class property, not the shadowed Paths
            ' declared in this class.
            pioCommon.emptyTheFolder(MyBase.Resources, MyBase.Paths)

            '-----------------------------------------------------------------------------
            'Get JALRALOR Item Folder in order to protect the Item when it t will be encrypteds.
            '-----------------------------------------------------------------------------
            olMailItem = pioJalralorManager.getObjectTaggedFromFolder("mail-5", oJalralorFolder)
            olMailItem.Move(oNonUrgentFolder)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5215_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            olMailItem = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Follows the same stop-at-first-failure pattern as PreInit: the common checks run, then the
    ''' explorer check, and only when both are Ok does ApplicationManager.Activate(False) run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim olMAPIFolder As MAPIFolder = Nothing
        Dim olMail As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState
            oReadyState = My.Component.PreTest.hasExplorer(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            ApplicationManager.Activate(False)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5215_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            olMail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades from the file system only, with the ByRef result carrying the grade and every graded
    ''' outcome returning Ok. The export file in the personal path must exist, and its length must
    ''' equal var_filesize exactly. For example, if var_filesize were "2048", a missing file scores
    ''' 0 with Html_Response_A, a 2047-byte file scores 0 with Html_Response_B, and a 2048-byte file
    ''' scores 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim olStore As Store = Nothing
        Dim oSourceFolder As MAPIFolder = Nothing
        Dim bFolderExist As Boolean = False
        Dim oMail As Object = Nothing
        Dim oJalralorFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result is replaced before any check, so the caller's variable already holds a new
        ' object even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            Dim oFileInfo As New System.IO.FileInfo(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("var_filexport_name")))
            If oFileInfo.Exists = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' CType converts the resource string to Long; a value that cannot be converted
                ' throws, and that exception is wrapped under the Test number.
                If oFileInfo.Length <> CType(Resources.GetStringValue("var_filesize"), Long) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5215_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up in this order: the common tasks, removal of the folder Init added, restoring the
    ''' saved user parameters, then emptying the personal folder on disk.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim oFolder As MAPIFolder = Nothing
        Dim oJalralorFolder As MAPIFolder
        Dim olMailItem As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            ' A COMException from the lookup is treated as nothing to delete, so the remaining
            ' cleanup steps still run.
            Try
                oJalralorFolder = ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(pisFolderId)
            Catch exFolder As System.Runtime.InteropServices.COMException
                oJalralorFolder = Nothing
            End Try

            If oJalralorFolder IsNot Nothing Then
                oJalralorFolder.Name = "JALRALOR"
                pioJalralorManager.deleteJalralorItem(oJalralorFolder, MyBase.Resources)
            End If

            ' Reads back the values PreInit stored in the same pioUserParameters instance.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, MyBase.Resources)

            'Delete all the sapi files in the sapi folder
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullPersonalPath(MyBase.Resources))

            My.Component.TestComplete.FinalTasks(MyBase.Resources)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5215_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        Finally
            olMailItem = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' These are consecutive numbers, one per phase from PreInit to TestComplete; a phase assigns
    ''' its number only when it wraps an exception that is not already a
    ''' WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        'AU7x5215
        AU7x5215_PreInit_Error = 2224370
        AU7x5215_Init_Error = 2224371
        AU7x5215_InitComplete_Error = 2224372
        AU7x5215_PreTest_Error = 2224373
        AU7x5215_Test_Error = 2224374
        AU7x5215_TestComplete_Error = 2224375

    End Enum


#End Region

End Class
