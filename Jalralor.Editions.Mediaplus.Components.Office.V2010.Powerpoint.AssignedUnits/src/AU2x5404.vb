Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports PowerPointOffice = Microsoft.Office.Interop.PowerPoint
Imports OfficeCore = Microsoft.Office.Core
Imports System.Xml

''' <summary>
''' Exercise unit for a PowerPoint chart. The host calls PreInit, Init, InitComplete, PreTest,
''' Test and TestComplete in turn. Any phase that returns a state other than Ok stops before
''' calling the base implementation, and that state is handed back unchanged.
''' </summary>
Friend Class AU2x5404
    Inherits AssignedUnitModel

#Region " Constantes privées de classe "

    ''' <summary>
    ''' Définition des numéros d'erreur
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <remarks>Propres à cette AU : 2214293 à 2214299</remarks>
        AU2x5404_PreInit_Error = 2214293
        ''' <summary>
        ''' The members after the first take the next value in turn: Init_Error is 2214294 and
        ''' GetGraphInformation_Error is 2214299. That fills the reserved range exactly, so any
        ''' new member would fall outside it.
        ''' </summary>
        AU2x5404_Init_Error
        AU2x5404_InitComplete_Error
        AU2x5404_PreTest_Error
        AU2x5404_Test_Error
        AU2x5404_TestComplete_Error
        AU2x5404_GetGraphInformation_Error
    End Enum

#End Region

#Region " Variables privées de classe "

    ''' <summary>
    ''' Filled in PreInit. Init then adds the presentation settings to it, and TestComplete
    ''' reads it back to restore both. It stays Nothing if PreInit stops before its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Propriétés publiques "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Shadows the base Paths so that code in this class gets the PowerPoint Component.Paths
    ''' type. Reads and writes go to the same pioPaths field. A call made through a base-type
    ''' reference reaches the base member, not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes de gestion de l'AU "


#Region " PreInit "

    ''' <summary>
    ''' The checks run in a fixed order: unit resources, then application installed, then
    ''' dialogs closed. Only after all three pass does the shared setup run and the user's
    ''' application settings get saved. Saving comes after CommonTasks, so the snapshot is taken
    ''' once the window has been set up.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        '-------------
        ' Début Trace 
        '-------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' Ajoutez ici les tâches de la pré-initialisation

        Try
            ' This first check returns its state at once and skips the base PreInit.
            Dim rsSubState As ReadyState = My.Component.PreInit.initAU(Resources)
            If rsSubState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rsSubState
            End If

            rsSubState = My.Component.PreInit.isApplicationInstalled(Resources)
            If rsSubState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rsSubState
            End If

            ' Fermeture de toutes les boites de dialogue à l'écran
            rsSubState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rsSubState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rsSubState
            End If

            ' On fait des tâches d'initialisation (Fermeture des classeurs, redimension de la fenêtre ...etc.)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' On sauvegarde les paramétres de l'utilisateur qui seront modifiés par l'AU
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch BAExp As WindowsApplicationException
            ' A WindowsApplicationException already carries its error number, so it is
            ' rethrown untouched rather than wrapped a second time.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with this unit's PreInit number, so the host can
            ' tell which phase failed.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5404_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())

            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wae

        End Try

        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the source file into the working folder under its destination name, opens that
    ''' copy, maximizes its window and saves the presentation settings. The learner works on the
    ''' copy, never on the source file.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        '-------------
        ' Début Trace 
        '-------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fic As Base.Component.FileInfos
        Dim rep As Base.Component.FolderInfos
        Dim oPresentation As PowerPointOffice.Presentation = Nothing

        ' The working folder is Paths(Resources), and the file name comes from
        ' File_DestinationName_1. PreTest and GetGraphInformation build their paths the same
        ' way, so all three must resolve to the same folder.
        Try
            '------------------------------------------------------------------
            ' Ajoutez ici les tâches de l'initialisation de cette Assigned Unit
            '------------------------------------------------------------------

            ' On crée une instance de structure de données pour indiquer le dossier source et le dossier de destination
            rep = New Base.Component.FolderInfos

            ' Le nom du dossier.
            rep.SourceFolder = Paths.SourceFilePath
            rep.DestinationFolder = Paths(Resources)

            ' On crée une instance de structure de données pour indiquer le fichier source et le fichier de destination
            ' Permet de copier un classeur dans le dossier de destination
            fic = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' On ajoute l'instance de structure de donnée FileInfos à la collection (liste) à copier
            rep.FileInfosList.Add(fic)

            ' On copie les fichiers
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(rep, False)

            ' Permet l'affichage de l'application Office en mode normal
            My.Component.ApplicationManager.Application.Activate()

            ' Ouverture du fichier courant
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(rep.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoTrue)

            ' Affichage maximal de la fenêtre du fichier courant
            If Not oPresentation Is Nothing Then
                ' Presentations.Open is called with ReadOnly = msoFalse, Untitled = msoFalse
                ' and WithWindow = msoTrue. The copy is therefore opened writable, under its
                ' own name, with a window. That window is expected to be ActiveWindow at this
                ' point.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointOffice.PpWindowState.ppWindowMaximized

            End If

            ' On sauvegarde les paramétres du classeur que l'on va modifier
            ' Dans le cas d'un UserForm, on sauvegarde les paramétres de l'utilisateur qui seront modifiés 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' On fait des tâches finales (Mise en visibilité de l'application Office, positionnement de la fenètre de l'application Office, mise à jour de la consigne..etc.)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch BAExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5404_Init_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wae

            ' Libération coté client des objets COM
        Finally
            ' Only the local references are dropped. The presentation stays open for the
            ' learner.
            fic = Nothing
            rep = Nothing
            oPresentation = Nothing
        End Try

        ' ----------
        ' Fin Trace
        ' ----------
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Works on ActivePresentation, which is expected to be the copy Init opened. Slide 4 is
    ''' shown in normal view, and its shapes are tagged. PreTest later checks the objects on
    ''' that same slide 4.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        '-------------
        ' Début Trace 
        '-------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Activer la présentation active (en utilisant l'objet présentation dans cette méthode)
            Dim oPresentation As PowerPointOffice.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' On fait des tâches d'initialisation complète
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Positionner la slide active sur la slide 4
            My.Component.InitComplete.ActiveSlide(PowerPointOffice.PpViewType.ppViewNormal, 4, True)

            ' On affiche le nom des formes par slide
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            ' Saves right after tagging, so the file on disk holds the tags before the learner
            ' starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' On fait des tâches finales (Mise à jour de la consigne..etc.)
            Dim rs As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rs

            End If

        Catch BAExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5404_InitComplete_Error
            Trace.TraceError("Error : " + wae.ToString())

            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wae

        End Try

        ' ----------
        ' Fin Trace
        ' ----------
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "

    ''' <summary>
    ''' Each check hands back its own non-Ok state and skips the base PreTest. The presentation
    ''' is looked up by the same full path Init opened. It must then be active, tagged and hold
    ''' 5 slides, and it must still contain the object checked on slide 4 and a chart series.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        ' -------------
        ' Début Trace 
        '-------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim oPresentation As PowerPointOffice.Presentation = Nothing

        Try
            ' Ajouter ici ce que vous devez faire avant le test
            Dim rs As ReadyState = My.Component.PreTest.CommonTasks(Resources)

            ' Appel de la classe PreTest de la sub DLL pour dire qu'il faut compléter le paramètre de sortie "ReadyState"
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Permet l'affichage de l'application Office en mode normal
            My.Component.ApplicationManager.Activate(False)

            ' Récupération de la présentation ouverte
            rs = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' Appel de la classe PreTest de la sub DLL pour dire qu'il faut completer le paramètre de sortie "ReadyState"
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            ' Appel de la classe PreTest de la sub DLL pour dire qu'il faut completer le paramètre de sortie "ReadyState"
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.TagOk(Resources, oPresentation)
            ' Appel de la classe PreTest de la sub DLL pour dire qu'il faut complétée le paramètre de sortie "ReadyState"
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' On teste si la présentation comporte le nbre de slides dans la collection slides
            rs = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            ' Appel de la classe PreTest de la sub DLL pour dire qu'il faut complété le paramètre de sortie "ReadyState"
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If


            ' The tag name is read with GetStringValue, while the object name is read with
            ' GetBaseStringValue.
            rs = My.Component.PreTest.ObjectDeletedOrAdded(Resources, oPresentation, 4, Resources.GetStringValue("Var_TagName"), True, 1, Resources.GetBaseStringValue("Var_ObjectName1"))
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.SeriesGraph(Resources, oPresentation, Paths)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If

        Catch BAExp As WindowsApplicationException
            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5404_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wae

        Finally
            ' Only the local reference is dropped; the presentation stays open.
            oPresentation = Nothing
        End Try

        ' ----------
        ' Fin Trace
        ' ----------
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Grades a pass as 100 and anything else as 0. A failed check is an Ok outcome with score
    ''' 0 and the Html_Response_A message. Only exceptions reach the host as errors. result is
    ''' replaced before the Try, so any value the caller passed in is discarded.
    ''' </summary>
    Public Overrides Function Test(ByRef [result] As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim oPresentation As PowerPointOffice.Presentation = Nothing
        '-------------
        ' Début Trace 
        '-------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Resultat 
        result = New Interfaces.AssignedUnit.Result

        ' Traitement

        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' This reads ActivePresentation, not the presentation PreTest located, so that
            ' presentation must still be the active one.
            If Not GetGraphInformation(oPresentation) Then
                ' Affectation de la note, du feedback concernant
                ' resultat : erreur
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' Returns Ok even for a wrong answer, because the score and message carry the
                ' outcome.
                Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Affectation de la note, du feedback concernant
            'resultat : ok
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch BAExp As WindowsApplicationException
            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5404_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wae

        Finally
            oPresentation = Nothing
        End Try


        ' ----------
        ' Fin Trace
        ' ----------
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "
    ''' <summary>
    ''' The order of restoration matters. The presentation settings are restored while the
    ''' working file is still open, and then it is closed. Other files are closed next, then the
    ''' application settings are restored. Files in the working folders are closed last, then
    ''' FinalTasks runs.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        '-------------
        ' Début Trace 
        '-------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' On fait des tâches communes de fin de test
            Dim rs As ReadyState = My.Component.TestComplete.CommonTasks(Resources)


            '------------------------------------------------------------------------------------------------------------------------
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports Err, files in the working folders are still closed.
                ' If that close also fails, its state is returned in place of rs.
                If rs.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rs2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rs2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' ----------
                        ' Fin Trace
                        ' ----------
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rs2

                    End If
                End If
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' For any non-Ok state, the saved settings are not restored and the working
                ' file is not closed by this method.
                Return rs
            End If

            ' On remet la présentation de l'utilisateur dans son état d'origine
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' On ferme le fichier courant sauf s'il a ete ouvert avant le lancement de l'AU
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' On ferme les classeurs ouverts par l'utilisateur, sauf ceux qui sont déja ouverts avant le début de l'AU
            rs = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If


            ' On remet la configuration de l'application apres l'arret de l'AU
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' On ferme les fichiers appartenant aux dossiers JALRALOR
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            ' On fait des tâches finales (Mise à jour de la consigne..etc.)
            rs = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

        Catch BAExp As WindowsApplicationException
            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5404_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wae

        End Try

        ' ----------
        ' Fin Trace
        ' ----------
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

#Region " Méthodes privées de la classe "

    ''' <summary>
    ''' Retourne vrai si le graphique de la présentation respecte la mise en forme attendue
    ''' </summary>
    ''' <param name="oPresentation">Présentation à analyser</param>
    Private Function GetGraphInformation(ByVal oPresentation As PowerPointOffice.Presentation) As Boolean
        ' The name is fixed, so every run writes the XML copy to the same path.
        Const CONTAINER_FILE_NAME As String = "PowerPoint.xml"

        Dim oXmlDoc As New XmlDocument
        Dim oXmlNamespaceScopes As XmlNamespaceManager = Nothing
        Dim xmlNav As XPath.XPathNavigator = Nothing
        Dim rootNodes As XPath.XPathNodeIterator = Nothing
        Dim oCharts As XPath.XPathNodeIterator = Nothing
        Dim chartNode As XPath.XPathNavigator
        Dim cLegendNode As XPath.XPathNavigator
        Dim cLegendPosNode As XPath.XPathNavigator
        Dim oCatAxNode As XPath.XPathNavigator
        Dim oValAxNode As XPath.XPathNavigator
        Dim oSerAxNode As XPath.XPathNavigator
        ' The XML copy sits in Paths(Resources), next to the working copy of the presentation.
        Dim strXmlPath As String = Paths(Resources) & "\" & CONTAINER_FILE_NAME

        '-------------
        ' Début Trace 
        '-------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetGraphInformation")

        Try
            ' SaveCopyAs writes the current in-memory state, including edits the learner has
            ' not saved. The open presentation keeps its own name and format. The copy is a
            ' single-file XML package, with each part held in a pkg:part element.
            oPresentation.SaveCopyAs(strXmlPath, PowerPointOffice.PpSaveAsFileType.ppSaveAsXMLPresentation)

            ' On charge le fichier XML
            oXmlDoc.XmlResolver = Nothing
            ' XmlResolver is cleared before Load, so no external DTD or entity is fetched
            ' while parsing.
            oXmlDoc.Load(strXmlPath)

            ' On recupere les NameSpaces contenus dans le fichier XML
            oXmlNamespaceScopes = New System.Xml.XmlNamespaceManager(oXmlDoc.NameTable)
            ' XPath 1.0 needs a prefix to match namespaced elements. The root element's
            ' namespace is therefore bound to pkg, even though the file uses it as its default
            ' namespace. Only the part named /ppt/charts/chart1.xml is read, so a chart stored
            ' under another part name is not graded.
            oXmlNamespaceScopes.AddNamespace("pkg", oXmlDoc.DocumentElement.NamespaceURI)

            ' On positionne le navigateur a la racine du document XML
            xmlNav = oXmlDoc.CreateNavigator()

            ' On en déduit la partie du premier graphique
            rootNodes = xmlNav.[Select]("/pkg:package/pkg:part[@pkg:name='/ppt/charts/chart1.xml']/pkg:xmlData", oXmlNamespaceScopes)

            ' Si la partie du graphique existe....
            If rootNodes.MoveNext() Then

                ' On positionne le curseur sur le premier enfant de la partie pointée
                rootNodes.Current.MoveToChild(XPath.XPathNodeType.Element)

                ' On ajoute dans le manager le namespace de la partie pointée
                oXmlNamespaceScopes.AddNamespace("c", rootNodes.Current.GetNamespace("c"))

                ' On en déduit la collection des graphiques
                oCharts = rootNodes.Current.[Select]("c:chart", oXmlNamespaceScopes)

                ' Si au moins un element existe
                If oCharts.MoveNext() Then
                    ' MoveToChild has moved Current onto the first element inside pkg:xmlData.
                    ' The c prefix is bound to whatever namespace that element declares for c.
                    ' The chart must have a title element.
                    chartNode = oCharts.Current.SelectSingleNode("c:title", oXmlNamespaceScopes)

                    ' Titre du graph
                    If (chartNode Is Nothing) Then
                        ' ----------
                        ' Fin Trace
                        ' ----------
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:title")
                        Return False
                    End If

                    ' A title overlay element is optional. When it is present, val must be
                    ' "0", meaning the title does not overlay the plot.
                    If chartNode.SelectSingleNode("c:overlay", oXmlNamespaceScopes) IsNot Nothing Then
                        If chartNode.SelectSingleNode("c:overlay", oXmlNamespaceScopes).GetAttribute("val", "") <> "0" Then
                            ' ----------
                            ' Fin Trace
                            ' ----------
                            TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:overlay+val")
                            Return False
                        End If
                    End If


                    ' All three axes must exist. The test below joins its parts with Or, not
                    ' OrElse, so every part is evaluated. A missing catAx, valAx or serAx
                    ' therefore raises an exception, which becomes GetGraphInformation_Error
                    ' rather than a score of 0. The category and value axes must be shown,
                    ' meaning delete is absent or "0". The series axis must be hidden, meaning
                    ' delete is absent or "1". Example: 0, 0 and 1 pass; serAx delete = "0"
                    ' fails.
                    oCatAxNode = oCharts.Current.SelectSingleNode("c:plotArea/c:catAx", oXmlNamespaceScopes)
                    oValAxNode = oCharts.Current.SelectSingleNode("c:plotArea/c:valAx", oXmlNamespaceScopes)
                    oSerAxNode = oCharts.Current.SelectSingleNode("c:plotArea/c:serAx", oXmlNamespaceScopes)

                    ' Graduation abscisse, Graduation ordonnee, Fond Ajoute 
                    If Not (oCatAxNode.SelectSingleNode("c:delete", oXmlNamespaceScopes) Is Nothing OrElse oCatAxNode.SelectSingleNode("c:delete", oXmlNamespaceScopes).GetAttribute("val", "") = "0") _
                     Or Not (oValAxNode.SelectSingleNode("c:delete", oXmlNamespaceScopes) Is Nothing OrElse oValAxNode.SelectSingleNode("c:delete", oXmlNamespaceScopes).GetAttribute("val", "") = "0") _
                     Or Not (oSerAxNode.SelectSingleNode("c:delete", oXmlNamespaceScopes) Is Nothing OrElse oSerAxNode.SelectSingleNode("c:delete", oXmlNamespaceScopes).GetAttribute("val", "") = "1") Then

                        ' ----------
                        ' Fin Trace
                        ' ----------
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:delete+val")
                        Return False
                    End If


                    ' Titre abscisse : masquer Nom de l'axe 
                    If oCatAxNode.SelectSingleNode("c:title", oXmlNamespaceScopes) Is Nothing Then
                        ' ----------
                        ' Fin Trace
                        ' ----------
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:titleX")
                        ' Reached when the category axis has no title element. Only its
                        ' presence is checked, not its text.
                        Return False
                    End If

                    ' Titre ordonnee : masquer Nom de l'axe 
                    If oValAxNode.SelectSingleNode("c:title", oXmlNamespaceScopes) Is Nothing Then
                        ' ----------
                        ' Fin Trace
                        ' ----------
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:titleY")
                        ' Reached when the value axis has no title element. Only its presence
                        ' is checked, not its text.
                        Return False
                    End If

                    ' Position : droite
                    cLegendNode = oCharts.Current.SelectSingleNode("c:legend", oXmlNamespaceScopes)
                    ' The chart must have a legend element.
                    If cLegendNode Is Nothing Then
                        ' ----------
                        ' Fin Trace
                        ' ----------
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:legendPos")
                        Return False

                    Else
                        ' legendPos and the legend overlay are each optional. When present,
                        ' legendPos must be "r" and overlay must be "0". For example,
                        ' legendPos "b" fails.
                        cLegendPosNode = cLegendNode.SelectSingleNode("c:legendPos", oXmlNamespaceScopes)

                        ' Position : droite, Affichage : sans superposition
                        If Not (cLegendPosNode Is Nothing OrElse cLegendPosNode.GetAttribute("val", "") = "r") _
                         Or Not (cLegendNode.SelectSingleNode("c:overlay", oXmlNamespaceScopes) Is Nothing OrElse cLegendNode.SelectSingleNode("c:overlay", oXmlNamespaceScopes).GetAttribute("val", "") = "0") Then
                            ' ----------
                            ' Fin Trace
                            ' ----------
                            TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:overlay+val")
                            ' The trace label here is the same as the one for the chart-title
                            ' overlay failure, so a trace alone does not tell the two apart.
                            Return False
                        End If
                    End If

                    ' Traits de graduation : aucun
                    If oCatAxNode.SelectSingleNode("c:majorTickMark", oXmlNamespaceScopes) Is Nothing Then
                        ' ----------
                        ' Fin Trace
                        ' ----------
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:majorTickMark1")
                        ' Tick marks are checked on the category axis only. Its majorTickMark
                        ' element must be present.
                        Return False
                    End If

                    ' The value must be exactly "none"; any other value, such as "out", fails.
                    If oCatAxNode.SelectSingleNode("c:majorTickMark", oXmlNamespaceScopes).GetAttribute("val", "") <> "none" Then
                        ' ----------
                        ' Fin Trace
                        ' ----------
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:majorTickMark2+val")
                        Return False
                    End If

                Else
                    ' ----------
                    ' Fin Trace
                    ' ----------
                    TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> c:chart")
                    Return False
                End If ' End If c:chart

            Else
                ' ----------
                ' Fin Trace
                ' ----------
                TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "False -> pkg:xmlData")
                Return False
            End If ' End If pkg:xmlData

            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation", "True")
            ' Reached when no check above returned False.
            Return True

        Catch BAExp As WindowsApplicationException
            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation")
            Throw

        Catch ex As System.Exception
            ' Parse errors, a missing part and missing axis nodes all end here, wrapped with
            ' this method's error number.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x5404_GetGraphInformation_Error
            Trace.TraceError("Error : " & wae.ToString())
            ' ----------
            ' Fin Trace
            ' ----------
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetGraphInformation")
            Throw wae

        Finally

            ' Libération des objets
            oXmlDoc = Nothing
            ' Only references are dropped. The XmlDocument holds no file handle once Load has
            ' returned.
            oXmlNamespaceScopes = Nothing
            xmlNav = Nothing
            rootNodes = Nothing
            oCharts = Nothing
            chartNode = Nothing
            oCatAxNode = Nothing
            oValAxNode = Nothing
            oSerAxNode = Nothing
            cLegendNode = Nothing
            cLegendPosNode = Nothing

        End Try

    End Function

#End Region

End Class
