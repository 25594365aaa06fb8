Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Runs the exercise in order: PreInit saves the application parameters, Init copies and opens the
''' working file, and InitComplete tags the shapes and saves the file. PreTest checks the file and
''' finds the triangle, Test scores its size and position, and TestComplete restores the parameters
''' and closes the files.
''' </summary>
Friend Class AU2x5302
    Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Variable de type UserParameters
    ''' </summary>
    ''' <remarks></remarks> 
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Variable de type ShapeState
    ''' </summary>
    ''' <remarks></remarks> 
    Private oReturn As Tools.Tag.ShapeState
    ''' <summary>
    ''' Variable de type Tag
    ''' </summary>
    ''' <remarks></remarks> 
    Private oTag As New Tools.Tag

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' AU2x5302_PreInit_Error : 2214137
    ''' <para>AU2x5302_Init_Error : 2214138</para>
    ''' <para>AU2x5302_InitComplete_Error : 2214139</para>
    ''' <para>AU2x5302_PreTest_Error : 2214140</para>
    ''' <para>AU2x5302_Test_Error : 2214141</para>
    ''' <para>AU2x5302_TestComplete_Error : 2214142</para>
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One consecutive number per phase, set on wrapped exceptions so that the logged error
        ''' shows which phase failed.
        ''' </summary>
        AU2x5302_PreInit_Error = 2214137
        AU2x5302_Init_Error = 2214138
        AU2x5302_InitComplete_Error = 2214139
        AU2x5302_PreTest_Error = 2214140
        AU2x5302_Test_Error = 2214141
        AU2x5302_TestComplete_Error = 2214142
    End Enum

#End Region

#Region "Methods"
#Region "Common"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths field typed as Component.Paths; the CType cast throws if the field
    ''' holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region "PreInit"

    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Traces
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")

        Try
            '*** Components Init ***

            'Intialisation des ressources
            Dim oReturn As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' This oReturn is a local ReadyState that hides the ShapeState field; PreInit never
            ' touches the field. Each check returns its non-Ready state unchanged, and the steps
            ' after it do not run.
            If (oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return oReturn

            'Component suite au changement d'interface PowerPoint 2010
            oReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            If (oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return oReturn
            End If

            'Component controlant la fermeture de fenêtres de dialogues et centrage de l'interface sur l'écran
            oReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return oReturn
            End If

            'Component PreInit qui regroupe les réglages communs a l'UA 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Component PreInit "100% réutilisable" qui sauvegarde les paramètres de l'application
            'RAZ du flag en fin de fonction de cette façon aucun autre traitement n'est effectué par la suite
            'ex : la restauration des paramètres au niveau du flag ne se fera pas car il sera sur nothing
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            ' WindowsApplicationException is rethrown with Throw so its own error number and stack
            ' trace are kept, and it is not wrapped a second time.
            Throw
        Catch ex As Exception
            'Application d'une nouvelle exception en vue de norer l'exception originale 
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Any other exception is wrapped once with this phase's number, and the original is
            ' passed in as the inner exception.
            oException.ErrorNumber = enuExceptionNumber.AU2x5302_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw oException
        End Try

        'Traces
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only when every check above reported Ready.
        Return MyBase.PreInit()

    End Function

#End Region
#Region "Init"

    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim _SourceFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim _DestinationFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oPresentationOpen As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Traces
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")

        Try

            'Déclaration des Folder Infos
            _DestinationFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            _DestinationFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) uses the default property of Component.Paths to get the working
            ' folder, and the same call is used again in PreTest and TestComplete.
            _DestinationFolderInfos.DestinationFolder = Paths(Resources)

            'Ajout des informations de fichiers à la FolderInfos
            _SourceFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            _DestinationFolderInfos.FileInfosList.Add(_SourceFileInfos)

            'Init Component
            Client.Plugin.Base.Component.FileSystem.FileCopy(_DestinationFolderInfos, False)

            'Mise premier plan de la fenëtre powerpoint
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture de la billePath
            oPresentationOpen = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(_DestinationFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            'Maximiser la fenêtre
            If oPresentationOpen IsNot Nothing Then
                ' The presentation was opened with a window, so ActiveWindow is its window. It is
                ' maximized only when Open returned a presentation.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des présentations et leur ID
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Ces tâches permettent la correction de l'User Companion interface
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)


        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            'Application d'une nouvelle exception en vue de norer l'exception originale 
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5302_Init_Error
            Trace.TraceError("Error : " & oException.ToString)
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw oException

        Finally

            'Libère les ressources utilisées
            _DestinationFolderInfos = Nothing
            _SourceFileInfos = Nothing
            ' Setting the local to Nothing drops only this reference; the presentation stays open
            ' in PowerPoint for InitComplete.
            oPresentationOpen = Nothing
        End Try

        'Traces
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region
#Region "InitComplete"
    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Traces
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")

        Try

            'Les tâches commune est gérées par cette composante
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            '----mise au premier plan du premier slide----
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Tagage des shapes de la présentation 
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)


            'Selection du Triangle grace au Tag Powerpoint
            oReturn = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), False)
            ' Shapes.Item is 1-based. An index with no shape on slide 1 throws here and is
            ' reported as AU2x5302_InitComplete_Error.
            My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes.Item(oReturn.ShapeIndex).Select(Microsoft.Office.Core.MsoTriState.msoTrue)


            'Si la récupération du Shape c'est bien passé alors on enregistre le fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '---- permet de fermer la présentation --------
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' The FileSave just above runs before FinalTasks closes the presentation. This stores
            ' the tags written by TagShapes in the working file, and PreTest and Test later find
            ' the triangle by those tags.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace
                TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            'Application d'une nouvelle exception en vue de norer l'exception originale 
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5302_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw oException

        End Try

        'Traces
        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region
#Region "PreTest"

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim Return2 As AssignedUnit.ReadyState
        Dim oAutoShape As Microsoft.Office.Core.MsoAutoShapeType = Nothing


        ' Traces
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        Try
            ' Begin 
            'Component permtet de réaliser les taches PreTest communes à toutes les UA
            Return2 = My.Component.PreTest.CommonTasks(Resources)
            If (Return2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace 
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return Return2
            End If

            'Activation de l'application avec restauration de la fenêtre
            My.Component.ApplicationManager.Activate(False)

            'Component pour la récupération de la présentation de travail
            Return2 = My.Component.PreTest.GetPresentation(Resources, oActivePresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The same destination path built in Init is used here, so the learner's saved working
            ' file is the one checked.
            If (Return2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace 
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return Return2
            End If

            'Component si la présentation de travail est bien active
            Return2 = My.Component.PreTest.IsPresentationActive(Resources, oActivePresentation)
            If (Return2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace 
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return Return2
            End If


            'Component qui verifie les Tags de la présentation
            Return2 = My.Component.PreTest.TagOk(Resources, oActivePresentation)
            If (Return2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace 
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return Return2
            End If

            'Configuration de la slidebasse
            Return2 = My.Component.PreTest.SlidesOk(Resources, oActivePresentation, 4)
            If (Return2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace 
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return Return2
            End If

            'Récupération du Shape grace au Tags Powerpoint
            oReturn = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), True)

            ' The shape found by tag must still be an isosceles triangle, and IsFormDeleted
            ' receives this expected type together with the tag result.
            oAutoShape = Microsoft.Office.Core.MsoAutoShapeType.msoShapeIsoscelesTriangle

            'Component qui teste si le Shape 1 du Slide 1 existe et si le nom et le type de celui-ci sont cohérent
            Return2 = My.Component.PreTest.IsFormDeleted(Resources, oActivePresentation, 1, oReturn, oAutoShape)
            If (Return2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace 
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return Return2
            End If


            'Component qui determine si l'objet a été groupé
            Return2 = My.Component.PreTest.IsFormGrouped(Resources, oActivePresentation, 1, oReturn)
            ' A triangle that has been grouped stops PreTest here, before Test reads its size and
            ' position.
            If (Return2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace 
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return Return2
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            'Application d'une nouvelle exception en vue de norer l'exception originale 
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5302_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oException.ToString))
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw oException
        Finally
            oActivePresentation = Nothing
            oAutoShape = Nothing

        End Try

        'Traces
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region
#Region "Test"

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim Common As Tools.Common = New Tools.Common

        Dim shapeIndex As Integer = Nothing

        'Traces
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")
        ' The Result is created before the Try, so the caller receives an instance even when a
        ' later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        oActivePresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Gestion du format de la variable (Regional French ou English)
            Dim dHeight As Double, dLeft As Double, dTop As Double, dWidth As Double
            If Globalization.RegionInfo.CurrentRegion.IsMetric = True Then
                dHeight = Convert.ToDouble(Common.convertDecimalSeparator(Resources.GetStringValue("Var_HeightTriangle")))
                dWidth = Convert.ToDouble(Common.convertDecimalSeparator(Resources.GetStringValue("Var_WidthTriangle")))
                dLeft = Convert.ToDouble(Common.convertDecimalSeparator(Resources.GetStringValue("Var_LeftTriangle")))
                dTop = Convert.ToDouble(Common.convertDecimalSeparator(Resources.GetStringValue("Var_TopTriangle")))
            Else
                dHeight = Convert.ToDouble(Common.convertDecimalSeparator(Resources.GetStringValue("Var_1HeightTriangle")))
                dWidth = Convert.ToDouble(Common.convertDecimalSeparator(Resources.GetStringValue("Var_1WidthTriangle")))
                dLeft = Convert.ToDouble(Common.convertDecimalSeparator(Resources.GetStringValue("Var_1LeftTriangle")))
                dTop = Convert.ToDouble(Common.convertDecimalSeparator(Resources.GetStringValue("Var_1TopTriangle")))
            End If


            ' The index comes from the ShapeState field last set in PreTest, so Test relies on
            ' PreTest having run on this instance. Shape sizes are in points and are rounded to
            ' three decimals, then compared exactly. For example, a width of 120.0004 passes
            ' against 120, but 120.0006 rounds to 120.001 and fails.
            shapeIndex = oReturn.ShapeIndex

            'Verification de la valeur de l'Height et la Width de l'objet Triangle
            If Math.Round(oActivePresentation.Slides(1).Shapes.Item(shapeIndex).Width, 3) <> dWidth Or Math.Round(oActivePresentation.Slides(1).Shapes.Item(shapeIndex).Height, 3) <> dHeight Then
                ' Trace
                result.Score = 0
                ' Size is checked before left and top. The first mismatch ends Test with score 0
                ' and only that message, and the later checks do not run.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer is still a scored result, so Ready is returned, not an error
                ' state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification de la valeur de la position gauche de l'objet Triangle 
            If Math.Round(oActivePresentation.Slides(1).Shapes.Item(shapeIndex).Left, 3) <> dLeft Then


                ' Trace 
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Verification de la valeur de la position haute de l'objet Triangle 
            If Math.Round(oActivePresentation.Slides(1).Shapes.Item(shapeIndex).Top, 3) <> dTop Then

                ' Trace 
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            '--- satisfaction total ----
            result.Score = 100
            ' The full score is reached only when width, height, left and top all match after
            ' rounding.
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            'Application d'une nouvelle exception en vue de norer l'exception originale
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5302_Test_Error
            Trace.TraceError("Error : " & oException.ToString)
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw oException

        Finally
            oActivePresentation = Nothing
            Common = Nothing

        End Try

        'Traces
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region
#Region "TestComplete"

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Traces
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")

        Try

            ''Component airbag : Permet de fermer tous les fichiers dans tels ou tels dossiers avant FinDeTraitement
            Dim oReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Inside this Try, oReturn is the local ReadyState declared above, which hides the
            ' ShapeState field of the same name.
            If (oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' When CommonTasks reports None, the files in the folders are closed and
                ' then the airbag state itself is returned. Restoring the presentation and
                ' application parameters is skipped on that path.
                If (oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    'Component permet de fermer tous les fichiers dans tels ou tels dossiers
                    Dim Return2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (Return2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        ' Trace
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return Return2
                    End If
                End If

                ' Trace
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                ' This is the CommonTasks state, not the result of closing the files, so the
                ' caller still sees why TestComplete stopped.
                Return oReturn
            End If


            'Les tâches commune est gérées par cette composante
            'Component Restaure la sauvegarde des présentations et ID avant le démarrage des opérations
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Component qui ferme la présentation de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Presentation parameters are restored and the working file is closed before the other
            ' files are closed. Application parameters are restored only after CloseOtherFiles
            ' returns Ready.
            oReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'Component qui restaure la sauvegarde des applications
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Component permet de fermer tous les fichiers dans tels ou tels dossiers
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' FinalTasks, which sets the end-of-processing flag, is reached only when all files in
            ' the folders are closed.
            If (oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'EndTreatment: permet de poser le flag de fin de traitement qui empêche toutes exécutions ultérieures systématiquement suivies par le "TestComplete"
            oReturn = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Trace
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return oReturn
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            'Application d'une nouvelle exception en vue de norer l'exception originale 
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5302_TestComplete_Error
            ' Every phase logs through Trace.TraceError before throwing, so a wrapped failure is
            ' written once with its phase number.
            Trace.TraceError("Error : " & oException.ToString)
            ' Trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw oException
        Finally

            oTag = Nothing
            ' oReturn here is the ShapeState field, because the local oReturn declared inside the
            ' Try is not visible in Finally. After TestComplete, oTag and the shape state are both
            ' Nothing on every exit path, so InitComplete, PreTest or Test on this same instance
            ' would fail.
            oReturn = Nothing

        End Try

        'Traces
        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region
#End Region

End Class
