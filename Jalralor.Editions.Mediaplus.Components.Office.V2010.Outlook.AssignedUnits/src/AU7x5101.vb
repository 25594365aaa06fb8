' Runs one checked task in Outlook through the staged lifecycle of AssignedUnitModel. The task
' passes when the active explorer shows the default Sent Mail folder. PreInit validates the
' environment, saves user settings into pioUserParameters and opens the Inbox maximized. Init
' shows the default store's root folder, and PreTest makes sure an explorer exists and activates
' the application. Test scores the folder the explorer ends on, and TestComplete restores the
' settings saved earlier. In every stage, a WindowsApplicationException passes through unchanged,
' while any other exception is wrapped, given that stage's number from enuExceptionNumber, logged
' and rethrown.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Class AU7x5101

    Inherits AssignedUnitModel

#Region "#Declarations"

    ''' <summary>
    ''' The same instance is filled during PreInit (QuickSearchDialogBox, SaveParamUser) and handed
    ''' to RestoreParamUser in TestComplete, so it must live on this object for the whole cycle
    ''' rather than be recreated per stage.
    ''' </summary>
    Private pioUserParameters As UserParameters = New UserParameters()
    Private pioJalralorManager As JalralorFolderManager = New JalralorFolderManager
    ''' <summary>
    ''' Shared helper that PreInit uses to open the maximized Inbox explorer and Init uses to
    ''' display the store's root folder.
    ''' </summary>
    Private pioCommon As Tools.Common = New Tools.Common()

#End Region

#Region "#Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

#Region "#Paths"
#Region "#ADEL"
    ''' <summary>
    ''' Because this property is declared Shadows, code that holds the object as an
    ''' AssignedUnitModel reaches the base member, not this one; Init reads SourceFilePath and
    ''' FullPersonalPath through this declaration.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#End Region

#Region "#Enumeration des exceptions"
    ''' <summary>
    ''' One error number per lifecycle stage, assigned only to wrapped exceptions in that stage's
    ''' generic Catch, so a logged number identifies the failing stage; the values run consecutively
    ''' from 2224138 to 2224143.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5101_PreInit_Error = 2224138
        AU7x5101_Init_Error = 2224139
        AU7x5101_InitComplete_Error = 2224140
        AU7x5101_PreTest_Error = 2224141
        AU7x5101_Test_Error = 2224142
        AU7x5101_TestComplete_Error = 2224143
    End Enum
#End Region

#End Region

#Region "#Méthodes"


#Region "#PreInit"
    ''' <summary>
    ''' Each check returns a ReadyState, and the first one that is not Ok is returned straight to
    ''' the caller, so later steps and MyBase.PreInit are skipped. The order is: application valid,
    ''' dialog boxes closed, quick search dialog, common tasks, saving user parameters, opening the
    ''' explorer, and final tasks.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Dim oResultPreInit As ReadyState
        Try
            oResultPreInit = My.Component.PreInit.IsValidApplication(Resources)
            If oResultPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oResultPreInit
            End If

            oResultPreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oResultPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oResultPreInit
            End If

            ' The ReadyState of this call is not checked, and it receives pioUserParameters before
            ' SaveParamUser does; CommonTasks is then given the application process name as well
            ' as Resources.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)
            oResultPreInit = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            If oResultPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oResultPreInit
            End If

            ' Reached only when all three checks returned Ok, so an early return above leaves
            ' pioUserParameters without this save.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Opening on the Inbox sets a starting folder other than Sent Mail, so Test scores 0
            ' unless the explorer's current folder is changed to Sent Mail before Test runs.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            ' Permet d'ajouter des traitements post initialisation spécifiques à l'unité
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type keep their own error number; the trace is closed
            ' before the rethrow because the trailing FinTrace is never reached on a throw.
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, the PreInit number is
            ' attached, and the full text is written with Trace.TraceError before throwing.
            Dim oMyNewEx As Common.Exceptions.WindowsApplicationException _
              = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oMyNewEx.ErrorNumber = enuExceptionNumber.AU7x5101_PreInit_Error
            Trace.TraceError("Error : " & oMyNewEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oMyNewEx

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' The base result is returned only after every check passed and no exception occurred.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "#Init"
    ''' <summary>
    ''' Builds a FolderInfos pairing of the source path and the personal destination path, then
    ''' shows the root folder of the MAPI default store and runs the final tasks before deferring to
    ''' MyBase.Init.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Dim oSrc As Client.Plugin.Base.Component.FileInfos
        Dim aFolderMap As Client.Plugin.Base.Component.FolderInfos
        Dim oSrcMap As Client.Plugin.Base.Component.FolderInfos

        Try

            aFolderMap = New Client.Plugin.Base.Component.FolderInfos()
            aFolderMap.SourceFolder = Paths.SourceFilePath
            aFolderMap.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' GetNamespace("MAPI") is the Outlook object model's namespace; its DefaultStore root
            ' is the top of the default mailbox tree.
            pioCommon.displayFolder(ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRootFolder())

            ' Permet d'ajouter des traitement post initialisation spécifiques à la classe
            My.Component.Init.FinalTasks(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oMyNewEx As Common.Exceptions.WindowsApplicationException _
              = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oMyNewEx.ErrorNumber = enuExceptionNumber.AU7x5101_Init_Error
            Trace.TraceError("Error : " & oMyNewEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oMyNewEx
        Finally
            aFolderMap = Nothing
            oSrc = Nothing
            oSrcMap = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function
#End Region


#Region "#InitComplete"
    ''' <summary>
    ''' Does no work of its own beyond tracing; the result comes entirely from MyBase.InitComplete,
    ''' and the Catch blocks keep the same wrapping pattern as the other stages.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oMyNewEx As Common.Exceptions.WindowsApplicationException _
                = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oMyNewEx.ErrorNumber = enuExceptionNumber.AU7x5101_InitComplete_Error
            Trace.TraceError("Error : " & oMyNewEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oMyNewEx

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "#PreTest"
    ''' <summary>
    ''' The two checks run in order, and the first non-Ok ReadyState is returned as is;
    ''' ApplicationManager.Activate is called only when both returned Ok.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Try
            Dim oResultPreTest As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oResultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oResultPreTest
            End If

            ' hasExplorer runs before Test, which reads ActiveExplorer; an explorer must exist for
            ' Test's folder comparison to be reached.
            Dim oResultPreInit As ReadyState = My.Component.PreTest.hasExplorer(Resources)
            If oResultPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oResultPreInit
            End If

            ApplicationManager.Activate(False)

        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oMyNewEx As Common.Exceptions.WindowsApplicationException _
              = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oMyNewEx.ErrorNumber = enuExceptionNumber.AU7x5101_PreTest_Error
            Trace.TraceError("Error : " & oMyNewEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oMyNewEx
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region "#Test"
    ''' <summary>
    ''' The pass or fail outcome travels in result, not in the return value: both branches return
    ''' ReadyState Ok. Because VB identifiers ignore case, Result and result are the same ByRef
    ''' parameter, so the caller's reference is replaced by a new Result object.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' Both FolderPath values are lowercased, so the comparison ignores case: an explorer
            ' on the Inbox gives different paths and therefore score 0 with the Html_Response_A
            ' text, while an explorer on the default Sent Mail folder gives equal paths and falls
            ' through to score 100. If ActiveExplorer returned Nothing, the NullReferenceException
            ' would be wrapped with the Test error number.
            If ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower() <> ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail).FolderPath.ToLower() Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_A")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            Result.Score = 100
            Result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oMyNewEx As Common.Exceptions.WindowsApplicationException _
              = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            oMyNewEx.ErrorNumber = enuExceptionNumber.AU7x5101_Test_Error
            Trace.TraceError("Error : " & oMyNewEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oMyNewEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "#TestComplete"
    ''' <summary>
    ''' CommonTasks must return Ok before the saved user parameters are restored; a non-Ok result is
    ''' returned immediately, which skips RestoreParamUser, FinalTasks and MyBase.TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try

            Dim oResultTestComplete As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oResultTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oResultTestComplete
            End If

            ' Uses the same pioUserParameters instance that PreInit passed to SaveParamUser, so
            ' this object must be the one that ran PreInit.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            ' Permet d'ajouter des traitements de finalisation spécifiques à la classe
            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oMyNewEx As Common.Exceptions.WindowsApplicationException _
                = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oMyNewEx.ErrorNumber = enuExceptionNumber.AU7x5101_TestComplete_Error
            Trace.TraceError("Error : " & oMyNewEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oMyNewEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
