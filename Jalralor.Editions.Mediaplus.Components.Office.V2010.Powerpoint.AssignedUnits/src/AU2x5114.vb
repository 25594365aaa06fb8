' Runs one PowerPoint exercise through the assigned-unit lifecycle. PreInit checks the environment
' and saves the application settings, and Init copies the exercise file into the destination
' folder and opens it. InitComplete tags shapes and records a paragraph count, PreTest validates
' the user's presentation, Test scores the text on slide 2, and TestComplete restores settings,
' closes files and cleans the custom dictionaries. The phases share three fields, so they rely on
' this order: pioUserParameters is filled in PreInit and restored in TestComplete, iCountPar is
' set in InitComplete and checked in PreTest, and oReturn2 is set by PreTest's tag check and
' cleared in TestComplete. Each phase returns the first non-Ok ReadyState it meets and otherwise
' returns the base result. A WindowsApplicationException passes through unchanged, while any other
' exception is wrapped with a phase-specific error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x5114
    Inherits AssignedUnitModel

#Region " Déclaration des variables "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init and to both Restore methods in TestComplete.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Tag check result that PreTest gets from TagShapeOk; its ShapeIndex tells the paragraph check
    ''' which shape on slide 2 to count. TestComplete resets it to Nothing on every exit.
    ''' </summary>
    Private oReturn2 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Paragraph count of shape 2 on slide 2, read in InitComplete after tagging and used by
    ''' PreTest as the expected count; it stays 0 if InitComplete has not run.
    ''' </summary>
    Private iCountPar As Integer = 0
#End Region

#Region " Déclaration des événements "
#End Region

#Region " Déclaration des objets "
#End Region

#Region " Déclaration des structures "
#End Region

#Region " Déclaration des propriétés "
    Public Overrides ReadOnly Property Guid As System.Guid

    ''' <summary>
    ''' Wraps pioPaths. Besides its members it is also indexed by Resources, as Paths(Resources), to
    ''' give the destination folder where the working copy lives; Init, PreTest and TestComplete all
    ''' build paths from it.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Déclaration des méthodes "
    'Propriétés de la méthode :
    'Type retour : Result ReadyState
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim FuncReturnReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ''''''''' PHASE 1 : PreInit '''''''''''''''
            FuncReturnReadyState = My.Component.PreInit.initAU(Resources)
            ' The checks run in order and return the first failing state unchanged, so CommonTasks
            ' and the settings save below only run once all three pass.
            If FuncReturnReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return FuncReturnReadyState

            FuncReturnReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If FuncReturnReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return FuncReturnReadyState 'Arret PreInit
            End If

            ' Vérification de la fermeture de la boite de dialogue Microsoft Office
            FuncReturnReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If FuncReturnReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return FuncReturnReadyState 'Arret PreInit
            End If


            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            ' Takes a snapshot of the application settings before the exercise changes anything,
            ' so TestComplete can write them back.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5114_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")

            Throw oEx
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when no check returned early and nothing threw; the base class gives the
        ' final ready state.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' Source and destination file names come from resources. The destination name is
            ' reused below and in PreTest to rebuild the full path, so both must read the same
            ' key.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)


            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ''''''''' PHASE 2 : Init '''''''''''''''

            My.Component.ApplicationManager.Application.Activate()


            ' Opens the copy, not the source, with ReadOnly set to msoFalse so the user can edit
            ' and save it. GetFullPath normalises the combined path the same way PreTest does when
            ' it looks the file up.
            oPres = _
                 My.Component.ApplicationManager.Application.Presentations.Open( _
               System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
               Microsoft.Office.Core.MsoTriState.msoFalse)


            ' The window is maximised only when Open returned a presentation.
            If oPres IsNot Nothing Then _
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized


            ' Presentation settings are saved once the file is open, into the same
            ' pioUserParameters object filled in PreInit.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Tache finale
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5114_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "Init")

            Throw oEx
        Finally
            ' Only local references are dropped; the presentation stays open in PowerPoint for the
            ' later phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPres = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Activation de la presentation
            Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPres)

            ' Tagging runs before the FileSave command below, so the file saved on disk carries
            ' the tags that PreTest checks with TagOk and TagShapeOk.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal

            ' Shape 2 on slide 2 is read by index, so the file needs at least two slides and at
            ' least two shapes on slide 2, with a text frame on shape 2. Otherwise the call throws
            ' and is wrapped as InitComplete_Error.
            iCountPar = My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs.Count


            ' Sauvegarder les modifs
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Tache finale
            Dim FuncReturnReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' FinalTasks runs after the save, and its state is returned directly when it is not
            ' Ok.
            If FuncReturnReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return FuncReturnReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5114_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ocPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ''''''''' PHASE 1 : PreTest '''''''''''''''
            Dim TestReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Vérification de la présence des dossiers jalralor, stagiaire, demandé par le procedure
            TestReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its own failing state at once. The first line of each pair writes
            ' the end trace and the second returns, so the later checks do not run.
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then FinTrace(Me.GetType.ToString, "PreTest")
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestReadyState

            My.Component.ApplicationManager.Activate(False)

            ' Receupere la présentation correspondant au stagiaire
            TestReadyState = My.Component.PreTest.GetPresentation(Resources, ocPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation fills ocPresentation from the same destination path Init opened, and
            ' every later check works on that object.
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then FinTrace(Me.GetType.ToString, "PreTest")
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestReadyState

            ' Verification de la présentation active
            TestReadyState = My.Component.PreTest.IsPresentationActive(Resources, ocPresentation)
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then FinTrace(Me.GetType.ToString, "PreTest")
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestReadyState

            ' Verification du tag 
            TestReadyState = My.Component.PreTest.TagOk(Resources, ocPresentation)
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then FinTrace(Me.GetType.ToString, "PreTest")
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestReadyState

            ' Verification du nombre de slides 
            TestReadyState = My.Component.PreTest.SlidesOk(Resources, ocPresentation, 5)
            ' SlidesOk receives 5 as the slide count to check against.
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then FinTrace(Me.GetType.ToString, "PreTest")
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestReadyState

            ' Vérfication des shapes taggués 
            TestReadyState = My.Component.PreTest.TagShapeOk(Resources, ocPresentation, 2, "JALRALOR2", oReturn2, False)
            ' TagShapeOk fills oReturn2 for slide 2 and the tag JALRALOR2. The paragraph check
            ' below reads oReturn2.ShapeIndex, so this check must stay before it.
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then FinTrace(Me.GetType.ToString, "PreTest")
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestReadyState

            ' Vérification du nombre de paragraphes 
            TestReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, ocPresentation, 2, oReturn2.ShapeIndex, iCountPar)
            ' Compares the paragraphs of the tagged shape with the baseline from InitComplete.
            ' Example: if shape 2 had 4 paragraphs when InitComplete ran, 4 is the expected value
            ' passed here.
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then FinTrace(Me.GetType.ToString, "PreTest")
            If TestReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return TestReadyState


        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5114_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Only the local reference is released; Test reads ActivePresentation again on its
            ' own.
            ocPresentation = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oComm As New Tools.Common
        Dim ocPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim GoodCount1 As Integer
        Dim GoodCount2 As Integer
        Dim WrongCount1 As Integer
        Dim WrongCount2 As Integer

        DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced with a new object before any check, so no earlier score or message is
        ' carried over.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This is read outside the Try, from ActivePresentation rather than from the object
        ' PreTest found, so the user's file has to be the active one.
        ocPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ''''''''' PHASE 1 : Test '''''''''''''''
            For i As Integer = 1 To ocPresentation.Slides(2).Shapes.Count
                ' Only shapes with a text frame are searched. Counts add up across all such shapes
                ' on slide 2, using the TextFrame2 range with single-word matching (False).
                If ocPresentation.Slides(2).Shapes(i).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then

                    WrongCount1 += oComm.FindText(ocPresentation.Slides(2).Shapes(i).TextFrame2.TextRange, Resources.GetStringValue("Var_WrongWord1"), False)
                    WrongCount2 += oComm.FindText(ocPresentation.Slides(2).Shapes(i).TextFrame2.TextRange, Resources.GetStringValue("Var_WrongWord2"), False)
                    GoodCount1 += oComm.FindText(ocPresentation.Slides(2).Shapes(i).TextFrame2.TextRange, Resources.GetStringValue("Var_CorrectWord1"), False)
                    GoodCount2 += oComm.FindText(ocPresentation.Slides(2).Shapes(i).TextFrame2.TextRange, Resources.GetStringValue("Var_CorrectWord2"), False)
                End If
            Next

            ' Wrong words win: any occurrence of either wrong word scores 0 with response A, even
            ' when both correct words are present. The correct words are checked only when neither
            ' wrong word appears, and a missing correct word scores 0 with response B. Example:
            ' Wrong1=0, Wrong2=0, Good1=3, Good2=0 gives B; Good1=1, Good2=1 gives 100.
            If WrongCount1 > 0 Or WrongCount2 > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Every outcome returns Ok, and the grade is carried only by result.Score and
                ' result.Message.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf GoodCount1 = 0 Or GoodCount2 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5114_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            ocPresentation = Nothing
            oComm = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim FuncReturnReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ''''''''' PHASE 1 : TestComplete '''''''''''''''

            ' Vérification de la présence des dossiers jalralor, stagiaire, demandé par le procedure
            FuncReturnReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok state from CommonTasks ends the phase. When that state is None, the files
            ' opened from the destination and template folders are closed first; if that close
            ' fails, its state is returned instead of None.
            If FuncReturnReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If FuncReturnReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim retfunc As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If retfunc.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Erreur fatale
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retfunc
                    End If

                End If

                FinTrace(Me.GetType.ToString, "TestComplete")
                Return FuncReturnReadyState
            End If


            ' Restaure les paramètres utilisateurs de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Fermeture des fichiers
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            ' Fermer l'ensemble des fichiers autres que celui dans work
            FuncReturnReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' This runs after the presentation settings are restored and working file 1 is closed.
            ' A failure here returns before the application settings are restored and before the
            ' dictionaries are cleaned.
            If FuncReturnReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return FuncReturnReadyState
            End If


            ' Restaure les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' On ferme tous les fichiers power point ouvert par les dossiers jalralor
            FuncReturnReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The same close as on the None path above, this time after the application settings
            ' are restored. A failure skips dictionary cleanup and FinalTasks.
            If FuncReturnReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Erreur fatale
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return FuncReturnReadyState
            End If


            ' On restaure les Dictionnaires
            RestoreDictionnaries()


            ' Tache finale
            FuncReturnReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' Dictionary cleanup has already run when FinalTasks is reached. Its errors arrive as
            ' WindowsApplicationException, so the first Catch rethrows them without the
            ' TestComplete error number.
            If FuncReturnReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return FuncReturnReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5114_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        Finally
            ' Runs on every exit, including early returns and exceptions.
            oReturn2 = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Counts matches of sTextToFind among the words of a PowerPoint TextRange; an empty range
    ''' gives 0.
    ''' </summary>
    Public Function FindText(ByVal oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange, _
                             ByVal sTextToFind As String, _
                             Optional ByVal bTwoWords As Boolean = False) As Integer

        Dim returnValue As Integer = 0

        Trace.WriteLine("DEBUT function FindText")
        Trace.Indent()
        Dim iCounter As Integer

        Try
            ' Two-word mode joins each word with the next one and trims the pair, so a space left
            ' at the end of the first word becomes the separator, and the match is case-sensitive.
            ' The loop stops at Count - 1 because the last word has no next word; with a single
            ' word it does not run. Overlapping pairs are each counted.
            If bTwoWords Then

                For iCounter = 1 To oTextRange.Words.Count - 1

                    If (oTextRange.Words(iCounter).Text & oTextRange.Words(iCounter + 1).Text).Trim = sTextToFind Then returnValue += 1
                Next
            Else
                ' Single-word mode ignores case. Each word is lowercased and trimmed, while
                ' sTextToFind is only lowercased, so the search text has to be passed without
                ' spaces around it.
                For iCounter = 1 To oTextRange.Words.Count
                    If oTextRange.Words(iCounter).Text.ToLower.Trim = sTextToFind.ToLower Then returnValue += 1

                Next
            End If
            Trace.TraceInformation("Retour : " & returnValue)
            Return returnValue
        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du FindText_1 de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & oEx.ToString)
            Throw oEx
        Finally
            ' The indent is undone in Finally so trace indentation stays balanced when an error is
            ' thrown.
            Trace.Unindent()
            Trace.WriteLine("FIN function FindText")
        End Try
    End Function

    ''' <summary>
    ''' Removes the two wrong-word resource strings from every custom dictionary file registered for
    ''' the current user.
    ''' </summary>
    Private Sub RestoreDictionnaries()
        Dim rkParent As Microsoft.Win32.RegistryKey = Nothing
        Dim ListOfRVs As New List(Of RegistryValue)
        DebutTrace(Me.GetType.ToString, "RestoreDictionnaries")
        Try

            rkParent = _
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", False)

            ' The key is opened read-only, and nothing happens when it does not exist. Each
            ' value's data is used as a file name inside the user's roaming AppData
            ' Microsoft\UProof folder.
            If rkParent IsNot Nothing Then


                ' on recupère la liste des key values avec le dossier de stockage 
                ListOfRVs = GetDicRegistryValues(rkParent)

                ' On supprime es mots dans les dicos
                For Each obj As RegistryValue In ListOfRVs
                    ' C:\Documents and Settings\User\Application Data\Microsoft\UProof
                    DeleteDicoWords(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\UProof\" & obj.Value.ToString(), _
                                    Resources.GetStringValue("Var_WrongWord1"), Resources.GetStringValue("Var_WrongWord2"))
                Next

                rkParent.Close()
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "RestoreDictionnaries")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction RestoreDictionnaries", ex)
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "RestoreDictionnaries")
            Throw oEx
        Finally
            rkParent = Nothing
            ListOfRVs = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Copies every value under regKey as its name, kind and data; a key with no values gives an
    ''' empty list. The key is left open for the caller.
    ''' </summary>
    Private Function GetDicRegistryValues(regKey As Microsoft.Win32.RegistryKey) As List(Of RegistryValue)

        Dim returnList As New List(Of RegistryValue)
        Dim ValueName As String = ""

        DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")
        Try

            For Each ValueName In regKey.GetValueNames()
                returnList.Add( _
                    New RegistryValue( _
                        ValueName, _
                        regKey.GetValueKind(ValueName), _
                        regKey.GetValue(ValueName) _
                        ) _
                    )
            Next

            FinTrace(Me.GetType.ToString, "GetDicRegistryValues", "oReturnList")
            Return returnList

        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw oEx
        End Try

    End Function

    ''' <summary>
    ''' Rewrites one dictionary file without the given words.
    ''' </summary>
    Private Sub DeleteDicoWords(ByVal FileDico As String, _
                                ByVal ParamArray WordsToDelete() As String)

        Dim oReader As System.IO.StreamReader = Nothing
        Dim oWriter As System.IO.StreamWriter = Nothing
        Dim sContent As String = ""

        DebutTrace(Me.GetType.ToString, "DeleteDicoWords")
        Try
            ' A missing file returns at once without error, and the Finally block still runs.
            If Not System.IO.File.Exists(FileDico) Then Exit Sub

            ' The whole file is read as UTF-16 (Encoding.Unicode) and written back with the same
            ' encoding, so its format is kept.
            oReader = New System.IO.StreamReader(FileDico, System.Text.Encoding.Unicode)
            sContent = oReader.ReadToEnd
            oReader.Close()

            ' A word is removed only where it is immediately followed by a carriage return
            ' and line feed (Chr(13) & Chr(10)). The match is case-sensitive and plain text, so
            ' it also matches when the word forms the end of a longer entry.
            For i As Integer = 0 To WordsToDelete.Length - 1
                ' Example: content alpha CRLF beta CRLF with beta to delete leaves alpha CRLF.
                ' Replace removes every occurrence, so duplicate entries all go.
                sContent = sContent.Replace(WordsToDelete(i) & Chr(13) & Chr(10), "")
            Next


            ' append is False, so the file is overwritten with the new content even when nothing
            ' was removed.
            oWriter = New System.IO.StreamWriter(FileDico, False, System.Text.Encoding.Unicode)

            oWriter.Write(sContent)
            oWriter.Close()


        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "DeleteDicoWords")
            Throw
        Catch ex As Exception
            Dim oEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du DeleteDicoWords de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & oEx.ToString)
            FinTrace(Me.GetType.ToString, "DeleteDicoWords")
            Throw oEx
        Finally
            oReader = Nothing
            sContent = Nothing
            oWriter = Nothing
        End Try
    End Sub

#Region " Classe interne "

    'Classe permettant de stocker les valeurs accessibles dans la base de registre
    Private Class RegistryValue

        ''' <summary>
        ''' Holds one registry value as GetDicRegistryValues read it; RestoreDictionnaries uses only
        ''' Value.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal type As Microsoft.Win32.RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        'Type de la valeur dans la base de registre
        Public Property Type As Microsoft.Win32.RegistryValueKind

        'Nom de la valeur
        Public Property Name As String

        'Valeur du nom
        Public Property Value As Object
    End Class
#End Region

#End Region

#Region " Déclaration des fonctions "
#End Region

#Region " Déclaration des évènements "
#End Region

    ''' <summary>
    ''' Enumération des numéros d'erreur.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Consecutive codes, one for each lifecycle phase, set on the wrapper exception in that
        ''' phase's general Catch. The helper methods wrap errors without setting a number.
        ''' </summary>
        AU2x5114_PreInit_Error = 2214048
        AU2x5114_Init_Error = 2214049
        AU2x5114_InitComplete_Error = 2214050
        AU2x5114_PreTest_Error = 2214051
        AU2x5114_Test_Error = 2214052
        AU2x5114_TestComplete_Error = 2214053
    End Enum
End Class
