' Runs one graded PowerPoint exercise through six lifecycle phases that the base AssignedUnitModel
' calls in order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks
' readiness and saves the user's application settings into pioUserParameters. Init copies two
' files into the template folder and opens the first one. InitComplete tags the slide-master
' designs and records a count in iShapecount, which PreTest later checks along with the slide and
' design counts. Test grades the master backgrounds, and TestComplete restores the saved settings
' and closes files. Inside its Try block, each phase returns a non-Ok ReadyState as soon as a step
' reports one, rethrows a WindowsApplicationException unchanged, and wraps any other exception
' with that phase's number from enuExceptionNumber.
Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports jalralorC = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports System.Diagnostics
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools


''' <summary>
''' Resources and pioPaths come from AssignedUnitModel. Every phase except Test ends by calling the
''' matching MyBase phase, and only on its success path.
''' </summary>
Friend Class AU2x5507
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' Holds one consecutive error number per lifecycle phase. The matching phase stores it in
    ''' ErrorNumber when it wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5507_PreInit_Error = 2214568
        AU2x5507_Init_Error = 2214569
        AU2x5507_InitComplete_Error = 2214570
        AU2x5507_PreTest_Error = 2214571
        AU2x5507_Test_Error = 2214572
        AU2x5507_TestComplete_Error = 2214573
    End Enum
#End Region

#Region "private/friend variables"
    ''' <summary>
    ''' Filled at the end of PreInit by SaveParamApplication. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete restores settings from it. If PreInit
    ''' stops before its last step, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As jalralorC.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Holds the value returned by TagDesignSM in InitComplete, and PreTest hands it to
    ''' TagShapesDesignsOk. It stays at the Integer default of 0 until InitComplete runs.
    ''' </summary>
    Private iShapecount As Integer
#End Region

#Region "Public/private properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' For the System.Guid structure, Nothing converts to the default value, not to a null
            ' reference.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. If pioPaths holds another type, CType throws
    ''' InvalidCastException, which the phases wrap as a generic exception.
    ''' </summary>
    Protected Property Paths() As jalralorC.Component.Paths
        Get
            Return CType(pioPaths, jalralorC.Component.Paths)
        End Get
        Set(ByVal Value As jalralorC.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Runs three readiness checks in a fixed order, stopping at the first non-Ok result. It then
    ''' does the shared setup and captures the application settings that later phases restore.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim Result As AssignedUnit.ReadyState

            ' Each result is returned as is, so the caller learns which check failed.
            Result = My.Component.PreInit.initAU(Resources)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return Result
            End If

            Result = My.Component.PreInit.isApplicationInstalled(Resources)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return Result
            End If

            Result = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return Result
            End If

            ' Runs only after all three checks pass, so setup never touches an application that is
            ' missing or blocked by a dialog.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Must run before Init and TestComplete, because both read pioUserParameters.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException

            ' An already typed exception is rethrown with a bare Throw, which keeps its stack
            ' trace and its own ErrorNumber instead of replacing it with this phase's number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception

            'Lancement d'une exception personnalisée qui englobe l'erreur survenue
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)

            'Définition du numéro d'erreur personnalisée.
            newException.ErrorNumber = CType(enuExceptionNumber.AU2x5507_PreInit_Error, Int32)

            'Ecriture de la trace de diagnostique
            Trace.TraceError("Error : " & newException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check returned Ok and no exception was raised.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise files into the template folder, opens the presentation copy in a
    ''' maximized window, and then records presentation settings.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fic As FileInfos
        Dim repertoires As FolderInfos
        Dim objPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            repertoires = New FolderInfos

            repertoires.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is rebuilt from the same Paths.FullTemplatePath(Resources) call that
            ' PreTest and TestComplete use later, so all three phases point to the same folder.
            repertoires.DestinationFolder = Me.Paths.FullTemplatePath(Resources)

            ' Fichiers à copier pour tous les cas marqués comme task/produit
            fic = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1")) ' Fichier présentation
            repertoires.FileInfosList.Add(fic)

            fic = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2")) ' Fichier règle
            repertoires.FileInfosList.Add(fic)

            ' Copies both queued entries, the presentation and the second file, in one call.
            FileSystem.FileCopy(repertoires)

            'ajout du code pour ouvrir le fichier "diaporama"
            My.Component.ApplicationManager.Application.Activate()
            ' The Open arguments are ReadOnly, Untitled and WithWindow, so the copy opens
            ' editable, keeps its file name and gets a visible window.
            objPres = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(repertoires.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Maximizes the window only when Open returned a presentation. ActiveWindow is then
            ' that presentation's window.
            If Not (objPres Is Nothing) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' Runs after the file is open, so the presentation settings are read from the working
            ' copy.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            'Lancement d'une exception personnalisée qui englobe l'erreur survenue
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            'Définition du numéro d'erreur personnalisée.
            newException.ErrorNumber = CType(enuExceptionNumber.AU2x5507_Init_Error, Int32)

            'Ecriture de la trace de diagnostique
            Trace.TraceError("Error : " & newException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newException

        Finally

            ' These clears run on both success and failure, before the final trace below.
            repertoires = Nothing
            fic = Nothing
            objPres = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Switches the open presentation to slide-master view, tags its designs, and saves the file so
    ''' that PreTest can check the tags.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim Result As AssignedUnit.ReadyState
        Dim objTag As New jalralorC.AssignedUnits.Tools.Tag

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' This inner Try sits inside an outer Try/Finally, so objTag is released even when an
            ' exception is rethrown or wrapped.
            Try
                Dim activPres As Microsoft.Office.Interop.PowerPoint.Presentation
                activPres = My.Component.ApplicationManager.Application.ActivePresentation
                ' Works on the presentation that is active at this moment, which is expected to be
                ' the one Init opened.
                My.Component.InitComplete.CommonTasks(activPres)

                ' The view switches to the slide master before tagging, so that TagDesignSM runs
                ' with the master view showing.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")

                ' The returned count is kept in iShapecount for PreTest's TagShapesDesignsOk
                ' check.
                iShapecount = objTag.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)
                ' Saves through the ribbon command, so the tags are written to the file that
                ' PreTest later reopens by path.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

                ' A non-Ok result from FinalTasks is returned before MyBase.InitComplete runs.
                Result = My.Component.InitComplete.FinalTasks(Resources, Paths)

                If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                    Return Result
                End If

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw

            Catch ex As Exception

                'Lancement d'une exception personnalisée qui englobe l'erreur survenue
                Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

                'Définition du numéro d'erreur personnalisée.
                newException.ErrorNumber = CType(enuExceptionNumber.AU2x5507_InitComplete_Error, Int32)

                'Ecriture de la trace de diagnostique
                Trace.TraceError("Error : " & newException.ToString)

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw newException

            End Try

        Finally

            objTag = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks that the working presentation is still fit to grade, running the checks in a fixed
    ''' order and stopping at the first non-Ok result.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim Result As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Result = My.Component.PreTest.CommonTasks(Resources)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            'Activation d'Office si ya pas moyen que je fasse sans
            My.Component.ApplicationManager.Activate()

            'Ouverture du fichier de travail :
            Result = My.Component.PreTest.GetPresentation(Resources, objPresentation, Path.GetFullPath(Path.Combine(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' The file path is built the same way as in Init: the template folder plus
            ' File_DestinationName_1.
            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.IsPresentationActive(Resources, objPresentation)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.TagOk(Resources, objPresentation)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            ' The presentation must have 5 slides.
            Result = My.Component.PreTest.SlidesOk(Resources, objPresentation, 5)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            ' Two designs are required. Test reads Designs.Item(2), so this check has to pass
            ' before grading can index it.
            Result = My.Component.PreTest.NumberDesignsOk(Resources, objPresentation, 2)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

            ' Compares against the count that InitComplete stored. If InitComplete did not run in
            ' this instance, the value is still 0.
            Result = My.Component.PreTest.TagShapesDesignsOk(Resources, objPresentation, iShapecount)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Result
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            'Lancement d'une exception personnalisée qui englobe l'erreur survenue
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, ex)

            'Définition du numéro d'erreur personnalisée.
            Exception.ErrorNumber = CType(enuExceptionNumber.AU2x5507_PreTest_Error, Int32)

            'Ecriture de la trace de diagnostique
            Trace.TraceError("Error : " + Exception.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw Exception

        Finally

            ' Only releases the local reference. The presentation stays open for Test, which reads
            ' ActivePresentation.
            objPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the backgrounds of the first two slide-master designs, checked in a fixed order. The
    ''' first failing check sets Score 0 and its message. A failed grade still returns an Ok
    ''' ReadyState, because readiness and score are reported separately.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim objCommon As New jalralorC.AssignedUnits.Tools.Common
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New Interfaces.AssignedUnit.Result
        ' This runs outside the Try, so an exception here escapes without being wrapped or traced.
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            'vérification de l'arrière-plan texturé
            If objPresentation.Designs.Item(2).SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillTextured Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                'vérification  de l'arrière-plan image; il est composé d'une photo.
            ElseIf objPresentation.Designs.Item(2).SlideMaster.Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillPicture And objPresentation.Designs.Item(2).SlideMaster.Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillTextured Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                'vérification du pourcentage de transparence entré, similaire à celui défini dans les parametres.
            ElseIf Math.Round(objPresentation.Designs.Item(2).SlideMaster.Background.Fill.Transparency, 2) <> Math.Round(CDbl(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TransparencyPicture"))), 2) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf objPresentation.Designs.Item(1).SlideMaster.background.fill.type <> Microsoft.Office.Core.MsoFillType.msoFillSolid Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'ok
                result.Score = 100
                ' The success path does not return here. It falls through to the Ok return after
                ' the Finally block.
                result.Message = Resources.HtmlWellDone
            End If

            '-------------------------------------------------------------

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception

            'Lancement d'une exception personnalisée qui englobe l'erreur survenue
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)

            'Définition du numéro d'erreur personnalisée.
            newException.ErrorNumber = CType(enuExceptionNumber.AU2x5507_Test_Error, Int32)

            'Ecriture de la trace de diagnostique
            Trace.TraceError("Error : " + newException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newException

        Finally

            objPresentation = Nothing
            objCommon = Nothing

        End Try
        ' Reached only through the success branch, because each failure branch returns from inside
        ' the Try.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the user's settings and closes all working files. The cleanup steps run in an order
    ''' where each depends on the one before.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim Result As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' None is the only not-Ready state that triggers a close of the working
            ' folders here. Any other not-Ready state is returned as is.
            Result = My.Component.TestComplete.CommonTasks(Resources)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                If Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.SourceAssignedUnitTempPath(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return Result
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

            ' Restores the presentation settings while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' The result of this call is not checked, so its outcome does not stop the steps
            ' below.
            My.Component.TestComplete.CloseWorkingFile(Resources)

            ' provisoire dans l'attente des besoins pour le langage et disposition

            Result = My.Component.TestComplete.CloseOtherFiles(Resources)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

            ' Restores the application settings only after the other files have closed
            ' successfully.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes everything in the assigned-unit temp folder and in the template folder that
            ' Init copied into.
            Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.SourceAssignedUnitTempPath(Resources), Paths.FullTemplatePath(Resources), Resources)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

            ' A non-Ok result from FinalTasks is returned before MyBase.TestComplete runs.
            Result = My.Component.TestComplete.FinalTasks(Resources, Paths)

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return Result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            'Lancement d'une exception personnalisée qui englobe l'erreur survenue
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)

            'Définition du numéro d'erreur personnalisée.
            newException.ErrorNumber = CType(enuExceptionNumber.AU2x5507_TestComplete_Error, Int32)

            'Ecriture de la trace de diagnostique
            Trace.TraceError("Error : " & newException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

End Class
