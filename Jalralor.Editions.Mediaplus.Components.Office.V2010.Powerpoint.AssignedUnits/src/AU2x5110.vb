Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports System.IO


''' <summary>
''' Exercise plugin run by the base class in phase order: PreInit, Init, InitComplete, PreTest,
''' Test, TestComplete. Each phase rethrows a WindowsApplicationException as it is, and wraps
''' any other exception in one that carries that phase's own number.
''' </summary>
Friend Class AU2x5110
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Numéros d'erreur des exceptions
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One number per phase, in phase order from 2214022 to 2214028. A number is set only
        ''' when a phase wraps an exception that is not already a WindowsApplicationException.
        ''' </summary>
        AU2x5110_PreInit_Error = 2214022
        AU2x5110_Init_Error = 2214023
        AU2x5110_InitComplete_Error = 2214024
        AU2x5110_PreTest_Error = 2214025
        AU2x5110_Test_Error = 2214026
        AU2x5110_TestComplete_Error = 2214027
        AU2x5110_PresentationSaveOk_Error = 2214028
    End Enum

#Region "Objets internes"
    ''' <summary>
    ''' Set only at the end of PreInit and read in Init and TestComplete. Those phases depend on
    ''' PreInit having reached SaveParamApplication first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Interfaces"
    ''' <summary>
    ''' Propriété de la classe de base
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'Get Guid
        End Get
    End Property
#End Region

#Region "Propriétés"
    ''' <summary>Retourne ou définit les chemins d'accès aux fichiers.</summary>
    ''' <value>Un objet Paths.</value>
    ''' <returns>Un objet Paths.</returns>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The value stored in the base field must be a Component.Paths. CType throws
            ' InvalidCastException on any other type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes the base field, so the base class and this class always share the same
            ' Paths object.
            MyBase.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Méthodes"

#Region "Pre Init"
    ''' <summary>
    ''' Opérations à réaliser dans la méthode PreInit
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables locales
        Dim rds As Client.Plugin.Base.AssignedUnit.ReadyState
        'Init variables and Get tracemgr 
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        ' The three checks run before any settings are touched. An early return therefore
        ' leaves the user's configuration unchanged.
        Try
            'Création du dossier Si nécessaire et ajout des appli dans lesquelles on trouve le embedded object
            rds = My.Component.PreInit.initAU(Resources)
            ' Each check returns its non-Ok state directly, and the later steps do not run.
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rds
            End If

            rds = My.Component.PreInit.isApplicationInstalled(Resources)
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rds
            End If

            'Test if Word or Excel or PPT dialog open 
            rds = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rds
            End If

            'Save config files, and change to my defined config files
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Sauvegarder les parametres du presse papier et de la barre des taches
            'Sauvegarder les parametres d'affichage des fichiers office
            'Sauvegarde et copie des fichiers de configuration du logiciel
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            'Gestion des erreurs
            'Si l'exception a déjà été catchée, on la renvoie
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and the error number already set.
            Throw

        Catch ex As Exception
            'trace
            'Renvoi Exception standard
            Dim Err As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU2x5110_PreInit_Error
            Trace.TraceError("Error : " & Err.ToString())
            'trace
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' The original exception is passed to the constructor, so its details travel with
            ' the phase error.
            Throw Err

        End Try
        'trace Fin de Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        'Appel de la methode PreInit de la classe mere uniquement si le traitement est complement reussi
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Opérations à réaliser dans la méthode Init
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables locales
        Dim fidFolderInfosDevoir As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim fidFileInfosDevoir As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim ps As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        'Init variables and Get tracemgr 
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        ' The exercise file is copied into the user folder before it is opened. The same
        ' File_DestinationName_1 key names the copy here, the file opened below and the file
        ' PreTest looks up later, so all three must stay in step.
        Try

            'Copy exercises in users folders
            fidFolderInfosDevoir = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            fidFolderInfosDevoir.SourceFolder = Paths.SourceFilePath
            ' The destination comes from Paths(Resources), which PreTest and TestComplete also
            ' use for the same folder.
            fidFolderInfosDevoir.DestinationFolder = Paths(Resources)
            fidFileInfosDevoir = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fidFolderInfosDevoir.FileInfosList.Add(fidFileInfosDevoir)

            Client.Plugin.Base.Component.FileSystem.FileCopy(fidFolderInfosDevoir, True)

            'Open Application
            ApplicationManager.Application.Activate()

            'Open working file
            ps = ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(fidFolderInfosDevoir.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'Maximize workindfile
            If Not ps Is Nothing Then
                ' Maximizes whichever window is active, which is expected to be the one just
                ' opened for the working file.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Set application parameters
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Final Tasks
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            'Gestion des erreurs
            'Si l'exception a déjà été catchée, on la renvoie
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            'Trace
            'Renvoi Exception standard
            Dim Err As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU2x5110_Init_Error
            Trace.TraceError("Error : " & Err.ToString())
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw Err
        Finally
            ' Clears the local references on every exit path, including when the copy or the
            ' open fails.
            fidFolderInfosDevoir = Nothing
            fidFileInfosDevoir = Nothing
            ps = Nothing
        End Try
        'trace Fin de Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        'Appel de la methode Init de la classe mere uniquement si le traitement est complement reussi
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Opérations à réaliser dans la méthode InitComplete
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Init variables
        Dim rds As Client.Plugin.Base.AssignedUnit.ReadyState

        'Init and Get tracemgr 
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        ' The slide count and the commands below assume the state that ActiveSlide leaves.
        Try
            'Add a slide and select it
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 5, True)

            'Save the presentation
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Delete the current slide
            ApplicationManager.Application.CommandBars.ExecuteMso("SlideDelete")

            ' The delete command may take effect after the call returns, so the count is
            ' polled.
            Dim i As Integer
            'Wait until the slide is deleted
            For i = 1 To 30
                ' The loop waits for exactly 4 slides and polls at most 30 times at 100 ms,
                ' about 3 seconds. If the count never reaches 4, the loop ends without raising
                ' an error and setup carries on.
                If (ApplicationManager.Application.ActivePresentation.Slides.Count) = 4 Then
                    'slide is deleted
                    Exit For
                End If
                System.Threading.Thread.Sleep(100)
            Next


            'Set SaveSuceed false
            My.Component.InitComplete.testSave = False

            'Final Tasks
            rds = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned as is, and the base InitComplete is
            ' skipped.
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return rds
            End If

            'traceEnd Fin de Trace
            'Appel de la methode InitComplete de la classe mere uniquement si le traitement est complement reussi
        Catch ex As WindowsApplicationException
            'Gestion des erreurs
            'Si l'exception a déjà été catchée, on la renvoie
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            'Trace
            'Renvoi Exception standard
            Dim Err As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU2x5110_InitComplete_Error
            Trace.TraceError("Error : " & Err.ToString())
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw Err

        End Try
        'trace Fin de Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        ' Reached only when every step above succeeded.
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Opérations à réaliser dans la méthode PreTest
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rds As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pp As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Init and Get tracemgr 
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        ' The checks run in a fixed order: answer file present, application in front,
        ' presentation found, presentation still open, tag present. The first non-Ok state is
        ' returned.
        Try
            'Verification de la présence du fichier de réponse
            rds = My.Component.PreTest.CommonTasks(Resources)
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rds
            End If
            'Remise au premier plan de l'application 
            ApplicationManager.Activate()

            'Get Presentation 
            rds = My.Component.PreTest.GetPresentation(Resources, pp, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' The path rebuilt here must match the file copied and opened in Init.
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rds
            End If

            'Is Presentation still open
            rds = My.Component.PreTest.IsPresentationActive(Resources, pp)

            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rds
            End If

            'Check if tag is OK
            rds = My.Component.PreTest.TagOk(Resources, pp)

            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rds
            End If

            'traceEnd Fin de Trace
            'Appel de la methode PreTest de la classe mere uniquement si le traitement est complement reussi
        Catch ex As WindowsApplicationException
            'Gestion des erreurs
            'Si l'exception a déjà été catchée, on la renvoie
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            'Trace
            'Renvoi Exception standard
            Dim Err As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU2x5110_PreTest_Error
            Trace.TraceError("Error : " & Err.ToString())
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw Err
        Finally
            ' Clears the reference on every exit path, including early returns.
            pp = Nothing
        End Try
        'trace Fin de Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Opérations à réaliser dans la méthode Test
    ''' On teste 1 element 
    ''' On attribue une note sur 100%
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        'Init variables
        Dim fidpresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim fidBln As Boolean = False
        Dim fidTag As New Tag
        'Init and Get tracemgr 
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        'Info par défaut
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' This is read before the Try, so an error from it is not converted to
        ' AU2x5110_Test_Error.
        fidpresentation = ApplicationManager.Application.ActivePresentation

        ' Scoring is all or nothing: 100 if any slide carries the tag named by
        ' Var_SlideTagDeleted, otherwise 0.
        Try
            'Test if the slide is deleted, using his tag
            For i As Integer = 1 To fidpresentation.Slides.Count
                If fidTag.CheckTag(fidpresentation.Slides(i), Resources.GetStringValue("Var_SlideTagDeleted")) Then
                    'Slide is deleted  
                    fidBln = True
                    ' The first matching slide is enough, and any further slides are not
                    ' checked.
                    Exit For
                End If
            Next
            'If the slide isn't deleted 
            If Not fidBln Then
                'Test failed
                result.Score = 0
                ' A wrong answer is still a successful run. The score and message go in
                ' result, and the state returned is Ok.
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Fin de Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: with 4 slides, if only slide 2 carries the tag, the loop stops at 2 and
            ' the score is 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

            'traceEnd Fin de Trace
        Catch ex As WindowsApplicationException
            'Gestion des erreurs
            'Si l'exception a déjà été catchée, on la renvoie
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            'Trace
            'Renvoi Exception standard
            Dim Err As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU2x5110_Test_Error
            Trace.TraceError("Error : " & Err.ToString())
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw Err
        Finally
            fidpresentation = Nothing
            ' Clears the references whether the test passed, failed or threw.
            fidTag = Nothing
        End Try

        'Fin de Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Opérations à réaliser dans la méthode TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Init variables
        Dim rds As Client.Plugin.Base.AssignedUnit.ReadyState

        'Init and Get tracemgr 
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' When CommonTasks is not Ok, none of the restore or close steps below run.
            rds = My.Component.TestComplete.CommonTasks(Resources)
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the Ko state closes the files in the working and template folders
                ' before leaving. If that close fails, its own state is returned instead.
                If rds.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rdsClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' Other non-Ok states from CommonTasks skip this close entirely.
                    If rdsClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return rdsClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rds
            End If


            'Set the user's parameters
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close others files
            rds = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If CloseOtherFiles fails, the application settings are not restored and the
            ' folder files stay open.
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rds
            End If
            'Set the user's parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Close Jalralor file in ... folder
            rds = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The folder files are closed only after the application settings have been
            ' restored.
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rds
            End If

            'Final tasks
            rds = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned as is, and the base TestComplete is
            ' skipped.
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rds
            End If
            'traceEnd Fin de Trace
            'Appel de la methode TestComplete de la classe mere uniquement si le traitement est complement reussi
        Catch ex As WindowsApplicationException
            'Gestion des erreurs
            'Si l'exception a déjà été catchée, on la renvoie
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            'Trace
            'Renvoi Exception standard
            Dim Err As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU2x5110_TestComplete_Error
            Trace.TraceError("Error : " & Err.ToString())
            'Fin de Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw Err

        End Try
        'trace Fin de Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when every restore and close step above returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
