' Runs one PowerPoint exercise through the phases of the `AssignedUnitModel` lifecycle: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the environment and captures
' the user's application settings into `pioUserParameters`. Init and TestComplete later read that
' field, so PreInit must run first. Init copies the exercise file and opens it, and InitComplete
' tags the shapes on slide 3 and saves. PreTest validates the learner's file and Test grades the
' diagram on slide 3, partly by exporting the presentation as flat XML in `IsOrganigram`. Each
' phase wraps any unexpected exception in a `WindowsApplicationException` that carries its own
' error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Class AU2x5414
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers placed on the wrapped exceptions, one per phase, so a logged failure shows
    ''' which phase raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5414_PreInit_Error = 2214393
        AU2x5414_Init_Error = 2214394
        AU2x5414_InitComplete_Error = 2214395
        AU2x5414_PreTest_Error = 2214396
        AU2x5414_Test_Error = 2214397
        AU2x5414_TestComplete_Error = 2214398
        AU2x5414_IsOrganigram_Error = 2214400
    End Enum

    ''' <summary>
    ''' User settings captured in PreInit by `SaveParamApplication`. Init passes them to
    ''' `SaveParamPresentation` and `FinalTasks`, and TestComplete passes them to the two Restore
    ''' calls.
    ''' </summary>
    Private pioUserParameters As V2010.Powerpoint.AssignedUnits.Tools.UserParameters

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base `pioPaths` as the component-specific `Paths` type. The getter uses
    ''' DirectCast, so it throws if `pioPaths` holds some other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get

            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)

            pioPaths = value
        End Set
    End Property

    '/// <exception cref="T:Jalralor.Editions.Common.Exceptions.WindowsApplicationException" />
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Returns the first non-Ok state from the checks in order: unit init, application
        ' installed, no dialog box open. Only when all of them pass does it run the common tasks,
        ' save the user parameters and defer to the base class.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim ret As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ret = My.Component.PreInit.isApplicationInstalled(Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ret
            End If

            ret = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ret
            End If

            ' Runs only after every readiness check has returned Ok.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Me.Paths)

            ' `pioUserParameters` must be filled here, before Init runs; Init and TestComplete
            ' both pass it on.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException

            ' Exceptions that are already `WindowsApplicationException` are rethrown unchanged so
            ' they keep their original error number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the PreInit error number and logged before it is
            ' thrown.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5414_PreInit_Error
            Trace.TraceError("Error : " + ex2.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when no check failed, so the base class has the final say on the returned
        ' state.
        Return MyBase.PreInit()

    End Function

    '/// <exception cref="T:Jalralor.Editions.Common.Exceptions.WindowsApplicationException" />
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim SourceDestinationFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim SourceDestinationfile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oPresentationTmp As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Try
            'on copie les fichiers contenus dans le dossier source dans le dossier destination
            SourceDestinationFolder = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The source folder comes from the component paths and the destination from
            ' `Paths(Resources)`. `FileCopy` copies each entry of `FileInfosList` from one to the
            ' other.
            SourceDestinationFolder.SourceFolder = Me.Paths.SourceFilePath
            SourceDestinationFolder.DestinationFolder = Paths(Resources)

            ' Only one file pair is registered, keyed `File_SourceName_1` to
            ' `File_DestinationName_1`. The same destination name is used later to open the copy
            ' and to locate it in PreTest.
            SourceDestinationfile = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            SourceDestinationFolder.FileInfosList.Add(SourceDestinationfile)
            ' The copy must finish before Open below, which reads the file from the destination
            ' folder.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(SourceDestinationFolder, False)

            'activation de l'application
            My.Component.ApplicationManager.Application.Activate()

            'chargemnt de la presentation 1
            oPresentationTmp = My.Component.ApplicationManager.Application.Presentations.Open(
                                                        Path.GetFullPath(Path.Combine(SourceDestinationFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))),
                                                        Microsoft.Office.Core.MsoTriState.msoFalse,
                                                        Microsoft.Office.Core.MsoTriState.msoFalse,
                                                        Microsoft.Office.Core.MsoTriState.msoTrue)
            If oPresentationTmp IsNot Nothing Then
                ' Maximized only when Open returned a presentation; otherwise the window state is
                ' left alone.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the presentation is open, so its settings can be captured while it is
            ' active.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5414_Init_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ex2
        Finally
            ' Clears the local references whatever the outcome; the opened presentation stays open
            ' in the application.
            SourceDestinationFolder = Nothing
            SourceDestinationfile = Nothing
            oPresentationTmp = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function


    '/// <exception cref="T:Jalralor.Editions.Common.Exceptions.WindowsApplicationException" />
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim ret As AssignedUnit.ReadyState

        Try
            ' Works on whatever presentation is active, which is expected to be the file opened in
            ' Init.
            Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(myPresentation)

            ' Switches to normal view on slide 3, the slide that PreTest and Test later inspect.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            ' Tags the shapes of slide 3 so PreTest (`TagOk`, `ObjectDeletedOrAdded`) and Test
            ' (`CheckPresentationShape`) can find them again by tag.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

            ' Saves through the ribbon command after tagging, so the saved file carries the tags.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from `FinalTasks` is returned directly and skips the base class call.
            ret = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ret
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5414_InitComplete_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function


    '/// <exception cref="T:Jalralor.Editions.Common.Exceptions.WindowsApplicationException" />
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Filled ByRef by `GetPresentation`, then shared by the later checks; cleared in Finally.
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim ret As AssignedUnit.ReadyState

            ' Every check below short-circuits: the first non-Ok state is returned and the rest
            ' are skipped.
            ret = My.Component.PreTest.CommonTasks(Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

            ' Brings the application forward before the presentation is fetched by its full path
            ' under the personal folder and the destination file name.
            My.Component.ApplicationManager.Activate(False)

            ' Récupération de la présentation
            ret = My.Component.PreTest.GetPresentation(Resources, myPresentation, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ret
            End If

            ' On vérifie que la présentation existe et qu'elle est active
            ret = My.Component.PreTest.IsPresentationActive(Resources, myPresentation)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ret
            End If

            ' verfication du taguage
            ret = My.Component.PreTest.TagOk(Resources, myPresentation)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ret
            End If

            'verification qu'il n'y a pas plus de 5 slides

            ret = My.Component.PreTest.SlidesOk(Resources, myPresentation, 5)
            ' The limit of 5 slides is passed as a literal.
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ret
            End If

            ' Checks slide 3 for deleted or added objects, using the configured tag name and the
            ' base resource object name, with arguments True and 1.
            ret = My.Component.PreTest.ObjectDeletedOrAdded(Resources, myPresentation, 3, Resources.GetStringValue("Var_TagName"), True, 1, Resources.GetBaseStringValue("Var_ObjectName3"))
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5414_PreTest_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex2
        Finally
            myPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function


    '/// <exception cref="T:Jalralor.Editions.Common.Exceptions.WindowsApplicationException" />
    Public Overloads Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The three locals are cleared in Finally. `monShapeState` is replaced by the result of
        ' `CheckPresentationShape`.
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim monShapeState As New Tools.Tag.ShapeState
        Dim jalralorTag As New Tag

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Initialisation du retour Html
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read outside the Try, so a failure here is not wrapped with the Test error number.
        myPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' Finds the tagged shape on slide 3. Its `ShapeIndex` is used below to count the items
            ' of the group.
            monShapeState = jalralorTag.CheckPresentationShape(myPresentation, 3, Resources.GetStringValue("Var_TagName"), True)

            ' A slide whose diagram is not a hierarchy org chart fails at once with response A,
            ' without counting items.
            If Not IsOrganigram(myPresentation) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Grading by item count in the shape's group: more than 9 gives response B, exactly 9
            ' gives response C, and fewer than 9 passes. For example, 12 items gives B with score
            ' 0, and 8 items falls through to score 100. Each failure path still returns Ok,
            ' because the grade lives in `result`.
            If myPresentation.Slides(3).Shapes(monShapeState.ShapeIndex).GroupItems.Count > 9 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf myPresentation.Slides(3).Shapes(monShapeState.ShapeIndex).GroupItems.Count = 9 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only reached for an org chart whose group has fewer than 9 items.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5414_Test_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex2
        Finally
            myPresentation = Nothing
            monShapeState = Nothing
            jalralorTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '/// <exception cref="T:Jalralor.Editions.Common.Exceptions.WindowsApplicationException" />
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Dim ret As AssignedUnit.ReadyState
        Dim ret2 As AssignedUnit.ReadyState

        Try
            ' If `CommonTasks` is not Ok and its state is None, the files in the personal and
            ' template folders are still closed. A failure there is returned instead of the
            ' original state.
            ret = My.Component.TestComplete.CommonTasks(Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ret2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                    If ret2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return ret2
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ret
            End If

            ' The presentation settings are restored while the working file is still open; it is
            ' closed on the next line.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Other open files are closed before the application settings are restored and the
            ' folder files are closed.
            ret = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ret
            End If

            ' Restores the application-level settings captured in PreInit.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes whatever is still open in the personal and template folders before the final
            ' tasks run.
            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return ret
            End If

            ret = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return ret
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5414_TestComplete_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ex2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Decides whether the diagram on slide 3 is a hierarchy org chart by reading the saved XML
    ''' package instead of the object model. It follows the first diagram-layout relationship of
    ''' slide 3 to its layout part. It then returns True only if the layout's uniqueId, minus its
    ''' prefix, equals "orgChart1" and the first category type equals "hierarchy". If no
    ''' relationship or part is found, both values stay empty and the result is False.
    ''' </summary>
    Private Function IsOrganigram(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        Dim xDoc As New System.Xml.XmlDocument
        Dim nsMgr As System.Xml.XmlNamespaceManager = Nothing
        Dim navRoot As System.Xml.XPath.XPathNavigator = Nothing
        Dim itRels As System.Xml.XPath.XPathNodeIterator = Nothing
        Dim navParts As System.Xml.XPath.XPathNavigator = Nothing
        Dim rdr As System.Xml.XmlReader = Nothing
        ' The copy is written into the personal folder under a fixed name, so each call overwrites
        ' the previous export.
        Dim strXmlFile As String = Paths.FullPersonalPath(Resources) & "\PowerPoint.xml"
        Dim strUri As String = ""
        Dim uniqueId As String = ""
        Dim type As String = ""
        Dim valeurHierarchyOrgChart As Boolean = False
        Dim valeurOrgChart As Boolean = False

        TraceHelp.DebutTrace(Me.GetType().ToString(), "IsOrganigram")

        Try
            'On sauvegarde la  presentation au format xml (package)
            oPresentation.SaveCopyAs(strXmlFile, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
            'on charge le fichier xml
            xDoc.Load(strXmlFile)
            'Creation du namespage prgk
            'on cree un gestionnaire d'espace de nom
            nsMgr = New System.Xml.XmlNamespaceManager(xDoc.NameTable)
            'on copie l'espace de noms de la source XML
            nsMgr.AddNamespace("pkg", xDoc.DocumentElement.NamespaceURI)
            'on se place à la racine du document
            navRoot = xDoc.CreateNavigator
            'Récuperation du premier enfant du package qui a pour nom /ppt/slides/_rels/slide3.xml.rels
            'On passe par l'atribut name de la balise part dans xml
            '3 step
            'step 1: We create the search xpath
            'step 2: We search the node
            'step 3: We use a subtree of the founded node
            itRels = navRoot.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData", nsMgr)
            'test if the part node is found
            If itRels.MoveNext Then
                'we create the subtree of the founded node
                rdr = itRels.Current.ReadSubtree
                ' Scans the relationships of slide 3 and keeps the Target of the first one whose
                ' Type is the diagram layout relationship. A relative target such as
                ' "../diagrams/layout3.xml" becomes "/ppt/diagrams/layout3.xml", which matches the
                ' part names in the package.
                While rdr.Read
                    'we search the relationship node
                    If rdr.NodeType = System.Xml.XmlNodeType.Element AndAlso rdr.Name = "Relationship" Then
                        'we recovered the attribute Type
                        If rdr.GetAttribute("Type") = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout" Then
                            'we recovered the value of the attribute Target
                            strUri = rdr.GetAttribute("Target")
                            'we replace the ../ by /ppt/ to obtain the source link
                            strUri = strUri.Replace("../", "/ppt/")
                            ' Only the first matching layout relationship is used, even if slide 3
                            ' holds several diagrams.
                            Exit While
                        End If
                    End If
                End While
            End If
            'Recuperation du premier enfant du package qui a pour nom ppt/diagrams/layout3.xml
            '3 step
            'step 1: We create the search xpath
            'step 2: We search the node
            'step 3: We use a direct nevigation with child
            itRels = navRoot.Select("/pkg:package/pkg:part[@pkg:name='" & strUri & "']/pkg:xmlData", nsMgr)
            'test if the part node is found
            If itRels.MoveNext Then
                'direct navigation with child to obtain the uniqueId
                itRels.Current.MoveToChild(System.Xml.XPath.XPathNodeType.Element)
                'add the namespace dgm
                nsMgr.AddNamespace("dgm", itRels.Current.GetNamespace("dgm"))
                'recovered the value of the atribut uniqueID
                uniqueId = itRels.Current.GetAttribute("uniqueId", "")
                'we replace the urn:microsoft.com/office/officeart/2005/8/layout/ by  nothing to obtain the value
                uniqueId = uniqueId.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")
                'we search the catLst element
                navParts = itRels.Current.SelectSingleNode("dgm:catLst", nsMgr)
                ' Without a catLst element, or when catLst has no element child, `type` stays
                ' empty and the result is False.
                If navParts IsNot Nothing Then
                    'direct navigation with child
                    If navParts.MoveToChild(System.Xml.XPath.XPathNodeType.Element) Then 'recovered the value of the type attribute
                        ' Only the first category child is read; a "hierarchy" category that is
                        ' not first is not seen.
                        type = navParts.GetAttribute("type", "")
                    End If
                End If
            End If

            valeurHierarchyOrgChart = (type = "hierarchy")

            valeurOrgChart = (uniqueId = "orgChart1")

            TraceHelp.FinTrace(Me.GetType().ToString(), "IsOrganigram")

            ' The two flags are plain Booleans, so the non-short-circuit And gives the same result
            ' as AndAlso.
            Return (valeurHierarchyOrgChart And valeurOrgChart)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsOrganigram")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5414_IsOrganigram_Error
            Trace.TraceError("Error : " + ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsOrganigram")
            Throw ex2
        Finally
            ' The exported XML file is left on disk; only the in-memory references are cleared.
            xDoc = Nothing
            nsMgr = Nothing
            navRoot = Nothing
            itRels = Nothing
            navParts = Nothing
            rdr = Nothing

        End Try

    End Function

End Class
