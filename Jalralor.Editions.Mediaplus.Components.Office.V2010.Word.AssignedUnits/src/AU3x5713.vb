' Grades a Word mail-merge exercise in which the learner inserts an IF field whose condition uses
' a merge field, through the base unit's phases PreInit, Init, PreTest, Test and TestComplete.
' PreInit checks the application, empties the template folder and saves the application settings
' into pioUserParameters. Init copies two resource files into the personal folder, opens the first
' one and saves document settings from those same parameters. PreTest runs readiness checks on
' that document, including the bookmarks s01 and t01. Test reads the first IF field's code and
' grades it through testMessageState, and TestComplete restores the saved settings and closes the
' files.
Imports Jalralor.Editions.Common

Imports Jalralor.Editions.Common.Logging.Trace

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Imports WordComponent = Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component


''' <summary>
''' The field pioUserParameters must be filled by PreInit before Init and TestComplete run, because
''' both pass it to the component's save and restore calls. Every phase rethrows
''' WindowsApplicationException unchanged and wraps any other exception with that phase's own error
''' number.
''' </summary>
Friend Class AU3x5713

    Inherits AssignedUnitModel


    ' Enumération des erreurs pouvant être levées par cette AssignedUnit
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each value is set as ErrorNumber on the exception that wraps an unexpected error in the
        ''' matching method, so a logged number tells which phase failed. A
        ''' WindowsApplicationException raised lower down is rethrown as is and never gets one of
        ''' these numbers.
        ''' </summary>
        AU3x5713_PreInit_Error = 2204251
        AU3x5713_Init_Error = 2204252
        AU3x5713_InitComplete_Error = 2204253
        AU3x5713_PreTest_Error = 2204254
        AU3x5713_Test_Error = 2204255
        AU3x5713_TestComplete_Error = 2204256
        AU3x5713_testMessageState_Error = 2204257
    End Enum

    ''' <summary>
    ''' This is the result of testMessageState. In Test, MessageE, MessageF and MessageG select
    ''' Html_Response_E, _F and _G with score 0, and Bravo, which falls into the Case Else there, is
    ''' the only value that gives score 100.
    ''' </summary>
    Private Enum enuMessageState
        MessageE = 0
        MessageF = 1
        MessageG = 2
        Bravo = 3
    End Enum

    ' Contient les paramètres de configuration de l'application au démarrage de la macro
    Private pioUserParameters As Tools.UserParameters

    Public Sub New()

        MyBase.New()

    End Sub

    ' Guid de l'AssignedUnit
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ' Chemins de travail de l'AssignedUnit
    Protected Overloads Property Paths() As WordComponent.Paths
        Get
            ' Casts the base class's pioPaths to the Word component's Paths type, so the base must
            ' hold that type or CType throws InvalidCastException. The setter stores into the same
            ' base field.
            Return CType(MyBase.pioPaths, WordComponent.Paths)
        End Get
        Set(ByVal value As WordComponent.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#Region " PreInit "

    ''' <summary>
    ''' Runs the application check first, then the shared WinWord tasks, and captures the settings
    ''' that Init and TestComplete later reuse. A non-Ok check result is handed back directly, so
    ''' the base PreInit is not called in that case either.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' ATTENTION : Ces opérations de code doivent faire partie de chaque AU.
            ' A ces blocs de code on DOIT AJOUTER les opérations spécifiques de
            ' l'unité d'application.
            ' -------------------------------------------------------------------------------------
            ' -------------------------------------------------------------------------------------

            Dim oReadyState As ReadyState
            ' Returns before the template folder is emptied when the application check is not
            ' Ok, so nothing on disk is touched in that case.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            ' Vide le folder de template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(resources))

            'Commun a tous les WinWord
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Kept in a field because Init hands it to SaveParamDocument and TestComplete hands it
            ' to RestoreParamDocument and RestoreParamApplication. If PreInit throws before this
            ' line, the field stays Nothing.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Rethrown unchanged so that the error number and message set where the error was
            ' raised are kept, rather than being replaced by AU3x5713_PreInit_Error.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a numbered
            ' WindowsApplicationException, which is logged and then thrown.
            Dim nex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x5713_PreInit_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw nex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step above succeeded; the base class then decides the final
        ' ready state.
        Return MyBase.PreInit

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Initialisation spécifique du test.
    ''' Copie et ouvre les fichiers ressources associés à ce test.
    ''' </summary>

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Copies the two files named in resources from SourceFilePath into the personal folder. It
        ' opens the copy named File_DestinationName_1 in the Word instance held by
        ' ApplicationManager and maximizes its window, then saves the document settings. Failures
        ' are reported only by throwing; the returned state comes from the base Init.
        Dim word_Doc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' ATTENTION : Ces opérations de code doivent faire partie de chaque AU.
            ' A ces blocs de code on DOIT AJOUTER les opérations spécifiques de
            ' l'unité d'application.
            ' -------------------------------------------------------------------------------------
            ' -------------------------------------------------------------------------------------

            oFolderInfos = New FolderInfos

            oFolderInfos.SourceFolder = Paths.SourceFilePath

            ' PreTest looks up the document in this same FullPersonalPath folder, and TestComplete
            ' closes files in it, so the copy, the checks and the close all target one location.
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(resources)

            ' Each FileInfos pairs a source name with its destination name. Both pairs go into one
            ' FolderInfos so that a single FileCopy call copies them into the same destination
            ' folder.
            oFileInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            oFileInfos = New FileInfos(resources.GetStringValue("File_SourceName_2"), resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copie le fichier à partir du dossier de travail
            FileSystem.FileCopy(oFolderInfos)

            ' Ouverture du doc
            word_Doc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))))
            ' Activation du document
            word_Doc.Activate()

            ' ActiveWindow is the window of the document activated just above, so this maximizes
            ' the working copy.
            If (Not word_Doc Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Uses the settings captured by PreInit, so running Init without a prior PreInit
            ' passes Nothing here.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim nex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x5713_Init_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw nex
        Finally
            ' Clears only the local references on every exit path; the opened document itself
            ' stays open for PreTest and Test.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            word_Doc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs the readiness checks in order and returns the first non-Ok state it gets, so each check
    ''' runs only if every earlier one passed. The base PreTest is called only when all five checks
    ''' (CommonTasks, GetDocument, IsDocumentActive, IsBookmarkOK and isMergedDocument) return Ok.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim workingDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oReadyState As ReadyState
        Dim BM_Array() As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' ATTENTION : Ces opérations de code doivent faire partie de chaque AU.
            ' A ces blocs de code on DOIT AJOUTER les opérations spécifiques de
            ' l'unité d'application.
            ' -------------------------------------------------------------------------------------
            ' -------------------------------------------------------------------------------------

            oReadyState = My.Component.PreTest.CommonTasks(Resources)

            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Builds the same full path that Init opened the file from, FullPersonalPath combined
            ' with File_DestinationName_1, and then passes workingDoc to each later check.
            oReadyState = My.Component.PreTest.GetDocument(Resources, workingDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(resources), resources.GetStringValue("File_DestinationName_1"))))

            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, workingDoc)

            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' New String(1) has upper bound 1, so the array holds exactly two names, s01 and t01,
            ' for IsBookmarkOK.
            BM_Array = New String(1) {}
            BM_Array(0) = "s01"
            BM_Array(1) = "t01"

            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, workingDoc, BM_Array)

            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isMergedDocument(Resources, workingDoc)

            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '' WARNING: BOOKMARK MUST BE CHECK FIRST ! 
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim nex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x5713_PreTest_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw nex
        Finally
            workingDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region " Test "
    ''' <summary>
    ''' Cherche la règle de publipostage Si...Alors...Sinon (champ IF) insérée par l'apprenant
    ''' et classe sa condition avec testMessageState : Bravo donne 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' The ready state is Ok on every path that does not throw, including the failing grades,
        ' so callers must read result.Score and result.Message for the outcome. The result is
        ' replaced with a new Result before anything else, discarding whatever the caller passed
        ' in.
        Dim workingDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim ruleField As Microsoft.Office.Interop.Word.Field = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Grades whatever document is active at this moment. PreTest's IsDocumentActive check
            ' runs before this in the phase order.
            workingDoc = My.Component.ApplicationManager.Application.ActiveDocument

            ' La règle est le premier champ IF du document.
            For Each oField As Microsoft.Office.Interop.Word.Field In workingDoc.Fields
                ' Fields is walked in collection order and the loop stops at the first IF field,
                ' so a second IF field is never graded.
                If oField.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldIf Then
                    ruleField = oField
                    Exit For
                End If
            Next

            ' When the document has no IF field, the score is 0 with Html_Response_A, still
            ' returned as Ok.
            If ruleField Is Nothing Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' La condition doit porter sur un champ de fusion.
            If ruleField.Code.Text.ToUpper.IndexOf("MERGEFIELD") = -1 Then
                ' The MERGEFIELD search runs on the upper-cased code text, so any letter case
                ' passes. An IF field without a MERGEFIELD ends here with Html_Response_B.
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The full code text is passed with its spaces, because testMessageState looks for
            ' operators followed by a space before it strips the spaces.
            Select Case testMessageState(ruleField.Code.Text)
                Case enuMessageState.MessageE
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_E")
                Case enuMessageState.MessageF
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_F")
                Case enuMessageState.MessageG
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_G")
                ' Only Bravo reaches this branch, as it is the one enum value left.
                Case Else
                    result.Score = 100
                    result.Message = resources.HtmlWellDone
            End Select

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim nex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x5713_Test_Error
            Trace.TraceError("Error : " & nex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw nex
        Finally
            workingDoc = Nothing
            ruleField = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Order matters here. Document settings are restored before the working file is closed, and
    ''' application settings only after CloseOtherFiles succeeds. A non-Ok state from
    ''' CloseOtherFiles or from the final folder close returns early, skipping the steps after it
    ''' and the base TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' ATTENTION : Ces opérations de code doivent faire partie de chaque AU.
            ' A ces blocs de code on DOIT AJOUTER les opérations spécifiques de
            ' l'unité d'application.
            ' -------------------------------------------------------------------------------------
            ' -------------------------------------------------------------------------------------

            Dim oReadyState As ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' When the test is unavailable, the files are still closed so the copied
                ' documents are not left open. A failed close returns its own state instead of
                ' None.
                If (oReadyState.ReadyState = ReadyState.EnuReadyState.None) Then
                    ' Si le test n'est pas applicable, on s'assure de la fermeture des fichiers
                    Dim oCloseState As ReadyState
                    oCloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(resources), Paths.FullTemplatePath(resources), resources)
                    If (oCloseState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'restore
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'On ferme le document de travail
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            'Ferme tous les fichiers qui ont pu être ouverts
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' When this state is not Ok, RestoreParamApplication below is skipped, so the
            ' application keeps the settings it had during the test.
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme tous les fichiers ouverts dans le dossier de brochure et les templates 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(resources), Paths.FullTemplatePath(resources), resources)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim nex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x5713_TestComplete_Error
            Trace.TraceError("Error : " & nex.ToString)
            Throw nex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

    ''' <summary>
    ''' Strips every space from the IF code and checks it in up to four stages, one per operator
    ''' pattern found in the unstripped text: '= ', then '&lt; ' without '&lt;&gt; ', then '&gt; '
    ''' without '&lt;&gt; ', then '&lt;&gt; '. In each stage the first character after the operator
    ''' is read as the compared digit, and the two result texts after it are compared with
    ''' Var_Friday and Var_Saturday in an order set by that digit. The first mismatch returns
    ''' MessageE, MessageF or MessageG, while a stage that passes falls through to the next one.
    ''' </summary>
    Private Function testMessageState(ByVal sTextCodeField As String) As enuMessageState

        TraceHelp.DebutTrace(Me.GetType.ToString, "testMessageState")

        Try

            ' parenthesePosition is the index just past the operator in the space-free string, and
            ' sTextCodeShort is then cut down to the part from there to the end.
            Dim parenthesePosition As Integer
            Dim sTextCodeShort As String

            ' Supprimer tous les espaces
            sTextCodeShort = sTextCodeField.Replace(" ", "")

            ' y a t il dans sTextCodeShort un symbole =
            If (sTextCodeField.Contains("= ")) Then

                ' oui il y a un symbole =

                ' Permet de déterminer la parenthèse
                parenthesePosition = sTextCodeShort.IndexOf("=") + 1

                ' Permet d'extraire la valeur entre parenthèse
                sTextCodeShort = sTextCodeShort.Substring(parenthesePosition, sTextCodeShort.Length - parenthesePosition)

                ' The '= ' test runs on the original text, so '>= ' and '<= ' followed by a space
                ' also land in this stage. The first character of the remainder selects the
                ' expected order of the texts. An empty remainder makes Substring(0, 1) throw,
                ' which ends up wrapped as AU3x5713_testMessageState_Error.
                Select Case sTextCodeShort.Substring(0, 1)
                    Case "1" ' Vendredi
                        ' Index 1 is skipped as a single separator character, such as an opening
                        ' quote, so the first text starts at index 2. For example, with the
                        ' remainder 1"ab""cd" and a Var_Friday of two letters, the characters at
                        ' indexes 2 and 3 (ab) are compared.
                        If (safeSubstring(sTextCodeShort, 2, resources.GetStringValue("Var_Friday").Length) <> resources.GetStringValue("Var_Friday")) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageE
                        End If
                        ' The second text starts at 2 + length + 2: the digit and one separator
                        ' come before the first text, and two characters sit between the texts.
                        ' Continuing the example, a Var_Friday of length 2 makes the second text
                        ' start at index 6, where cd begins.
                        If (safeSubstring(sTextCodeShort, resources.GetStringValue("Var_Friday").Length + 4, resources.GetStringValue("Var_Saturday").Length) = resources.GetStringValue("Var_Saturday")) Then
                            ' C'est Bon
                        Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageF
                        End If
                    ' Digit '2' expects the reverse order, Var_Saturday first and Var_Friday
                    ' second. In both orders of this stage, a wrong Var_Friday text gives MessageE
                    ' and a wrong Var_Saturday text gives MessageF.
                    Case "2" ' Samedi
                        If (safeSubstring(sTextCodeShort, 2, resources.GetStringValue("Var_Saturday").Length) <> resources.GetStringValue("Var_Saturday")) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageF
                        End If
                        If (safeSubstring(sTextCodeShort, resources.GetStringValue("Var_Saturday").Length + 4, resources.GetStringValue("Var_Friday").Length) = resources.GetStringValue("Var_Friday")) Then
                            ' C'est Bon
                        Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageE
                        End If
                    ' Any other first character gives MessageG, including a non-digit such as a
                    ' quote placed directly after the operator.
                    Case Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                        Return enuMessageState.MessageG
                End Select
            End If

            ' Only a strict '< ' counts here, because '<> ' is excluded and '<= ' has no space
            ' right after the '<'. In this stage only digit '2' is accepted, with Var_Friday
            ' expected as the first text.
            If (Not (sTextCodeField.Contains("<> ")) AndAlso (sTextCodeField.Contains("< "))) Then

                ' oui il y a un symbole <

                ' Permet de déterminer la parenthèse
                parenthesePosition = sTextCodeShort.IndexOf("<") + 1

                ' Permet d'extraire la valeur entre parenthèse
                sTextCodeShort = sTextCodeShort.Substring(parenthesePosition, sTextCodeShort.Length - parenthesePosition)

                Select Case sTextCodeShort.Substring(0, 1)

                    Case "2" ' Inferieur au Vendredi
                        If (safeSubstring(sTextCodeShort, 2, resources.GetStringValue("Var_Friday").Length) <> resources.GetStringValue("Var_Friday")) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageE
                        End If
                        If (safeSubstring(sTextCodeShort, resources.GetStringValue("Var_Friday").Length + 4, resources.GetStringValue("Var_Saturday").Length) = resources.GetStringValue("Var_Saturday")) Then
                            ' C'est Bon
                        Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageF
                        End If

                    Case Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                        Return enuMessageState.MessageG
                End Select
            End If

            ' Works like the '<' stage, but for '> ': only digit '1' is accepted and Var_Saturday
            ' must come first. Here a wrong first text gives MessageE and a wrong second text
            ' gives MessageF, whichever resource each one holds.
            If (Not (sTextCodeField.Contains("<> ")) AndAlso (sTextCodeField.Contains("> "))) Then
                ' oui il y a un symbole >

                ' Permet de déterminer la parenthèse
                parenthesePosition = sTextCodeShort.IndexOf(">") + 1

                ' Permet d'extraire la valeur entre parenthèse
                sTextCodeShort = sTextCodeShort.Substring(parenthesePosition, sTextCodeShort.Length - parenthesePosition)

                Select Case sTextCodeShort.Substring(0, 1)

                    Case "1" ' Superieur ou égal a samedi
                        If (safeSubstring(sTextCodeShort, 2, resources.GetStringValue("Var_Saturday").Length) <> resources.GetStringValue("Var_Saturday")) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageE
                        End If
                        If (safeSubstring(sTextCodeShort, resources.GetStringValue("Var_Saturday").Length + 4, resources.GetStringValue("Var_Friday").Length) = resources.GetStringValue("Var_Friday")) Then
                            ' C'est Bon
                        Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageF
                        End If

                    Case Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                        Return enuMessageState.MessageG
                End Select
            End If

            ' In the stripped text '<>' spans two characters, so IndexOf(">") + 1 points just past
            ' the whole operator; in ...<>2"x""y" the remainder starts at the 2. The two stages
            ' above exclude '<> ', so only this stage handles it.
            If (sTextCodeField.Contains("<> ")) Then

                ' Permet de déterminer la parenthèse
                parenthesePosition = sTextCodeShort.IndexOf(">") + 1

                ' Permet d'extraire la valeur entre parenthèse
                sTextCodeShort = sTextCodeShort.Substring(parenthesePosition, sTextCodeShort.Length - parenthesePosition)

                ' Both digits are accepted here: '2' expects Var_Friday then Var_Saturday, and '1'
                ' expects Var_Saturday then Var_Friday. In either order a wrong first text gives
                ' MessageE and a wrong second text gives MessageF.
                Select Case sTextCodeShort.Substring(0, 1)
                    Case "2" ' different du samedi
                        If (safeSubstring(sTextCodeShort, 2, resources.GetStringValue("Var_Friday").Length) <> resources.GetStringValue("Var_Friday")) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageE
                        End If
                        If (safeSubstring(sTextCodeShort, resources.GetStringValue("Var_Friday").Length + 4, resources.GetStringValue("Var_Saturday").Length) = resources.GetStringValue("Var_Saturday")) Then
                            ' C'est Bon
                        Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageF
                        End If
                    Case "1" ' Different du vendredi
                        If (safeSubstring(sTextCodeShort, 2, resources.GetStringValue("Var_Saturday").Length) <> resources.GetStringValue("Var_Saturday")) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageE
                        End If
                        If (safeSubstring(sTextCodeShort, resources.GetStringValue("Var_Saturday").Length + 4, resources.GetStringValue("Var_Friday").Length) = resources.GetStringValue("Var_Friday")) Then
                            ' C'est Bon
                        Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                            Return enuMessageState.MessageF
                        End If
                    Case Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
                        Return enuMessageState.MessageG
                End Select
            End If

            ' Reached when every stage that was entered has passed, and also when no operator
            ' pattern was found at all, because Bravo is the fallback rather than a positive
            ' match.
            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")

            Return enuMessageState.Bravo

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
            Throw
        Catch ex As Exception
            Dim nex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testMessageState de la classe : " & Me.GetType.ToString(), ex)
            ' Unexpected errors here, such as Substring on an empty remainder, are wrapped with
            ' this method's own number before Test's catch rethrows them unchanged.
            nex.ErrorNumber = enuExceptionNumber.AU3x5713_testMessageState_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "testMessageState")
            Throw nex
        End Try

    End Function

    ''' <summary>
    ''' Returns String.Empty instead of throwing when startIndex or length runs past the end of s1.
    ''' A condition that is too short then compares as a mismatch against a non-empty resource text
    ''' and yields one of the failure messages, rather than an error.
    ''' </summary>
    Private Function safeSubstring(ByVal s1 As String, ByVal startIndex As Integer, ByVal length As Integer) As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "safeSubstring")
        Try
            ' The exit trace is written before Substring runs, so it appears whether or not the
            ' call succeeds; the catch writes another one.
            TraceHelp.FinTrace(Me.GetType.ToString, "safeSubstring")
            Return s1.Substring(startIndex, length)
        Catch ex As System.ArgumentOutOfRangeException
            TraceHelp.FinTrace(Me.GetType.ToString, "safeSubstring")
            Return String.Empty
        End Try
    End Function

End Class
