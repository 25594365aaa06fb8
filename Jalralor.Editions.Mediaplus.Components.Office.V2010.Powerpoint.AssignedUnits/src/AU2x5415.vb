' Runs one PowerPoint exercise through the host's phase methods. PreInit checks the environment
' and captures user settings. Init copies the exercise file into a working folder and opens it.
' InitComplete shows and tags slide 3 and saves it. PreTest validates the open presentation, Test
' grades the SmartArt on slide 3, and TestComplete restores settings and closes files. Grading
' saves an XML copy of the presentation and reads the diagram's layout, color and quick-style
' parts from it. The user parameters captured in PreInit are shared with Init and TestComplete, so
' PreInit has to run first.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.Windows.Forms

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Imports PPT = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Each phase override handles errors the same way. A WindowsApplicationException is rethrown
''' unchanged after the trace is closed. Any other exception is logged and wrapped in a
''' WindowsApplicationException that carries that phase's own enuExceptionNumber value.
''' </summary>
Friend Class AU2x5415
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete hands it to the two restore calls. It stays Nothing if PreInit
    ''' returned early or threw before the assignment.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths. The CType cast throws an InvalidCastException if
    ''' the stored object is not a Powerpoint.Component.Paths.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Methodes"

    ''' <summary>
    ''' Pré initialisation : 
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim oReturn As ReadyState

            'Initialisation automatique des ressources
            oReturn = My.Component.PreInit.initAU(Resources)
            ' A check that returns a non-Ok state is handed back to the caller unchanged, and none
            ' of the later steps run.
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oReturn

            'Vérification que l'application est installée.
            oReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            'Dans le cas ou l'apprenant quitte en mode "Ne pas sauvegarder".
            oReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            'Tache Commune du Pre init
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Application settings are captured only after every check has passed and the common
            ' tasks have run.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oExcept As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oExcept As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5415_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reaching here means every check returned Ok, so the phase result comes from the base
        ' class.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Initialisation de la classe : 
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oActivePresentation As PPT.Presentation = Nothing
        Try

            ' Describes a single copy: File_SourceName_1 in Paths.SourceFilePath is copied as
            ' File_DestinationName_1 into the folder given by Paths(Resources). That copy, not the
            ' source, is what gets opened below.
            Dim oFolderInfos As New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            Dim oFileInfos As New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            FileSystem.FileCopy(oFolderInfos, False)

            'Activation de l'application
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du Fichier PowerPoint
            oActivePresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
                                System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                                 Microsoft.Office.Core.MsoTriState.msoFalse, _
                                 Microsoft.Office.Core.MsoTriState.msoFalse, _
                                 Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The maximize step is skipped when Open returned no presentation.
            If oActivePresentation IsNot Nothing Then
                'Maximize the main window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramètres
            Call My.Component.Init.SaveParamPresentation(pioUserParameters)

            Call My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch oExcept As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExcept As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5415_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Only the local reference is dropped; the presentation stays open in PowerPoint for
            ' the learner.
            If oActivePresentation IsNot Nothing Then oActivePresentation = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Tache de finalisation de l'initialisation
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


            ' Read from the application again, because Init released its own reference in its
            ' Finally block.
            Dim ActivePresentation As PPT.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            'Initialisation automatique des ressources
            Call My.Component.InitComplete.CommonTasks(ActivePresentation)

            ' Switches to normal view on slide 3. This is the slide that is tagged next, checked
            ' in PreTest and graded in Test.
            Call My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 3, True)

            'Positionnement des tags
            Call My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

            ' Runs PowerPoint's built-in FileSave command, so the tagged presentation is written
            ' to the working copy before FinalTasks runs.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim oReturn As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReturn
            End If

        Catch oExcept As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExcept As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5415_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Préparation du Test
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        ' Built up front, but filled and returned only when the SmartArt has no nodes.
        Dim oActivePresentation As PPT.Presentation = Nothing

        Dim oMessageBoxContentCreateSmartArt As New MessageBoxContent
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim oReturn As ReadyState

            'Initialisation automatique des ressources
            oReturn = My.Component.PreTest.CommonTasks(Resources)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Activate the main Application window.
            My.Component.ApplicationManager.Activate(False)

            ' Looks up the working copy by the same full path Init opened. The checks that follow
            ' run in order on oActivePresentation, and the first non-Ok state ends PreTest.
            oReturn = My.Component.PreTest.GetPresentation(Resources, oActivePresentation, System.IO.Path.GetFullPath( _
                                                    System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.IsPresentationActive(Resources, oActivePresentation)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.TagOk(Resources, oActivePresentation)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.SlidesOk(Resources, oActivePresentation, 5)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.ObjectDeletedOrAdded(Resources, oActivePresentation, 3, Resources.GetStringValue("Var_TagName"), True, 1, Resources.GetBaseStringValue("Var_ObjectName3"))
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If


            ' A first shape on slide 3 whose SmartArt has no nodes is not passed to Test. Instead
            ' the learner gets a warning, and ShowDialogAndStartAgain asks the host to show it and
            ' start over.
            If DirectCast(oActivePresentation, PPT._Presentation).Slides(3).Shapes(1).SmartArt.Nodes.Count = 0 Then

                ' Définition du message à l'utilisateur
                With oMessageBoxContentCreateSmartArt
                    .Message = Resources.GetStringValue("General_Message_D")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                'Trace
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest", "ShowDialogAndStartAgain")

                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContentCreateSmartArt)

            End If

        Catch oExcept As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExcept As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExcept)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5415_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Only the local reference is cleared; the presentation itself is left open.
            oActivePresentation = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Holds the outcome of the three SmartArt checks. A default value has every flag False, while
    ''' New(True) sets all three to True so that StyleSmartArtOk only has to clear the ones that
    ''' fail.
    ''' </summary>
    Private Structure StyleSmartArtValid
        Public TypeDiagramOk As Boolean
        Public ColorOk As Boolean
        Public StyleOk As Boolean

        Sub New(ByVal InitTrue As Boolean)
            If InitTrue = True Then
                TypeDiagramOk = True
                ColorOk = True
                StyleOk = True
            End If

        End Sub
    End Structure

    ''' <summary>
    ''' Test de la classe : 
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim oActivePresentation As PPT.Presentation = Nothing
        Dim oShapeState As Tag.ShapeState
        Dim oStyleSmartArt As StyleSmartArtValid

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Replaced before grading starts, so the caller sees a fresh Result even when grading
        ' throws.
        result = New Result
        oActivePresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try

            'Vérification du smartArt
            oStyleSmartArt = StyleSmartArtOk(oActivePresentation)

            ' The flags are checked in a fixed order, and only the first failure is reported, with
            ' score 0 and an Ok state. For example, a correct layout with wrong colors yields
            ' Html_Response_B even if the quick style is also wrong. The grade travels in result,
            ' not in the ReadyState.
            If oStyleSmartArt.TypeDiagramOk = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If oStyleSmartArt.ColorOk = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If oStyleSmartArt.StyleOk = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when all three flags are True.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oExcept As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oExcept As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oExcept)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5415_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)

            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            If Not oActivePresentation Is Nothing Then oActivePresentation = Nothing
            oShapeState = Nothing
            oStyleSmartArt = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tache de finalisation du test
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' A non-Ok state from CommonTasks skips the normal teardown. Only when that state is
            ' None are the files in the working and template folders closed first, and then the
            ' CommonTasks state is returned.
            Dim oReturn As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oReturn.ReadyState = ReadyState.EnuReadyState.None Then

                    oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReturn
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'Restauration des paramètres
            Call My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' By this point presentation settings have been restored and the working file closed.
            ' Application settings are restored only after other files close with Ok. The
            ' folder-wide close and FinalTasks come last.
            oReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'Restauration des paramètres de l'application
            Call My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            oReturn = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

        Catch oExcept As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExcept As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExcept)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5415_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Saves a flat-XML copy of the presentation, then follows slide 3's relationship part to the
    ''' diagram layout, colors and quick-style parts. From each part it reads the uniqueId, with its
    ''' URN prefix stripped, and the type of the first category in catLst. A flag stays True only
    ''' when both values match: hierarchy and orgChart1 for the layout, accent1 and accent1_5 for
    ''' colors, 3D and 3d1 for the quick style.
    ''' </summary>
    Private Function StyleSmartArtOk(ByVal oPresentation As PPT.Presentation) As StyleSmartArtValid
        Dim oXMLPresentation As New Xml.XmlDocument
        Dim m_nsmgr As Xml.XmlNamespaceManager = Nothing
        Dim xNavigator As System.Xml.XPath.XPathNavigator = Nothing
        Dim iteratorStd As System.Xml.XPath.XPathNodeIterator = Nothing
        Dim oTempNode As System.Xml.XPath.XPathNavigator = Nothing
        Dim nodeRd As Xml.XmlReader = Nothing
        Dim oReturn As New StyleSmartArtValid(True)

        ' The XML copy is written into the same folder as the working presentation.
        Dim strXmlFilePath As String = Paths(Resources) & "\PowerPoint.xml"
        Dim strDiagramLayoutPartName As String = ""
        Dim strDiagramColorsPartName As String = ""
        Dim strDiagramQuickStylePartName As String = ""

        Dim strLayoutType As String = ""
        Dim strColorsType As String = ""
        Dim strQuickStyleType As String = ""

        Dim strLayoutId As String = ""
        Dim strColorsId As String = ""
        Dim strQuickStyleId As String = ""

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "StyleSmartArtOk")

        Try
            ' SaveCopyAs writes the copy without changing the open presentation's file name, so
            ' the learner keeps working on the original working copy.
            oPresentation.SaveCopyAs(strXmlFilePath, PPT.PpSaveAsFileType.ppSaveAsXMLPresentation)

            ' With no resolver set, Load does not fetch external resources referenced by the
            ' document.
            oXMLPresentation.XmlResolver = Nothing
            oXMLPresentation.Load(strXmlFilePath)
            m_nsmgr = New Xml.XmlNamespaceManager(oXMLPresentation.NameTable)
            ' The package root's namespace is registered as pkg so that the XPath queries can
            ' address pkg:part elements by their pkg:name attribute.
            m_nsmgr.AddNamespace("pkg", oXMLPresentation.DocumentElement.NamespaceURI)
            xNavigator = oXMLPresentation.CreateNavigator()

            'check diagramm
            iteratorStd = xNavigator.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData", m_nsmgr)
            ' Only slide 3's relationships are read, so the graded diagram is the one linked from
            ' that slide. Each Relationship's Type decides which part name to keep, and a later
            ' relationship of the same type overwrites an earlier one.
            If iteratorStd.MoveNext() Then
                nodeRd = iteratorStd.Current.ReadSubtree
                While nodeRd.Read
                    If nodeRd.NodeType = Xml.XmlNodeType.Element Then
                        If nodeRd.Name = "Relationship" Then
                            Select Case nodeRd.GetAttribute("Type")
                                Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout"
                                    ' Targets are relative to the slides folder, so replacing
                                    ' "../" turns them into package part names. For example,
                                    ' "../diagrams/layout1.xml" becomes
                                    ' "/ppt/diagrams/layout1.xml".
                                    strDiagramLayoutPartName = nodeRd.GetAttribute("Target").Replace("../", "/ppt/")
                                Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramColors"
                                    strDiagramColorsPartName = nodeRd.GetAttribute("Target").Replace("../", "/ppt/")
                                Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramQuickStyle"
                                    strDiagramQuickStylePartName = nodeRd.GetAttribute("Target").Replace("../", "/ppt/")
                            End Select
                        End If
                    End If
                End While
            End If

            'Check Layout Id
            iteratorStd = xNavigator.Select("/pkg:package/pkg:part[@pkg:name='" & strDiagramLayoutPartName & "']/pkg:xmlData", m_nsmgr)
            ' If no layout part name was found, this query matches nothing. The id and type then
            ' keep their initial values, so the layout flag fails below.
            If iteratorStd.MoveNext() Then
                ' Moves the navigator onto the part's root element, where uniqueId and the dgm
                ' namespace declaration are read.
                iteratorStd.Current.MoveToChild(Xml.XPath.XPathNodeType.Element)
                ' The dgm prefix is bound to whatever namespace the root element declares for it,
                ' so that dgm:catLst resolves in the same namespace as the part.
                m_nsmgr.AddNamespace("dgm", iteratorStd.Current.GetNamespace("dgm"))
                strLayoutId = iteratorStd.Current.GetAttribute("uniqueId", "")
                ' For example, "urn:microsoft.com/office/officeart/2005/8/layout/orgChart1"
                ' becomes "orgChart1", which is the value compared at the end.
                strLayoutId = strLayoutId.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")

                ' Only the first element child of catLst is read; any further categories are
                ' ignored.
                oTempNode = iteratorStd.Current.SelectSingleNode("dgm:catLst", m_nsmgr)
                If Not oTempNode Is Nothing Then
                    If oTempNode.MoveToChild(Xml.XPath.XPathNodeType.Element) Then
                        strLayoutType = oTempNode.GetAttribute("type", "")
                    End If
                End If
            End If

            'check Colors
            iteratorStd = xNavigator.Select("/pkg:package/pkg:part[@pkg:name='" & strDiagramColorsPartName & "']/pkg:xmlData", m_nsmgr)
            If iteratorStd.MoveNext() Then
                iteratorStd.Current.MoveToChild(Xml.XPath.XPathNodeType.Element)
                ' Added only if the layout block did not already register dgm.
                If Not m_nsmgr.HasNamespace("dgm") Then m_nsmgr.AddNamespace("dgm", iteratorStd.Current.GetNamespace("dgm"))
                strColorsId = iteratorStd.Current.GetAttribute("uniqueId", "")
                strColorsId = strColorsId.Replace("urn:microsoft.com/office/officeart/2005/8/colors/", "")

                oTempNode = iteratorStd.Current.SelectSingleNode("dgm:catLst", m_nsmgr)
                If Not oTempNode Is Nothing Then
                    If oTempNode.MoveToChild(Xml.XPath.XPathNodeType.Element) Then
                        strColorsType = oTempNode.GetAttribute("type", "")
                    End If
                End If
            End If

            'check Quick Style
            iteratorStd = xNavigator.Select("/pkg:package/pkg:part[@pkg:name='" & strDiagramQuickStylePartName & "']/pkg:xmlData", m_nsmgr)
            If iteratorStd.MoveNext() Then
                iteratorStd.Current.MoveToChild(Xml.XPath.XPathNodeType.Element)

                ' The same guard as for colors, so dgm is registered at most once, whichever part
                ' is found first.
                If Not m_nsmgr.HasNamespace("dgm") Then m_nsmgr.AddNamespace("dgm", iteratorStd.Current.GetNamespace("dgm"))
                strQuickStyleId = iteratorStd.Current.GetAttribute("uniqueId", "")
                strQuickStyleId = strQuickStyleId.Replace("urn:microsoft.com/office/officeart/2005/8/quickstyle/", "")

                oTempNode = iteratorStd.Current.SelectSingleNode("dgm:catLst", m_nsmgr)
                If Not oTempNode Is Nothing Then
                    If oTempNode.MoveToChild(Xml.XPath.XPathNodeType.Element) Then
                        strQuickStyleType = oTempNode.GetAttribute("type", "")
                    End If
                End If
            End If

            ' Each flag needs both the category type and the id to match, and a mismatch in either
            ' clears it. For example, a layout of type hierarchy whose id is not orgChart1 still
            ' fails.
            If (Not (strLayoutType = "hierarchy") Or Not (strLayoutId = "orgChart1")) Then oReturn.TypeDiagramOk = False
            If (Not (strColorsType = "accent1") Or Not (strColorsId = "accent1_5")) Then oReturn.ColorOk = False
            If (Not (strQuickStyleType = "3D") Or Not (strQuickStyleId = "3d1")) Then oReturn.StyleOk = False

            Call TraceHelp.FinTrace(Me.GetType.ToString, "StyleSmartArtOk", "oReturn")
            Return oReturn

        Catch oExcept As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "StyleSmartArtOk")
            Throw
        Catch oExcept As Exception
            ' Errors from SaveCopyAs and from XML parsing are both wrapped here with the
            ' StyleSmartArtOk number. Test then rethrows them unchanged because they are already
            ' WindowsApplicationException instances.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", oExcept)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5415_StyleSmartArtOk_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "StyleSmartArtOk")
            Throw oEx
        Finally
            oXMLPresentation = Nothing
            m_nsmgr = Nothing
            xNavigator = Nothing
            iteratorStd = Nothing
            oTempNode = Nothing
            nodeRd = Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Each value is stored in WindowsApplicationException.ErrorNumber by the method named in it,
    ''' so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5415_PreInit_Error = 2214408
        AU2x5415_Init_Error = 2214409
        AU2x5415_InitComplete_Error = 2214410
        AU2x5415_PreTest_Error = 2214411
        AU2x5415_Test_Error = 2214412
        AU2x5415_TestComplete_Error = 2214413
        AU2x5415_StyleSmartArtOk_Error = 2214415
    End Enum
End Class
