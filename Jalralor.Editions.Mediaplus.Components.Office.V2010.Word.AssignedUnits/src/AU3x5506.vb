' Runs one graded Word exercise through the plugin lifecycle. PreInit checks prerequisites,
' empties the template folder and saves the application settings. Init copies the exercise file
' into the working folder and opens it maximized, and InitComplete switches it to print layout.
' PreTest refuses to grade unless the working document is open and active and still has its
' expected table, numbering, bookmark and theme; Test then grades the first row of the first table
' by its borders and cell shading, and TestComplete restores the saved settings, closes the files
' and deletes the working copies. The user parameters captured in PreInit are the one piece of
' state carried into Init, PreTest and TestComplete, so PreInit has to run first.
Imports System
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Office = Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports WordInterop = Microsoft.Office.Interop.Word
Imports PluginBase = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports PluginInterfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Each override does its own work first and calls the matching base method only at the end. An
''' early non-Ok return skips that base call. Each phase and each check wraps unexpected exceptions
''' in a WindowsApplicationException that carries its own number from enuExceptionNumber.
''' </summary>
Friend Class AU3x5506
    Inherits AssignedUnitModel

#Region " Constructor "

    Public Sub New()
        MyBase.New()

        'Pour les unités assignées à un clip, le Guid est récupéré à partir du clipmodelbase. 
        'En revanche s'il n'y a pas de Clip il faut manuellement renseigner le Guid. 

    End Sub

#End Region
    'BEGIN_UPDATE ============================================================================
    ' Rubrique pour les Messages et ressources spécifiques liés au point.
    '=================================================================================================
#Region " * Variables "
    ''' <summary>
    ''' Set by SaveParamApplication in PreInit, then passed to SaveParamDocument in Init, to the
    ''' numbering check in PreTest and to both restore calls in TestComplete. It stays Nothing when
    ''' PreInit returns early on a failed prerequisite check.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
#Region " * Propriétés "
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property
#End Region

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. The getter's CType throws InvalidCastException
    ''' if that field holds an object whose type cannot be converted to Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region " * Méthodes "
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Levé si "Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()</exception>
    Public Overrides Function PreInit() As PluginBase.AssignedUnit.ReadyState

        ' Every exit path below closes this trace with FinTrace, including the early return and
        ' both catch blocks, so the Debut/Fin pairs stay balanced in the log.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            'Contrôle que les prérequis sont installés

            Dim ro As PluginBase.AssignedUnit.ReadyState
            ' When the prerequisites are not reported Ok, that state is returned unchanged. The
            ' template folder is then left as it was, the base PreInit is skipped and
            ' pioUserParameters remains Nothing.
            ro = My.Component.PreInit.isApplicationInstalled(Resources)

            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ro
            End If

            'Vide le dossier des templates
            PluginComponent.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Taches communes entre les fonctions PreInit, Init, PreTest et TestComplete
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des parametres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A WindowsApplicationException already carries its own number, so it is rethrown with
            ' Throw. This keeps its stack and number instead of wrapping it a second time.
            Throw

        Catch ex As Exception

            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged AU3x5506_PreInit_Error, which is logged through Trace before it is thrown.
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_PreInit_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oErr

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when the prerequisites were Ok and the folder, common-task and settings
        ' steps all ran without an exception.
        Return MyBase.PreInit()

    End Function


    Public Overrides Function Init() As PluginBase.AssignedUnit.ReadyState
        Dim oDocument As WordInterop.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim Folders As PluginComponent.FolderInfos
        Dim TemplateFile As PluginComponent.FileInfos
        Try
            Folders = New PluginComponent.FolderInfos

            ' The destination is the working folder that Paths yields for Resources. PreTest
            ' builds the document path from this same folder, and TestComplete clears it.
            Folders.SourceFolder = Paths.SourceFilePath
            Folders.DestinationFolder = Paths(Resources)

            ' The copy is renamed from File_SourceName_1 to File_DestinationName_1. The file
            ' opened just below and the one PreTest looks up both use the destination name, so
            ' that resource key ties the phases together.
            TemplateFile = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            Folders.FileInfosList.Add(TemplateFile)

            PluginComponent.FileSystem.FileCopy(Folders)

            'Copie et ouverture du fichier dans le dossier de travail

            oDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(Folders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the copy makes it the active document. InitComplete's view change,
            ' PreTest's IsDocumentActive check and Test's read of ActiveDocument all depend on
            ' this.
            oDocument.Activate()
            'Agrandissement de la fenetre pour l'utilisateur   
            If Not oDocument Is Nothing Then
                ' After Activate, the active window is the window of the copied file, so that is
                ' the window being maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WordInterop.WdWindowState.wdWindowStateMaximize
            End If

            ' Sauvegarde des parametres doc
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Taches communes entre les fonctions PreInit, Init, PreTest et TestComplete
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Exceptions.WindowsApplicationException
            'Trace solution si echec global
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_Init_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oErr

        Finally
            ' Clearing the locals in Finally drops this method's references to the folder
            ' descriptors and the Word document on both success and failure. Nothing here closes
            ' the document, so it stays open in Word for the later phases.
            Folders = Nothing
            TemplateFile = Nothing
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Reached only when the copy, the open and the settings steps all succeeded.
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As PluginBase.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        ' Relies on Init having left the working copy in the active window. Any failure of this
        ' COM call, other than a WindowsApplicationException, is wrapped as
        ' AU3x5506_InitComplete_Error.
        Try

            'Affichage du document en mode page

            My.Component.ApplicationManager.Application.ActiveWindow.View.Type = WordInterop.WdViewType.wdPrintView

        Catch ex As Exceptions.WindowsApplicationException
            'Trace solution si echec global
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_InitComplete_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oErr
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function


    Public Overrides Function PreTest() As PluginBase.AssignedUnit.ReadyState
        Dim oDocument As WordInterop.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim ro As PluginBase.AssignedUnit.ReadyState
            ' The checks run in a fixed order and the first non-Ok state is returned directly. The
            ' later checks are then skipped and the base PreTest is not called.
            ro = My.Component.PreTest.CommonTasks(Resources)
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ro
            End If

            ' The Word application is brought forward before the document lookup and the
            ' active-document check.
            My.Component.ApplicationManager.Activate()   'Force l'application activee

            'Recuperation du document
            ro = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' oDocument is assigned only by the GetDocument call above, whose path is built the
            ' same way as the file Init opened. Every check that follows reads the document it
            ' leaves there.
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ro
            End If

            'Verification que le document est actif
            ro = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ro
            End If

            'Verification si tableau 1 divisé en 3 colonnes et 3 lignes
            ro = My.Component.PreTest.isTableOk(Resources, oDocument, 1, 1, 3, 3, 9)
            ' The existing comment names table 1, which is also the table whose first row Test
            ' grades. A 3 by 3 layout is expected there before grading.
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ro
            End If

            'Verification si la numérotation automatique est ok
            ro = My.Component.PreTest.IsNumberparagraphOK(Resources, oDocument, pioUserParameters)
            ' This is the only PreTest check that receives pioUserParameters, so it gets Nothing
            ' if PreInit ended early.
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ro
            End If

            'Verification du signet e01
            Dim arBookmarkName As String() = {"e01"}
            ' Only the bookmark named e01 is passed for checking.
            ro = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, arBookmarkName)
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ro
            End If

            'Verification du theme 
            ro = My.Component.PreTest.isOfficeTheme(Resources, oDocument.DocumentTheme)
            ' DocumentTheme is read straight from oDocument. An exception while reading it, other
            ' than a WindowsApplicationException, is wrapped as AU3x5506_PreTest_Error.
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ro
            End If


        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_PreTest_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oErr


        Finally
            ' Drops the local document reference on every exit, including the early returns from
            ' inside the Try.
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' The returned ReadyState only reports that grading ran. The verdict goes into result: a score
    ''' of 0 with the message of the first failed check, or 100 with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As PluginInterfaces.AssignedUnit.Result) As PluginBase.AssignedUnit.ReadyState
        Dim oDocument As WordInterop.Document = Nothing
        Dim oRow As WordInterop.Row = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A fresh Result replaces whatever the caller passed ByRef, so no score or message from an
        ' earlier attempt carries over.
        result = New PluginInterfaces.AssignedUnit.Result

        ' This read happens before the Try, so an exception here is not wrapped into
        ' AU3x5506_Test_Error.
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        'Verification des attributs des cellules 
        Try
            ' Only row 1 of table 1 is graded, and Word collections start at 1. A missing table or
            ' row throws and is wrapped as AU3x5506_Test_Error.
            oRow = oDocument.Tables(1).Rows(1)

            'Verification si bordure du bas None
            If Not BottomBorder(oRow) Then
                ' A failing grade still returns an Ok state, so the caller treats the attempt as
                ' graded rather than as an error.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification si autres bordures None
            If OtherBorder(oRow) Then
                ' The checks stop at the first failure. For example, a row whose bottom borders
                ' are all 3 pt but whose second cell keeps a top border passes BottomBorder, makes
                ' OtherBorder return True, and yields Html_Response_B without ColorsOK being read.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification des reglages couleurs OK
            If Not ColorsOK(oRow) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the bottom borders, side and top borders, and shading all match.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            'Trace solution si echec global
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_Test_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oErr
        Finally
            ' Drops the local document reference whether grading returned early, finished or
            ' threw.
            oDocument = Nothing
        End Try

        ' Logged only after a full pass. The early-failure returns above log the response key
        ' instead.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As PluginBase.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim ro As PluginBase.AssignedUnit.ReadyState
            'Taches communes entre les fonctions PreInit, Init, PreTest et TestComplete
            ro = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok state from CommonTasks skips every restore and close step below.
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state still deletes the working and template files. A non-Ok
                ' result from that deletion is returned in its place; otherwise the original None
                ' state is returned.
                If ro.ReadyState = PluginBase.AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Suppression des fichiers dans les dossiers de travail
                    Dim roClose As PluginBase.AssignedUnit.ReadyState
                    roClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If roClose.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return roClose
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ro
            End If

            'Restauration des parametres doc
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres fichiers
            ro = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document settings are restored and the working file closed before the other files. A
            ' non-Ok result from closing the other files returns before the application settings
            ' are restored or the folders are cleared.
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ro
            End If

            'Restauration des parametres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Suppression des fichiers dans les dossiers de travail
            ro = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The working and template folders are cleared last, after the files are closed and
            ' the application settings restored.
            If ro.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ro
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_TestComplete_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oErr

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every close and delete step reported Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " * Fonctions "
    '=================================================================================================
    ' Vérification si bordure du bas de 3 pt sur toutes les colonnes dans le tableau
    '=================================================================================================
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Levé si "Une erreur est survenue durant la vérification de la fonction BottomBorder du point : ", Me.GetType().ToString()</exception>
    Private Function BottomBorder(ByVal oRow As WordInterop.Row) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "BottomBorder")

        Try

            ' A row with no cells skips the loop and returns True.
            For i = 1 To oRow.Cells.Count

                ' Each cell needs a visible bottom line. The style is checked before the width, so
                ' a cell with no bottom line fails here whatever width is reported.
                If oRow.Cells(i).Borders(WordInterop.WdBorderType.wdBorderBottom).LineStyle = WordInterop.WdLineStyle.wdLineStyleNone Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BottomBorder", "False")
                    Return False
                End If

                ' Any width other than wdLineWidth300pt fails. For example, in a 3-cell row where
                ' cell 3 has a 1½ pt bottom line, cells 1 and 2 pass and False is returned at i =
                ' 3.
                If oRow.Cells(i).Borders(WordInterop.WdBorderType.wdBorderBottom).LineWidth <> WordInterop.WdLineWidth.wdLineWidth300pt Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BottomBorder", "False")
                    Return False
                End If

            Next

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BottomBorder", "True")
            ' Every cell had a 3 pt bottom line, or the row had no cells.
            Return True


        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BottomBorder")
            Throw

        Catch ex As Exception
            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction BottomBorder du point : " & Me.GetType().ToString(), ex)
            ' Tags wrapped exceptions from the border reads so that the log points at this check
            ' rather than at Test.
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_BottomBorder_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BottomBorder")
            Throw oErr
        End Try


    End Function

    '=================================================================================================
    ' Vérification si bordure haut, gauche ou droite pour une des cellules
    '=================================================================================================
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Levé si "Une erreur est survenue durant la vérification de la fonction TopBorder du point : ", Me.GetType().ToString()</exception>
    Private Function OtherBorder(ByVal oRow As WordInterop.Row) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "OtherBorder")

        Try
            ' The loop scans the same row that BottomBorder checked. The return value is inverted
            ' from the other checks: True here means a failure in Test.
            For i = 1 To oRow.Cells.Count

                ' VB's Or evaluates all three border reads for a cell rather than stopping at the
                ' first true one. Any top, left or right line on any cell makes the row fail.
                If oRow.Cells(i).Borders(WordInterop.WdBorderType.wdBorderTop).LineStyle <> WordInterop.WdLineStyle.wdLineStyleNone Or oRow.Cells(i).Borders(WordInterop.WdBorderType.wdBorderLeft).LineStyle <> WordInterop.WdLineStyle.wdLineStyleNone Or oRow.Cells(i).Borders(WordInterop.WdBorderType.wdBorderRight).LineStyle <> WordInterop.WdLineStyle.wdLineStyleNone Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OtherBorder", "True")
                    Return True
                End If

            Next
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OtherBorder", "False")
            ' A row with no cells, or with no top, left or right line on any cell, returns False,
            ' which Test treats as a pass.
            Return False

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OtherBorder")
            Throw

        Catch ex As Exception
            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TopBorder du point : " & Me.GetType().ToString(), ex)
            ' This number is set only for exceptions that are not already
            ' WindowsApplicationException, which are rethrown as they are above.
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_OtherBorder_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "OtherBorder")
            Throw oErr
        End Try

    End Function

    '=================================================================================================
    ' Vérification du réglage de la couleur des lignes et fond des cellules
    '=================================================================================================
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">Levé si "Une erreur est survenue durant la vérification de la fonction ColorsOK du point : ", Me.GetType().ToString()</exception>
    Private Function ColorsOK(ByVal oRow As WordInterop.Row) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "ColorsOK")

        Try

            ' A row with no cells skips the loop and returns True.
            For i = 1 To oRow.Cells.Count

                ' Every cell must have a ForegroundPatternColor and a BackgroundPatternColor equal
                ' to the fixed values compared here. A single cell that differs in either one
                ' fails the whole row.
                If oRow.Cells(i).Shading.ForegroundPatternColor <> -16777216 Or oRow.Cells(i).Shading.BackgroundPatternColor <> -704577537 Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ColorsOK", "False")
                    Return False
                End If
            Next
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ColorsOK", "True")
            ' Every cell matched both shading values.
            Return True

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ColorsOK")
            Throw

        Catch ex As Exception
            'Trace solution general si echec global
            Dim oErr As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ColorsOK du point : " & Me.GetType().ToString(), ex)
            ' Tags wrapped exceptions from the shading reads with this check's own number.
            oErr.ErrorNumber = enuExceptionNumber.AU3x5506_ColorsOK_Error
            Trace.TraceError("Error : " & oErr.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ColorsOK")
            Throw oErr
        End Try

    End Function

#End Region
    '=================================================================================================
    ' Définition des Exceptions
    '=================================================================================================
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each value names the method that wrapped the exception, so a logged ErrorNumber points
        ''' straight to the failing phase or check.
        ''' </summary>
        AU3x5506_PreInit_Error = 2203770
        AU3x5506_Init_Error = 2203771
        AU3x5506_InitComplete_Error = 2203772
        AU3x5506_PreTest_Error = 2203773
        AU3x5506_Test_Error = 2203774
        AU3x5506_TestComplete_Error = 2203775
        AU3x5506_BottomBorder_Error = 2203776
        AU3x5506_ColorsOK_Error = 2203778
        AU3x5506_OtherBorder_Error = 2203779
    End Enum
    'END_UPDATE ==============================================================================

End Class
