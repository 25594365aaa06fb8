' Lifecycle overrides of AssignedUnitModel for an Access exercise, which the host calls as
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks that Access is
' running and saves the user's parameters into pioUserParameters. Init copies the working file
' into the personal folder and opens it as the current database. PreTest checks that the database
' is open and usable. Test awards 100 when the open database has a password, and TestComplete
' closes the file and restores the saved parameters. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with that phase's number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports System.io

Friend Class AU1x5117
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit and read back by TestComplete's RestoreParamUser, so it stays Nothing if
    ''' PreInit returned before SaveParamUser.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Casts the inherited pioPaths field, so a value of another type makes CType throw. PreInit,
    ''' Init, PreTest and TestComplete all derive their folders from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region " Code Exceptions"
    ''' <summary>
    ''' One number per lifecycle phase, 2247054 to 2247059 in phase order. A phase copies its number
    ''' into ErrorNumber only when it wraps an exception that is not already a
    ''' WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        '**[ Niveau Graine = 2247054  Niveau Method = AU1x5117]**'
        AU1x5117_PreInit_Error = 2247054

        '**[ Niveau Graine = 2247055  Niveau Method = AU1x5117]**'
        AU1x5117_Init_Error = 2247055

        '**[ Niveau Graine = 2247056  Niveau Method = AU1x5117]**'
        AU1x5117_InitComplete_Error = 2247056

        '**[ Niveau Graine = 2247057  Niveau Method = AU1x5117]**'
        AU1x5117_PreTest_Error = 2247057

        '**[ Niveau Graine = 2247058  Niveau Method = AU1x5117]**'
        AU1x5117_Test_Error = 2247058

        '**[ Niveau Graine = 2247059  Niveau Method = AU1x5117]**'
        AU1x5117_TestComplete_Error = 2247059
    End Enum
#End Region 'Code Exceptions


#Region " Overridable Events"

    ''' <summary>
    '''  PreInit ..
    ''' </summary>
    ''' <remarks>
    ''' <example>
    ''' </example>
    ''' </remarks>  
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path, whether early return, rethrow or normal end, calls FinTrace before
        ' leaving so each DebutTrace stays paired.
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreInit")

        Try
            '------------------------------------------------------------
            'Test de lancement de la plate forme Access.
            'Vérifie si Access est lancé avant d'autoriser l'exécution de la plate forme. 
            '------------------------------------------------------------ 
            Dim oeButtonResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is handed back as is, which skips the common tasks, the parameter
            ' save and MyBase.PreInit.
            If Not (oeButtonResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
                Return oeButtonResult
            End If

            '------------------------------------------------------------
            'Tâche succeptible d'être effectuée dans tous les cours
            '------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '------------------------------------------------------------
            'Sauvegarde Du Dictionnaire Personnalisé De L'utilisateur
            '------------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            '------------------------------------------------------------
            'Affichage A l'écran du traitement succeptible d'être réalisé en début de cours
            '------------------------------------------------------------
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            ' These exceptions already carry their own ErrorNumber, and a bare Throw keeps the
            ' original stack trace.
            TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Anything else is wrapped with the original kept as the inner exception, so the real
            ' cause is not lost.
            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyClass.GetType.ToString(), ex)
            exError.ErrorNumber = enuExceptionNumber.AU1x5117_PreInit_Error
            Trace.TraceError("Error : " & exError.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
            Throw exError
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only after every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Declared outside the Try so the Finally block can clear them on both success and
        ' failure.
        Dim exFileInfos As FileInfos
        Dim exFoldersInfos As FolderInfos

        TraceHelp.DebutTrace(MyClass.GetType.ToString, "Init")
        Try
            '------------------------------------------------------------
            'Création de vos objets en mémoire
            '------------------------------------------------------------
            exFoldersInfos = New FolderInfos

            '----------------------------
            'Alimentation des caractéristiques générales  des fichiers
            '----------------------------
            exFoldersInfos.SourceFolder = Paths.SourceFilePath
            ' This same folder plus File_DestinationName_1 is rebuilt in PreTest and TestComplete,
            ' so a change to the folder or the resource key must be made in all three places.
            exFoldersInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            '----------------------------
            'Alimentation des chemins des fichiers à traiter
            '----------------------------
            '***********************************
            'Exemple pour une copy, renommage de fichiers à traiter.
            '***********************************
            exFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source and destination pair is queued, and FileCopy works from the folder
            ' pair and this list.
            exFoldersInfos.FileInfosList.Add(exFileInfos)

            ' Copie du fichier de travail dans le répertoire de l'apprenant
            Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(exFoldersInfos)

            ' Combine then GetFullPath gives an absolute path, for example folder C:\U\Work plus
            ' name db.accdb becomes C:\U\Work\db.accdb. False is the Exclusive argument, so the
            ' database is opened in shared mode.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(exFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False)

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType.ToString(), ex)
            exError.ErrorNumber = enuExceptionNumber.AU1x5117_Init_Error
            Trace.TraceError("Error : " & exError.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
            Throw exError
        Finally
            ' Runs whether the Try succeeded or threw.
            exFileInfos = Nothing
            exFoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' No work is done here beyond tracing around MyBase.InitComplete.
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "InitComplete")
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType.ToString(), ex)
            exError.ErrorNumber = enuExceptionNumber.AU1x5117_InitComplete_Error
            Trace.TraceError("Error : " & exError.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
            Throw exError
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreTest")
        Try

            ' The checks run in order, and the first non-Ok state is returned at once, so the
            ' later checks and MyBase.PreTest are skipped.
            Dim oeButtonResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not (oeButtonResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oeButtonResult
            End If

            ' Access is activated before the checks that query its open database and edit state.
            My.Component.ApplicationManager.Activate()

            ' The expected path is built the same way as in Init, so this check matches the file
            ' that Init opened.
            oeButtonResult = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not (oeButtonResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oeButtonResult
            End If

            '------------------------------------------------------------
            'Estce que tout les champs ont été saisis ?
            '------------------------------------------------------------
            oeButtonResult = My.Component.PreTest.IsInEditMode(Resources, False)
            ' A non-Ok state here also bypasses MyBase.PreTest.
            If Not (oeButtonResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oeButtonResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyClass.GetType.ToString(), ex)
            exError.ErrorNumber = enuExceptionNumber.AU1x5117_PreTest_Error
            Trace.TraceError("Error : " & exError.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
            Throw exError
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Any Result the caller passed in is replaced by a new one before anything else runs.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim strTmp As String = String.Empty
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "Test")
        Try
            ' When no password is detected, only message A is set and Score keeps its default. The
            ' method still returns Ok, so Ok means the test ran, not that the learner passed.
            If Not hasCurrentDbPassWord() Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyClass.GetType.ToString, "Test", "Html_Response_A")
                'Change le message en fonction de l'avancement de l'utilisateur.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks are given only when the password probe returns True.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyClass.GetType.ToString(), ex)
            exError.ErrorNumber = enuExceptionNumber.AU1x5117_Test_Error
            Trace.TraceError("Error : " & exError.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Test")
            Throw exError
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "Test", "Ok")

        ' On success the new Ok state is returned directly and MyBase.Test is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "TestComplete")
        Try

            ' A non-Ok state from CommonTasks returns before the working file is closed or the
            ' user parameters are restored.
            Dim oeButtonResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not (oeButtonResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oeButtonResult
            End If
            ' Unlike PreTest, this path is combined without GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Restores the parameters captured by PreInit, and runs only after the working file
            ' has been closed.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            '------------------------------------------------------------
            'Affichage A l'écran du traitement succeptible d'être réalisé en fin de cours
            '------------------------------------------------------------
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyClass.GetType.ToString(), ex)
            exError.ErrorNumber = enuExceptionNumber.AU1x5117_TestComplete_Error
            Trace.TraceError("Error : " & exError.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
            Throw exError
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region 'Overridable Events

#Region " Methods "

    ''' <summary>
    ''' Probes the current database by calling NewPassword on it. If the call completes, the result
    ''' is False. If it raises a COMException whose message matches the Var_MessageCodage resource,
    ''' ignoring case, the result is True. Any other COMException gives False. Exceptions that are
    ''' not COMException propagate to Test, which wraps them.
    ''' </summary>
    Private Function hasCurrentDbPassWord() As Boolean

        TraceHelp.DebutTrace(MyClass.GetType.ToString, "hasCurrentDbPassWord")

        Try
            My.Component.ApplicationManager.Application.CurrentDb.NewPassword("", "")
            TraceHelp.FinTrace(MyClass.GetType.ToString, "hasCurrentDbPassWord")
            Return False
        Catch exception As System.Runtime.InteropServices.COMException
            ' Both sides are lowercased so the comparison ignores case. ToLower uses the current
            ' culture.
            If exception.Message.ToLower = Resources.GetStringValue("Var_MessageCodage").ToLower Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "hasCurrentDbPassWord")
                Return True
            End If
            ' An unrecognised COM error counts as no password rather than being rethrown.
            TraceHelp.FinTrace(MyClass.GetType.ToString, "hasCurrentDbPassWord")
            Return False
        End Try
    End Function

#End Region

End Class
