Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Grades one step of the exercise on slide 3 of a copied practice presentation. Each override does
''' its own work first and calls the MyBase version only once every check has come back Ready. Any
''' other state is returned straight to the caller.
''' </summary>
Friend Class AU2x5109
    Inherits AssignedUnitModel

#Region "Declaration of variables"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. It is then handed to SaveParamPresentation and
    ''' FinalTasks in Init, and read back by both restore calls in TestComplete, so PreInit has to
    ''' run before any of those.
    ''' </summary>
    Dim pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Shape states for the tags "JALRALOR1" and "JALRALOR2", passed to TagShapeOk in PreTest. Test
    ''' reads only their ShapeIndex. TestComplete sets both to Nothing on every exit.
    ''' </summary>
    Dim oReturn1 As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    Dim oReturn2 As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag.ShapeState

#End Region

#Region "Declaration of custom exception number"

    ''' <summary>
    ''' Each phase wraps any exception that is not already a WindowsApplicationException and stamps
    ''' it with its number from here. A WindowsApplicationException is rethrown as is, so a number
    ''' set deeper down survives.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5109_PreInit_Error = 2214003
        AU2x5109_Init_Error = 2214004
        AU2x5109_InitComplete_Error = 2214005
        AU2x5109_PreTest_Error = 2214006
        AU2x5109_Test_Error = 2214007
        AU2x5109_TestComplete_Error = 2214008
        AU2x5109_CountPar_Error = 2214021
    End Enum

#End Region

#Region "Constructor"

    Public Sub New()

    End Sub

#End Region

#Region "GUID"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property

#End Region

#Region "Propriétés"

    '***************************************************************************
    ' Accés au répertoire de travail
    '***************************************************************************
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "METHODS OF AssignedUnitBase"

    '********************************************************************************************
    ' Méthode de pré-initialisation de la classe.
    ' RETURN VALUE :
    '       - En cas de succes : AssignedUnit.ReadyState avec EnuReadyState= READY
    '********************************************************************************************
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim oAUResult As AssignedUnit.ReadyState
        Try
            ' On verifie que toutes les ressources sont integrer
            oAUResult = My.Component.PreInit.initAU(MyBase.Resources)
            If oAUResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oAUResult
            End If

            ' On verifie que l'application est installe
            oAUResult = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            If oAUResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oAUResult
            End If

            ' On verifie que l'application est pas en cours d'execution
            oAUResult = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If oAUResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oAUResult
            End If

            ' Manage tasks that are common to every assigned units
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Me.Paths)

            ' On sauvegarde les parametres de l'environnement
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Rethrown unchanged so it keeps its own ErrorNumber; only other exceptions get
            ' wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5109_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all three checks returned Ready and the user settings have been saved.
        Return MyBase.PreInit()

    End Function

    '***************************************************************************
    ' Méthode d'initialisation de la classe.
    ' RETURN VALUE :
    '       - En cas de succes : AssignedUnit.ReadyState avec EnuReadyState = READY
    '***************************************************************************
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFS As FileInfos
        Dim oFSi As FolderInfos
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' First copy mediaplus template file to jalralor folder
            oFSi = New FolderInfos
            oFSi.SourceFolder = Me.Paths.SourceFilePath
            ' The default indexed property gives the destination folder for these resources.
            ' PreTest and TestComplete build their paths from the same call, so the copy is always
            ' looked for where it was put.
            oFSi.DestinationFolder = Me.Paths(MyBase.Resources)

            ' The destination name is used again to open the copy below and to find it in PreTest.
            ' Changing that resource key in one place only means the file is no longer found.
            oFS = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            oFSi.FileInfosList.Add(oFS)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFSi, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Open the presentation
            oPres = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFSi.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))), False, False, True)

            ' Open above takes FileName, ReadOnly, Untitled and WithWindow. False and True convert
            ' to msoFalse (0) and msoTrue (-1), so the copy opens editable, keeps its file name
            ' and gets a visible window. That window is maximised only when a presentation came
            ' back.
            If Not oPres Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Save Parameters of the Presentation/Document
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Manage tasks that are common to every assigned units
            My.Component.Init.FinalTasks(MyBase.Resources, Me.Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5109_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Only the references are dropped. Setting a variable to Nothing does not close the
            ' presentation, which stays open for the learner.
            oFSi = Nothing
            oFS = Nothing
            oPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    '***************************************************************************
    ' Méthode de finalisation d’initialisation
    ' RETURN VALUE :
    '       - En cas de succes : AssignedUnit.ReadyState avec EnuReadyState= READY
    '***************************************************************************
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oARS As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Manage tasks that are common to every assigned units
            Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' Works on the active presentation, so the copy opened in Init must still be the
            ' active one at this point.
            My.Component.InitComplete.CommonTasks(oPres)

            'Récupération des modèles et mises en place de tags
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

            ' Afficher la diapositive
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            ' Saves the practice copy with the ribbon's own Save command after tagging and showing
            ' slide 3. The file on disk then holds those changes before the learner starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Parametre finaux
            oARS = My.Component.InitComplete.FinalTasks(MyBase.Resources, Me.Paths)
            ' A state other than Ready is returned without calling MyBase.InitComplete.
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oARS
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5109_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '********************************************************************************************
    ' Méthode de pré-test. Cette méthode est appele par le client pour preparer l'environnement
    ' avant la phase de test.
    ' L'assigned unit doit contenir tous le code necessaire afin de verifier que la source est ok.
    '
    ' RETURN VALUE :
    '       - En cas de succes : AssignedUnit.ReadyState avec EnuReadyState= READY
    '********************************************************************************************
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oARS As AssignedUnit.ReadyState

        ' Début de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Prétraitement avant le test
            oARS = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oARS
            End If

            'On s'assure qu'il n'y a pas de fenêtre ouverte (aucune fenetre ouverte => aucun risque de mauvaise selection)
            My.Component.ApplicationManager.Activate()

            ' on verifie que l'on peut avoir acces au document 
            oARS = My.Component.PreTest.GetPresentation(MyBase.Resources, oPres, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation fills oPres from the same folder and file name used in Init. Every
            ' later check needs oPres, so when it fails none of them runs.
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oARS
            End If

            oARS = My.Component.PreTest.IsPresentationActive(MyBase.Resources, oPres)
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oARS
            End If

            'On vérifie le tag de l'unité
            oARS = My.Component.PreTest.TagOk(MyBase.Resources, oPres)
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oARS
            End If

            'On vérifie que la diapositive est présente
            oARS = My.Component.PreTest.SlidesOk(MyBase.Resources, oPres, 3)
            ' Slide 3 must exist before its layout and tagged shapes are looked at below.
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oARS
            End If

            'On vérifie que la disposition est bonne (Layout : ppLayoutCustom)
            oARS = My.Component.PreTest.SlideLayoutOk(MyBase.Resources, oPres, 3, Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutCustom)
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oARS
            End If

            'On vérifie que la shape est présente
            oARS = My.Component.PreTest.TagShapeOk(MyBase.Resources, oPres, 3, "JALRALOR1", Me.oReturn1)
            ' The state stored in oReturn1 here is what Test uses to find the first text block;
            ' oReturn2 plays the same part for the second block.
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oARS
            End If

            'On vérifie que la shape est présente
            oARS = My.Component.PreTest.TagShapeOk(MyBase.Resources, oPres, 3, "JALRALOR2", Me.oReturn2)
            If oARS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oARS
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5109_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            oPres = Nothing
        End Try

        ' Fin de la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    '********************************************************************************************
    ' Méthode de test de la classe.
    ' RETURN VALUE :
    '       - En cas de succes : AssignedUnit.ReadyState avec EnuReadyState = READY
    '********************************************************************************************
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        ' Holds a shape index in this method, not a paragraph count.
        Dim bCountPar As Integer = 0
        Dim oTextFrame As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing
        Dim sCaractereInterdit As String = ""
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iCountPar As Integer = 0
        Dim olCarSpeciaux As New List(Of String)
        Dim sCarSpecial As String

        ' Début de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' init result
        result = New Result

        oPres = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' 1er bloc de texte
            bCountPar = oReturn1.ShapeIndex
            ' The shape comes from the index recorded for "JALRALOR1". Test relies on PreTest
            ' having set oReturn1 since TestComplete last cleared it.
            sCaractereInterdit = oPres.Slides(3).Shapes(bCountPar).TextFrame.TextRange.Text

            'check si le premier bloc de texte est vide
            If sCaractereInterdit = "" Then
                ' An empty block fails here, before the Substring calls below, which need at least
                ' one character.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'check vérifier s'il existe une espace proportionnelle '" "' au début ou à la fin au debut ou à la fin
            If sCaractereInterdit.Substring(0, 1) = " " Or sCaractereInterdit.Substring(0, 1) = vbTab Or sCaractereInterdit.Substring(Len(sCaractereInterdit) - 1, 1) = " " Or sCaractereInterdit.Substring(Len(sCaractereInterdit) - 1, 1) = vbTab Then
                ' Only the first and last characters are tested, and Or evaluates all four
                ' comparisons. With a one-character text, both positions are the same character.
                ' For example, " Plan", or "Plan" followed by a tab, fails.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'check si le nombre de paragraphe est superieur à 1 ou qu'il existe un caractére de retour à la ligne à la fin du bloc
            If oPres.Slides(3).Shapes(bCountPar).TextFrame.TextRange.Lines(-1, -1).Count > 1 Or sCaractereInterdit.Substring(Len(sCaractereInterdit) - 1, 1) = vbVerticalTab Then
                ' Lines(-1, -1) returns every displayed line, so text that wraps onto a second
                ' line fails here as well as text with an extra paragraph. vbVerticalTab
                ' (character 11) is the line break PowerPoint stores for Shift+Enter, so a
                ' trailing one fails too.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'check si le bloc d'écriture est valide
            bCountPar = oReturn2.ShapeIndex
            ' Second block, found through the index recorded for "JALRALOR2".
            oTextFrame = oPres.Slides(3).Shapes(bCountPar).TextFrame
            'check si le bloc d'écriture contient du texte
            If oTextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' CountPar adds one when the last paragraph still ends in a paragraph mark, so a
            ' trailing empty paragraph counts and makes the total 3.
            iCountPar = CountPar(oTextFrame)
            'check s'il n'existe pas 2 paragraphes
            If iCountPar <> 2 Then
                result.Score = 0
                ' "#1" in the message is replaced by the count found; three paragraphs give "3".
                result.Message = MyBase.Resources.GetStringValue("Html_Response_E").Replace("#1", iCountPar.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'check si le premier ou le second paragraphe est vide
            If oTextFrame.TextRange.Paragraphs(1, -1).Text = vbCr Or oTextFrame.TextRange.Paragraphs(2, -1).Text = "" Then
                ' Paragraphs(n, -1) returns paragraph n alone. Every paragraph but the last ends
                ' with vbCr, so an empty first paragraph reads as vbCr alone, while an empty last
                ' one reads as "".
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'check s'il n'existe pas d'espace proportionnel au debut ou à la fin du premier et du second paragraphe
            olCarSpeciaux.Add(" ")
            olCarSpeciaux.Add(vbTab)
            ' The first paragraph ends with vbCr, so its last visible character is at Len - 2. The
            ' second is the last and has no mark, so its last character is at Len - 1. For "Plan "
            ' & vbCr, Len is 6 and index 4 is the space. The emptiness check above keeps both
            ' indexes in range, so it must stay before this loop.
            For Each sCarSpecial In olCarSpeciaux
                If oTextFrame.TextRange.Paragraphs(1, -1).Text.Substring(0, 1) = sCarSpecial Or oTextFrame.TextRange.Paragraphs(1, -1).Text.Substring(Len(oTextFrame.TextRange.Paragraphs(1, -1).Text) - 2, 1) = sCarSpecial Or oTextFrame.TextRange.Paragraphs(2, -1).Text.Substring(0, 1) = sCarSpecial Or oTextFrame.TextRange.Paragraphs(2, -1).Text.Substring(Len(oTextFrame.TextRange.Paragraphs(2, -1).Text) - 1, 1) = sCarSpecial Then
                    result.Score = 0
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_G")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            'check si le premier paragraphe est de niveau 1
            If oTextFrame.TextRange.Paragraphs(1, -1).IndentLevel <> 1 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'check si le second paragraphe est de niveau 2
            If oTextFrame.TextRange.Paragraphs(2, -1).IndentLevel <> 2 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Everything is good, well done !!
            result.Score = 100
            ' Score 100 is set only when every check passed. Each failure above sets 0 and still
            ' returns Ready, so a wrong answer is a result, not an error.
            result.Message = MyBase.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5109_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            ' Finally also clears these on every early return above.
            oPres = Nothing
            oTextFrame = Nothing
            olCarSpeciaux = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '********************************************************************************************
    ' Méthode de post-test de la classe.
    ' RETURN VALUE :
    '       - En cas de succes : AssignedUnit.ReadyState avec EnuReadyState = READY
    '********************************************************************************************
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oAUReadyState As AssignedUnit.ReadyState

        ' Trace de début de la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Manage tasks that are common to every assigned units
            oAUReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)

            ' When CommonTasks is not Ready, the restore steps below are skipped. Files in the
            ' Jalralor folders are still closed unless the state is ShowDialogAndWaitForManualAction, and the
            ' CommonTasks state is returned if that close succeeds.
            If oAUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oAUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    Dim oCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
                    If oCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oAUReadyState
            End If

            ' Restauration des paramètres de Powerpoint de l'utilisateur au niveau du document
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Close the working file
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            ' Fermeture de tout les documents autres que ceux ouvert par les AssignedUnits 
            ' Si dirty : on sauvegarde.
            oAUReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If oAUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oAUReadyState
            End If

            ' Restauration des paramètres de l'application ( ne pas mettre avant la fermeture des docs, sinon les styles 
            ' ne sont pas mis à jour à la fermeture )
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' RULES-JALRALOR : Fermeture des documents restant ouvert, présent dans les répertoires Jalralor
            oAUReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
            If oAUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oAUReadyState
            End If


            'Parametre finaux
            oAUReadyState = My.Component.TestComplete.FinalTasks(MyBase.Resources, Me.Paths)
            If oAUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oAUReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5109_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        Finally
            ' Cleared in Finally, so both are dropped on every exit, including errors and early
            ' returns. The next Test needs PreTest to set them again.
            oReturn1 = Nothing
            oReturn2 = Nothing
        End Try

        ' Trace de fin de la procedure
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Diverses fonctions utilisées dans le programme "

    '********************************************************************************************
    ' But : Compter le nombre de paragraphes réellement traite (car parfois il y a un decallage).
    ' In : Le textframe sur lequel on va travailler
    ' Out : Le nombre de paragraphes.
    '********************************************************************************************
    Private Function CountPar(ByVal oTextframe As Microsoft.Office.Interop.PowerPoint.TextFrame) As Integer

        ' Trace de début de la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "CountPar")

        Try
            Dim iCountPar As Integer
            ' Paragraphs(-1, -1) spans the whole text, so Count is the number of paragraphs
            ' PowerPoint reports.
            iCountPar = oTextframe.TextRange.Paragraphs(-1, -1).Count
            ' When the last reported paragraph still ends with vbCr, an empty paragraph is taken
            ' to follow it that Count leaves out, so one is added. If that last paragraph's text
            ' is empty, Len - 1 is -1 and Substring throws, which is rethrown as
            ' AU2x5109_CountPar_Error.
            If oTextframe.TextRange.Paragraphs(iCountPar, -1).Text.Substring(Len(oTextframe.TextRange.Paragraphs(iCountPar, -1).Text) - 1, 1) = vbCr Then
                iCountPar += 1
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CountPar", "iCountPar")
            Return iCountPar

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CountPar")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountPar du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5109_CountPar_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CountPar")
            Throw oEx
        End Try

    End Function
#End Region

End Class
