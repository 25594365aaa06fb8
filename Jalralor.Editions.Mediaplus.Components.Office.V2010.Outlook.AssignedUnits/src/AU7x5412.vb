' Runs one Outlook exercise through the lifecycle overrides of AssignedUnitModel: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each wrapped in the same trace-and-exception
' pattern. PreInit checks the machine, saves the user's parameters into a field and shows the
' inbox maximized. Init shows the active explorer's current folder, and PreTest confirms an
' explorer exists and activates the application. Test scores 0 or 100 depending on whether a named
' dialog window is open under a parent with the expected caption. TestComplete restores the
' parameters from the same field PreInit filled, so both calls must run on one instance.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Platform.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
#End Region

Friend Class AU7x5412
Inherits AssignedUnitModel

#Region "Enummération des erreurs"
#Region "Déclaration des erreurs"
''' <summary>
''' One error number per lifecycle phase, all consecutive; each is set as ErrorNumber only when that
''' phase wraps a non-WindowsApplicationException.
''' </summary>
Friend Enum enuExceptionNumber
    AU7x5412_PreInit_Error = 2224555
    AU7x5412_Init_Error = 2224556
    AU7x5412_InitComplete_Error = 2224557
    AU7x5412_PreTest_Error = 2224558
    AU7x5412_Test_Error = 2224559
    AU7x5412_TestComplete_Error = 2224560
End Enum
#End Region
#End Region

#Region "Attributes"

''' <summary>
''' Shared state across phases: PreInit passes it to QuickSearchDialogBox and SaveParamUser, and
''' TestComplete passes the same object to RestoreParamUser.
''' </summary>
Private pioUserParameters As New UserParameters
Private pioJalralorManager As New JalralorFolderManager
''' <summary>
''' Used by PreInit to show the inbox and by Init to show the current folder.
''' </summary>
Private pioCommon As New Tools.Common
''' <summary>
''' Used only by Test to find the dialog window, its parent and the parent's caption.
''' </summary>
Private pioDialogBox As New DialogBox


#End Region

#Region "Properties"

Public Overrides ReadOnly Property Guid() As System.Guid
    Get

    End Get
End Property

''' <summary>
''' Wraps pioPaths; Init reads SourceFilePath and FullPersonalPath from it, so a Nothing value there
''' fails Init with AU7x5412_Init_Error.
''' </summary>
Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
    Get
        Return pioPaths
    End Get
    Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
        pioPaths = Value
    End Set
End Property

#End Region

#Region "PreInit"
''' <summary>
''' Runs a fixed chain of checks and setup steps; the first check that returns a non-Ok ReadyState
''' is handed straight back to the caller, and the base PreInit result is returned only when every
''' step passes.
''' </summary>
Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    'Debut de trace
    TraceHELP.DebutTrace(Me.GetType.ToString(), "PreInit")
    Try
        'Verification si la machine possede une version valide d'application2
        Dim lioReadyState As AssignedUnit.ReadyState
        lioReadyState = My.Component.PreInit.IsValidApplication(Resources)
        ' Each check stops the chain here, so later steps such as saving the user parameters never
        ' run if an earlier check fails.
        If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Return lioReadyState
        End If

        'Verification si toutes les fenetres officePremium ont été fermées
        lioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
        If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Return lioReadyState
        End If

        ' Its return value is not checked, so this step cannot stop the chain by itself.
        My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

        'Common Tasks
        lioReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
        If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Return lioReadyState
        End If

        'Save les parametres de l'utilisateur
        My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

        ' Runs after SaveParamUser, so the parameters are captured before the inbox explorer is
        ' opened maximized.
        pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)


        'Final Tasks
        My.Component.PreInit.FinalTasks(Resources)

    Catch ex As WindowsApplicationException
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "PreInit")
        'Generation d'exception
        Throw

    Catch ex As Exception
        ' Any other exception is wrapped with the class name and the PreInit number. A
        ' WindowsApplicationException caught above is rethrown unchanged, so it keeps its own
        ' ErrorNumber.
        Dim loWindowsApplicationException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString()), ex)
        loWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5412_PreInit_Error
        Trace.TraceError("Error : " & loWindowsApplicationException.ToString)
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "PreInit")
        'Generation d'exception
        Throw loWindowsApplicationException

    End Try
    'Fin de trace
    TraceHELP.FinTrace(Me.GetType.ToString(), "PreInit")
    ' Reached only when no check returned early and nothing threw.
    Return MyBase.PreInit()
End Function
#End Region

#Region "Init"
''' <summary>
''' Fills a FolderInfos with the source path and the per-user destination path, then shows the
''' active explorer's current folder before running the Init final tasks.
''' </summary>
Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    Dim loIoFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
    'Debut de trace
    TraceHELP.DebutTrace(Me.GetType.ToString(), "Init")
    Try
        Dim l_oCopyRecordStructure As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        'Chemin d'acces du dossier dans lequel doit se trouver les documents de la population "@Source"
        l_oCopyRecordStructure.SourceFolder = Paths.SourceFilePath
        'Chemin d'acces du dossier que doit copier l'utilisateur sur le disque dur @Dest
        l_oCopyRecordStructure.DestinationFolder = Paths.FullPersonalPath(Resources)

        ' Needs an explorer to be open; if ActiveExplorer returns Nothing, the resulting exception
        ' is wrapped as AU7x5412_Init_Error.
        pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)


        'Final Tasks
        My.Component.Init.FinalTasks(Resources)

    Catch ex As WindowsApplicationException
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "Init")
        'Generation d'exception
        Throw

    Catch ex As Exception
        Dim loWindowsApplicationException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString()), ex)
        loWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5412_Init_Error
        Trace.TraceError("Error : " & loWindowsApplicationException.ToString)
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "Init")
        'Generation d'exception
        Throw loWindowsApplicationException

    Finally

    End Try
    'Fin de trace
    TraceHELP.FinTrace(Me.GetType.ToString(), "Init")
    Return MyBase.Init()
End Function
#End Region

#Region "InitComplete"
''' <summary>
''' Adds only tracing and the shared error wrapping around the base InitComplete result.
''' </summary>
Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    'Debut de trace
    TraceHELP.DebutTrace(Me.GetType.ToString(), "InitComplete")
    Try

    Catch ex As WindowsApplicationException
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "InitComplete")
        'Generation d'exception
        Throw

    Catch ex As Exception
        Dim loWindowsApplicationException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString()), ex)
        loWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5412_InitComplete_Error
        Trace.TraceError("Error : " & loWindowsApplicationException.ToString)
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "InitComplete")
        'Generation d'exception
        Throw loWindowsApplicationException

    End Try
    'Fin de trace
    TraceHELP.FinTrace(Me.GetType.ToString(), "InitComplete")
    Return MyBase.InitComplete
End Function
#End Region


#Region "PreTest"
''' <summary>
''' Checks run in order: common tasks first, then the presence of an explorer; either one can return
''' its non-Ok state before the application is activated.
''' </summary>
Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    ' Bien demarrer la declaration comme ceci sinon cela posera un soucis pour l'evaluation
    Dim loIoFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing


    'Debut de trace
    TraceHELP.DebutTrace(Me.GetType.ToString(), "PreTest")
    Try
        ' Instructions a executer obligatoirement en Pre
        Dim lioReadyState As AssignedUnit.ReadyState
        lioReadyState = My.Component.PreTest.CommonTasks(Resources)
        If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Return lioReadyState
        End If

        'Verifie que l'application est demarree, sinon verifie si l'on peut ouvrir l'explorer
        lioReadyState = My.Component.PreTest.hasExplorer(Resources)
        If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Return lioReadyState
        End If

        ' Runs only when both checks above returned Ok.
        My.Component.ApplicationManager.Activate(False)

    Catch ex As WindowsApplicationException
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "PreTest")
        'Generation d'exception
        Throw

    Catch ex As Exception
        Dim loWindowsApplicationException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType.ToString()), ex)
        loWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5412_PreTest_Error
        Trace.TraceError("Error : " & loWindowsApplicationException.ToString)
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "PreTest")
        'Generation d'exception
        Throw loWindowsApplicationException

    End Try
    'Fin de trace
    TraceHELP.FinTrace(Me.GetType.ToString(), "PreTest")
    Return MyBase.PreTest()
End Function
#End Region

''' <summary>
''' Replaces the caller's result with a new Result before the Try, so the caller holds a fresh
''' object even when the test throws. The method returns Ok whether the score is 0 or 100; only an
''' exception signals failure.
''' </summary>
Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    'Debut de trace
    TraceHELP.DebutTrace(Me.GetType.ToString, "Test")
    ' Creation de l'objet "Resultat" qui va contenir le score (0%/100%) et la reponse de l'evaluation
    result = New AssignedUnit.Result
    Try
        ' The resource must hold at least two ';'-separated parts: the first is the window name to
        ' search for, and the second is the expected caption of its parent. With fewer than two
        ' parts, indexing liotabname(1) throws and is reported as AU7x5412_Test_Error.
        Dim tabkey = Resources.GetStringValue("var_dialogboxnames").Split(";")
        Dim liotabhwndchild As IntPtr
        Dim liohwndParent As IntPtr
        Dim liotabname As String() = tabkey

        'Gestion des dialogs boites
        liotabhwndchild = pioDialogBox.getHwndWindow(liotabname(0))

        ' A zero handle means no matching dialog is open; the test scores 0 with response A and
        ' returns Ok at once.
        If liotabhwndchild.ToInt32() = 0 Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If



        ' The dialog counts only when its parent's caption matches the second resource part,
        ' ignoring case.
        liohwndParent = pioDialogBox.getParentHwnd(liotabhwndchild)
        ' Example: with parts "X;Main", a parent caption of "MAIN" passes, but "Main 2" scores 0.
        If pioDialogBox.GetText(liohwndParent).ToLower() <> liotabname(1).ToLower() Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If


        ' Reached only when the dialog exists and its parent caption matches.
        result.Score = 100
        result.Message = Resources.HtmlWellDone
    Catch ex As WindowsApplicationException
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString, "Test")
        'Generation d'exception
        Throw
    Catch ex As Exception
        ' Wrapped with the Test number; a WindowsApplicationException raised by the helpers skips
        ' this and keeps its own number.
        Dim exception As WindowsApplicationException
        exception = New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du test de la classe : {0}", Me.GetType.ToString), ex)
        exception.ErrorNumber = enuExceptionNumber.AU7x5412_Test_Error
        Trace.TraceError("Error : " & exception.ToString)
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString, "Test")
        Throw exception
    End Try
    'Fin de trace
    TraceHELP.FinTrace(Me.GetType.ToString, "Test")
    ' Always Ok on normal exit; the score in result carries the outcome.
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
End Function

#Region "TestComplete"
''' <summary>
''' Runs the common tasks, then restores the parameters saved in PreInit, then the final tasks.
''' </summary>
Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    'Debut de trace
    TraceHELP.DebutTrace(Me.GetType.ToString(), "TestComplete")
    Try
        Dim lioReadyState As AssignedUnit.ReadyState
        lioReadyState = My.Component.TestComplete.CommonTasks(Resources)
        ' A non-Ok common-tasks state returns before RestoreParamUser, so in that case the user
        ' parameters saved in PreInit are not restored.
        If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Return lioReadyState
        End If

        ' '' Restaure les parametres de l'utilisateur
        My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

        '' Final Tasks
        My.Component.TestComplete.FinalTasks(Resources)


    Catch ex As WindowsApplicationException
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "TestComplete")
        'Generation d'exception
        Throw

    Catch ex As Exception
        Dim loWindowsApplicationException As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType.ToString()), ex)
        loWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x5412_TestComplete_Error
        Trace.TraceError("Error : " & loWindowsApplicationException.ToString)
        'Fin de trace
        TraceHELP.FinTrace(Me.GetType.ToString(), "TestComplete")
        'Generation d'exception
        Throw loWindowsApplicationException
    End Try
    'Fin de trace
    TraceHELP.FinTrace(Me.GetType.ToString(), "TestComplete")
    ' Reached only after the restore and final tasks have completed without error.
    Return MyBase.TestComplete()
End Function
#End Region

End Class
