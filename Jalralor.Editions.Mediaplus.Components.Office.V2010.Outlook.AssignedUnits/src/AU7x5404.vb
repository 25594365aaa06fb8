' Runs one Outlook assigned unit through the plugin lifecycle. PreInit checks the environment,
' saves the user's settings and shows the Inbox maximized; Init creates the personal folders;
' PreTest re-checks and activates the application; Test scores the learner by whether a named
' dialog window is open; TestComplete restores the saved settings. The pioUserParameters instance
' is shared state: PreInit fills it and TestComplete reads it back, so TestComplete relies on
' PreInit having run on the same object. All six phases handle errors the same way: a
' WindowsApplicationException passes through unchanged once the trace is closed, and any other
' exception is wrapped with that phase's number from enuExceptionNumber.
#Region "Option"

#End Region
#Region "Imports"
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
#End Region
''' <summary>
''' Overrides each lifecycle phase of AssignedUnitModel. Five phases take their final return value
''' from the base implementation once they finish without an early exit; Test builds its own Ok
''' state instead.
''' </summary>
Friend Class AU7x5404
    Inherits AssignedUnitModel
    ' Déclaration des constantes
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Holds one error number per lifecycle phase, running consecutively from 2224531 to
        ''' 2224536. The number is set on the wrapping exception, so the failing phase can be
        ''' identified from the number alone.
        ''' </summary>
        AU7x5404_PreInit_Error = 2224531
        AU7x5404_Init_Error = 2224532
        AU7x5404_InitComplete_Error = 2224533
        AU7x5404_PreTest_Error = 2224534
        AU7x5404_Test_Error = 2224535
        AU7x5404_TestComplete_Error = 2224536
    End Enum
    ' Déclaration des variables de classes
    Private pioUserParameters As New UserParameters
    ''' <summary>
    ''' Used only by Init, to create the destination folders under the personal path.
    ''' </summary>
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Used by PreInit to show the explorer and by Init to redisplay the current folder.
    ''' </summary>
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Used only by Test, to look up a window handle from a resource list of names.
    ''' </summary>
    Private pioDialogBox As New DialogBox
#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Gives a typed view over the base field pioPaths: the getter casts it to Component.Paths and
    ''' the setter writes straight back, so both share one storage slot. Init reads the source and
    ''' personal paths from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region
#Region "Méthodes surchargées"

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first ReadyState that is not Ok. When that
    ''' happens the later steps are skipped, including saving the user parameters, which
    ''' TestComplete later restores.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
#Region "Initialisation des variables"
#End Region
        Try
            ' Vérif. origine de l'exo.
            Dim ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ReadyState
            End If

            ' Vérifier que la boite de dialogue est fermée
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ReadyState
            End If

            ' Cas particulier : Présence d'un controle CFolderPicker
            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters, Resources)

            ' Traitements spécifiques
            ReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ReadyState
            End If

            'Sauvegarde des paramétres de l'utilisateur
            My.Component.PreInit.SaveParamUser(Me.pioUserParameters, Resources)

            'Appliquer des parametres (espace de travail par defaut, taille d'onglet, taille de ruban etc..)
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)
        Catch exp As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number; the handler only closes the trace before rethrowing it.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp As Exception
            ' Any other failure is wrapped with the PreInit number, keeping the original as the
            ' inner exception, and is logged through Trace before being thrown.
            Dim exp2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            exp2.ErrorNumber = enuExceptionNumber.AU7x5404_PreInit_Error
            Trace.TraceError("Error : " & exp2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok; the base class then supplies the final state.
        Return MyBase.PreInit
    End Function
    ''' <summary>
    ''' Creates the folder structure for the unit, then redisplays the folder that is current in the
    ''' active explorer.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim rslt As Boolean
        Dim ofolderTempo As Microsoft.Office.Interop.Outlook.MAPIFolder
#Region "Initialisation des variables"
#End Region
        Try
            ' Créer répertoire de dépôt 
            With New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
                ' FolderInfos only groups the two paths here; createJalralorFolders receives the
                ' destination alone.
                .SourceFolder = Paths.SourceFilePath
                ' Computed from Resources, so the personal path depends on the unit's resource
                ' set.
                .DestinationFolder = Paths.FullPersonalPath(Resources)
                rslt = pioJalralorManager.createJalralorFolders(.DestinationFolder)
            End With

            'Se positionner sur le répertoire non classé
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Resources)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim exp2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            exp2.ErrorNumber = enuExceptionNumber.AU7x5404_Init_Error
            Trace.TraceError("Error : " & exp2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp2
        Finally
            ofolderTempo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
    ''' <summary>
    ''' Does no work of its own: it traces and returns the base state, with the usual wrapping
    ''' around an empty Try.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim exp2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            exp2.ErrorNumber = enuExceptionNumber.AU7x5404_InitComplete_Error
            Trace.TraceError("Error : " & exp2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Confirms the environment again before the test, then activates the application with False as
    ''' its argument.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oFolderTempo As Microsoft.Office.Interop.Outlook.MAPIFolder
        Try
            ' The common tasks run before the explorer check, and whichever returns a non-Ok state
            ' first is handed back unchanged.
            Dim ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.hasExplorer(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ReadyState
            End If

            'Se positionner sur le répertoire non classé
            My.Component.ApplicationManager.Activate(False)


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim exp2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            exp2.ErrorNumber = enuExceptionNumber.AU7x5404_PreTest_Error
            Trace.TraceError("Error : " & exp2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' The outcome is carried by result, not by the ReadyState: both the failing and the passing
    ''' branch end with an Ok state. Callers must therefore read result.Score, which is 0 or 100,
    ''' and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is ByRef and is replaced with a fresh instance before any check, so any Result
        ' the caller passed in is discarded.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' The window names come from the resource "var_dialogboxnames". A handle of 0 means no
            ' matching window was found, which counts as the expected operation not having been
            ' detected.
            If pioDialogBox.getHwndWindow(Resources.GetStringValue("var_dialogboxnames")).ToInt32 = 0 Then
                'Echec : L'opération n'a pas été détectée !
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' The failure path returns here directly, still reporting Ok, so the score of 0 is
                ' the only sign of failure.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'Succés 
                result.Score = 100
                ' The success text comes from the HtmlWellDone property, whereas the failure text
                ' is looked up by key.
                result.Message = Resources.HtmlWellDone
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim exp2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            exp2.ErrorNumber = enuExceptionNumber.AU7x5404_Test_Error
            Trace.TraceError("Error : " & exp2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Undoes PreInit's changes to the user's settings once the unit has been tested.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' If the common tasks are not Ok, the restore and the final tasks are both skipped and
            ' the saved parameters stay unapplied.
            Dim ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ReadyState
            End If


            'Restoration des paramétres de l'utilisateur
            Call My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Resources)

            ' Runs only after the user parameters have been restored.
            My.Component.TestComplete.FinalTasks(Resources)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim exp2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            exp2.ErrorNumber = enuExceptionNumber.AU7x5404_TestComplete_Error
            Trace.TraceError("Error : " & exp2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when the common tasks returned Ok and both later calls completed.
        Return MyBase.TestComplete
    End Function

#End Region
End Class
