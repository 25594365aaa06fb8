Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Component


''' <summary>
''' Assigned unit graded on the first sheet of one copied workbook. Each lifecycle method wraps
''' unexpected errors in a WindowsApplicationException that carries its own enuExceptionNumber
''' value. Those values must stay unique so that a logged number points to a single method.
''' </summary>
Friend Class AU4x5601
    Inherits AssignedUnitModel

    '--------------------------------------------------------------------------------------------------------------------------
    '' '' ''   ------------------------------------------------------------------------------------------------------------------
    '' '' ''   The following items must be localized:
    '' '' ''   string variables value                 in AU4_x.resx and AU4_x.fr-FR.resx
    '' '' ''   ------------------------------------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------------------------------------

#Region " Exceptions "

    ''' <summary>
    ''' enuExceptionNumber
    ''' </summary>
    ''' <remarks>Exceptions de l'AU ; chacun doit être unique pour identifier rapidement la méthode fautive!</remarks>
    Private Enum enuExceptionNumber
        ''' <summary>AU4x5601_PreInit_Error</summary>
        AU4x5601_PreInit_Error = 2179894
        ''' <summary>AU4x5601_Init_Error</summary>
        AU4x5601_Init_Error = 2179895
        ''' <summary>AU4x5601_InitComplete_Error</summary>
        AU4x5601_InitComplete_Error = 2179896
        ''' <summary>AU4x5601_PreTest_Error</summary>
        AU4x5601_PreTest_Error = 2179897
        ''' <summary>AU4x5601_Test_Error</summary>
        AU4x5601_Test_Error = 2179898
        ''' <summary>AU4x5601_TestComplete_Error</summary>
        AU4x5601_TestComplete_Error = 2179899

        '' '' ''   Specifiques L'AU 

        ''' <summary>AU4x5601_hasNoOutline_Error </summary>
        AU4x5601_hasNoOutline_Error = 2179917
        ''' <summary>AU4x5601_RecupNiv_Error </summary>
        AU4x5601_RecupNiv_Error = 2179937
        ''' <summary>AU4x5601_OutlineCorrect_Error </summary>
        AU4x5601_OutlineCorrect_Error = 2179938
    End Enum
#End Region


#Region " Attributes "

    '---- PioUserParameters (structure définie dans l"application Hote) -------------
    Private pioUserParameters As UserParameters

#End Region


#Region " Constructors "

''' <summary>
''' Dummy New() constructor.
''' Must be declared if any other constructor is declared.
''' </summary>
Public Sub New()
        MyBase.New()
End Sub
#End Region


#Region " Notifications Interface "

''' <summary>Handles the Guid property notification.</summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1811")> _
Public Overrides ReadOnly Property Guid() As System.Guid
Get
End Get
End Property

''' <summary>Handles the Paths property notification.</summary>
Protected Shadows Property Paths() As Component.Paths
Get
' CType throws InvalidCastException if the object stored in pioPaths is not a
' Component.Paths. Members used here, such as SourceFilePath and TemplateFolder,
' resolve only through this shadowing property.
Return CType(pioPaths, Component.Paths)
End Get

Set(ByVal value As Component.Paths)
pioPaths = value
End Set
End Property

    '---------------------------------------------------------------------------
    ' PreInit
    '
    ' PURPOSE: répond à l'évènement PreInit envoyé par l'application hôte
    '
    ' RETURNS:	Réponse à l'évènement PreInit ( voir SDK )
    '---------------------------------------------------------------------------
    ''' <summary>Handles the PreInit method.</summary>
    ''' <returns><see cref="ReadyState"></see></returns>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below calls FinTrace, so each DebutTrace entry is closed, including
        ' early returns and rethrows.
        DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim preInitState As ReadyState
            preInitState = My.Component.PreInit.IsValidApplication(Me.Resources)

            '------ On continue seulement si tout est ok
            If preInitState.ReadyState <> enuReadyState.Ok Then
                ' Returning here skips CommonTasks and SaveParamUser. pioUserParameters then
                ' stays unset, and RestoreParamUser in TestComplete gets nothing saved by this
                ' run.
                FinTrace(Me.GetType.ToString(), "PreInit")
                Return preInitState
            End If

            '------ Fermeture de l'application si elle n'est pas réutilisée
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            '------ sauvegarder les paramètres utilisateurs d'office
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "PreInit")
            ' Rethrown unchanged so the ErrorNumber set where the exception was raised is kept
            ' and not replaced by this method's number.
            Throw

        Catch Excep As Exception
            ' Any other exception is wrapped with the PreInit number, so the log shows which
            ' phase failed.
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                            Me.GetType.ToString(), Excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_PreInit_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "PreInit")
            Throw winExcep
        End Try
        FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when IsValidApplication returned Ready and both setup calls completed.
        Return MyBase.PreInit()

    End Function


    '---------------------------------------------------------------------------
    ' Init
    '
    ' PURPOSE: répond à l'évènement Init envoyé par l'application hôte
    '
    ' RETURNS:	Réponse à l'évènement Init ( voir SDK )
    '--------------------------------------------------------------------------
    ''' <summary>Handles the Init method.</summary>
    ''' <returns><see cref="ReadyState"></see></returns>
    Public Overrides Function Init() As ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        DebutTrace(Me.GetType.ToString(), "Init")

        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            '--------- on crée une instance de la classe FolderInfos
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            '--------- on précise le chemin d'accès au dossier source et à lui seul pour le moment
            '--------- car pour le moment on ne veut pas ajouter des fichiers dans le tableau 
            '--------- appartenant à  ses sous dossiers (dans notre cas, pas de sous dossier),
            '--------- cette information sera utile à partir d'AcquisitionFiles
            oFolderInfos.SourceFolder = Paths.SourceFilePath

            '--------- on précise le nom du dossier destination (cela implique la création d'un dossier vide
            '--------- avec ce nom dans le dossier session (C:\Users\<user name>\Jalralor Exercise Files à partir de windows 7)
            oFolderInfos.DestinationFolder = Paths(Me.Resources)

            '--------- Créer une instance de FileInfos
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                                    Me.Resources.GetStringValue("File_DestinationName_1"))
            '--------- Ajoute le fichier au FileInfosList du FolderInfos
            oFolderInfos.FileInfosList.Add(oFileInfos)

            '--------- Lance la copy des fichiers présents dans le dossier /Sources/Vierge de l'application source
            '--------- dans le dossier Jalralor Exercise Files/<product guid>/<version id>/XXXXXXXXX/Ex01/Travail////
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Opens the copy in the destination folder, never the source file, so learner
            ' edits leave the blank original untouched. The folder and File_DestinationName_1
            ' must match those given to FileCopy above. PreTest rebuilds the same path from
            ' Paths(Me.Resources).
            workbook = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(
                                                                                                oFolderInfos.DestinationFolder, _
                                                                                                Me.Resources.GetStringValue("File_DestinationName_1"))))
            workbook.Activate()

            If workbook IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' The folder passed here is PersonalFolder combined with JalralorExerciseFolder.
            ' It is not the per-exercise destination folder used for the copy.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch excep As Exception
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                            Me.GetType.ToString(), excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_Init_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "Init")
            Throw winExcep

        Finally
            ' Runs on every path and only drops the local references. The workbook itself
            ' stays open for the learner.
            workbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try
        FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function


    '---------------------------------------------------------------------------
    ' InitComplete
    '
    ' PURPOSE: répond à l'évènement InitComplete envoyé par l'application hôte
    '
    ' RETURNS:	Réponse à l'évènement InitComplete ( voir SDK )
    '---------------------------------------------------------------------------
    ''' <summary>Handles the InitComplete method.</summary>
    ''' <returns><see cref="ReadyState"></see></returns>
    Public Overrides Function InitComplete() As ReadyState

        DebutTrace(Me.GetType.ToString(), "InitComplete")
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try

            workbook = ApplicationManager.Application.ActiveWorkbook
            Dim activeCells As Object(,) = {{5, "A1"}, {4, "A1"}, {3, "A1"}, {2, "A1"}, {1, "A1"}}

            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, activeCells)

            '----- On enregistre le fichier
            ApplicationManager.Application.ActiveWorkbook.Save()

        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch excep As Exception
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                            Me.GetType.ToString(), excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_InitComplete_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw winExcep
        Finally
            ' Only the local reference is cleared. The active workbook stays open for the
            ' learner.
            workbook = Nothing
        End Try
        FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function


    '---------------------------------------------------------------------------
    ' PreTest
    '
    ' PURPOSE: répond à l'évènement PreTest envoyé par l'application hôte
    '
    ' RETURNS:	Réponse à l'évènement PreTest ( voir SDK )
    '---------------------------------------------------------------------------
    ''' <summary>Handles the PreTest method.</summary>
    ''' <returns><see cref="ReadyState"></see></returns>
    Public Overrides Function PreTest() As ReadyState

        Dim preTestState As ReadyState
        Dim wbTravail As Microsoft.Office.Interop.Excel.Workbook = Nothing
        DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            '---- Vérification si launch.asp est executé -----------------
            preTestState = My.Component.PreTest.CommonTasks(Me.Resources)

            ' Checks run in a fixed order, and the first state that is not Ready goes back to
            ' the host. Later checks and MyBase.PreTest are then skipped.
            If preTestState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            '---- Activation de l'application
            ApplicationManager.Activate()

            preTestState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If preTestState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            ' GetWorkBook fills wbTravail ByRef. Every check below reads it, so this call must
            ' stay ahead of them.
            preTestState = My.Component.PreTest.GetWorkBook(Me.Resources, wbTravail, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If preTestState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            preTestState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If preTestState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            preTestState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wbTravail)
            If preTestState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            preTestState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wbTravail)
            If preTestState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If


            preTestState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wbTravail)
            If preTestState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            ' Sheet 1 is the sheet Test grades, so this check and Test must name the same
            ' sheet.
            preTestState = My.Component.PreTest.IsSheetActive(Me.Resources, wbTravail.Sheets(1))
            If preTestState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch excep As Exception
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                            Me.GetType.ToString(), excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_PreTest_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "PreTest")
            Throw winExcep
        Finally
            wbTravail = Nothing
        End Try
        FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function


    '---------------------------------------------------------------------------
    ' Test
    '
    ' PURPOSE: répond à l'évènement Test envoyé par l'application hôte
    '
    ' RETURNS:	Réponse à l'évènement Test ( voir SDK )
    '---------------------------------------------------------------------------
    ''' <summary>Handles the Test method.</summary>
    ''' <returns><see cref="ReadyState"></see></returns>
    ''' <param name="result">The controls validation result.</param>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState


        Dim wbTravail As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWso As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' A new Result replaces whatever the caller passed, so every return carries a score
        ' and message from this run only.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Test reads the active workbook rather than the file by path. The IsWorkBookActive
        ' check in PreTest is what ties the two together.
        wbTravail = ApplicationManager.Application.ActiveWorkbook
        oWso = wbTravail.Sheets(1)

        DebutTrace(Me.GetType.ToString(), "Test")

        Dim tabNiv1() As Integer = Nothing
        Dim tabNiv2() As Integer = Nothing
        Try

            ' True means rows 2 to 19 all sit at outline level 1, that is, nothing is grouped.
            ' The answer is then A, and the other checks are skipped.
            If hasNoOutline(oWso) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' RecupNiv fills both arrays only when B4 and B22 hold the two region labels.
            ' Otherwise both stay Nothing.
            RecupNiv(oWso, tabNiv1, tabNiv2)

            ' Either array left Nothing means the region labels were not found in B4 and B22
            ' in either order. This is graded as answer A, the same as no outline.
            If tabNiv1 Is Nothing Or tabNiv2 Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)

            End If

            ' Only tabNiv1(0) is used. RecupNiv always sizes tabNiv1 to exactly one element.
            If OutlineCorrect(oWso, tabNiv1(0), tabNiv2) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' The total label must appear in column B of the level-1 row, for example B24 when
            ' totals sit below the details and B2 when they sit above. Both sides are
            ' lowercased and searched as a substring. If Var_Total were "Total", a cell
            ' reading "Grand TOTAL" would pass.
            If oWso.Range("B" & tabNiv1(0)).Text.ToString.ToLower.IndexOf(Me.Resources.GetStringValue("Var_Total").ToLower) = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' Scoring is all or nothing: 100 here, 0 on every failed check above.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch excep As Exception
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                            Me.GetType.ToString(), excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_Test_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "Test")
            Throw winExcep
        Finally
            wbTravail = Nothing
            oWso = Nothing
            tabNiv1 = Nothing
            tabNiv2 = Nothing
        End Try

        FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Ready is returned whether the learner passed or not. The score carries the outcome,
        ' and only exceptions signal a failure to grade.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)

    End Function


    '---------------------------------------------------------------------------
    ' TestComplete
    '
    ' PURPOSE: répond à l'évènement TestCompleted envoyé par l'application hôte
    '
    ' RETURNS:	Réponse à l'évènement TestCompleted ( voir SDK )
    '---------------------------------------------------------------------------
    ''' <summary>Handles the TestComplete method.</summary>
    ''' <returns><see cref="ReadyState"></see></returns>
    Public Overrides Function TestComplete() As ReadyState

        Dim testCompleteState As ReadyState
        DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            testCompleteState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' When CommonTasks reports error, open files in the work and template folders are
            ' closed first. If closing also fails, its state is returned instead of the
            ' original one.
            If testCompleteState.ReadyState <> enuReadyState.Ok Then

                ' COMMENTS:
                '
                '---- La méthode TestComplete.CommonTasks a retournée la valeur error -> 
                '---- on essaye de fermer tous les fichiers qui pourraient être présent dans 
                '---- les dossiers de travail et de template
                If testCompleteState.ReadyState = enuReadyState.None Then
                    Dim closeAllFilesInJalralorFolderReadyState As ReadyState
                    closeAllFilesInJalralorFolderReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeAllFilesInJalralorFolderReadyState.ReadyState <> enuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeAllFilesInJalralorFolderReadyState
                    End If

                    '---- Si on arrive ici, c'est qu'on a fermé tous les fichiers ouverts dans les dossiers de travail ou de template
                End If

                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return testCompleteState

            End If

            ' **********************************************************************
            ' COMMENTS:
            '
            '1. L'etat du Readystate est ready -> nous continuons 
            ' **********************************************************************

            '---- Vérifier si la feuille de calcul existe
            testCompleteState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The steps below run only when the state is Ready, that is, the application is
            ' not in edit mode.
            If testCompleteState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return testCompleteState
            End If


            ' *****************************************************************
            ' COMMENTS:
            ' L'appel de cette partie du code ne vas arriver que si 
            ' la feuille de calcul existe et que le fichier est en mode 
            ' edition. Maintenant on peut faire le reste des taches
            '
            '---- Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' *****************************************************************

            '---- Fermer tous les classeurs a part le fichier de travail défini plus haut
            testCompleteState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here skips RestoreParamUser below, so the Office settings saved in
            ' PreInit stay unrestored.
            If testCompleteState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return testCompleteState
            End If


            '---- remettre les données utilisateurs d'office
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            '---- Fermer tous le classeurs ouverts dans les dossiers de travail et de template
            ' **********************************************************************
            ' COMMENTS:
            ' -> Cette méthode ferme les fichiers pas sauvegardés lors du test car la méthode CloseAllFilesInJalralorFolder fait appel à la
            '    méthode close() pour l'objet document qui provoque la fermeture sans sauvegarde
            '---- 
            testCompleteState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' This runs after RestoreParamUser. A failure here returns without reaching
            ' MyBase.TestComplete, but the settings are already restored.
            If testCompleteState.ReadyState <> enuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return testCompleteState
            End If

        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch excep As Exception
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                            Me.GetType.ToString(), excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_TestComplete_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw winExcep
        End Try
        FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function


#End Region


#Region " Regions "

    ''' <summary>
    ''' Returns True only when every row from 2 to 19 has outline level 1. The first row at any
    ''' other level returns False at once. Rows from 20 on are not looked at here.
    ''' </summary>
    Private Function hasNoOutline(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean

        Dim strTmp As String = ""
        DebutTrace(Me.GetType.ToString(), "hasNoOutline")
        Try
            For p As Integer = 2 To 19
                ' OutlineLevel is compared as text. An ungrouped row reports level 1.
                strTmp = CType(oSheet.Rows(p), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString
                If strTmp <> "1" Then
                    FinTrace(Me.GetType.ToString(), "hasNoOutline", "False")
                    Return False
                End If
            Next
        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "hasNoOutline")
            Throw

        Catch excep As Exception
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction hasNoOutline du point : " & _
                                                            Me.GetType.ToString(), excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_hasNoOutline_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "hasNoOutline")
            Throw winExcep
        End Try
        FinTrace(Me.GetType.ToString(), "hasNoOutline", "True")
        Return True


    End Function

    ''' <summary>
    ''' Sets the expected level-1 row and the four level-2 rows from two things: where summaries
    ''' sit, and which region label is in B4 and which is in B22. If neither label order
    ''' matches, the ByRef arrays are left as passed in.
    ''' </summary>
    Private Sub RecupNiv(ByVal osheet As Microsoft.Office.Interop.Excel.Worksheet, ByRef tTabNiv1() As Integer, ByRef tTabNiv2() As Integer)
        Dim strTmp As String = ""
        Dim strReg1, strReg2 As String
        strReg1 = ""
        strReg2 = ""
        DebutTrace(Me.GetType.ToString(), "RecupNiv")
        Try
            strReg1 = Me.Resources.GetStringValue("Var_Reg1")
            strReg2 = Me.Resources.GetStringValue("Var_Reg2")
            ' SummaryRow 1 is xlSummaryBelow, so totals follow their details. Any other value
            ' is treated as totals above their details, which moves every expected row.
            If osheet.Outline.SummaryRow = 1 Then
                '-----cas d'un outline avec les sumaries sous les details
                '------ Outline Level =1 --> Regions
                '------ Outline Level =2 --> Pays
                If osheet.Range("B4").Text.ToString = strReg1 And _
                   osheet.Range("B22").Text.ToString = strReg2 Then
                    ' Totals below, Var_Reg1 region first: the grand total is on row 24, and
                    ' the level-2 subtotals are on rows 5, 8, 11 and 23.
                    ReDim tTabNiv1(0)
                    tTabNiv1(0) = 24
                    ReDim tTabNiv2(3)
                    tTabNiv2(0) = 5
                    tTabNiv2(1) = 8
                    tTabNiv2(2) = 11
                    tTabNiv2(3) = 23
                End If

                ' Same layout with the regions swapped: the grand total stays on row 24, and
                ' the subtotals move to rows 13, 16, 19 and 23.
                If osheet.Range("B4").Text.ToString = strReg2 And osheet.Range("B22").Text.ToString = strReg1 Then
                    ReDim tTabNiv1(0)
                    tTabNiv1(0) = 24
                    ReDim tTabNiv2(3)
                    tTabNiv2(0) = 13
                    tTabNiv2(1) = 16
                    tTabNiv2(2) = 19
                    tTabNiv2(3) = 23
                End If


            Else
                '-----cas d'un outline avec les sumaries au dessus des details 
                '------ Outline Level =1 --> Pays
                '------ Outline Level =2 --> Regions
                If osheet.Range("B4").Text.ToString = strReg1 And osheet.Range("B22").Text.ToString = strReg2 Then
                    ' Totals above, Var_Reg1 region first: the grand total is on row 2, and
                    ' the level-2 summaries are on rows 3, 7, 10 and 13.
                    ReDim tTabNiv1(0)
                    tTabNiv1(0) = 2
                    ReDim tTabNiv2(3)
                    tTabNiv2(0) = 3
                    tTabNiv2(1) = 7
                    tTabNiv2(2) = 10
                    tTabNiv2(3) = 13
                End If

                ' Totals above with the regions swapped: the grand total is on row 2, and the
                ' level-2 summaries are on rows 3, 15, 18 and 21.
                If osheet.Range("B4").Text.ToString = strReg2 And osheet.Range("B22").Text.ToString = strReg1 Then
                    ReDim tTabNiv1(0)
                    tTabNiv1(0) = 2
                    ReDim tTabNiv2(3)
                    tTabNiv2(0) = 3
                    tTabNiv2(1) = 15
                    tTabNiv2(2) = 18
                    tTabNiv2(3) = 21
                End If

            End If

        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "RecupNiv")
            Throw

        Catch excep As Exception
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction isOutlineCorrect du point : " & _
                                                            Me.GetType.ToString(), excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_RecupNiv_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "RecupNiv")
            Throw winExcep
        End Try
        FinTrace(Me.GetType.ToString(), "RecupNiv")
    End Sub

    ''' <summary>
    ''' Checks rows 2 to 24 against the rows chosen by RecupNiv. The row Niv1 must be at level
    ''' 1, and every row listed in TabNiv2 must be at level 2. The first mismatch returns False.
    ''' </summary>
    Private Function OutlineCorrect(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet, _
                                    ByVal Niv1 As Integer, ByVal TabNiv2() As Integer) As Boolean
        Dim strTmp As String = ""
        Dim bolTrouve As Boolean = False

        DebutTrace(Me.GetType.ToString(), "OutlineCorrect")
        Try
            ' This range covers the whole table through the row 24 total, which is wider than
            ' the 2 to 19 range checked by hasNoOutline.
            For p As Integer = 2 To 24
                strTmp = CType(oSheet.Rows(p), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString
                bolTrouve = False
                If p = Niv1 AndAlso strTmp <> "1" Then
                    FinTrace(Me.GetType.ToString(), "OutlineCorrect", "False")
                    Return False
                End If

                For q As Integer = 0 To UBound(TabNiv2)
                    ' A listed row at any level other than 2 fails at once. Exit For stops
                    ' scanning the list after the first match.
                    If p = TabNiv2(q) Then
                        bolTrouve = True
                        If strTmp = "2" Then
                            Exit For
                        Else
                            FinTrace(Me.GetType.ToString(), "OutlineCorrect", "False")
                            Return False
                        End If
                    End If
                Next
                If p <> Niv1 And bolTrouve = False AndAlso strTmp <> "3" Then
                    FinTrace(Me.GetType.ToString(), "OutlineCorrect", "False")
                    Return False
                End If
            Next

        Catch excep As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "OutlineCorrect")
            Throw

        Catch excep As Exception
            Dim winExcep As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction hasNoOutline du point : " & _
                                                            Me.GetType.ToString(), excep)
            winExcep.ErrorNumber = enuExceptionNumber.AU4x5601_OutlineCorrect_Error
            Trace.TraceError("Error : " & winExcep.ToString)
            FinTrace(Me.GetType.ToString(), "OutlineCorrect")
            Throw winExcep
        End Try
        FinTrace(Me.GetType.ToString(), "OutlineCorrect", "True")
        Return True
    End Function


#End Region

End Class
