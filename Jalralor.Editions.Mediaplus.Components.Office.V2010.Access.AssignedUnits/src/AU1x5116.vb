' Runs one Access database exercise through the plugin lifecycle: PreInit, Init, InitComplete,
' PreTest, Test, then TestComplete, each handing its work to a matching My.Component helper and
' then returning the base class result. PreInit saves the user's settings into pioUserParameters,
' and TestComplete hands that same object to RestoreParamUser, so PreInit has to run first. Init
' copies the source database into the personal folder and opens the copy, PreTest finds it among
' the open databases through GetDatabase116, and Test scores the current database by its path and
' version. Each phase rethrows WindowsApplicationException as is and wraps any other exception in
' one that carries a phase-specific error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
''' <summary>
''' Inherits the lifecycle from AssignedUnitModel; each override below runs its own steps and, on
''' success, ends by calling the base method of the same name.
''' </summary>
Friend Class AU1x5116
    Inherits AssignedUnitModel

#Region "Proprietes"

    ' Niveau de visibilité "Privé"
    Private pioUserParameters As Tools.UserParameters


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get

    End Property

    ''' <summary>
    ''' Hides the base Paths by name and exposes the stored pioPaths as the component's own Paths
    ''' type; CType throws InvalidCastException if pioPaths holds an object of another type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes surchargées "

    ''' <summary>
    ''' Procédure de pré-initialisation
    ''' </summary>
    ''' <returns> Un objet ReadyState indiquant l'état de la pré-initialisation</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        ' Each DebutTrace is paired with a FinTrace on every exit path below (early return,
        ' rethrow, wrapped throw, normal end), so traces stay balanced.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            With New My.Component.PreInit
                '------------------------------------------------------------------
                ' 1. Effectuer les traitement préliminaires
                '------------------------------------------------------------------
                Dim reValid As ReadyState = .IsValidApplication(resources)
                ' When the application check fails, its ReadyState goes straight back to the
                ' caller and the remaining steps are skipped, so pioUserParameters is not set on
                ' that path.
                If reValid.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                    Return reValid
                End If

                '------------------------------------------------------------------
                ' 2. Effectuer les traitements lies a l'unite assignee
                '------------------------------------------------------------------
                ' Si l'AU dispose d'un interface utilisateur, le code ci-dessous
                ' lance la creation de cette interface (boite de dialogue genre
                ' messagebox ou fenetre externe) (voir cette procedure).
                '------------------------------------------------------------------
                .CommonTasks(Resources.ApplicationProcessName, resources)
                ' The settings saved here are kept for TestComplete, which restores them after the
                ' exercise ends.
                pioUserParameters = .SaveParamUser(resources, Paths.SourceFilePath)
                '------------------------------------------------------------------
                ' 3. Effectuer les traitements finaux
                '------------------------------------------------------------------
                .FinalTasks(pioUserParameters, resources)
            End With
        Catch exWindows As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type keep their own error number and are rethrown without
            ' being wrapped again.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit error number, and
            ' logged before it is thrown.
            Dim exW As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exW.ErrorNumber = enuExceptionNumber.AU1x5116_PreInit_Error
            Trace.TraceError("Error : " & exW.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exW
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every step succeeded; the local ReadyState is dropped and the base
        ' result is returned instead.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Procédure d'initialisation
    ''' </summary>
    ''' <returns>Un objet ReadyState indiquant l'état de l'initialisation</returns>
    ''' <remarks>Le paramètre vbKey est fixé par défaut à une chaine de caractère de longueur nulle</remarks>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            With New My.Component.Init
                '------------------------------------------------------------------
                ' 1. Traitements avant copie fichier
                '------------------------------------------------------------------
                '------------------------------------------------------------------
                ' 2. Traitements copie fichier
                '------------------------------------------------------------------
                oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
                ' The copy reads from the component's source path and writes into the user's
                ' personal folder given by the resources.
                oFolderInfos.SourceFolder = Paths.SourceFilePath
                oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

                'Ajout du couple de fichiers à copier.
                'S'il y en a plus d'un, il convient de renouveler cette instruction
                oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                ' Only one source and destination pair is registered; each extra file needs its
                ' own FileInfos added to this list before FileCopy runs.
                oFolderInfos.FileInfosList.Add(oFileInfos)

                ' The copy must finish before the next line, which opens the destination file by
                ' its full path.
                Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
                ' The path opened here is the destination folder joined with
                ' File_DestinationName_1, the same path that PreTest and TestComplete rebuild
                ' later.
                My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

                '------------------------------------------------------------------
                ' 3. Traitements après copie fichier
                '------------------------------------------------------------------
                .FinalTasks(resources)
            End With
        Catch exWindows As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exW As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exW.ErrorNumber = enuExceptionNumber.AU1x5116_Init_Error
            Trace.TraceError("Error : " & exW.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exW

        Finally
            ' Runs on success and on failure alike and clears both local references.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Procédure du Init complete
    ''' </summary>
    ''' <returns> Un objet ReadyState indiquant l'état l'initialisation complete de la classe</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        ' The Try block is empty, so this phase only traces and defers to the base InitComplete.
        Try

        Catch exWindows As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exW As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exW.ErrorNumber = enuExceptionNumber.AU1x5116_InitComplete_Error
            Trace.TraceError("Error : " & exW.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exW
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Procédure de PreTest
    ''' </summary>
    ''' <returns> Un objet ReadyState indiquant l'état du PreTest</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        ' Starts as Nothing and is filled ByRef by GetDatabase116; the Finally block clears it
        ' again.
        Dim oDatabase As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            With New My.Component.PreTest
                '------------------------------------------------------------------
                ' 1. Effectuer les traitements préliminaires
                '------------------------------------------------------------------
                Dim reValid As ReadyState = .CommonTasks(resources)
                ' A failed common check ends PreTest early, and its ReadyState is returned
                ' unchanged to the caller.
                If reValid.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return reValid
                End If

                '------------------------------------------------------------------
                ' 2. Effectuer les traitements lies a l'unite assignee
                '------------------------------------------------------------------
                ' Si l'AU dispose d'un interface utilisateur, le code ci-dessous
                ' lance la creation de cette interface (boite de dialogue genre
                ' messagebox ou fenetre externe) (voir cette procedure).
                '------------------------------------------------------------------
                '------------------------------------------------------------------
                My.Component.ApplicationManager.Activate()
                ' Selection du classeur de travail
                reValid = GetDatabase116(resources, oDatabase, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(resources), resources.GetStringValue("File_DestinationName_1"))))
                ' A ShowDialogAndStartAgain state from the lookup, sent when no matching database
                ' is open, goes back to the caller as is.
                If reValid.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return reValid
                End If

                ' IsInEditMode is called with False, and any state other than Ok stops PreTest
                ' before the base call.
                reValid = .IsInEditMode(resources, False)
                If reValid.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return reValid
                End If
            End With

        Catch exWindows As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim exW As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oEx)
            exW.ErrorNumber = enuExceptionNumber.AU1x5116_PreTest_Error
            Trace.TraceError("Error : " & exW.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exW

        Finally
            oDatabase = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Procédure de Test
    ''' </summary>
    ''' <param name="result"> une variable de type Jalralor.MediaPlus.Plugins.Interfaces.AssignedUnit.Result en retour permettant d'affecter le résultat du Test de l'AU</param>
    ''' <returns> Un objet ReadyState indiquant l'état du Test</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oDatabase As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim tTest1 As String = ""
        ' The result is created before the Try, so the caller's ByRef variable already holds a
        ' fresh Result when any exception leaves this method.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            oDatabase = My.Component.ApplicationManager.Application.CurrentDb
            ' The expected path uses Var_FileName under the personal folder, not
            ' File_DestinationName_1, and is compared in lower case on the next line.
            tTest1 = IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(resources), resources.GetStringValue("Var_FileName")))
            ' Or evaluates both sides, and either mismatch fails the check; for example a matching
            ' path with a version other than "12.0" still leads to Html_Response_A.
            If oDatabase.Name.ToLower <> tTest1.ToLower Or oDatabase.Version.ToString <> "12.0" Then
                result.Message = resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A failed check still returns Ok; the failure is carried only by the message, and
                ' Score keeps the default of the new Result.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The full score of 100 is given only when both the path and the version match.
                result.Score = 100
                result.Message = resources.HtmlWellDone
            End If

        Catch exWindows As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim exW As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oEx)
            exW.ErrorNumber = enuExceptionNumber.AU1x5116_Test_Error
            Trace.TraceError("Error : " & exW.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exW
        Finally
            oDatabase = Nothing
        End Try
        ' Reached only through the success branch, because the mismatch branch has already
        ' returned.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Procédure de fin de test
    ''' </summary>
    ''' <returns>Un objet ReadyState indiquant la fin du Test</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            With New My.Component.TestComplete
                '------------------------------------------------------------------
                ' 1. Initialisation, controles preliminaires
                '------------------------------------------------------------------
                Dim reValid As ReadyState = .CommonTasks(resources)
                ' As in PreTest, a failed common check skips closing the file and restoring the
                ' settings.
                If reValid.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return reValid
                End If

                '------------------------------------------------------------------
                ' Traitements lies a la fin du test
                '------------------------------------------------------------------
                '------------------------------------------------------------------
                .CloseWorkingFile(resources, IO.Path.Combine(Paths.FullPersonalPath(resources), resources.GetStringValue("File_DestinationName_1")))
                ' Receives the object saved by PreInit; if PreInit returned early, this field was
                ' never set.
                .RestoreParamUser(resources, pioUserParameters)
                .finalTasks(Paths, resources, resources.GetStringValue("File_DestinationName_1"))
            End With
        Catch exWindows As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exW As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exW.ErrorNumber = enuExceptionNumber.AU1x5116_TestComplete_Error
            Trace.TraceError("Error : " & exW.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exW
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Méthodes Privées "

#End Region

#Region "Méthode dependantes de l'AU"
    ''' <summary>
    ''' Shared lookup that walks the databases of workspace 0 and returns the first whose Name
    ''' contains the stem of File_DestinationName_1, the text before its first dot.
    ''' </summary>
    Friend Shared Function GetDatabase116(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByRef oDatabase As Microsoft.Office.Interop.Access.Dao.Database, ByVal sName As String) As ReadyState
        Dim Oressultat As ReadyState
        Dim tMessage As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' Holds the index of the first dot in the destination file name; it is the length of the
        ' stem being searched for.
        Dim x As Integer = 0
        Dim oTempWorkspace As Microsoft.Office.Interop.Access.Dao.Workspace
        Dim oTempDatabase As Microsoft.Office.Interop.Access.Dao.Database


        TraceHelp.DebutTrace("AU1x5116", "GetDatabase116")
        Try
            ' Only the first workspace of the DBEngine is searched.
            oTempWorkspace = My.Component.ApplicationManager.Application.DBEngine.Workspaces(0)
            For Each oTempDatabase In oTempWorkspace.Databases
                ' Recomputed on each pass; if the name has no dot, IndexOf gives -1, Substring
                ' then throws, and the exception is wrapped with the GetDatabase116 error number.
                x = resources.GetStringValue("File_DestinationName_1").IndexOf(".")
                ' Worked example: File_DestinationName_1 = "Base.accdb" gives x = 4 and stem
                ' "base", so an open database named "...\Base.accdb" matches because the
                ' lower-cased name contains "base".
                If oTempDatabase.Name.ToLower.IndexOf((resources.GetStringValue("File_DestinationName_1").ToLower.Substring(0, x))) <> -1 Then
                    oDatabase = oTempDatabase
                    Exit For
                End If
                ' Every database that does not match clears the ByRef argument, so after a scan
                ' with no match it is Nothing; with no open databases the loop never runs and the
                ' incoming value stays.
                oDatabase = Nothing
            Next
            If (oDatabase Is Nothing) Then
                With tMessage
                    ' The file name minus its last four characters replaces "#1" in
                    ' General_Message_C, so "Base.mdb" shows as "Base".
                    .Message = resources.GetStringValue("General_Message_C").Replace("#1", resources.GetStringValue("File_DestinationName_1").Substring(0, resources.GetStringValue("File_DestinationName_1").Length - 4))
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace("AU1x5116", "GetDatabase116", "ShowDialogAndStartAgain")
                ' Asks the caller to show this warning and then run the phase again.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, tMessage)
            Else
                ' Only the local workspace reference is released; the caller keeps the database
                ' found through oDatabase.
                oTempWorkspace = Nothing
                TraceHelp.FinTrace("AU1x5116", "GetDatabase116", "Ok")
                Oressultat = New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
        Catch exWindows As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("AU1x5116", "GetDatabase116")
            Throw
        Catch ex As Exception
            Dim exW As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au classeur de travail de l'AU en cours", ex)
            exW.ErrorNumber = enuExceptionNumber.AU1x5116_GetDatabase116
            Trace.TraceError("Error : " + exW.ToString())
            TraceHelp.FinTrace("AU1x5116", "GetDatabase116")
            Throw exW
        End Try

        ' Carries the Ok state built in the success branch.
        Return Oressultat
    End Function

#End Region


#Region " Méthodes Evènements "

#End Region

#Region "DECLARATION DES EXCEPTIONS"
    ''' <summary>
    ''' Each phase has its own number, which is set on the WindowsApplicationException that wraps an
    ''' unexpected error in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5116_PreInit_Error = 2247039
        AU1x5116_Init_Error = 2247040
        AU1x5116_InitComplete_Error = 2247041
        AU1x5116_PreTest_Error = 2247042
        AU1x5116_Test_Error = 2247043
        AU1x5116_TestComplete_Error = 2247044
        AU1x5116_GetDatabase116 = 2247045
    End Enum
#End Region

End Class
