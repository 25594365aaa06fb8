#Region "Imports"

Imports System.IO
Imports System.Diagnostics
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools


#End Region

''' <summary>
''' An exercise step that copies a presentation, opens it in PowerPoint and scores the
''' animations on slide 1. Fields set in one phase are read in later ones, so the phases must
''' run in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete.
''' </summary>
Friend Class AU2x5519 : Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then read by Init and TestComplete to save
    ''' and later restore the user's settings. If PreInit stops before that call, these later
    ''' calls receive whatever the field held before, which is Nothing on a first run.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Passed to TagShapeOk in PreTest and read for ShapeIndex in Test. TestComplete replaces
    ''' both with new instances.
    ''' </summary>
    Private oShapeStateJALRALOR1 As ShapeState
    Private oShapeStateJALRALOR2 As ShapeState

    ''' <summary>
    ''' Numéro de l'exception personnelle pour cette AU.
    ''' </summary>
    ''' <remarks>
    ''' Principe :
    ''' "AU yyyy zzzz", avec "yyyy" le numéro du point, et "zzzz" le numéro de l'exception à gérer. 
    ''' </remarks>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase and helper wraps unexpected errors with its own number, so a logged
        ''' ErrorNumber points to exactly one method. The values must stay distinct.
        ''' </summary>
        AU2x5519_PreInit_Error = 2214698
        AU2x5519_Init_Error = 2214699
        AU2x5519_InitComplete_Error = 2214700
        AU2x5519_PreTest_Error = 2214701
        AU2x5519_Test_Error = 2214702
        AU2x5519_TestComplete_Error = 2214703
        AU2x5519_CheckAnimObject_Error = 2214704
        AU2x5519_RecupTimeAnimObject_Error = 2214705
    End Enum
#End Region

#Region "Constructor"

    Public Sub New()
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region


#Region "Procedures"

    Protected Overloads Property Paths() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Override AssignedUnitModel"
    ''' <summary>
    ''' Procedure de pre initialisation de l'unite affectee, appelee avant Init()
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' On initialise l'unite
            oReadyState = My.Component.PreInit.initAU(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            ' Tache commune
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            ' Sauvegarde des parametres de l'application et de la presentation
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' On transmet l'erreur vers le niveau d'au dessus.
            Throw
        Catch ex As Exception
            ' A WindowsApplicationException has already been rethrown unchanged by the Catch
            ' above, keeping its own ErrorNumber. Any other exception is wrapped here with
            ' this phase's number, logged and rethrown. Every phase and helper follows the
            ' same pattern.
            Dim oEx As WindowsApplicationException

            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5519_PreInit_Error)
            Trace.TraceError("Error : " & oEx.ToString)

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw oEx

        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when every check returned Ok. An early return skips the base PreInit.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Procedure d'initialisation de l'unite affectee
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oPrs As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            ' -------------
            ' Initialisation des structures d'entree de la FileCopy
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' This is the same Paths(Resources) folder that PreTest combines with
            ' File_DestinationName_1. Both phases therefore build the same full path to the
            ' working copy.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' One file is transfered
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Exactly one file is copied: File_SourceName_1 is written as
            ' File_DestinationName_1, the name Init opens and PreTest looks up.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Transfer files
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)


            ' The application is activated before the working copy is opened. Open then takes
            ' ReadOnly and Untitled as msoFalse and WithWindow as msoTrue. The copy is
            ' therefore editable, keeps its own file name for the FileSave in InitComplete,
            ' and gets its own window.
            My.Component.ApplicationManager.Application.Activate()


            'Ouverture du fichier de travail
            oPrs = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation.
            If Not (oPrs Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '------------------------------------------------
            'Parametrage du document pour toute l'application

            '"Sauvegarde de la presentation"
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '“Affichage des barres de défilement horizontale et verticale dans la fenêtre Microsoft PowerPoint”
            '“Copie des fichiers sources, envoi d’erreur en cas de problème et affectation de l’objet source du pas courant”
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            ' On transmet l'erreur vers le niveau d'au dessus.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException

            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5519_Init_Error)
            Trace.TraceError("Error : " & oEx.ToString)

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw oEx
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            ' Only the local reference is dropped and the presentation stays open.
            ' InitComplete and Test work on ActivePresentation, so they rely on this copy
            ' still being the active presentation.
            oPrs = Nothing
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()


    End Function

    ''' <summary>
    ''' Procedure d'initialisation  complete de l'unite affectee, appelee apres Init()
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        ' Slide 1's shapes are tagged before the FileSave, so the saved working copy already
        ' carries the tags when PreTest examines it.
        Try

            ' Définition de l'objet Presentation qui servira pour les manipulations ci-dessous et pour les futurs tests
            Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            ' Taches Comunes
            My.Component.InitComplete.CommonTasks(oPres)

            ' Affiche la Vue Normale sur la premiere diapositive.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Tag Shapes
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Sauvegarde du fichier.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            ' On transmet l'erreur vers le niveau d'au dessus.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException

            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5519_InitComplete_Error)
            Trace.TraceError("Error : " & oEx.ToString)

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw oEx

        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Procedure de pre-Test de l'unite affectee, appele avant Test()
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Taches Communes
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Tache specifiques
            My.Component.ApplicationManager.Activate(False)

            ' The path is built as in Init, by applying GetFullPath to Paths(Resources)
            ' combined with File_DestinationName_1, so it names the same file Init opened.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), (Resources.GetStringValue("File_DestinationName_1")))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPres)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' The checks run in this order and the first non-Ok state is returned unchanged.
            ' Later checks then do not run, so a TagOk failure hides any slide or shape
            ' problem.
            oReadyState = My.Component.PreTest.TagOk(Resources, oPres)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPres, 8)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Both shape checks must pass before AnimationVisibleOk runs. The two ShapeState
            ' fields passed here are the ones Test later reads ShapeIndex from.
            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPres, 1, "JALRALOR1", oShapeStateJALRALOR1, False)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPres, 1, "JALRALOR2", oShapeStateJALRALOR2, False)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.AnimationVisibleOk(Resources, oPres)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            ' On transmet l'erreur vers le niveau d'au dessus.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException

            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5519_PreTest_Error)
            Trace.TraceError("Error : " & oEx.ToString)

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw oEx
        Finally
            oPres = Nothing
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Procedure de test de l'unite affectee.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim bAuto1, bAuto2, bAuto3 As Boolean
        Dim iBrusque, iWave, iIndexTit, iIndexSUB As Integer
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Test general initial
        iIndexTit = 0
        iIndexSUB = 0
        iBrusque = 0
        iWave = 0
        bAuto1 = True
        bAuto2 = True
        bAuto3 = True


        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' On initialise le resultat retourne par le test. 
        ' Un score de -1 signifie que le test ne peut pas etre effectue
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Test judges whichever presentation is active at this point. It relies on PreTest's
        ' IsPresentationActive check having passed first.
        oPres = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' --------------------------------------------
            ' -------- Partie du point associé -----------
            ' --------------------------------------------

            iIndexTit = oShapeStateJALRALOR1.ShapeIndex
            ' These indexes come from the ShapeState fields that PreTest passed to TagShapeOk,
            ' so Test must follow a PreTest that got past those checks. iIndexTit is the shape
            ' index whose settings CheckAnimObject inspects.
            iIndexSUB = oShapeStateJALRALOR2.ShapeIndex

            ' --------------------------------------------
            ' -------- Verification des parametres -------
            ' --------------------------------------------
            ' 1- Vérifier le nombre d'objet animés, s'il y a pas 3 il y a pas la peine d'aller plus loin
            ' --------------------------------------------
            If oPres.Slides(1).TimeLine.MainSequence.Count <> 3 Then
                ' Reached whenever slide 1's main sequence holds anything other than three
                ' entries, for example 2 or 4. The later steps are not run in that case.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                ' A failed criterion still returns ReadyState Ok: the test did run, and the
                ' score of 0 together with the message carries the verdict. This method
                ' signals a failure of the test itself only by throwing.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            ' 2- Vérifier qu'un objet du premier diapo a bien l'effet de brusque sur le sous titre et l'index de l'effet de brusque
            ' --------------------------------------------
            If CheckAnimObject(oPres, iIndexTit, iIndexSUB, iBrusque, iWave) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            ' --------------------------------------------
            ' 3- Vérifier quelles animations ont été déclenchées automatiquement
            ' --------------------------------------------
            RecupTimeAnimObject(oPres, bAuto1, bAuto2, bAuto3)
            ' The three flags start True and RecupTimeAnimObject can only clear them, so an
            ' effect it never meets counts as automatic. This check is only sound because
            ' steps 1 and 2 have already required three entries, the title settings and both
            ' subtitle effects.
            If bAuto1 = False Or bAuto2 = False Or bAuto3 = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Tout est OK, vous avez bien rempli les différents critères de l'exercice 
            result.Score = 100
            ' Reached only after all three checks pass. The only scores this method sets are 0
            ' and 100.
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            ' On transmet l'erreur vers le niveau d'au dessus.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException

            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5519_Test_Error)
            Trace.TraceError("Error : " & oEx.ToString)

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw oEx

        Finally
            oPres = Nothing
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Procedure de testcomplete de l'unite affectee, appelee apres Test()
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try


            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On Ko, files in the Jalralor folders are closed before returning, and a
                ' non-Ok result from that cleanup is returned instead. Any other non-Ok state
                ' from CommonTasks is returned without the cleanup.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oReadyState
                    End If
                End If
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            '----------------------------------------
            'Restauration des paramètres de l'application

            '“Restauration de la présentation Microsoft PowerPoint”
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '----------------------------------------
            'Restauratiion de l'interface avant initialisation de l'unité 
            '1- “Fermeture du document Work? et réinitialisation de wioActivePres à nothing” WorkingFileNumber représente le fichier#x à fermer
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            '“Fermeture des fichiers ouverts par l'utilisateur lors du mode édition”
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            '--------------------------------------------
            'Restauration de la position de l'utilisateur

            '“Activation de l'Windows” pioUserParameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '---------------------------------------------------
            'Si l’utilisateur a modifié les fichiers sources ou stocké des fichiers dans les dossiers de travail d’JALRALOR il
            '“Fermeture de tous les fichiers appartenant aux dossiers JALRALOR” autres fichiers d’ Jalralor sont fermés
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This runs after the working file and the user's other files are closed and the
            ' application settings restored. It closes anything still open from
            ' Paths(Resources) or the template path.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            ' On transmet l'erreur vers le niveau d'au dessus.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException

            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5519_TestComplete_Error)
            Trace.TraceError("Error : " & oEx.ToString)

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw oEx

        Finally
            ' This runs on every exit, including early returns and exceptions. The next run
            ' therefore starts from fresh states rather than this run's ShapeIndex values.
            oShapeStateJALRALOR1 = New ShapeState
            oShapeStateJALRALOR2 = New ShapeState

        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function


#Region "Fonctions et procédures privées"
    ''' <summary>
    ''' Recherche des animations auto de l'animation
    ''' </summary>
    Private Sub RecupTimeAnimObject(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef bAutoTitle As Boolean, ByRef bAutoBrusque As Boolean, ByRef bAutoWave As Boolean)
        Dim iIndexAnim As Integer
        Dim sTag As String

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "RecupTimeAnimObject")

        Try

            'Parcours des tags des objets dans la sequence d'animation 
            For iIndexAnim = 1 To oPresentation.Slides(1).TimeLine.MainSequence.Count

                ' Entries are matched by the "Identite" tag of their shape, not by shape index
                ' as in CheckAnimObject. Entries whose tag is neither JALRALOR1 nor JALRALOR2
                ' are skipped.
                sTag = oPresentation.Slides(1).TimeLine.MainSequence(iIndexAnim).Shape.Tags("Identite")

                Select Case sTag
                    Case "JALRALOR1"                       'Titre

                        ' Any trigger type other than 2 clears the title flag. Nothing sets a
                        ' flag back to True, so when several entries carry the same tag, one
                        ' failing entry is enough.
                        If oPresentation.Slides(1).TimeLine.MainSequence(iIndexAnim).Timing.TriggerType <> 2 Then
                            'Animations en automatique
                            bAutoTitle = False
                        End If

                    Case "JALRALOR2"                      'Sous-titre
                        ' Only subtitle entries of effect type 2 or 82 have their trigger
                        ' checked. Other subtitle effect types pass through without touching
                        ' any flag.
                        Select Case oPresentation.Slides(1).TimeLine.MainSequence(iIndexAnim).EffectType
                            Case 2                  'Apparition brusque
                                If oPresentation.Slides(1).TimeLine.MainSequence(iIndexAnim).Timing.TriggerType <> 2 Then
                                    'Animations en automatique
                                    bAutoBrusque = False
                                End If
                            Case 82                 'Wave
                                If oPresentation.Slides(1).TimeLine.MainSequence(iIndexAnim).Timing.TriggerType <> 2 Then
                                    'Animations en automatique
                                    bAutoWave = False
                                End If
                        End Select

                End Select
            Next

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "RecupTimeAnimObject", "OK")

        Catch ex As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "RecupTimeAnimObject")
            ' On transmet l'erreur vers le niveau d'au dessus.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException

            oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupTimeAnimObject du point : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5519_RecupTimeAnimObject_Error
            Trace.TraceError("Error : " & oEx.ToString)

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "RecupTimeAnimObject")

            Throw oEx

        End Try

    End Sub

    ''' <summary>
    ''' Vérification des effets d'animation du titre et du sous-titre
    ''' </summary>
    Private Function CheckAnimObject(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iNumTitle As Integer, ByVal iNumSubtitle As Integer, ByRef iIndexBrusque As Integer, ByRef iIndexWave As Integer) As Boolean
        Dim iIndexAnim As Integer
        Dim oEffectType As Microsoft.Office.Interop.PowerPoint.MsoAnimEffect
        Dim bAppBrusqueOk As Boolean = Nothing
        Dim bWaveOk As Boolean = Nothing
        Dim bResult As Boolean = Nothing

        ' Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "CheckAnimObject")

        Try
            '1   Première objet apparition brusque
            '1-1 Ensemble de l'effet
            '1-2 Sous-titre 
            With oPresentation.Slides(1).Shapes(iNumTitle).AnimationSettings
                ' These are the legacy AnimationSettings of the shape whose index PreTest
                ' recorded for JALRALOR1. All six properties must hold these exact values, and
                ' a single difference fails step 2 with Html_Response_B. And does not
                ' short-circuit, so every property, including SoundEffect.Type, is read on
                ' each call.
                If Not ((.EntryEffect = 3588) And (.TextLevelEffect = 16) And (.AnimateTextInReverse = 0) And (.TextUnitEffect = 0) And (.SoundEffect.Type = 0) And (.AfterEffect = 0)) Then
                    ' Trace
                    TraceHelp.FinTrace(Me.GetType().ToString, "CheckAnimObject", "False")
                    Return False
                End If
            End With

            'Recherche l'effet parametre
            For iIndexAnim = 1 To oPresentation.Slides(1).TimeLine.MainSequence.Count
                'Effects MainSequence(1) : Le nom du T & ST
                If oPresentation.Slides(1).TimeLine.MainSequence(iIndexAnim).DisplayName.ToLower.Trim = Resources.GetStringValue("Var_SubtitleText").ToLower.Trim Then
                    ' Only entries whose DisplayName equals Var_SubtitleText are examined,
                    ' compared trimmed and lower-cased on both sides, so " Sous-titre " and
                    ' "sous-titre" match. Entries with any other name are ignored here,
                    ' whatever their effect.
                    oEffectType = oPresentation.Slides(1).TimeLine.MainSequence(iIndexAnim).EffectType
                    Select Case oEffectType
                        Case 2
                            ' If two matching entries share an effect type, the later index
                            ' overwrites the earlier one and the result stays True.
                            iIndexBrusque = iIndexAnim
                            bAppBrusqueOk = True
                        Case 82
                            iIndexWave = iIndexAnim
                            bWaveOk = True
                        ' A matching entry with any other effect type fails the check at once,
                        ' even when both required effects are also present.
                        Case Else
                            ' Trace
                            TraceHelp.FinTrace(Me.GetType().ToString, "CheckAnimObject", "False")
                            Return False
                    End Select
                End If
            Next

            ' Both flags start as Nothing, which for a Boolean is False. True therefore needs
            ' at least one matching entry of effect type 2 and at least one of effect type 82.
            If bAppBrusqueOk = False Or bWaveOk = False Then
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "CheckAnimObject", "False")
                Return False
            Else
                ' Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "CheckAnimObject", "True")
                Return True
            End If

        Catch ex As WindowsApplicationException
            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "CheckAnimObject")
            ' On transmet l'erreur vers le niveau d'au dessus.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException

            oEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckAnimObject du point : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5519_CheckAnimObject_Error
            Trace.TraceError("Error : " & oEx.ToString)

            ' Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "CheckAnimObject")

            Throw oEx

        End Try

    End Function


#End Region

#End Region
End Class
