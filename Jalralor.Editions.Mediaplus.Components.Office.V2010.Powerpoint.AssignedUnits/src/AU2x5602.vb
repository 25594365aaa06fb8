' Runs one PowerPoint exercise as a fixed series of phases. PreInit checks readiness and saves
' application settings into pioUserParameters. Init copies the exercise files, records the
' presentations already open in oList and opens a new blank presentation, and InitComplete adds a
' title slide to it. Test scores 0 or 100 by looking only at unsaved presentations missing from
' oList. TestComplete uses pioUserParameters and oList to restore settings and close files, so
' PreInit and Init must run first. Unexpected exceptions are wrapped in a
' WindowsApplicationException tagged with the phase's number, and WindowsApplicationException is
' rethrown unchanged.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Friend Class AU2x5602
    Inherits AssignedUnitModel
    '################################################################################
    '# Définition des exceptions
    '################################################################################
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The six error numbers are consecutive, one per phase in call order, and are copied into
        ''' ErrorNumber when a phase wraps an unexpected exception.
        ''' </summary>
        AU2x5602_PreInit_Error = 2214472
        AU2x5602_Init_Error = 2214473
        AU2x5602_InitComplete_Error = 2214474
        AU2x5602_PreTest_Error = 2214475
        AU2x5602_Test_Error = 2214476
        AU2x5602_TestComplete_Error = 2214477
    End Enum

    ''' <summary>
    ''' Set at the end of PreInit and used later by Init and TestComplete; it stays Nothing if
    ''' PreInit returned early or threw before that point.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Full names of the presentations open before Init creates its own; entries are only added
    ''' here, and Test and TestComplete read them to tell pre-existing presentations from new ones.
    ''' </summary>
    Private oList As New List(Of String)

#Region "Properties"

  Public Overrides ReadOnly Property Guid As System.Guid
     Get

     End Get
  End Property
#End Region

#Region " MethodOverride "

  ''' <summary>
  ''' Hides the base Paths by casting the shared pioPaths field to the component's Paths type, so
  ''' getter and setter work on the same storage as the base class.
  ''' </summary>
  Protected Overloads Property Paths() As Component.Paths
     Get
        Return CType(pioPaths, Component.Paths)
     End Get
     Set(ByVal value As Component.Paths)
        pioPaths = value
     End Set
  End Property
  ''' <summary>
  ''' Runs three readiness checks in order and returns the first non-Ok state unchanged; only when
  ''' all pass are the common tasks and the settings snapshot done, and then the base result is
  ''' returned.
  ''' </summary>
  Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim res As Base.AssignedUnit.ReadyState

            res = My.Component.PreInit.initAU(Resources)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreInit.isApplicationInstalled(Resources)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            res = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            ' Receives the PowerPoint process name from Resources along with Resources and Paths.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' This snapshot is what RestoreParamApplication puts back at the end of TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException
            ' A bare Throw rethrows an exception already of the component's type and keeps its
            ' stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so the cause stays reachable from the logged text.
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - ", _
                                                                      "initialisation de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x5602_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise files, then records the open presentations before adding a new one, so
    ''' the new presentation is absent from oList and Test treats it as a candidate.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim fichiers As FileInfos
        Dim dossiers As FolderInfos
        Dim pioPres As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try

                ' Création des tableaux de dossiers et de fichiers pour le com FileSystem
                dossiers = New FolderInfos
                ' Files are copied from the component's source folder into the user's personal
                ' folder, which TestComplete later searches for open files to close.
                dossiers.SourceFolder = Paths.SourceFilePath
                dossiers.DestinationFolder = Paths.FullPersonalPath(Resources)

                ' The bound is fixed at seven, so resources must define every key pair; for i = 3
                ' the keys read are File_SourceName_3 and File_DestinationName_3.
                For i As Integer = 1 To 7
                    fichiers = New FileInfos(Resources.GetStringValue("File_SourceName_" & i), _
                                             Resources.GetStringValue("File_DestinationName_" & i))
                    dossiers.FileInfosList.Add(fichiers)
                Next

                ' Copie des fichiers
                FileSystem.FileCopy(dossiers, False)

                ' Mémorisation des présentations ouvertes
                For j As Integer = 1 To ApplicationManager.Application.Presentations.Count
                    ' Presentations is a 1-based COM collection, hence the loop from 1 to Count.
                    oList.Add(ApplicationManager.Application.Presentations(j).FullName)
                Next

                'Procédure d'initialisation de l'exercice
                ApplicationManager.Application.Activate()
                ' Passing msoTrue opens the new presentation with a visible window, which the
                ' maximize step below acts on.
                pioPres = ApplicationManager.Application.Presentations.Add(MsoTriState.msoTrue)

                If pioPres IsNot Nothing Then
                    ' Runs only when Add returned a presentation, so ActiveWindow is only touched
                    ' after a window was opened.
                    ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
                End If

                ' Sauvegarde des valeurs trouvées au départ dans les valeurs potentiellement modifiées par 
                ' les méthodes Test Initial et Test Final
                My.Component.Init.SaveParamPresentation(pioUserParameters)

                ' Méthode pour fermer les fichiers non nécessaires ouverts et réduire l'application si besoin
                My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                jalralorEx.ErrorNumber = enuExceptionNumber.AU2x5602_Init_Error
                Trace.TraceError("Error : " & jalralorEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw jalralorEx
            End Try

        Finally
            ' Runs on success and on a throw alike, dropping the local COM references.
            dossiers = Nothing
            fichiers = Nothing
            pioPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Inserts a slide at position 1 of the active window's presentation, using the master's custom
    ''' layout looked up with the title layout value, then runs the shared final tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim pioPresent As Presentation = Nothing
        Dim pioCustomLayout As CustomLayout = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            pioPresent = ApplicationManager.Application.ActivePresentation
            ' The PpSlideLayout value is used as a numeric index into CustomLayouts.
            pioCustomLayout = ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(PpSlideLayout.ppLayoutTitle)
            ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, pioCustomLayout)

            'Empêcher la fermeture du Test final forcée
            My.Component.InitComplete.testSave = False
            'Insérer ici les tâches communes à mener à la fin de la méthode Init
            Dim res As Base.AssignedUnit.ReadyState
            ' A non-Ok state from the final tasks is returned in place of the base result.
            res = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x5602_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        Finally
            pioPresent = Nothing
            pioCustomLayout = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the shared pre-test tasks, stops on a non-Ok state, and otherwise calls
    ''' ApplicationManager.Activate(False) before returning the base result.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim pioPres As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim res As Base.AssignedUnit.ReadyState

            res = My.Component.PreTest.CommonTasks(Resources)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            ApplicationManager.Activate(False)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x5602_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        Finally
            pioPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' A score of 0 is a normal Ok outcome; only exceptions signal a failure of the phase itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim pioPres As Presentation = Nothing
        Dim MyList As New List(Of String)
        Dim bNamedFileOk As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result
        Try

            ' A candidate must be both absent from oList and have an empty Path, meaning the
            ' presentation has never been saved to disk.
            For i As Integer = 1 To ApplicationManager.Application.Presentations.Count
                If Not oList.Contains(ApplicationManager.Application.Presentations(i).FullName) Then
                    If ApplicationManager.Application.Presentations(i).Path = "" Then
                        MyList.Add(ApplicationManager.Application.Presentations(i).Name)
                    End If
                End If
            Next

            ' No candidate means nothing new and unsaved was left open, so the user gets response
            ' A with score 0.
            If MyList.Count < 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Candidates are looked up again by Name because MyList stores names, not the full
            ' names kept in oList.
            For i As Integer = 1 To ApplicationManager.Application.Presentations.Count
                If MyList.Contains(ApplicationManager.Application.Presentations(i).Name) Then
                    pioPres = ApplicationManager.Application.Presentations(i)
                    Try
                        ' Catch si Shapes(2) n'existe pas
                        If pioPres.Name.ToLower = Resources.GetStringValue("Var_Presentation_Name_Album").ToLower _
                            And pioPres.Slides(1).Shapes(2).TextFrame2.TextRange.Text.ToLower.StartsWith(Resources.GetStringValue("Var_Shape2_Text")) Then
                            bNamedFileOk = True
                        End If
                    Catch ex As System.Runtime.InteropServices.COMException
                        ' A later candidate that raises a COMException resets the flag even if an
                        ' earlier one matched, while a later non-matching one without an exception
                        ' leaves it True.
                        bNamedFileOk = False
                    End Try

                End If
            Next

            If Not bNamedFileOk Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when at least one candidate matched and no later candidate raised a
            ' COMException.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x5602_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        Finally
            pioPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

  ''' <summary>
  ''' Cleans up after the test in a fixed order, returning the first non-Ok state met and the base
  ''' result only when every step succeeds.
  ''' </summary>
  Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

     TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
     Try

           ' Insérer ici les tâches communes à mener à la fin de la méthode TestComplete
        Dim res As Base.AssignedUnit.ReadyState

            res = My.Component.TestComplete.CommonTasks(Resources)
            If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On None, only files in the exercise folders are closed. The
                ' restore steps below are skipped, and res is returned unless the close itself
                ' fails.
                If res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Gestion des fichiers ouverts
                    Dim resClose As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                If resClose.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return resClose
                End If

            End If

            ' Any other non-Ok state is returned straight away, so none of the restore or close
            ' steps below run.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return res
        End If

        ' Presentation settings are restored before closing the presentations that are not listed
        ' in oList, and application settings are restored only once CloseOtherFiles has succeeded.
        My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
        My.Component.TestComplete.CloseNewFilesCreated(oList)

        res = My.Component.TestComplete.CloseOtherFiles(Resources)
        If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           Return res
        End If

        ' Restauration des paramètres de base 
        My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

        ' Gestion des fichiers ouverts
        res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
        If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           Return res
        End If

        ' The shared final tasks run last, after every file in the personal and template folders
        ' has been dealt with.
        res = My.Component.TestComplete.FinalTasks(Resources, Paths)
        If res.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           Return res
        End If

     Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Throw
     Catch ex As Exception
        Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
        jalralorEx.ErrorNumber = enuExceptionNumber.AU2x5602_TestComplete_Error
        Trace.TraceError("Error : " & jalralorEx.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Throw jalralorEx
     End Try

     ' Reached only when every cleanup step returned Ok.
     TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
     Return MyBase.TestComplete()

  End Function

#End Region


End Class
