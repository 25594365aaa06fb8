' Runs one graded PowerPoint exercise through the AssignedUnitModel lifecycle. PreInit, Init and
' InitComplete check the application, copy and open a working presentation in the user's personal
' folder, then tag and save it. PreTest checks that this copy is still usable, Test grades the
' user's current shape selection, and TestComplete restores settings and closes files. The user
' parameters captured in PreInit are kept in a field and reused by Init and TestComplete, so
' PreInit must run first on the same instance. Phases that check ReadyState results return the
' first one that is not Ok. Unexpected exceptions are wrapped with a phase-specific error number,
' while WindowsApplicationException passes through unchanged.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Common.Exceptions
Imports System.Runtime.InteropServices
Friend Class AU2x5402
    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Set by PreInit from SaveParamApplication. It is later given to SaveParamPresentation and
    ''' FinalTasks in Init, and to both Restore calls in TestComplete. If PreInit returned early
    ''' before that step, the field is never assigned here.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Enums"
    ''' <summary>
    ''' Numéro des erreurs
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Holds one error number per lifecycle phase, running in sequence from PreInit to
        ''' TestComplete. Each phase's general Catch stores its own value in ErrorNumber, so a
        ''' logged exception identifies the phase that failed.
        ''' </summary>
        AU2x5402_PreInit_Error = 2214266
        AU2x5402_Init_Error = 2214267
        AU2x5402_InitComplete_Error = 2214268
        AU2x5402_PreTest_Error = 2214269
        AU2x5402_Test_Error = 2214270
        AU2x5402_TestComplete_Error = 2214271
    End Enum
#End Region

#Region "Class Properties"
    Protected Property Paths() As Component.Paths
        Get
            ' Gives a typed view over the inherited pioPaths. CType throws InvalidCastException if
            ' pioPaths holds an incompatible type, and that error would then be wrapped by the
            ' calling phase's Catch.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


#Region "PreInit"
    Public Overrides Function PreInit() As ReadyState
        ' Each DebutTrace is meant to be paired with a FinTrace on the exit paths, including the
        ' exception paths.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim loResultatModel As ReadyState

            '---------------------------------------------
            ' Etape : Initialisation de la classe AU
            '----------------------------------------------
            loResultatModel = My.Component.PreInit.initAU(Me.Resources)
            ' initAU must succeed before anything else, and its ReadyState is returned to the
            ' caller unchanged.
            If loResultatModel.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loResultatModel
            End If

            '---------------------------------------------
            ' PreInit.Action1 : Etape 4 - Vérifier la présence de l'application sur le poste
            '----------------------------------------------
            loResultatModel = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' If the application is not installed, its ReadyState goes straight back. The dialog
            ' check, CommonTasks and parameter capture are then skipped.
            If loResultatModel.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loResultatModel
            End If

            '---------------------------------------------
            ' PreInit.Action2 : Etape 5 - Application non bloquée par une boite de dialogue
            '----------------------------------------------
            loResultatModel = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' A blocking dialog box stops PreInit here, before any user adjustments are recorded.
            If loResultatModel.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loResultatModel
            End If

            '---------------------------------------------
            ' PreInit.Action3 : Etape 7 - Appel du module CommonTasks, voir spécifications pour le détail
            '----------------------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            '---------------------------------------------
            ' PreInit.Action4 : Etape 8 - Mémorisation des ajustements utilisateur (3 paramètres)
            '           Module PreInit.SaveParamApplication
            '----------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oEx As WindowsApplicationException
            ' Throw with no operand rethrows the same exception with its stack trace, so an error
            ' that already carries a number is not wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oEx As Exception
            ' Any other failure becomes a WindowsApplicationException that keeps the original as
            ' its inner exception. It gets the PreInit number, is logged through Trace, and then
            ' is thrown.
            Dim oExBase As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExBase.ErrorNumber = enuExceptionNumber.AU2x5402_PreInit_Error
            Trace.TraceError("Error : " & oExBase.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExBase
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every checked step returned Ok. The final ReadyState is whatever the
        ' base model returns.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Builds a one-file copy job: File_SourceName_1 from SourceFilePath is copied under
            ' the name File_DestinationName_1, so the exercise runs on a copy rather than on the
            ' source.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest later rebuilds the same path from FullPersonalPath and
            ' File_DestinationName_1. Changing the destination here without changing it there
            ' would make PreTest look for a different file.
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' Copie du fichier de travail
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            '---------------------------------------------
            ' Etape Init.1 : Acces + activation application
            ' ----------------------------------------------
            My.Component.ApplicationManager.Application.Activate()

            '---------------------------------------------
            ' Etape Init.2 : Ouverture du fichier de travail dans l'application
            ' ----------------------------------------------
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The window is maximized only when Open returned a presentation. ActiveWindow is
            ' taken to be the window of the file just opened.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            '---------------------------------------------
            ' Init.5 : Mémorisation des ajustements utilisateur (3 paramètres)
            ' Module My.Component.Init.SaveParamPresentation
            ' ----------------------------------------------
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '-------------------------------------------
            ' Init.6 : Etape 12 - CommonTasks Final
            ' ------------------------------------------

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oEx As Exception
            Dim oExBase As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExBase.ErrorNumber = enuExceptionNumber.AU2x5402_Init_Error
            Trace.TraceError("Error : " & oExBase.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExBase
        Finally
            ' Clearing these locals only drops the references. The opened copy stays open in
            ' PowerPoint for the later phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Init itself checks no ReadyState; its steps can stop the phase only by throwing, and the
        ' base model supplies the result.
        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            '---------------------------------------------
            ' InitComplete.Action1 : Etape 14 - CommonTasks
            ' Etape 16 - Mémorisation des liens hypertextes
            '----------------------------------------------
            Dim oActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation

            ' Init keeps no reference to the opened copy, so the active presentation is read again
            ' here. The later ActiveSlide, TagShapes and FileSave steps also act on whatever is
            ' active at that moment.
            oActivePresentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' CommonTasks receives the presentation explicitly, while the following calls rely on
            ' the same presentation still being active.
            My.Component.InitComplete.CommonTasks(oActivePresentation)

            '-------------------------------------------
            ' InitComplete.Action2 : Etape 20 - la slide est activée tel qu'à la sauvegarde
            '           Module ActiveSlide
            ' ------------------------------------------
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            '---------------------------------------------------
            ' InitComplete.Action3 : Etape 21 -- Mémorisation des derniers objets pour chaque slides
            '           Module TagShapes
            '----------------------------------------------------
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            '---------------------------------------------
            ' InitComplete.Action4 : Etape 24 - Sauvegarde de la présentation
            ' ----------------------------------------------
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '-----------------------------------
            ' InitComplete.Action5 : Etape 25 - CommonTasks Final
            ' ----------------------------------
            Dim loResultatModel As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Only FinalTasks can end this phase with a non-Ok ReadyState. The results of the
            ' earlier calls are not checked, so those calls can stop the phase only by throwing.
            If loResultatModel.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return loResultatModel
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oEx As Exception
            ' This message is the same as the one Init uses. The InitComplete error number is what
            ' tells the two phases apart.
            Dim oExBase As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExBase.ErrorNumber = enuExceptionNumber.AU2x5402_InitComplete_Error
            Trace.TraceError("Error : " & oExBase.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExBase
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    Public Overrides Function PreTest() As ReadyState
        ' Starts as Nothing and is passed to GetPresentation first. Every later check then
        ' receives this same variable.
        Dim oDestinationPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            '---------------------------------------------
            ' 	PreTest.Action1 : Etape 2 - CommonTasks Début
            ' ----------------------------------------------
            Dim loResultat As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' If the opening common tasks fail, no presentation is looked up and their ReadyState
            ' is returned as is.
            If loResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResultat
            End If

            '---------------------------------------------
            ' PreTest.Action2 : Etape 3 - Activation Application , module AddIn.Activate( False)
            '----------------------------------------------
            My.Component.ApplicationManager.Activate(False)

            '---------------------------------------------
            ' PreTest.Action3 : Etape 4 - 	Ouverture de la présentation
            ' ----------------------------------------------
            loResultat = My.Component.PreTest.GetPresentation(Me.Resources, oDestinationPresentation, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The file checked is the one Init opened: FullPersonalPath combined with
            ' File_DestinationName_1. A non-Ok result, for example when the file cannot be
            ' obtained, ends PreTest here.
            If loResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResultat
            End If


            '--------------------------------------------------------
            ' 	PreTest.Action5 : Etape 7 - 	Vérifier que la présentation est active
            ' ----------------------------------------------------------
            loResultat = My.Component.PreTest.IsPresentationActive(Me.Resources, oDestinationPresentation)
            ' Each check below runs only when the previous one returned Ok, so at most one failure
            ' is ever reported.
            If loResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResultat
            End If

            '------------------------------------------------------------
            ' PreTest.Action6 : Etape 10 - 	Vérifier qu'il n'y a pas de tag erreur
            ' ------------------------------------------------------------
            loResultat = My.Component.PreTest.TagOk(Me.Resources, oDestinationPresentation)
            ' The tag check runs before the slide-count and object checks, so a file flagged with
            ' an error tag is reported as that failure first.
            If loResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResultat
            End If


            '-------------------------------------------------------------------
            '-------------------------------------------------------------
            ' PreTest.Action7 : Etape 12 - 	Vérifier le nb de slides. La classe doit contenir 5 slides
            ' ------------------------------------------------------------
            loResultat = My.Component.PreTest.SlidesOk(Me.Resources, oDestinationPresentation, 5)
            ' The expected slide count is passed as a literal, so this call and the resource file
            ' must agree.
            If loResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResultat
            End If

            '-----------------------------------------------------------------
            ' PreTest.Action8 : Etape 14 - Vérifier que des objets n'ont pas été supprimés ou ajoutés
            '           Module ObjectDeletedOrAdded
            ' -----------------------------------------------------------------
            loResultat = My.Component.PreTest.ObjectDeletedOrAdded(Me.Resources, oDestinationPresentation, 4, Me.Resources.GetStringValue("Var_TagName"), True, 1, Me.Resources.GetBaseStringValue("Var_ObjectName1"))
            ' Var_TagName is the same resource that Test compares with the Identite tag. The same
            ' 4 passed to ActiveSlide and TagShapes in InitComplete is used here. Var_ObjectName1
            ' is read through GetBaseStringValue, while the other keys use GetStringValue.
            If loResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResultat
            End If


            '-----------------------------------------------------------------
            ' PreTest.Action9 : Etape 15 - Vérifier qu'il n'y a pas de série de graphique et tableau
            'module SeriesGraph
            ' -----------------------------------------------------------------
            loResultat = My.Component.PreTest.SeriesGraph(Me.Resources, oDestinationPresentation, Me.Paths)
            ' SeriesGraph is the last check. When it returns Ok, control falls through to the base
            ' PreTest.
            If loResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return loResultat
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oEx As Exception
            Dim oExBase As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oExBase.ErrorNumber = enuExceptionNumber.AU2x5402_PreTest_Error
            Trace.TraceError("Error : " & oExBase.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExBase
        Finally
            ' Releases only the local reference; the presentation itself is not closed.
            oDestinationPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base model decides the final ReadyState once every check has passed.
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oDocumentWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result replaces whatever the caller passed in, so each run starts from a blank
        ' score and message.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' The three Try levels have separate jobs. The innermost one turns a COMException from
        ' reading ActiveWindow into a score of 0. The middle one grades an
        ' ArgumentOutOfRangeException from the selection checks as 0. The outer one wraps every
        ' other error as a Test error.
        Try
            Try
                Try
                    '---------------------------------------------
                    ' Test.Étape 2 - Vérifier la sélection
                    ' ----------------------------------------------
                    oDocumentWindow = My.Component.ApplicationManager.Application.ActiveWindow


                Catch ex As COMException

                    ' A wrong or impossible answer is not an error. The score is set to 0 with
                    ' Html_Response_A, and the ReadyState stays Ok because it reports that the
                    ' test ran, while Score carries the verdict.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End Try

                '--------------------
                ' L'élement sélectionné n'est pas une shape

                If oDocumentWindow.Selection.Type <> Microsoft.Office.Interop.PowerPoint.PpSelectionType.ppSelectionShapes Then


                    ' For example, a text cursor placed inside a shape gives a selection of type
                    ' ppSelectionText rather than ppSelectionShapes, so the answer scores 0.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If
                '--------------------
                ' Pas de shape sélectionné
                ' On récupère le nom du Shape dont le tag "Identité" vaut "objet_2"
                ' Puis on le compare à une propriété

                If oDocumentWindow.Selection.ShapeRange.Count = 1 Then

                    ' When exactly one shape is selected, its Identite tag must equal Var_TagName.
                    ' A selected shape whose tag holds any other value scores 0.
                    If oDocumentWindow.Selection.ShapeRange.Tags("Identite") <> Me.Resources.GetStringValue("Var_TagName") Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    ' A selection of several shapes, for example two shapes picked together,
                    ' scores 0 even if one of them carries the expected tag.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Catch exout As ArgumentOutOfRangeException

                ' An ArgumentOutOfRangeException raised while reading the selection or its tag is
                ' graded as a wrong answer. It is not wrapped as a Test error.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End Try

            ' Full marks are given only after the selection type, the count of exactly one shape
            ' and the tag value have all passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oEx As Exception
            Dim oExBase As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oExBase.ErrorNumber = enuExceptionNumber.AU2x5402_Test_Error
            Trace.TraceError("Error : " & oExBase.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExBase
        Finally
            ' Clears only the local reference to the window.
            oDocumentWindow = Nothing
        End Try

        ' Unlike the other phases, Test returns its own Ok ReadyState instead of calling
        ' MyBase.Test.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '-------------------------------------
            ' TestComplete.Action1 : Etape 2 - CommonTasks
            ' --------------------------------------
            Dim loResultatModel As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok result from CommonTasks ends the phase. Only when it is None are the files
            ' in the personal and template folders closed first. If that close fails, its result
            ' is returned instead of the None result. Any other non-Ok value is returned without
            ' closing anything.
            If loResultatModel.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '-----------------------------------------------------------
                ' Fermeture de tous les fichiers ouverts par Jalralor
                ' -----------------------------------------------------------
                If loResultatModel.ReadyState = ReadyState.EnuReadyState.None Then
                    '---------------------------
                    ' TestComplete.Action2 : Etape 3 - Fermeture de tout fichier ouvert par JALRALOR
                    '           Module TestComplete.CloseAllFilesInJalralorFolders
                    ' ---------------------------
                    Dim loCloseJalralorFiles As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If loCloseJalralorFiles.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loCloseJalralorFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' After a successful close, the caller still receives the original CommonTasks
                ' result and not Ok, so the rest of TestComplete is skipped.
                Return loResultatModel
            End If

            '---------------------------------------------
            ' TestComplete.Action3 : Etape 5 - Restauration des ajustements utilisateur
            '           Module TestComplete.RestoreParamPresentation
            '------------------------------------------
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '--------------------------------------------
            ' TestComplete.Action4 : Etape 7 - Fermeture du fichier de résultat sans enregistrer
            '           Module TestComplete.CloseNoSave
            '---------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '--------------------------------------------
            ' TestComplete.Action5 :EtapeFermeture des fichiers ouverts manuellement par l'utilisateur
            Dim loCloseOtherFiles As ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' At this point presentation settings were restored while the working file was still
            ' open, and that file was then closed without saving. A failure to close files the
            ' user opened stops the phase before application settings are restored.
            If loCloseOtherFiles.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loCloseOtherFiles
            End If

            '------------------------------------------------------
            ' TestComplete.Action6 : Etape 11 - Restauration des ajustements utilisateur
            '           Module TestComplete.RestoreParamApplication
            '--------------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '--------------------------------------------------------
            ' TestComplete.Action7 : Etape 12 - Fermeture de tout fichier connexe ouvert par JALRALOR
            '   Module TestComplete.CloseAllFilesInJalralorFolders
            '--------------------------------------------------------
            Dim loCloseJalralorConnexesFiles As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' The folder cleanup runs again after the application settings are restored, and its
            ' failure is returned before FinalTasks runs.
            If loCloseJalralorConnexesFiles.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loCloseJalralorConnexesFiles
            End If

            '---------------------------------------------------------------------------
            ' TestComplete.Action8 : Etape 13 - Appel au module CommonTasks Final
            '----------------------------------------------------------------------------
            Dim loFinalCommonTasks As ReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            ' FinalTasks is the last step that can return a non-Ok ReadyState; if it returns Ok,
            ' the base model provides the final result.
            If loFinalCommonTasks.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loFinalCommonTasks
            End If

        Catch oEx As WindowsApplicationException
            ' Numbered errors are rethrown as they are, so a failure inside one of the close or
            ' restore calls keeps its own error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oExBase As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            oExBase.ErrorNumber = enuExceptionNumber.AU2x5402_TestComplete_Error
            Trace.TraceError("Error : " & oExBase.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExBase
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step succeeded, after settings were restored and the working
        ' file was closed.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
