' Runs one Excel exercise through the base class's lifecycle, from setup and readiness checks to
' scoring and cleanup. PreInit checks the application and saves the user's settings into
' pioUserParameters. Init copies two resource-named files into a working folder and opens the
' first in Excel, and InitComplete adds a comment at K9, places the cursor at G2 and saves.
' PreTest runs a chain of readiness checks on that workbook, stopping at the first non-OK state,
' and Test scores the first sheet by counting its pictures and checking one picture's original
' size. TestComplete closes files, restores the settings PreInit saved and clears the working
' folders. Inside its Try block, each method rethrows a WindowsApplicationException unchanged and
' wraps any other exception in one carrying its own number from enuExceptionNumber.
Imports AssignedUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions.Err
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Common
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1

''' <summary>
''' Resources and the pioPaths field are not declared here, so they come from AssignedUnitModel;
''' each phase override that completes normally ends by returning the matching base method's result.
''' </summary>
Friend Class AU4x5422

    Inherits AssignedUnitModel

#Region "Private Variables"
    '----------------------------------------------------------------------------------------------------
    '	Nom		:	pioUserParameters
    '	Type	:	Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.UserParameters
    '	Role	:	Stocker paramétres utilisateur
    '	Accés	:	Privés
    '----------------------------------------------------------------------------------------------------
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Each value is set as ErrorNumber only in the general Catch of the method it names, so a
    ''' logged number tells which method wrapped the failure.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5422_PreInit_Error = 2180005
        AU4x5422_Init_Error = 2180006
        AU4x5422_InitComplete_Error = 2180007
        AU4x5422_PreTest_Error = 2180008
        AU4x5422_Test_Error = 2180009
        AU4x5422_TestComplete_Errorv = 2180010
        AU4x5422_iCountPicture_Error = 2180011
        AU4x5422_isJALRALORPicture_Error = 2180031


    End Enum


#End Region


#Region "Properties"
    '----------------------------------------------------------------------------------------------------
    '	Nom		:	Guid
    '	Type	:	System.Guid
    '	Role	:	Identifiant du point à évaluer
    '	Accés	:	public
    '----------------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property

    '----------------------------------------------------------------------------------------------------
    '	Nom		:	Paths
    '	Type	:	
    '			Get	:Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
    '			Set :Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
    '	Role	:Gestion des dossiers et des fichiers 
    '	Accés	:protected
    '----------------------------------------------------------------------------------------------------
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            ' Shadows hides the base Paths member, but the getter and setter still use the
            ' inherited pioPaths field, so both views share one stored value; callers use its
            ' default indexed form, Paths(Resources), to get the destination folder.
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Implemented Methods"



    '----------------------------------------------------------------------------------------------------
    '	Nom		:	PreInit
    '	Type	:	Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    '	argument:	
    '	Role	:	Traitement de pré-initialisation
    '	Accés	:	Public
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables

        'Trace 
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' If an exception escapes this Try, the final base call is skipped, and the caller gets
        ' either the original WindowsApplicationException or a wrapped one.
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-OK validation returns at once, before CommonTasks and SaveParamUser run, so
            ' pioUserParameters stays unset on this path.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            ' The object kept here is the one TestComplete later passes to RestoreParamUser; it is
            ' the only state this class holds between the phases.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' An exception already of the application's own type is rethrown as it is, so its
            ' inner ErrorNumber is not replaced by this method's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with a French message naming the runtime type, so the
            ' original stays available as the inner exception.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5422_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx

        End Try

        'Trace 
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when validation returned OK and no exception occurred; the base class then
        ' supplies the ready state.
        Return MyBase.PreInit()

    End Function

    '----------------------------------------------------------------------------------------------------
    '	Nom		:	Init
    '	Type	:	Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    '	argument:	
    '	Role	:	Prépare les environnements de travail et les fichiers nécessaire à l'exécution des exercices.	
    '	Accés	:	Public
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        'Trace 
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Source is the exercise's source path, and the destination is the working folder the
            ' indexed Paths property gives for these resources.
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Two source and destination name pairs are read from resources by fixed keys; the
            ' first destination name is reused later to open, find and check the workbook.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.resources.GetStringValue("File_SourceName_1"), Me.resources.GetStringValue("File_DestinationName_1"))
            Call oFolderInfos.FileInfosList.Add(oFileInfos)
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.resources.GetStringValue("File_SourceName_2"), Me.resources.GetStringValue("File_DestinationName_2"))
            Call oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Both files are copied before anything is opened, so Excel opens the copy in the
            ' working folder and never the source file.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)


            ' The path is built from the same destination folder and first destination name that
            ' PreTest later passes to GetWorkBook, so both phases point to the same file.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.resources.GetStringValue("File_DestinationName_1"))))

            ' Activating the opened workbook makes it the ActiveWindow maximised just below, and
            ' the ActiveWorkbook that InitComplete and Test read.
            oWorkbook.Activate()

            If Not oWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks gets the source path and a full path made by joining the personal folder
            ' with the exercise folder from resources.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5422_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally
            ' Setting these locals to Nothing only drops this method's references; the workbook
            ' stays open in Excel for the later phases.
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    '----------------------------------------------------------------------------------------------------
    '	Nom		:	InitComplete
    '	Type	:	Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    '	argument:	
    '	Role	:	Traitement de finalisation de l'initialisation
    '	Accés	:	Public
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim tabCell As Object(,)
        Dim tabCellQCM As Object(,)

        'Trace 
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The workbook is not reopened here; the method works on whatever is active, which
            ' after Init is the copied first file.
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Créer des commentaires
            tabCellQCM = New Object(0, 1) _
                     {{1, "K9"}}
            ' Object(0, 1) holds one row of two values: 1 and the address K9. This is the same
            ' pair PreTest later passes to IsCommentOK.
            My.Component.InitComplete.CreateComment(Me.Resources, oWorkbook, tabCellQCM)

            'Active cell
            tabCell = New Object(0, 1) _
                       {{1, "G2"}}
            ' The pair 1 and G2 goes through the same one-row layout to ActiveCell.
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkbook, tabCell)

            ' Saving after both edits writes the comment and cell position into the working copy
            ' before the exercise starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5422_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        Finally
            oWorkbook = Nothing
        End Try

        'Trace 
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    '----------------------------------------------------------------------------------------------------
    '	Nom		:	PreTest
    '	Type	:	Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    '	argument:	
    '	Role	:	Traitement de pré-test	
    '	Accés	:	Public
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Each check below returns its own non-OK state at once, so the caller gets only the
            ' first failure, and the base PreTest runs only if every check passes.
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Excel is brought forward after the common tasks and before the edit-mode check and
            ' the workbook lookups.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The workbook variable starts as Nothing and is passed with the full path of the file
            ' Init opened; the later checks receive this same variable.
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' This check takes the file name alone, not the workbook object.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Sheet 1 and K9 match the comment InitComplete created.
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, 1, "K9")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' This text-box check also targets sheet 1, the sheet that Test scores.
            oReadyState = My.Component.PreTest.IsTextBoxOK(Me.Resources, oWorkbook, 1)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5422_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        Finally
            oWorkbook = Nothing
        End Try
        'Trace 
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Only reached after every check above returned OK.
        Return MyBase.PreTest()

    End Function

    '----------------------------------------------------------------------------------------------------
    '	Nom		:	Test
    '	Type	:	Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    '	argument:	ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
    '	Role	:	Test du point à évaluer.
    '	Accés	:	Public
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' oPoint is filled ByRef by iCountPicture and then handed to isJALRALORPicture, which is
        ' why the picture count is tested first.
        Dim iCount As Integer = 0
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oPoint As Microsoft.Office.Interop.Excel.Shape = Nothing

        ' A new Result always replaces whatever the caller passed, so Score and Message never
        ' carry values from an earlier run.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' This line and the one above run before tracing starts and outside the Try, so an error
        ' here is not wrapped with AU4x5422_Test_Error.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Trace 
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'sélectionner la feuille 1
            oWorksheet = oWorkbook.Sheets.Item(1)

            'vérifier le nombre d'images dans la feuille1
            iCount = iCountPicture(oWorksheet, oPoint)

            ' The count is checked before the size because isJALRALORPicture needs exactly one
            ' picture. With zero, oPoint is still Nothing. With more than one, it holds only the
            ' last picture found.
            If iCount = 0 Then
                ' A missing picture is still a completed test: the score is 0, the message key is
                ' Html_Response_A, and the ready state is OK, not an error.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

            ElseIf iCount > 1 Then
                ' Two or more pictures on sheet 1, counting linked ones, also score 0, with the
                ' message key Html_Response_B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

            ElseIf Not isJALRALORPicture(oPoint) Then
                ' Reached only when the count is exactly 1, so oPoint holds the single picture; a
                ' size mismatch scores 0 with Html_Response_C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

            Else
                ' Full marks need exactly one picture on sheet 1 whose original size matches the
                ' resource values; there is no partial score between 0 and 100.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            ' The early Returns above still run the Finally below, which releases the three Excel
            ' references on every path.
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5422_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        Finally
            oWorkbook = Nothing
            oWorksheet = Nothing
            oPoint = Nothing
        End Try

        'Trace
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Only the success path ends with the Ok trace; the failure returns logged their message
        ' key in their own end traces.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)
    End Function

    '----------------------------------------------------------------------------------------------------
    '	Nom		:	TestComplete
    '	Type	:	Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    '	argument:	
    '	Role	:	Traitement de post-test	
    '	Accés	:	Public
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables
        Dim iCloseFileNum As Integer = 1
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace 
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' CommonTasks runs first. When its state is None, the working and template folders are
        ' cleared before returning, and a failed clearing is returned instead of the None state.
        Try
            'Appel des taches classiques de la méthode TestComplete
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            'en cas de problème autre que la présence d'un fichier ouvert sortir de la méthode
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                'Si msgbox non présent contient la valeur Warning
                If oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    'Éliminer tous les fichiers  présent dans les dossiers Jalralor et STDB
                    Dim oReadyStateFolders As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.resources)
                    'Sortir de la méthode en cas de problème
                    If oReadyStateFolders.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' The folder-clearing failure takes precedence over the CommonTasks state.
                        Return oReadyStateFolders
                    End If
                End If
                'Sortir de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' When the clearing succeeds, or the state was something other than None, the
                ' caller gets the original CommonTasks state.
                Return oReadyState
            End If

            ' This uses the same edit-mode check as PreTest, so no file is closed while Excel is
            ' still in edit mode.
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            'Fermer un fichier de travail 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, iCloseFileNum)
            'Fermer les fichiers ouvert pendant l'exercice sans enregistrer les modifications
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' If CloseOtherFiles fails, the method returns here, so RestoreParamUser and the final
            ' folder clearing are not reached on this path.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                'sortir de la méthode en cas de problème
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            'Restoration des paramétre utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'Supprimer tous les fichiers des dossier Jalralor et STDB
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.resources)
            'Sortir de la méthode en cas de problème
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.OK Then
                ' The folders are cleared only after the user settings from PreInit have been
                ' restored.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5422_TestComplete_Errorv
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        'Trace 
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Only after every step returned OK is the base TestComplete called.
        Return MyBase.TestComplete()
    End Function

    '----------------------------------------------------------------------------------------------------
    '	Nom		: iCountPicture
    '	Type	: int
    '	argument: ByVal oSheet As Excel.Worksheet
    '	argument: ByRef oShape As Excel.Shape
    '	Role	: compter le nombre d'images dans la feuille
    '	Accés	: private
    '----------------------------------------------------------------------------------------------------
    Private Function iCountPicture(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet, ByRef oShape As Microsoft.Office.Interop.Excel.Shape) As Integer

        ' oShape2 holds each shape in turn for the type test, while the ByRef oShape receives only
        ' the matches.
        Dim oShape2 As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim Count As Integer = 0

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "iCountPicture")

        Try
            ' Excel's Shapes collection is 1-based, so the loop runs from 1 to Count; an empty
            ' sheet skips the loop and returns 0.
            For i As Integer = 1 To oSheet.Shapes.Count
                oShape2 = oSheet.Shapes.Item(i)
                ' Both embedded and linked pictures count, and any other shape type is ignored; Or
                ' evaluates both sides, so Type is read twice for each shape.
                If oShape2.Type = MsoShapeType.msoPicture Or oShape2.Type = MsoShapeType.msoLinkedPicture Then
                    ' Each match overwrites oShape, so it ends as the last picture found. For
                    ' example, with a text box, a picture and a linked picture, the count is 2 and
                    ' oShape is item 3. With no match, the caller's reference is left as it was.
                    oShape = oSheet.Shapes.Item(i)
                    Count += 1
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "iCountPicture")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5422_iCountPicture_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "iCountPicture")
            Throw oEx

        Finally
            oShape2 = Nothing
        End Try

        ' The count is written to the end trace as text before it is returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "iCountPicture", Count.ToString)
        Return Count
    End Function

    '----------------------------------------------------------------------------------------------------
    '	Nom		:	isJALRALORPicture()
    '	Type	:	bool
    '	argument:	ByVal oShape As Excel.Shape
    '	Role	:	Vérification de la taille
    '	Accés	:	Private
    '----------------------------------------------------------------------------------------------------
    Private Function isJALRALORPicture(ByVal oShape As Microsoft.Office.Interop.Excel.Shape) As Boolean
        ' This helper instance is used only to turn the two resource strings into values that can
        ' be compared with the rounded picture dimensions.
        Dim Common As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.Common()

        'Trace 
        TraceHelp.DebutTrace(Me.GetType.ToString, "isJALRALORPicture")

        Try
            ' The function name holds the result, so any path that does not set True returns
            ' False.
            isJALRALORPicture = False
            ' The current size is saved before the rescale below, so it can be put back after the
            ' check.
            Dim picHeight = oShape.Height
            Dim picWidth = oShape.Width
            ' Scaling both axes to 1 relative to the original picture removes any resizing, so the
            ' check compares the picture's own size, not how large it now appears.
            oShape.ScaleWidth(1, MsoTriState.msoTrue)
            oShape.ScaleHeight(1, MsoTriState.msoTrue)

            Try
                ' Both dimensions are rounded to one decimal and must equal their resource values,
                ' and And evaluates both sides. For example, a Crop.PictureWidth of 120.04 rounds
                ' to 120.0 and matches only if Var_PictureWidth converts to 120.
                If Math.Round(oShape.PictureFormat.Crop.PictureWidth, 1) = Common.convertDecimalSeparator(Me.Resources.GetStringValue("Var_PictureWidth")) And Math.Round(oShape.PictureFormat.Crop.PictureHeight, 1) = Common.convertDecimalSeparator(Me.Resources.GetStringValue("Var_PictureHeight")) Then
                    isJALRALORPicture = True
                End If
            Catch e As ArgumentException
                ' An ArgumentException from the size check counts as a wrong picture, not an
                ' error, and because it is caught here the size restoration below still runs.
                isJALRALORPicture = False
            End Try

            ' Restoring the saved width and height leaves the sheet looking as it did before the
            ' check.
            oShape.Width = picWidth
            oShape.Height = picHeight

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5422_isJALRALORPicture_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw oEx

        Finally
            Common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture", isJALRALORPicture.ToString)
        ' Returns the value built up in the function name, after it has been logged in the end
        ' trace.
        Return isJALRALORPicture
    End Function

#End Region

End Class
