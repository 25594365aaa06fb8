' Checks a PowerPoint exercise in which the user must create a new, unsaved presentation based on
' the default or blank theme. The host drives it through PreInit, Init and InitComplete, then
' PreTest and Test any number of times, then TestComplete. PreInit saves the application settings
' into pioUserParameters, Init adds the presentation settings, and TestComplete restores both.
' InitComplete records the start time and the names of the presentations already open, so Test can
' require a document dated after that moment and TestComplete can pass that list to the cleanup of
' new files. Each phase returns the first non-Ok state from its helper steps, rethrows
' WindowsApplicationException unchanged and wraps any other exception with that phase's error
' number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports WindowsReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

''' <summary>
''' The fields carry state from one lifecycle call to the next, so every phase must run on the same
''' instance and in the host's order.
''' </summary>
Friend Class AU2x5120
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Set only in PreInit, after all its checks pass, and stays Nothing until then; Init and
    ''' TestComplete pass it on to the helpers.
    ''' </summary>
    Private pioUserParameters As V2010.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set to Now in InitComplete; Test accepts only a presentation whose document date is strictly
    ''' later than this value.
    ''' </summary>
    Private dDate As Date

    ''' <summary>
    ''' Full names of the presentations open at InitComplete, appended there and never cleared in
    ''' this class, so a second InitComplete on the same instance adds the names again.
    ''' </summary>
    Private oListPresentation As New List(Of String)
    ''' <summary>
    ''' Holds only a presentation that Init had to create because none was open; otherwise it stays
    ''' Nothing and InitComplete closes nothing.
    ''' </summary>
    Private oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#Region "Methods"
    'Méthodes générées par le framework de l'application
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' Returns the same fixed identifier on each call, though as a new Guid instance each
            ' time.
            Return New Guid("1E9B8951-6B60-F5A4-4662-0E5F93D25272")
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to expose it with the PowerPoint-specific type while still storing it
    ''' in the base field pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As V2010.Powerpoint.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds another Paths type, so the base
            ' must be given this component's Paths.
            Return CType(pioPaths, V2010.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' La methode PreInit est appelée 2 fois :
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item> avant la copie des fichiers sur le serveur Web afin d'effacer les traces de l'utilisateur</item>
    ''' <item> avant d'afficher l'UA, l'utilisateur doit commencer avec un environnement vierge (sauf utilisation de fichiers source)</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function PreInit() As WindowsReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oState As WindowsReadyState


            ' The checks run in order and the first non-Ok state is returned as it is, which skips
            ' the later checks, the file closing and the settings save.
            oState = My.Component.PreInit.initAU(MyBase.Resources)
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                Return oState
            End If


            oState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oState
            End If

            oState = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oState
            End If

            'Fermeture de tous les fichiers ouverts depuis le dossier utilisateur
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Paths)

            ' Runs only after every check passed and the user's files were closed; the saved
            ' settings are what TestComplete later restores.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, given this phase's error number and logged before it
            ' is thrown.
            Dim LocalEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU2x5120_PreInit_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw LocalEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' When all steps succeed, the base class decides the final state.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' La methode Init est appelée 3 fois :
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item> avant la copie des fichiers sur le serveur Web afin d'effacer les traces de l'utilisateur</item>
    ''' <item>avant d'afficher l'UA, l'utilisateur doit commencer avec un environnement vierge (sauf utilisation de fichiers source)</item>
    ''' <item> lorsque l'utilisateur clique sur le bouton "Afficher" du bandeau : recharge les fichiers source de "Templatepath"</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function Init() As WindowsReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFile As FileInfos
        Dim oFolder As FolderInfos
        Try
            oFolder = New FolderInfos

            'Répertoire source
            oFolder.SourceFolder = Paths.SourceFilePath
            'Répertoire de destination
            oFolder.DestinationFolder = Paths.FullPersonalPath(MyBase.Resources)

            ' Brings PowerPoint forward before the presentation count is read.
            My.Component.ApplicationManager.Application.Activate()

            ' Ensures at least one presentation exists for the settings save; only a presentation
            ' created here is remembered, so InitComplete closes that one and none of the user's.
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                oPresentation = My.Component.ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoTrue)
            End If

            ' Needs pioUserParameters from PreInit; if PreInit did not run first, Nothing is
            ' passed.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(MyBase.Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim LocalEx As WindowsApplicationException
            LocalEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU2x5120_Init_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw LocalEx
        Finally
            ' The locals are cleared on every exit, including when an exception is thrown.
            oFolder = Nothing
            oFile = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' La methode InitComplete est appelée 1 fois :
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>	juste après la methode Init</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function InitComplete() As WindowsReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The timestamp is taken before the snapshot and before the placeholder is closed, so
            ' any presentation the user saves later carries a later date.
            dDate = Now

            ' The snapshot is taken before the placeholder is closed, so it also holds the
            ' placeholder's name.
            For Each oPres As Microsoft.Office.Interop.PowerPoint.Presentation In My.Component.ApplicationManager.Application.Presentations
                oListPresentation.Add(oPres.FullName)
            Next

            If oPresentation IsNot Nothing Then
                ' Closes only the presentation Init created, so the user starts the exercise with
                ' no document of its own.
                oPresentation.Close()
            End If

            ' Resets the shared testSave flag before the final tasks run.
            My.Component.InitComplete.testSave = False

            'Validation finale
            Dim oState As WindowsReadyState = My.Component.InitComplete.FinalTasks(MyBase.Resources, Paths)
            ' A non-Ok state from the final tasks is returned in place of the base result.
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim LocalEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU2x5120_InitComplete_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw LocalEx
        Finally
            ' Runs on success and on failure alike, so the next Init starts with no remembered
            ' placeholder.
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' La methode PreTest est appelée 0..n fois :
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>	lorsque l'utilisateur entre une valeur dans la zone réponse du bandeau</item>
    ''' <item> lorsque l'utilisateur clique sur le bouton "Vérifier" du bandeau avant d'appeler la methode Test</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function PreTest() As WindowsReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oState As WindowsReadyState

            ' A non-Ok state from the shared checks is returned at once, and the base PreTest is
            ' then not consulted.
            oState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim LocalEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU2x5120_PreTest_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw LocalEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' La methode Test est appelée 0..n fois :
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>lorsque l'utilisateur clique sur le bouton "Vérifier" du bandeau</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As WindowsReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new result on each call replaces the caller's object, so no score from an earlier
        ' check carries over.
        result = New AssignedUnit.Result
        Try
            'Aucun document ouvert
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                ' Each failing check sets a score of 0 and a message yet still returns Ok; the
                ' verdict is carried in result, not in the state. The checks run in order and the
                ' first failure wins.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New WindowsReadyState(WindowsReadyState.EnuReadyState.Ok)
            End If

            'Le document ne doit pas avoir été enregistré
            If My.Component.ApplicationManager.Application.ActivePresentation.Path <> "" Then
                ' A non-empty Path means the active presentation has been saved to disk, which the
                ' exercise forbids.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New WindowsReadyState(WindowsReadyState.EnuReadyState.Ok)
            End If
            ' If dDate is 10:00:00, a document date of 10:05:00 passes and goes on to the theme
            ' check, while 10:00:00 or earlier fails with the same message as a saved file.
            If Me.GetDocumentDate(My.Component.ApplicationManager.Application.ActivePresentation) <= dDate Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New WindowsReadyState(WindowsReadyState.EnuReadyState.Ok)
            End If

            'Theme par defaut
            If My.Component.ApplicationManager.Application.ActivePresentation.TemplateName <> "" And _
                My.Component.ApplicationManager.Application.ActivePresentation.TemplateName.ToLower <> MyBase.Resources.GetStringValue("Var_ThemeDefault").ToLower And _
                My.Component.ApplicationManager.Application.ActivePresentation.TemplateName.ToLower <> MyBase.Resources.GetStringValue("Var_ThemeBlank").ToLower Then
                ' Reached when the template name is not empty and differs, ignoring case, from
                ' both the default and the blank theme names; an empty name passes. VB's And
                ' evaluates all three parts, so both resource strings are read even when the name
                ' is empty.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New WindowsReadyState(WindowsReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when all checks passed: the active presentation is unsaved, dated after
            ' InitComplete, and on an accepted theme.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim LocalEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU2x5120_Test_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw LocalEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New WindowsReadyState(WindowsReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' La methode TestComplete est appelée 1 fois :
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>lorsque l'utilisateur retourne sur le site Web en cliquant sur le bouton "Retour" du bandeau</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function TestComplete() As WindowsReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oState As WindowsReadyState

            ' The shared checks decide whether any cleanup runs at all; a non-Ok state leaves both
            ' the presentation and the application settings as the user left them.
            oState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                ' On None, the files in the user and template folders are closed first, and a
                ' failure there is returned instead of oState. On any non-Ready state, neither the
                ' presentation settings nor the application settings are restored.
                If oState.ReadyState = WindowsReadyState.EnuReadyState.None Then

                    Dim state As WindowsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
                    If state.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return state
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' The presentation settings are restored while presentations are still open, before
            ' any of the closing steps that follow.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Receives the names recorded in InitComplete, including the closed placeholder's
            ' name.
            My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)

            ' A failure here returns early, so the application settings below are not restored and
            ' the user folders are not closed.
            oState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' The application settings are restored after the other files are closed and before
            ' the files in the user and template folders are closed; each later step runs only if
            ' the ones before it returned Ok.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'fermeture des fichiers ouvert depuis le dossier user
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' The final tasks run last and only when every closing step returned Ok.
            oState = My.Component.TestComplete.FinalTasks(MyBase.Resources, Paths)
            If oState.ReadyState <> WindowsReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim LocalEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU2x5120_TestComplete_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw LocalEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Reads the document date through late-bound reflection calls on the COM object rather than
    ''' through typed members.
    ''' </summary>
    Private Function GetDocumentDate(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Date
        TraceHelp.DebutTrace(Me.GetType.ToString, "GetDocumentDate")
        Dim localNode As Object
        Dim localProperty As Object
        Try
            Dim oValue As Date

            Try
                'Récupération de l'ensemble des propriétés intégrées du document
                localNode = oPresentation.GetType.InvokeMember("BuiltInDocumentProperties", Reflection.BindingFlags.GetProperty, Nothing, oPresentation, New Object() {})
                'Récupération de la propriété n°11 du document
                localProperty = localNode.GetType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, localNode, New Object() {11})
                'Récupération de la valeur de la propriété
                oValue = CType(localProperty.GetType.InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, localProperty, New Object() {}), Date)
                ' The property at index 11 of the built-in document properties is converted to
                ' Date; if its value cannot be converted, CType throws and the error is wrapped
                ' below.
                TraceHelp.FinTrace(Me.GetType.ToString, "GetDocumentDate", "oValue")
                Return oValue
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "GetDocumentDate")
                Throw
            Catch ex As Exception
                Dim LocalEx As New WindowsApplicationException("Une erreur est survenue durant la phase du GetDocumentDate de la classe : " & Me.GetType.ToString, ex)
                LocalEx.ErrorNumber = enuExceptionNumber.AU2x5120_GetDocumentDate_Error
                Trace.TraceError("Error : " & LocalEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "GetDocumentDate")
                Throw LocalEx
            End Try
        Finally
            ' The references are cleared whether the date was returned or an exception was thrown.
            localNode = Nothing
            localProperty = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' One distinct code per lifecycle method and for GetDocumentDate, each set on the exception
    ''' that wraps an unexpected error.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5120_PreInit_Error = 2214089
        AU2x5120_Init_Error = 2214090
        AU2x5120_InitComplete_Error = 2214091
        AU2x5120_PreTest_Error = 2214092
        AU2x5120_Test_Error = 2214093
        AU2x5120_TestComplete_Error = 2214094
        AU2x5120_GetDocumentDate_Error = 2214095
    End Enum
End Class
