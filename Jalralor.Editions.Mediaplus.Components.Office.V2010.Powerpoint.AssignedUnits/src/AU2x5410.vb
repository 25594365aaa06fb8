' Grades one PowerPoint exercise through a fixed sequence of phases: PreInit checks the
' environment and captures user settings, Init copies the exercise file into the working folder
' and opens it, InitComplete prepares slide 2 and saves, PreTest checks that the expected
' presentation and its tagged table are still there, Test scores the table, and TestComplete
' restores settings and closes files. The field pioUserParameters is the state shared across
' phases: it is filled in PreInit, applied in Init and restored in TestComplete, so the phases
' must run in that order. Test gets its verdict from AnalyseTableEffects, which saves an XML copy
' of the presentation and counts bevel settings, and then checks each cell's vertical anchor.
' Every phase traces its entry and exit, rethrows WindowsApplicationException unchanged, and wraps
' any other exception with that phase's error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Each public override is one phase called by the host through AssignedUnitModel, and each one
''' ends by returning the base implementation's state when none of its checks has returned early.
''' </summary>
Friend Class AU2x5410
    Inherits AssignedUnitModel

#Region "Constantes"

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each phase's catch block builds
    ''' around an unexpected exception, one value per phase plus one for the XML analysis.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur de pre-initialisation
        ''' </summary>
        AU2x5410_PreInit_Error = 2214360
        ''' <summary>
        ''' Erreur d'initialisation
        ''' </summary>
        AU2x5410_Init_Error = 2214361
        ''' <summary>
        ''' Erreur de fin d'initialisation
        ''' </summary>
        AU2x5410_InitComplete_Error = 2214362
        ''' <summary>
        ''' Erreur de pre-test
        ''' </summary>
        AU2x5410_PreTest_Error = 2214363
        ''' <summary>
        ''' Erreur de test
        ''' </summary>
        AU2x5410_Test_Error = 2214364
        ''' <summary>
        ''' Erreur de fin du test
        ''' </summary>
        AU2x5410_TestComplete_Error = 2214365
        ''' <summary>
        ''' Erreur AnalyseTableEffects
        ''' </summary>
        AU2x5410_AnalyseTableEffects_Error = 2214366
    End Enum

    ''' <summary>
    ''' Analyse Graph Diagram state
    ''' </summary>
    Private Enum AnalyseGraphState
        ''' <summary>
        ''' AnalyseTableEffects returns this when the slide 2 part has a graphicFrame whose
        ''' a:graphicData holds no a:tbl element.
        ''' </summary>
        NotCorrect
        ''' <summary>
        ''' Returned when the number of a:cell3D elements with prstMaterial dkEdge differs from rows
        ''' times columns of the table.
        ''' </summary>
        NoBiseauEffect
        ''' <summary>
        ''' Returned when the dkEdge count matches the cell count but the number of a:bevel elements
        ''' with prst softRound does not.
        ''' </summary>
        NotCorrectBiseauEffect
        ''' <summary>
        ''' Returned when both counts equal the cell count, and also when the slide2.xml part is not
        ''' found in the saved package, because that branch is skipped.
        ''' </summary>
        Valid
    End Enum
#End Region

#Region "Attributs"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, passed to SaveParamPresentation and FinalTasks in
    ''' Init, and given back to the two Restore calls in TestComplete; it stays Nothing if PreInit
    ''' returned before the save step.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. CType throws InvalidCastException if that
    ''' field holds an object that is not a Component.Paths. Calls written as Paths(resources) go
    ''' through the default member of Component.Paths.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Evènements"

#End Region

#Region "Constructeurs"

#End Region

#Region "Méthodes publiques"

    ''' <summary>
    ''' Pre-Initialise la classe
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Initialisations courantes
            Dim kReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(resources)
            ' Each environment check returns its non-Ok state at once, so the later steps,
            ' including capturing the user parameters, only run when every earlier check passed.
            If kReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return kReadyState

            ' Checked only after the common initialisation succeeds; a missing application ends
            ' the phase with its state.
            kReadyState = My.Component.PreInit.isApplicationInstalled(resources)
            If kReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return kReadyState
            End If

            ' A dialog box still open in the application also stops the phase here, before any
            ' parameters are captured.
            kReadyState = My.Component.PreInit.IsDialogBoxClosed(resources)
            If kReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return kReadyState
            End If

            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Paths)

            ' Captured after the common tasks so the settings saved are those in place before the
            ' exercise changes anything; TestComplete later restores this snapshot.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A plain Throw keeps the stack and avoids wrapping a WindowsApplicationException a
            ' second time.
            Throw
        Catch ex As Exception
            Dim iex As WindowsApplicationException
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the PreInit error number and logged before being thrown.
            iex = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            iex.ErrorNumber = enuExceptionNumber.AU2x5410_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", iex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw iex
        End Try
        ' Sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialise la class
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Entrée
        Dim kFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim kFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Copie du fichier
            kFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' Builds a one-file copy job from the source folder to the working folder given by
            ' Paths(resources), with both file names taken from the resource keys.
            kFolderInfos.SourceFolder = Paths.SourceFilePath
            kFolderInfos.DestinationFolder = Paths(resources)
            kFileInfos = New Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            kFolderInfos.FileInfosList.Add(kFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(kFolderInfos, False)

            ' The application window is activated before the presentation is opened in it.
            CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).Activate()

            ' The full path is built from the same destination folder and File_DestinationName_1,
            ' so the copied file is the one opened. Per the PowerPoint Presentations.Open
            ' signature the flags mean not read-only, not untitled, and with a window.
            myPresentation = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(kFolderInfos.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximised only when Open returned a presentation.
            If Not myPresentation Is Nothing Then
                CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Application
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'Common tasks
            My.Component.Init.FinalTasks(resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim iex As WindowsApplicationException
            iex = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            iex.ErrorNumber = enuExceptionNumber.AU2x5410_Init_Error
            Trace.TraceError(String.Concat("Error : ", iex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw iex
        Finally
            kFolderInfos = Nothing
            kFileInfos = Nothing
            myPresentation = Nothing
        End Try
        ' Sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialise la class avec le sujet
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Official Template
            Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation
            ' Works on the active presentation, which relies on the file opened in Init still
            ' being the active one.
            My.Component.InitComplete.CommonTasks(myPresentation)

            'active slide
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            'tag shapes
            My.Component.InitComplete.TagShapes(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, 2, False)

            '----Save file -----
            CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).CommandBars.ExecuteMso("FileSave")

            'Common tasks
            Dim kReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(resources, Paths)
            ' A non-Ok state from the final tasks is returned instead of the base InitComplete
            ' result.
            If kReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return kReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim iex As WindowsApplicationException
            iex = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            iex.ErrorNumber = enuExceptionNumber.AU2x5410_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", iex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw iex
        End Try
        ' Sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Exécute les actions avant le test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Entrée
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Others
            Dim kRetour As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(resources)
            ' The checks run from general to specific, and each one returns at the first failure,
            ' so later checks can count on the earlier ones having passed.
            If kRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return kRetour
            End If

            'Application
            My.Component.ApplicationManager.Activate(False)

            'Presentation exist / is active / Tags ok
            kRetour = My.Component.PreTest.GetPresentation(resources, myPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(resources), resources.GetStringValue("File_DestinationName_1"))))
            If kRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return kRetour
            End If

            kRetour = My.Component.PreTest.IsPresentationActive(resources, myPresentation)
            If kRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return kRetour
            End If

            ' Checks the tags set during InitComplete on the presentation found above.
            kRetour = My.Component.PreTest.TagOk(resources, myPresentation)
            If kRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return kRetour
            End If

            'Slide OK
            kRetour = My.Component.PreTest.SlidesOk(resources, myPresentation, 5)
            If kRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return kRetour
            End If

            'slide 2
            kRetour = My.Component.PreTest.ObjectDeletedOrAdded(resources, myPresentation, 2, resources.GetStringValue("Var_TagName"), True, 1, resources.GetBaseStringValue("Var_ObjectName2"))
            If kRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return kRetour
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim iex As WindowsApplicationException
            iex = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            iex.ErrorNumber = enuExceptionNumber.AU2x5410_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", iex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw iex
        Finally
            myPresentation = Nothing
        End Try
        ' Sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Effectue le test de la class
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        'Entrée
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim mytag As New Tools.Tag
        Dim mytagshapeState As Tools.Tag.ShapeState = New Tools.Tag.ShapeState
        Dim myTable As Microsoft.Office.Interop.PowerPoint.Table = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is assigned before the Try, so the caller's ByRef variable is replaced even
        ' when the analysis later throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read outside the Try, so an exception here reaches the caller unwrapped and without the
        ' Test error number.
        myPresentation = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation


        Try
            'Récupère l'index de la table à analyser
            mytagshapeState = mytag.CheckPresentationShape(myPresentation, 2, resources.GetStringValue("Var_TagName"), True)

            'Récupère la table à analyser
            myTable = CType(CType(CType(myPresentation.Slides.Item(2), Microsoft.Office.Interop.PowerPoint.Slide).Shapes.Item(mytagshapeState.ShapeIndex), Microsoft.Office.Interop.PowerPoint.Shape).Table, Microsoft.Office.Interop.PowerPoint.Table)

            'Analyse des effets sur la table
            Dim TableAnalyse As AnalyseGraphState = AnalyseTableEffects(myPresentation, myTable)

            ' A missing table and a missing dkEdge material both give response B. The phase still
            ' returns Ok because a wrong answer is a graded result, not an error.
            If TableAnalyse = AnalyseGraphState.NotCorrect Or TableAnalyse = AnalyseGraphState.NoBiseauEffect Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A correct material with the wrong bevel preset gives the separate response C.
            If TableAnalyse = AnalyseGraphState.NotCorrectBiseauEffect Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Réponse attendue :
            For Each MyRow As Microsoft.Office.Interop.PowerPoint.Row In myTable.Rows
                For Each MyCell As Microsoft.Office.Interop.PowerPoint.Cell In MyRow.Cells
                    If MyCell.Shape.TextFrame.VerticalAnchor <> MsoVerticalAnchor.msoAnchorMiddle Then
                        result.Score = 0
                        result.Message = resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next
            Next
            'Reponse
            result.Score = 100
            result.Message = resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim iex As WindowsApplicationException
            iex = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            iex.ErrorNumber = enuExceptionNumber.AU2x5410_Test_Error
            Trace.TraceError(String.Concat("Error : ", iex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw iex
        Finally
            myPresentation = Nothing
            mytag = Nothing
            mytagshapeState = Nothing
            myTable = Nothing
        End Try

        'Sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Termine le test de la class
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Entrée
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Others
            Dim kReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(resources)
            ' Any state other than Ok returns from the phase here, before parameters are restored
            ' or files closed; the None case first tries to close the files.
            If kReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'My.Component.TestComplete.CommonTasks(resources) peut retourner un ReadyState à "Ok" ou à "Reinit"
                If kReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Tentative de fermeture de tous les fichiers si l'AU a détecté l'annulation de l'utilisateur
                    Dim kCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(paths.FullPersonalPath(resources), paths.FullTemplatePath(resources), resources)
                    If kCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return kCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return kReadyState
            End If

            'Application
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Current working file
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            'Close eventual other files
            kReadyState = My.Component.TestComplete.CloseOtherFiles(resources)
            If kReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return kReadyState
            End If

            'Application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Close all files in Jalralor folders
            kReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(paths.FullPersonalPath(resources), paths.FullTemplatePath(resources), resources)
            If kReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return kReadyState
            End If

            'Common tasks
            kReadyState = My.Component.TestComplete.FinalTasks(resources, Paths)
            If kReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return kReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim iex As WindowsApplicationException
            iex = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            iex.ErrorNumber = enuExceptionNumber.AU2x5410_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", iex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw iex
        End Try
        ' Sortie
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Méthodes privées"
    ''' <summary>
    ''' Analyse les effets de biseau
    ''' </summary>
    ''' <param name="oPresentation">La presentation en  cours</param>
    ''' <param name="oTable">la table sur lequel analyser le bizeau</param>
    Private Function AnalyseTableEffects(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal oTable As Microsoft.Office.Interop.PowerPoint.Table) As AnalyseGraphState
        'Entrée
        Dim mydoc As New XmlDocument
        Dim m_nsmgr As XmlNamespaceManager = Nothing
        Dim navig As XPathNavigator = Nothing
        Dim nodes As XPathNodeIterator = Nothing
        Dim matchingNode As XPathNavigator = Nothing
        Dim reader As XmlReader = Nothing
        ' The XML copy is written into the working folder under a fixed name, so every call
        ' replaces the previous copy.
        Dim myPath As String = Paths(resources) & "\PowerPoint.xml"
        Dim cell3DsoftRound As Integer = 0
        Dim cell3DdkEdge As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "AnalyseTableEffects")
        Try

            'Sauvegarde en XML
            oPresentation.SaveCopyAs(myPath, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation)
            'Charge le document XML
            mydoc.XmlResolver = Nothing
            mydoc.Load(myPath)

            'Initialisation
            m_nsmgr = New XmlNamespaceManager(mydoc.NameTable)
            ' The pkg prefix is bound to the namespace of the root element so the XPath can
            ' address the package parts.
            m_nsmgr.AddNamespace("pkg", mydoc.DocumentElement.NamespaceURI)
            navig = mydoc.CreateNavigator()

            'Récupérer myshape (Node par @name)
            nodes = navig.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/slide2.xml']/pkg:xmlData", m_nsmgr)
            If nodes.MoveNext Then
                ' Moves to the first element child of pkg:xmlData, the slide root, whose
                ' declarations supply the p and a namespaces.
                nodes.Current.MoveToChild(XPathNodeType.Element)
                ' The prefixes are taken from the namespace declarations in scope on the slide
                ' root, so the later XPath steps match whatever URIs the file uses.
                m_nsmgr.AddNamespace("p", nodes.Current.GetNamespace("p"))
                m_nsmgr.AddNamespace("a", nodes.Current.GetNamespace("a"))
                'Récupére la shape Graph
                matchingNode = nodes.Current.SelectSingleNode("p:cSld", m_nsmgr).SelectSingleNode("p:spTree", m_nsmgr).SelectSingleNode("p:graphicFrame", m_nsmgr).SelectSingleNode("a:graphic", m_nsmgr).SelectSingleNode("a:graphicData", m_nsmgr).SelectSingleNode("a:tbl", m_nsmgr)

                If matchingNode Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects", "NotCorrect -> oTable=Nothing")
                    Return AnalyseGraphState.NotCorrect
                End If

                'Récupération du reader
                reader = matchingNode.ReadSubtree

                While reader.Read()
                    'Estimation des effets de biseau
                    If reader.Name = "a:cell3D" And reader.NodeType = System.Xml.XmlNodeType.Element Then
                        ' Counts cell 3D settings whose material preset is dkEdge, wherever they
                        ' appear inside the table.
                        If reader.GetAttribute("prstMaterial") = "dkEdge" Then
                            cell3DdkEdge = cell3DdkEdge + 1
                        End If
                    End If
                    If reader.Name = "a:bevel" And reader.NodeType = System.Xml.XmlNodeType.Element Then
                        ' Counts bevel elements with the softRound preset, independently of the
                        ' dkEdge count.
                        If reader.GetAttribute("prst") = "softRound" Then
                            cell3DsoftRound = cell3DsoftRound + 1
                        End If
                    End If
                End While
                ' Expected count of one entry per grid position; for example, 3 rows and 4 columns
                ' give 12.
                Dim nbCell As Integer = (oTable.Rows.Count * oTable.Columns.Count)

                ' The material is checked first: with 12 cells, 10 dkEdge entries give
                ' NoBiseauEffect whatever the bevel count is.
                If cell3DdkEdge <> nbCell Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects", "NoBiseauEffect")
                    Return AnalyseGraphState.NoBiseauEffect
                End If

                ' With all 12 dkEdge entries present but only 11 softRound bevels, the result is
                ' NotCorrectBiseauEffect.
                If cell3DsoftRound <> nbCell Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects", "NotCorrectBiseauEffect")
                    Return AnalyseGraphState.NotCorrectBiseauEffect
                End If

            End If

            'Sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects", "Valid")
            Return AnalyseGraphState.Valid
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects")
            Throw
        Catch ex As Exception
            Dim iex As WindowsApplicationException
            ' Unlike the phase messages, this one does not include the class name; the error
            ' number identifies the analysis step.
            iex = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'analyse du fichier XML"), ex)
            iex.ErrorNumber = enuExceptionNumber.AU2x5410_AnalyseTableEffects_Error
            Trace.TraceError(String.Concat("Error : ", iex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseTableEffects")
            Throw iex
        Finally
            mydoc = Nothing
            m_nsmgr = Nothing
            navig = Nothing
            nodes = Nothing
            matchingNode = Nothing
            reader = Nothing
        End Try
    End Function
#End Region

End Class
