' Grades an Excel exercise on the AutoRecover option by taking the unit through PreInit, Init,
' InitComplete, PreTest, Test and TestComplete in order. PreInit saves the user's parameters, and
' InitComplete records the current AutoRecover state and interval in fields. It then leaves
' AutoRecover disabled with a 10-minute interval as the starting point, and TestComplete writes
' all three values back. Test scores 100 only when AutoRecover is enabled and its interval matches
' the Var_Time resource. Every phase rethrows WindowsApplicationException unchanged and wraps any
' other exception with its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports System.IO

''' <summary> 
''' <para>
''' Classe d'action du pack Fondamentaux concernant les caps de travail
''' </para>
''' </summary>
Friend Class AU4x5818
    Inherits AssignedUnitModel

#Region " Common "

    ''' <summary>
    ''' User parameters captured in PreInit and handed back to RestoreParamUser in TestComplete;
    ''' stays Nothing if PreInit returns early on an invalid application.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' AutoRecover enabled state as found before InitComplete changed it, restored as the last step
    ''' of the AutoRecover reset in TestComplete.
    ''' </summary>
    Private bRecupActive As Boolean
    ''' <summary>
    ''' AutoRecover interval in minutes as found before InitComplete set it to 10, written back in
    ''' TestComplete.
    ''' </summary>
    Private iTime As Integer

#End Region

#Region " Enumérations "

    ''' <summary>
    ''' Error numbers follow on from the first one, so Init is 2180386 and TestComplete, the sixth
    ''' member, is 2180390.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5818_PreInit_Error = 2180385
        AU4x5818_Init_Error
        AU4x5818_InitComplete_Error
        AU4x5818_PreTest_Error
        AU4x5818_Test_Error
        AU4x5818_TestComplete_Error
    End Enum

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base member of the same name and reads and writes pioPaths directly.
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

#Region " Méthodes publiques "

    Public Overrides Function PreInit() As ReadyState
        ' DebutTrace is paired with FinTrace on each exit path below, including the error paths,
        ' so the trace closes even when the phase fails.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Program vérification Work Pc
            Dim roResult As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok check result is returned as is, so CommonTasks and SaveParamUser do not run
            ' and the base PreInit is not reached.
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return roResult
            End If

            ' Common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' task section
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the application type keep their own ErrorNumber and are not
            ' wrapped again.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this class name and the phase's error number,
            ' logged, and thrown to the caller.
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU4x5818_PreInit_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only after the checks and saving above succeed.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim objXlCurrentWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' A new blank workbook is added and brought to the front so the learner starts on an
            ' empty, maximized window.
            objXlCurrentWb = My.Component.ApplicationManager.Application.Workbooks.Add()
            objXlCurrentWb.Activate()
            If objXlCurrentWb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' The exercise folder is PersonalFolder joined with JalralorExerciseFolder, then
            ' made absolute. If the second part is already rooted, Path.Combine returns it
            ' alone.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU4x5818_Init_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objEx
        Finally
            ' Only the local reference is dropped; the workbook stays open in Excel for the
            ' exercise.
            objXlCurrentWb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Both values must be read before the writes below, or TestComplete would restore the
            ' exercise's own settings instead of the user's.
            bRecupActive = My.Component.ApplicationManager.Application.AutoRecover.Enabled
            iTime = My.Component.ApplicationManager.Application.AutoRecover.Time

            ' Sets the interval to 10 while AutoRecover is briefly enabled, then switches it off,
            ' so the learner must both enable the option and change the interval to pass.
            My.Component.ApplicationManager.Application.AutoRecover.Enabled = True
            My.Component.ApplicationManager.Application.AutoRecover.Time = 10
            My.Component.ApplicationManager.Application.AutoRecover.Enabled = False
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU4x5818_InitComplete_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Checks run in order and the first non-Ok result is returned at once, skipping the
            ' remaining checks and the base PreTest.
            Dim roResult As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return roResult
            End If

            ' Excel is activated after the common tasks and before the edit-mode and
            ' hidden-workbook checks, which read the application's current state.
            My.Component.ApplicationManager.Activate()

            roResult = My.Component.PreTest.IsInEditMode(Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return roResult
            End If

            roResult = My.Component.PreTest.IsWorkBookHide(Resources, "")
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return roResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU4x5818_PreTest_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Dim objDialog As AccessibleDialog = New AccessibleDialog(Resources)
        ' The ByRef result is always replaced, so any value passed in is discarded.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Mise en route de l'option de récupération
            If Not My.Component.ApplicationManager.Application.AutoRecover.Enabled Then
                ' The enabled check comes first, so a disabled option gives Html_Response_A
                ' whatever the interval is.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' A failed check still returns Ok: grading finished and the low score lives in
                ' result, not in the ready state.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '  Vérification de la temporisation

            If My.Component.ApplicationManager.Application.AutoRecover.Time.ToString <> Resources.GetStringValue("Var_Time") Then
                ' The interval is compared as text with the resource value; with AutoRecover
                ' enabled but the interval left at 10 and a different Var_Time, the score is 0
                ' with Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both checks pass, giving full marks and the standard success
            ' message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU4x5818_Test_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objEx
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Fermeture des fichiers
            Dim roResult As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On None the exercise folders are still emptied before returning. A
                ' failure there takes precedence over the original result.
                If roResult.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim roResultDeux As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If roResultDeux.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return roResultDeux
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return roResult

            End If

            ' An edit-mode check must pass before files are closed and settings written back.
            roResult = My.Component.PreTest.IsInEditMode(Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return roResult
            End If

            ' Workbooks created during the exercise, including the one added in Init, are closed
            ' before the other files and before settings are restored.
            My.Component.TestComplete.CloseNewFiles()
            roResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return roResult
            End If

            ' Réactiver les valeurs initiales de l'option de récupération (Etat du bouton et valeur temporisation)
            My.Component.ApplicationManager.Application.AutoRecover.Enabled = True
            ' Same enable, set interval, set state order as InitComplete, here restoring the
            ' values saved there, so a user who had AutoRecover off gets it off again with the old
            ' interval.
            My.Component.ApplicationManager.Application.AutoRecover.Time = iTime
            My.Component.ApplicationManager.Application.AutoRecover.Enabled = bRecupActive

            ' Restaurer paramètre utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' fermer tous les fichiers ouverts dans les dossiers d'exercices.
            roResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' A failure closing the exercise folder files is returned after the settings above
            ' have already been restored.
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return roResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU4x5818_TestComplete_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every closing and restoring step returned Ok.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
