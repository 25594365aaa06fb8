Imports System.ComponentModel
Imports Jalralor.Editions.Mediaplus.Components
Imports Jalralor.Editions.Mediaplus.Common.Enumerations
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Exceptions.WindowsApplicationException
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>
''' JALRALOR Mediaplus Euture Assigned Unit Class
''' </summary>
''' <remarks>
''' CA : ComponentCoupling
''' CP : ComponentPagesCount
''' CC : ComponentCyclomaticComplexity
''' CD : ComponentDepthOfInheritanceTree
''' CI : ComponentInheritanceCoupling
''' CL : ComponentClassCoupling
''' </remarks>
Class AU4x5502
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Assigned unit guid
    ''' </summary>
    ''' <value>Assigned Unit GUID</value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property


    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' This holds the last index returned by GetCustomListNum in InitComplete, with 0 meaning no
    ''' match.
    ''' </summary>
    Private lNumCustomList As Integer = 0
    ''' <summary>
    ''' This is the custom list count after the conflicting lists are deleted in InitComplete.
    ''' TestComplete deletes lists down to this count.
    ''' </summary>
    Private lCountList As Long

    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Operations to do just before the beginning of the test
    ''' </summary>
    ''' <returns>
    ''' <em>ReadyState.EnuReadyState.Ok</em> if the assigned unit is in a ready state <br/>
    ''' <em>ReadyState.EnuReadyState.None</em> if an error occurs 
    ''' </returns>
    ''' <remarks>
    ''' Checks the application process and then create an instance for component classes<br/>
    ''' Followed by checking the environnement of the ApplicationProcessName<br/>
    ''' Like : Does the component object used exist ?<br/>
    ''' Followed by saving the user configuration of the current application<br/>
    ''' Use the component classes instanciated first<br/>
    ''' </remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            'Verify application of the assigned unit
            Dim oReadState As ReadyState
            ' Nothing is copied or saved when the application check fails. The non-Ready state
            ' goes back to the caller as it is.
            oReadState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If

            'CopyFiles, User config, registry, ...
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Regarde sauvegarde des paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'remontée de l'erreur
            Throw
        Catch ex As Exception
            ' Exceptions that are already a WindowsApplicationException pass through unchanged.
            ' Any other exception is wrapped, given this phase's number, traced and rethrown, so
            ' the calling thread receives it.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x5502_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'on catch pas car appelé dans un thread
            Throw e
        End Try

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)

        ' After the local steps succeed, the final state comes from the base class.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Operations to do during the initialization of the assigned unit evaluation
    ''' </summary>
    ''' <returns>
    ''' <em>ReadyState.EnuReadyState.Ok</em> if the assigned unit is in a ready state <br/>
    ''' <em>ReadyState.EnuReadyState.None</em> if an error occurs 
    ''' </returns>
    ''' <remarks>
    ''' Copy file from template folder to Jalralor Document Folder<br/>
    ''' Open a workbook file<br/>
    ''' Make sure the application is maximized
    ''' </remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oNewFile As Client.Plugin.Base.Component.FileInfos
        Dim oFolder As Client.Plugin.Base.Component.FolderInfos

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)

        Try
            'Copie des fichiers
            oFolder = New Client.Plugin.Base.Component.FolderInfos
            oFolder.SourceFolder = Paths.SourceFilePath
            oFolder.DestinationFolder = Paths.Item(Resources)
            oNewFile = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolder.FileInfosList.Add(oNewFile)
            'copy files from template to jalralor-exercise
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolder)
            ' The opened path is the copy in the destination folder, not the template. PreTest
            ' looks up the same combined path, so the two must stay aligned.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'set the window to the full screen size
            CType(oWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Copie des fichiers, zip des rdu, dll et plugin
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'remontée de l'erreur
            Throw
        Catch ex As Exception
            ' The same wrapping applies here, with the Init number.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x5502_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'on catch pas car appelé dans un thread
            Throw e
        Finally
            ' The references are cleared in Finally so that the COM objects are dropped on both
            ' the success path and the error path.
            oWorkBook = Nothing
            oNewFile = Nothing
            oFolder = Nothing
        End Try

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Operations to do once the initialisation of the assigned unit evaluation is done
    ''' </summary>
    ''' <returns>
    ''' <em>ReadyState.EnuReadyState.Ok</em> if the assigned unit is in a ready state <br/>
    ''' <em>ReadyState.EnuReadyState.None</em> if an error occurs 
    ''' </returns>
    ''' <remarks>
    ''' Inform the user of developer actions<br/>
    ''' Raise the folder sleep time after the memo
    ''' </remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Dim aCustomListSheet2 As Object = {Resources.GetStringValue("Var_CustomList1"), Resources.GetStringValue("Var_CustomList2"), Resources.GetStringValue("Var_CustomList3"), Resources.GetStringValue("Var_CustomList4"), Resources.GetStringValue("Var_CustomList5")}
        Dim aCustomListSheet3 As Object = {Resources.GetStringValue("Var_CustomList1"), Resources.GetStringValue("Var_CustomList2"), Resources.GetStringValue("Var_CustomList3"), Resources.GetStringValue("Var_CustomList6"), Resources.GetStringValue("Var_CustomList5")}

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' This is a one-row, two-column array, because VB upper bounds are inclusive: (0,0)
            ' holds 1 and (0,1) holds "H24".
            Dim aCommentaire(0, 1)
            aCommentaire(0, 0) = 1
            aCommentaire(0, 1) = "H24"
            ' The pair (1, "H24") must stay in step with the IsCommentOK call in PreTest.
            ' Otherwise PreTest reports the workbook as not ready.
            My.Component.InitComplete.CreateComment(Resources, workBook, aCommentaire)
            ' This array has the same one-row layout, holding 1 and "C2".
            Dim aCellHide(0, 1)
            aCellHide(0, 0) = 1
            aCellHide(0, 1) = "C2"
            My.Component.InitComplete.ActiveCell(Resources, workBook, aCellHide)

            ' GetCustomListNum returns the index of a list whose items match the array exactly, or
            ' 0 when none does. Each lookup therefore removes at most one matching list, and the
            ' learner must create the expected list from scratch.
            lNumCustomList = My.Component.ApplicationManager.Application.GetCustomListNum(aCustomListSheet2)
            If lNumCustomList > 0 Then
                My.Component.ApplicationManager.Application.DeleteCustomList(lNumCustomList)
            End If

            ' lNumCustomList is reused here, so it holds only the index of this second lookup.
            lNumCustomList = My.Component.ApplicationManager.Application.GetCustomListNum(aCustomListSheet3)
            If lNumCustomList > 0 Then
                My.Component.ApplicationManager.Application.DeleteCustomList(lNumCustomList)
            End If


            ' The baseline count is taken only after the two conflicting lists are deleted. If it
            ' were taken before, it would be too high, and TestComplete would leave the learner's
            ' list in place.
            lCountList = My.Component.ApplicationManager.Application.CustomListCount

            ' The workbook is saved after the comment and the selected cell are applied, so the
            ' prepared state is the one on disk when the learner starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'remontée de l'erreur
            Throw
        Catch ex As Exception
            ' The message names the initialisation phase, but the number identifies InitComplete.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x5502_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'on catch pas car appelé dans un thread
            Throw e
        End Try

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)

        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Operations to do just before the beginning of the test
    ''' </summary>
    ''' <returns>
    ''' <em>ReadyState.EnuReadyState.Ok</em> if the assigned unit is in a ready state <br/>
    ''' <em>ReadyState.EnuReadyState.None</em> if an error occurs 
    ''' </returns>
    ''' <remarks>
    '''Checks the IsInEditModewhich ask sto close the dialog 
    '''Checks if its the correct excel workbook open excel
    '''Checks if its the correct number of sheets in the workbook
    '''Checks the name of the sheets in the workbook
    '''Checks the excel comment in cell H24
    '''</remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oReadState As ReadyState

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            'Checks the file existence, opened state,...
            oReadState = My.Component.PreTest.CommonTasks(Resources)
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If

            ' The application is brought to the front before the edit-mode check.
            My.Component.ApplicationManager.Activate()
            'Checks the IsInEditModewhich used to close the dialog 
            oReadState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If

            'Test le bon fichier Excel
            oReadState = My.Component.PreTest.GetWorkBook(Resources, workBook, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If

            'test que le bon fichier est HideState
            oReadState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If

            'test if its the active window
            oReadState = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If

            'Vérifie le bon nombre de feuilles
            oReadState = My.Component.PreTest.IsSheetNumberOK(Resources, workBook)
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If


            'Vérifie les noms de feuille
            oReadState = My.Component.PreTest.IsSheetsNameOK(Resources, workBook)
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If


            'Vérifie si le commentaire existe en H24
            oReadState = My.Component.PreTest.IsCommentOK(Resources, workBook, 1, "H24")
            If oReadState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadState
            End If

            'si rien n'a été déclenché
        Catch ex As WindowsApplicationException
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'remontée de l'erreur
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x5502_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'on catch pas car appelé dans un thread
            Throw e
        Finally
            workBook = Nothing
        End Try

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Call to verify that the expectations of the users are respected.
    ''' </summary>
    ''' <param name="result">Test Result </param>
    ''' <returns>
    ''' <em>ReadyState.EnuReadyState.Ok</em> if the assigned unit is in a ready state <br/>
    ''' <em>ReadyState.EnuReadyState.None</em> if an error occurs 
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim iRes1, iRes2 As Integer

        ' These arrays are built again here rather than shared with InitComplete. The
        ' aCustomListSheet3 items are listed in the same order as in InitComplete, because
        ' GetCustomListNum compares order as well as values.
        Dim aCustomListSheet2 As Object = {Resources.GetStringValue("Var_CustomList1"), Resources.GetStringValue("Var_CustomList2"), Resources.GetStringValue("Var_CustomList3"), Resources.GetStringValue("Var_CustomList4"), Resources.GetStringValue("Var_CustomList5")}
        Dim aCustomListSheet3 As Object = {Resources.GetStringValue("Var_CustomList1"), Resources.GetStringValue("Var_CustomList2"), Resources.GetStringValue("Var_CustomList3"), Resources.GetStringValue("Var_CustomList6"), Resources.GetStringValue("Var_CustomList5")}

        ' result is replaced before the Try, so the caller always receives a fresh Result, even
        ' when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
        Try

            ' Both lookups run before any branching so that the combination of the two results
            ' decides the score.
            iRes2 = My.Component.ApplicationManager.Application.GetCustomListNum(aCustomListSheet3)
            iRes1 = My.Component.ApplicationManager.Application.GetCustomListNum(aCustomListSheet2)

            ' The scoring reads as follows. Neither list found gives response A. Only the
            ' aCustomListSheet3 list found gives response B. Any case where the aCustomListSheet2
            ' list is found is a success, whatever iRes2 holds.
            If iRes2 = 0 And iRes1 = 0 Then
                result.Score = Score.Failure
                result.Message = Resources.GetStringValue("Html_Response_A")
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name, "Html_Response_A")
                ' The returned ReadyState reports that the unit ran normally, not the score. A
                ' failed attempt still returns Ready, and the score travels in result.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            Else

                If iRes2 <> 0 And iRes1 = 0 Then
                    result.Score = Score.Failure
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name, "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = Score.Success
                    result.Message = Resources.HtmlWellDone
                End If
            End If
        Catch ex As WindowsApplicationException
            'remontée de l'erreur
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            ' Scoring errors are wrapped with the Test number. A learner's failure is not an
            ' exception and never reaches this point.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x5502_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'on catch pas car appelé dans un thread
            Throw e
        Finally
            workbook = Nothing
        End Try

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name, "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Operations to do once the assigned unit evluation is done
    ''' </summary>
    ''' <returns>
    ''' <em>ReadyState.EnuReadyState.Ok</em> if the assigned unit is in a ready state <br/>
    ''' <em>ReadyState.EnuReadyState.None</em> if an error occurs 
    ''' </returns>
    ''' <remarks> Close add Files ,file in a jalralor folder , working file ,</remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            'Close working files and read the DataUserFile file, returning a ReadyState
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks reports None, the files in the exercise folders are closed
            ' first. The original state is returned unless that closing fails. Any other non-Ready
            ' state is returned at once, without closing anything.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oReturnReadyState As ReadyState
                    oReturnReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReturnReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                        Return oReturnReadyState
                    End If
                End If
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadyState
            End If

            'Test if the application is in edit mode
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadyState
            End If


            'tant que le nombre de liste personalisée est supérieur aux custom list du debut, on supprime la custum List
            Dim iNumCustom As Integer = My.Component.ApplicationManager.Application.CustomListCount

            ' Custom lists added while the test ran are removed from the top index downward until
            ' the count is back to the one taken in InitComplete. Excel appends a new list at the
            ' end, so lower indexes stay put. Built-in lists and lists the user already had are
            ' never touched. Example: 11 lists at the start and 2 added by the learner give 13, so
            ' 13 and then 12 are deleted and the loop stops at 11.
            While (iNumCustom > lCountList)
                My.Component.ApplicationManager.Application.DeleteCustomList(iNumCustom)
                iNumCustom = iNumCustom - 1
            End While

            ' The custom lists are cleaned up before the working file is closed, so the
            ' application still holds the same workbook while the lists are removed.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close others files
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadyState
            End If

            ' This restores the settings that PreInit saved into pioUserParameters. It runs only
            ' if every earlier step returned Ready.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)


            'Close files in jalralor folders
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'remontée de l'erreur
            Throw
        Catch ex As Exception
            ' If an exception occurs here, the user parameters are not restored and the remaining
            ' files are not closed.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x5502_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)
            'on catch pas car appelé dans un thread
            Throw e
        End Try

        Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.Name)

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Exception Number for this AssignedUnit
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' There is one consecutive number per phase, from 2179829 to 2179834, so a traced error
        ''' shows which phase it came from.
        ''' </summary>
        AU4x5502_PreInit_Error = 2179829
        AU4x5502_Init_Error = 2179830
        AU4x5502_InitComplete_Error = 2179831
        AU4x5502_PreTest_Error = 2179832
        AU4x5502_Test_Error = 2179833
        AU4x5502_TestComplete_Error = 2179834
    End Enum
End Class
