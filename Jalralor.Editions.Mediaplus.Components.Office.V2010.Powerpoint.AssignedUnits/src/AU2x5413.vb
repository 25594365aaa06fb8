' Grades a PowerPoint exercise through a series of lifecycle phases. PreInit checks the
' environment and saves the application settings. Init copies the source presentation into the
' personal folder and opens it. InitComplete tags slide 3's existing shapes and the related master
' elements, then saves. Test scores 100 only when slide 3 holds exactly one untagged SmartArt
' whose first category is hierarchy and whose layout id is orgChart1. TestComplete restores the
' saved settings and closes files. The settings object created in PreInit is reused by Init and
' TestComplete, so PreInit must run first.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.Xml
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU2x5413
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set in InitComplete from the value that TagDesignSM returns; no other method of this class
    ''' reads or changes it.
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' Created in PreInit by SaveParamApplication. Init extends it through SaveParamPresentation
    ''' and FinalTasks, and TestComplete reads it back through the two Restore calls. If PreInit has
    ''' not run, every one of those calls receives Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field, which is shared with the base class, so a path assigned
    ''' here is the one the base code sees.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs three checks in a fixed order and returns the first state that is not OK. CommonTasks
    ''' and the settings snapshot are reached only after all three checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As ReadyState
        Dim oReadyState2 As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            ' A failed initAU returns at once, before any application or dialog check.
            oReadyState = My.Component.PreInit.initAU(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If
            oReadyState2 = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState2.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState2
            End If
            oReadyState2 = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState2.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState2
            End If
            ' Runs only after the application is known to be installed and the dialog check has
            ' passed.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)
            ' This snapshot is what TestComplete's RestoreParamApplication later puts back, so it
            ' must be taken before Init changes anything.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5413_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Once every local step succeeds, the base class's state becomes the result, so a non-OK
        ' state from the base still reaches the caller.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds a copy job with one entry that maps the source name in the resources to the
    ''' destination name. It copies from the source folder into the personal folder, then opens that
    ''' copy in PowerPoint.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is the personal folder; PreTest and AnalyseSmartArt work on files in
            ' this same folder.
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file pair is queued, so exactly one file is copied.
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            My.Component.ApplicationManager.Application.Activate()

            ' The path is personal folder plus File_DestinationName_1, the same combination
            ' PreTest rebuilds; changing one without the other makes PreTest look for a different
            ' file.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The window is maximized only when Open returned a presentation object.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings go into the same object captured in PreInit, so TestComplete's
            ' RestoreParamPresentation can find them.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5413_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw ex2
        Finally
            ' The Finally clears the locals on both the normal and the exception path.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Works on the active presentation, normally the one Init opened. It tags the shapes already
    ''' on slide 3, the design and slide master, and the master layout used by slide 3. It then
    ''' saves, so the tags are stored in the file. Test relies on these tags to ignore SmartArt that
    ''' was there before.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Dim oReadyState As ReadyState
        Dim objTag As New Tools.Tag
        Dim objCommon As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            ' Receives the ActivePresentation again rather than oPresentation; both refer to the
            ' same active presentation at this point.
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)
            My.Component.InitComplete.TagShapes(oPresentation, 3, False)

            iShapeCount = objTag.TagDesignSM(oPresentation, Nothing)
            ' Looks up the master layout by the name of slide 3's custom layout. With fewer than
            ' three slides, Slides(3) throws, and the error is wrapped with the InitComplete
            ' number.
            objTag.TagSlideMasterLayout(objCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation, 1))

            ' Runs PowerPoint's built-in FileSave command so the tags just added are written to
            ' the working copy.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-OK state from FinalTasks is returned directly and skips the base InitComplete.
            oReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5413_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw ex2
        Finally
            oPresentation = Nothing
            objTag = Nothing
            objCommon = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check runs only if the previous one returned OK, and the first failure is returned
    ''' unchanged. The presentation is located by the same path Init used.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Dim oReadyState As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The path must match the one Init opened, or the lookup fails.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Passes a fixed count to SlidesOk; the check itself lives in the helper.
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Passes fixed indexes to NewShapeInMask; the check itself lives in the helper.
            oReadyState = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, oPresentation, 3, 0, 0)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5413_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw ex2
        Finally
            oPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Always replaces result with a new object and, unless an exception escapes, returns an OK
    ''' state. The grade is carried only by Score (0 or 100) and Message (one of resource keys A to
    ''' D, or HtmlWellDone).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Dim oSlide As Slide = Nothing
        Dim objCommon As New Tools.Common()
        Dim bSmartArtFind As Boolean
        Dim lSmartArtCount As Integer
        Dim objListResult As List(Of Tools.Common.GraphResult) = Nothing
        Dim bSmartArtHierarchy As Boolean = False
        Dim bSmartArtOrganigramme As Boolean = False

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' result is replaced before the try, so the caller's variable holds the new object even if
        ' grading later throws.
        result = New Interfaces.AssignedUnit.Result

        '---------------------------------------------
        ' On récupère la présentation Powerpoint

        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        '-----------------------------------------------------
        Try
            ' Recherche de la présence d'au moins 1 objet SmartArt,
            ' il doit être de catégorie Hiérarchie et de disposition Organigramme
            objListResult = objCommon.GetSmartArtCount(oPresentation, 3)
            ' For example, a list with two entries skips this branch and gets Html_Response_B
            ' below; an empty list gets Html_Response_A.
            If objListResult.Count = 0 Then

                ' Pas de réponse !
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            ' More than one SmartArt fails at once, whether or not any of them is tagged.
            If objListResult.Count > 1 Then

                ' Plusieurs réponses !
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            '--------------------------------------------------
            ' Vérification des tags des objets SmartArt
            '(si il y en a, on sait déjà que le nombre est de 1)

            For Each graphResult As Tools.Common.GraphResult In objListResult
                ' Shapes that existed were tagged in InitComplete, so a tagged single entry is
                ' treated as no answer and ends with Html_Response_A.
                If Not graphResult.IsTag Then
                    bSmartArtFind = True
                    lSmartArtCount += 1
                    Exit For
                End If
            Next

            ' Pas de réponse !
            If Not bSmartArtFind Then
                ' Same message and score as an empty list, so a pre-existing SmartArt looks
                ' exactly like no SmartArt.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            '---------------------------------------------------
            ' Analyse du fichier xml

            AnalyseSmartArt(oPresentation, bSmartArtHierarchy, bSmartArtOrganigramme)

            ' le SmartArt n'est pas de catégorie Hiérarchie
            If Not bSmartArtHierarchy Then
                ' The category is checked first, so when both checks fail the message is
                ' Html_Response_C, not D.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            ' le SmartArt n'est pas un Organigramme
            If Not bSmartArtOrganigramme Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            '-----------------------------------------------------
            ' On passe tous les tests, bravo !
            result.Score = 100
            ' Reached only when all four checks pass.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5413_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw ex2
        Finally
            oPresentation = Nothing
            oSlide = Nothing
            objCommon = Nothing
            objListResult = Nothing
        End Try

        ' The trace label "Ok" marks the passing path; each failing path above closes the trace
        ' with its response key instead.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Runs the steps in a fixed order: common tasks, restore presentation settings, close the
    ''' working file, close other files, restore application settings, close the files in the
    ''' personal and template folders, then final tasks. A non-OK state at a checked step is
    ''' returned at once, and the later steps do not run.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As ReadyState
        Dim oReadyState2 As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                ' On None the temp and template files are closed before returning; if that
                ' closing fails, its state is returned instead of the None.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReadyState2.ReadyState <> ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Application settings from PreInit are restored only after the other files were
            ' closed successfully.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes open files located in the personal and template folders. This is the same
            ' call the None path above makes.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5413_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region "Private"
    ''' <summary>
    ''' Saves a copy of the presentation as a single-file XML package, then reads it in two steps.
    ''' First it finds the diagramLayout relationship in slide 3's rels part. Then it opens the
    ''' layout part that relationship targets and reads the layout's uniqueId and its first category
    ''' type. The results come back through the two ByRef flags.
    ''' </summary>
    Private Sub AnalyseSmartArt(ByVal oPresentation As Presentation, ByRef bHierarchyOk As Boolean, ByRef bOrganigramOk As Boolean)
        Dim xmlDoc As New XmlDocument()
        Dim xmlNsMng As XmlNamespaceManager = Nothing
        Dim xn As Xml.XPath.XPathNavigator = Nothing
        Dim xi As Xml.XPath.XPathNodeIterator = Nothing
        Dim xn2 As Xml.XPath.XPathNavigator = Nothing
        Dim xr As XmlReader = Nothing
        ' The XML copy is written beside the working copy in the personal folder.
        Dim sPptXmlPath As String = Paths.FullPersonalPath(Me.Resources) & "\PowerPoint.xml"
        Dim sSmartArtPath As String = ""
        Dim sSmartArtUniqueId As String = ""
        Dim sSmartArtCategory As String = ""

        TraceHelp.DebutTrace(Me.GetType().ToString, "AnalyseSmartArt")

        Try
            ' Sauvegarde de la présentation actuelle en format XML
            oPresentation.SaveCopyAs(sPptXmlPath, PpSaveAsFileType.ppSaveAsXMLPresentation, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)

            ' Chargement du contenu du fichier XML dans un objet XmlDocument
            xmlDoc.Load(sPptXmlPath)

            ' Ajout de l'espace de nommage par défaut à la liste
            xmlNsMng = New XmlNamespaceManager(xmlDoc.NameTable)
            ' XPath 1.0 cannot match elements in a default namespace without a prefix, so "pkg" is
            ' bound to the root element's namespace for the queries below.
            xmlNsMng.AddNamespace("pkg", xmlDoc.DocumentElement.NamespaceURI)

            ' Création d'un navigateur à l'aide du document XmlDocument
            xn = xmlDoc.CreateNavigator()


            'Rechercher le node du diaporama 3
            xi = xn.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData", xmlNsMng)
            ' Only the first matching part is read; within it, the first diagramLayout
            ' relationship ends the loop.
            If xi.MoveNext Then

                ' Récupération du noeud pkg:part comme XmlReader
                xr = xi.Current.ReadSubtree()

                ' Lecture de l'objet XmlReader lié à ce noeud
                While xr.Read

                    ' S'il s'agit d'un noeud de type Element, et que ce noeud est une relation
                    If xr.NodeType = XmlNodeType.Element AndAlso xr.Name = "Relationship" _
                        AndAlso xr.GetAttribute("Type") = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout" Then

                        ' Récupération du chemin vers le SmartArt
                        sSmartArtPath = xr.GetAttribute("Target")
                        ' Turns the relative Target into a package part name. For example,
                        ' "../diagrams/layout1.xml" becomes "/ppt/diagrams/layout1.xml", which the
                        ' next query matches against pkg:name.
                        sSmartArtPath = sSmartArtPath.Replace("../", "/ppt/")

                        ' Forcer la sortie de la boucle (on a trouvé ce qui nous intéressait)
                        Exit While
                    End If
                End While
            End If

            ' Selects the xmlData of the layout part whose name was just built.
            xi = xn.Select(String.Concat("/pkg:package/pkg:part[@pkg:name='", sSmartArtPath, "']/pkg:xmlData"), xmlNsMng)

            If xi.MoveNext Then
                ' Déplace le curseur dans le fichier XML sur le 1er noeud enfant
                xi.Current.MoveToChild(XPath.XPathNodeType.Element)

                ' Ajout de l'espace de nommage pour le SmartArt
                xmlNsMng.AddNamespace("dgm", xi.Current.GetNamespace("dgm"))

                ' Récupération du 'Unique Id' du SmartArt
                sSmartArtUniqueId = xi.Current.GetAttribute("uniqueId", "")
                ' For example, "urn:microsoft.com/office/officeart/2005/8/layout/orgChart1"
                ' becomes "orgChart1", the value compared at the end.
                sSmartArtUniqueId = sSmartArtUniqueId.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")

                ' Récupération du bloc de catégories
                xn2 = xi.Current.SelectSingleNode("dgm:catLst", xmlNsMng)

                If Not xn2 Is Nothing Then
                    ' Déplacement sur le 1er noeud enfant de la liste des catégories
                    If xn2.MoveToChild(XPath.XPathNodeType.Element) Then

                        ' Récupération de la valeur de l'attribut 'Type' de la catégorie
                        sSmartArtCategory = xn2.GetAttribute("type", "")
                    End If
                End If
            End If

            ' If a lookup found nothing, its variable keeps its initial value, which matches
            ' neither literal, so the flag is False.
            bHierarchyOk = (sSmartArtCategory = "hierarchy")
            bOrganigramOk = (sSmartArtUniqueId = "orgChart1")

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "AnalyseSmartArt")
            Throw
        Catch ex As System.Exception
            Dim ex2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5413_AnalyseSmartArt_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "AnalyseSmartArt")
            Throw ex2
        Finally
            ' The locals are cleared on every path; the XML file stays on disk.
            xmlDoc = Nothing
            xmlNsMng = Nothing
            xn = Nothing
            xi = Nothing
            xn2 = Nothing
            xr = Nothing

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Each phase, plus AnalyseSmartArt, has its own number, set as ErrorNumber only when an
    ''' exception that is not already a WindowsApplicationException is wrapped.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5413_PreInit_Error = 2214386
        AU2x5413_Init_Error = 2214387
        AU2x5413_InitComplete_Error = 2214388
        AU2x5413_PreTest_Error = 2214389
        AU2x5413_Test_Error = 2214390
        AU2x5413_TestComplete_Error = 2214391
        AU2x5413_AnalyseSmartArt_Error = 2214392
    End Enum

End Class
