' Runs one PowerPoint exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. Each phase is an override that calls shared helpers under My.Component and, once
' its own steps succeed, ends by returning the base class result for that phase, except Test,
' which returns its own state. PreInit checks that the application is ready and saves the user's
' application options into pioUserParameters. Init copies the working file into the user's folder
' and opens it maximized, and InitComplete saves it with the ruler hidden. PreTest validates the
' open presentation, Test scores whether the ruler is now shown, and TestComplete restores the
' saved settings and closes files. pioUserParameters is the only state carried between phases, so
' PreInit has to run before Init and TestComplete.
Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports MSO = Microsoft.Office.Core
Imports Microsoft.VisualBasic
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports state = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Each overridden phase hands a non-Ok ReadyState from a helper straight back to the caller, and
''' defers to AssignedUnitModel only after all of its own steps have succeeded.
''' </summary>
Friend Class AU2x5208
    Inherits AssignedUnitModel

#Region " Attributs "

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to the Init helpers and to both
    ''' restore calls in TestComplete; until PreInit reaches that step it is still Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Enumeration "

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase, so a logged failure shows which
    ''' phase raised it.
    ''' </summary>
    Enum enuExceptionNumber

#Region " Source Code Version 2.7.0.0 "

        ''' <summary>
        ''' The values are consecutive and follow the phase order from PreInit through TestComplete.
        ''' </summary>
        AU2x5208_PreInit_Error = 2214246
        AU2x5208_Init_Error = 2214247
        AU2x5208_InitComplete_Error = 2214248
        AU2x5208_PreTest_Error = 2214249
        AU2x5208_Test_Error = 2214250
        AU2x5208_TestComplete_Error = 2214251


#End Region

    End Enum

#End Region

#Region " Propriétés "

#Region " Source Code Version 2.7.0.0 "

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

#Region " Accés aux variables globales de la classe "

    ''' <summary>
    ''' Shadows the base Paths so that code here gets the PowerPoint component's Paths type; both
    ''' accessors go through the inherited pioPaths field, so the base class and this class share
    ''' one object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast does not convert: it throws InvalidCastException if pioPaths holds some
            ' other type.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#End Region

#End Region

#Region " Pre-Init "

#Region " Source Code Version 2.7.0.0 "

    ''' <summary>
    ''' Contrôle si toutes les applications utiles sont installées et disponibles
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        ' Source Code Version 2.7.0.x
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim ePreInitReady As ReadyState
            ' initAU runs first, and any non-Ok state it returns ends PreInit before the later
            ' checks.
            ePreInitReady = My.Component.PreInit.initAU(Resources)
            If ePreInitReady.ReadyState <> state.Ok Then
                Return ePreInitReady
            End If

            ' Is Application Present ?
            ePreInitReady = My.Component.PreInit.isApplicationInstalled(Resources)
            If ePreInitReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ePreInitReady
            End If

            ' Is Dialog Closed ?
            ePreInitReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' The dialog check comes after the install check, so a missing application is reported
            ' before an open dialog.
            If ePreInitReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ePreInitReady
            End If

            ' Close PowerPoint
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Save User Paramaters - PowerPoint Options
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oExe As Exceptions.WindowsApplicationException

            ' Exceptions already wrapped by a helper keep their own error number and stack trace;
            ' only the closing trace is written here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oEx As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' whose message names this concrete type, so the cause survives in the logged text.
            Dim oAppex As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), oEx)
            oAppex.ErrorNumber = enuExceptionNumber.AU2x5208_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oAppex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oAppex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all three checks returned Ok and the user parameters were saved; the
        ' final state comes from the base class.
        Return MyBase.PreInit

    End Function

#End Region

#End Region

#Region " Init "

#Region " Source Code Version 2.7.0.0 "

    ''' <summary>
    ''' Operations realisées avant le test de l'utilisateur
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside Try so that the Finally block can clear them on every exit path.
        Dim ffiFolderInfos As BaseComponent.FolderInfos = Nothing
        Dim ffiFileInfos As BaseComponent.FileInfos = Nothing
        Dim fioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            'Copy working file from Resources to Apprentice's folder
            ffiFolderInfos = New BaseComponent.FolderInfos
            ' The destination is the per-user folder returned by the default Paths indexer for
            ' these resources; PreTest rebuilds the same folder to find the copied file.
            ffiFolderInfos.SourceFolder = Paths.SourceFilePath
            ffiFolderInfos.DestinationFolder = Paths(Resources)
            ' A single pair maps the resource file name to its name in the destination. The
            ' File_DestinationName_1 key is reused to open the copy below and to locate it in
            ' PreTest.
            ffiFileInfos = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ffiFolderInfos.FileInfosList.Add(ffiFileInfos)
            BaseComponent.FileSystem.FileCopy(ffiFolderInfos, False)

            'PowerPoint Instance is the active window
            My.Component.ApplicationManager.Application.Activate()

            'Open the working file
            fioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(ffiFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MSO.MsoTriState.msoFalse, MSO.MsoTriState.msoFalse, MSO.MsoTriState.msoTrue)
            ' Open was called with ReadOnly and Untitled false and WithWindow true, so the copy is
            ' editable, keeps its file name and has a window, which ActiveWindow needs before it
            ' can be maximized.
            If fioPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Save Param Presentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Common methods to modify the user's environment
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch oExe As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch oEx As Exception
            Dim oAppex As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), oEx)
            oAppex.ErrorNumber = enuExceptionNumber.AU2x5208_Init_Error
            Trace.TraceError(String.Concat("Error : ", oAppex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oAppex
        Finally
            ' Only the local references are dropped; the presentation stays open for InitComplete,
            ' which finds it again through ActivePresentation.
            ffiFolderInfos = Nothing
            ffiFileInfos = Nothing
            fioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region

#End Region

#Region " InitComplete "

#Region " Source Code Version 2.7.0.0 "

    ''' <summary>
    ''' Réalise l'action de cet exercice, si besoin
    ''' Réalise les actions communes à tous les exercices mais qui doivent s'exécuter apres le test
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Selects the open presentation.
            Dim fioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            ' Common tasks among all assigned units
            My.Component.InitComplete.CommonTasks(fioPresentation)

            ' Setup working file for the assigned unit
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
            ' If ruler is displayed, then close, else, leave it.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") Then
                ' ExecuteMso toggles the ruler command, so it runs only when GetPressedMso reports
                ' the ruler pressed. The file is then saved with the ruler hidden, which lets Test
                ' tell whether the user turned it on.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")
            End If
            'Save the working file
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' get ready state and check it
            Dim eReady As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' The result of FinalTasks decides the return: a non-Ok state is passed back in place
            ' of the base result.
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return eReady
            End If

        Catch oExe As Exceptions.WindowsApplicationException

            Throw

        Catch oEx As Exception
            Dim oAppex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oAppex.ErrorNumber = enuExceptionNumber.AU2x5208_InitComplete_Error
            Trace.TraceError("Error : " & oAppex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oAppex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#End Region

#Region " Pre-Test "

#Region " Source Code Version 2.7.0.0 "

    ''' <summary>
    ''' Operations realisées avant le test de l'utilisateur
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        ' Starts as Nothing and is handed to GetPresentation together with the full path of the
        ' copied working file; IsPresentationActive, TagOk and SlidesOk all check this same
        ' variable.
        Dim fioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim eReady As ReadyState = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' The common checks run before the application is activated, so a non-Ok state here
            ' returns without calling Activate.
            eReady = My.Component.PreTest.CommonTasks(Resources)
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReady
            End If
            My.Component.ApplicationManager.Activate(False)

            ' Presentation Item :
            ' This section is common to some assigned units
            eReady = My.Component.PreTest.GetPresentation(Resources, fioPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The first non-Ok state ends PreTest and is what the caller receives; later checks do
            ' not run.
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReady
            End If

            ' Active Presentation is OK ?
            eReady = My.Component.PreTest.IsPresentationActive(Resources, fioPresentation)
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReady
            End If

            ' Tag is OK
            eReady = My.Component.PreTest.TagOk(Resources, fioPresentation)
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReady
            End If

            ' Working File(s) Item
            eReady = My.Component.PreTest.SlidesOk(Resources, fioPresentation, 5)
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReady
            End If

        Catch oExe As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch oEx As Exception
            Dim oAppex As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), oEx)
            oAppex.ErrorNumber = enuExceptionNumber.AU2x5208_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oAppex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oAppex
        Finally
            ' Clears the local reference on every path, including the early returns.
            fioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#End Region

#Region " Test "

#Region " Source Code Version 2.7.0.0 "

    ''' <summary>
    ''' Teste de l'utilisateur
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim fioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Result is created before the Try and assigned through ByRef, so the caller holds a fresh
        ' Result even when a later step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        fioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' The pass condition is that the ruler is shown, after InitComplete hid it before
            ' saving. If the ruler is pressed, Score is 100 with HtmlWellDone; if not, Score is 0
            ' with the Html_Response_A message.
            If (Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer is still a completed test, so the state is Ok and the outcome is
                ' carried only by result.Score and result.Message.
                Return New ReadyState(state.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch oExe As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch oEx As Exception
            Dim oAppex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oAppex.ErrorNumber = enuExceptionNumber.AU2x5208_Test_Error
            Trace.TraceError("Error : " & oAppex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oAppex
        Finally
            fioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns its own Ok state rather than the base class result.
        Return New ReadyState(state.Ok)

    End Function

#End Region

#End Region

#Region " Test Complete "

#Region " Source Code Version 2.7.0.0 "

    ''' <summary>
    ''' Operations realisées après le test de l'utilisateur
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Dim eReady As ReadyState = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' common checks
            eReady = My.Component.TestComplete.CommonTasks(Resources)
            ' if not ready, then try to close all related files
            If eReady.ReadyState <> state.Ok Then
                ' Only None triggers the sweep of files in the working and template
                ' folders. Any other non-ready state is returned unchanged. In every non-ready
                ' case the method leaves here, before the user parameters are restored.
                If eReady.ReadyState = state.None Then
                    eReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If eReady.ReadyState <> state.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return eReady
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' When a None state led to a successful sweep, eReady now holds the sweep's Ok
                ' result. TestComplete then reports Ok here without running the restore and close
                ' steps below.
                Return eReady
            End If

            ' reset User Parameters
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'close the current working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Try to close all other files
            eReady = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile. If CloseOtherFiles is not Ok, the method returns here and
            ' RestoreParamApplication is not reached.
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReady
            End If

            ' reset User Application Parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Final analysis. Close all files that remain opened
            eReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This second sweep runs after the application settings are restored and covers both
            ' the user's working folder and the full template path.
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReady
            End If

            ' final tasks
            eReady = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' FinalTasks runs only after every file step returned Ok, and its non-Ok state is
            ' returned unchanged.
            If eReady.ReadyState <> state.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReady
            End If

        Catch oExe As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch oEx As Exception
            ' Same wrapping as the other phases, tagged with the TestComplete number so the log
            ' separates cleanup failures from test failures.
            Dim oAppex As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), oEx)
            oAppex.ErrorNumber = enuExceptionNumber.AU2x5208_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oAppex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oAppex

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when CommonTasks, both close steps, the final sweep and FinalTasks all
        ' returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
