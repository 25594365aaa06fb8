Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Windows
Imports Jalralor.Editions.Common.Compression

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports ExcelComponent = Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component

''' <summary>
''' Exercise unit for the password exercise. Init copies and opens the workbook. InitComplete
''' adds comments at L13 and J16 and saves. PreTest checks the workbook state. Test scores on
''' HasPassword. TestComplete closes files and restores the saved user parameters.
''' </summary>
Friend Class AU4x5810
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set in PreInit and handed back to RestoreParamUser in TestComplete. It stays Nothing if
    ''' PreInit returns early on an invalid application state.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' One error number per phase. Only the generic Catch blocks set these on the wrapping
    ''' exception; a WindowsApplicationException is rethrown with its own number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x5810_PreInit_Error = 2180331
        AU4x5810_Init_Error = 2180332
        AU4x5810_InitComplete_Error = 2180333
        AU4x5810_PreTest_Error = 2180334
        AU4x5810_Test_Error = 2180335
        AU4x5810_TestComplete_Error = 2180336
    End Enum

#Region " Public Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get

    End Property

#End Region

#Region " Protected Property "

    ''' <summary>
    ''' CType cast of the base field. pioPaths must hold an ExcelComponent.Paths or Nothing,
    ''' otherwise the getter throws InvalidCastException.
    ''' </summary>
    Protected Property Paths() As ExcelComponent.Paths
        Get
            Return CType(pioPaths, ExcelComponent.Paths)
        End Get

        Set(ByVal poValue As ExcelComponent.Paths)
            pioPaths = poValue
        End Set
    End Property

#End Region

#Region " Public Methods "

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace Help beginning
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' Any state other than Ok is returned unchanged. CommonTasks and SaveParamUser are
            ' then skipped, so there are no user parameters to restore later.
            Dim rState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            'The component has a problem with Excel
            If rState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rState
            End If

            'Common tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Save user parameters
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Rethrown as is, so the error number from the failing helper reaches the caller
            ' instead of the PreInit number.
            Throw

        Catch ex As Exception
            ' The original exception is kept as the inner exception. The message text is
            ' French, like the other phases.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5810_PreInit_Error, Integer)
            Trace.TraceError("Error : " & oEx.ToString)

            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oEx
        End Try

        'Trace Help end
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace Help beginning
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        'Reset the active workbook and workbooks
        Dim oWorkBk As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            'Déclaration du dictionnaire contenant les fichiers sources à déplacer
            Dim poFolderinfo As New FolderInfos
            poFolderinfo.SourceFolder = Paths.SourceFilePath
            ' The copy goes to Paths(Resources). PreTest and TestComplete look for the
            ' workbook in the same folder, so all three must stay in step.
            poFolderinfo.DestinationFolder = Paths(Resources)

            ' The "File_DestinationName_1" key also names the file opened below and the file
            ' PreTest looks up and checks for a hidden window. A different target name here
            ' breaks those checks.
            Dim poFileinfo As New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            poFolderinfo.FileInfosList.Add(poFileinfo)

            ' The copy must finish before the Open below, which reads the file from
            ' DestinationFolder.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(poFolderinfo)

            'Open working document
            oWorkBk = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(poFolderinfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' InitComplete and Test work on ActiveWorkbook rather than on a path, so this
            ' workbook has to be the active one when they run.
            oWorkBk.Activate()

            If Not (oWorkBk Is Nothing) Then
                ' Maximizes the active window, which after Activate is this workbook's window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Common tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim o_ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            o_ex.ErrorNumber = CType(enuExceptionNumber.AU4x5810_Init_Error, Integer)
            Trace.TraceError("Error : " & o_ex.ToString)

            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw o_ex
        Finally
            ' Release of native objects 
            oWorkBk = Nothing
        End Try

        'Trace Help end
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace Help beginning
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        'Definition of objects
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            'Get the active workbook
            oWorkBook = CType(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook)


            'Positionner des commentaires sur les cellules
            Dim dicCoordonees As Object(,) = New Object(1, 1) {}
            ' Each row pairs an index (column 0) with a cell address (column 1): 1 with L13, 2
            ' with J16. PreTest checks IsCommentOK with the same pairs, so a change here must
            ' be matched there.
            dicCoordonees(0, 0) = 1
            dicCoordonees(0, 1) = "L13"
            dicCoordonees(1, 0) = 2
            dicCoordonees(1, 1) = "J16"
            My.Component.InitComplete.CreateComment(Resources, oWorkBook, dicCoordonees)

            ' A fresh array for ActiveCell. Both entries use A1.
            dicCoordonees = New Object(1, 1) {}
            dicCoordonees(0, 0) = 1
            dicCoordonees(0, 1) = "A1"
            dicCoordonees(1, 0) = 2
            dicCoordonees(1, 1) = "A1"
            My.Component.InitComplete.ActiveCell(Resources, oWorkBook, dicCoordonees)


            ' Saves so the file on disk already holds the comments and the A1 selection before
            ' the learner starts.
            DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).Save()


        Catch ex As WindowsApplicationException ' on trace soigneusement en interceptant séparemment les 2 types d'erreur possible
            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim o_ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            o_ex.ErrorNumber = CType(enuExceptionNumber.AU4x5810_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & o_ex.ToString)

            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw o_ex
        Finally
            oWorkBook = Nothing
        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace Help beginning
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        'Definition of objects
        Dim oWorkBk As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            ' The checks run in a fixed order. The first state that is not Ok is
            ' returned and the remaining checks are skipped.
            Dim olRet As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Common tasks
            olRet = My.Component.PreTest.CommonTasks(Me.Resources)
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                'End of Pre-Test part 
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

            'Setting the focus on the application
            My.Component.ApplicationManager.Activate()

            'Check make sure application is in edit mode
            olRet = My.Component.PreTest.IsInEditMode(Me.Resources)
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                'End of Pre-Test part 
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

            'Check if the workbook exists
            olRet = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBk, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                'End of Pre-Test part 
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

            'Check if workbook is an hide window
            olRet = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                'End of Pre-Test part 
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

            'Check if the workbook is active
            olRet = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBk)
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                'End of Pre-Test part 
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

            'Check the sheet number
            olRet = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBk)
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                'End of Pre-Test part 
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

            'Check the name of the sheet
            olRet = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBk)
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                'End of Pre-Test part 
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

            'Check the comment of the workflow
            ' Rule 1
            olRet = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBk, 1, "L13")
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                'End of Pre-Test part 
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

            ' Rule 2
            olRet = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBk, 2, "J16")
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return olRet
            End If

        Catch ex As WindowsApplicationException
            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5810_PreTest_Error, Integer)
            Trace.TraceError("Error : " & oEx.ToString)

            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oEx

        Finally
            'Reset the active workbook and workbooks
            oWorkBk = Nothing

        End Try

        'Trace Help end
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        ' Reached only when every check passed.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Result initialization
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        'Definition of Objects
        Dim oWorkBk As Microsoft.Office.Interop.Excel.Workbook = CType(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook)

        'Trace Help beginning
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            ' Scoring is all or nothing: 0 without a password, 100 with one. Both paths return
            ' Ok, so a missing password is a scored answer, not an error.
            If oWorkBk.HasPassword = False Then
                'The user has not password protected the file
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                'Trace Help end
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                ' Returns directly and skips the success lines below, so the score stays 0
                ' with the Html_Response_A message.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Success
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim o_ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            o_ex.ErrorNumber = CType(enuExceptionNumber.AU4x5810_Test_Error, Integer)
            Trace.TraceError("Error : " & o_ex.ToString)

            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw o_ex
        Finally
            ' Release of native objects                 
            oWorkBk = Nothing
        End Try

        'Trace Help end
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Returns a new Ok instead of MyBase.Test().
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim olRet As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace Help beginning
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' Common tasks
            olRet = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Si olRet n'est pas réussit on vérifie si l'erreur est "all files closed"
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None triggers the cleanup of exercise and template files.
                ' Other failing states are returned without it. Even after a successful
                ' cleanup, the original failing olRet is still returned.
                If olRet.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Close all excel files in Jalralor’s exercises folder in all working documents comes from templates
                    Dim olRetClose As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' A failed cleanup takes precedence over the CommonTasks state.
                    If olRetClose.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace Help end
                        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return olRetClose
                    End If

                End If
                'Trace Help end
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return olRet
            End If

            'Check make sure application is in edit mode
            olRet = My.Component.PreTest.IsInEditMode(Me.Resources)
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return olRet
            End If

            'Close the working file if needed
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close others working files if needed
            olRet = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return olRet
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)


            'Close all excel files in Jalralor’s exercises folder in all working documents comes from templates
            olRet = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If olRet.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace Help end
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return olRet
            End If

        Catch ex As WindowsApplicationException
            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim o_ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            o_ex.ErrorNumber = CType(enuExceptionNumber.AU4x5810_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & o_ex.ToString)

            'Trace Help end
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw o_ex
        End Try

        'Trace Help end
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' Reached only when every close step reported Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
