' Drives one Access exercise through the plug-in's ordered phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding the base model and returning a ready state.
' Setup copies a database into the user's personal folder, opens it, opens a form in design view,
' records a table's field names and tags the label already on the form. PreTest checks that Access
' is still in the expected state, Test grades the form as the user left it, and TestComplete
' closes the copy and restores the user settings saved at the start. Three pieces of state link
' the phases: user parameters (PreInit to TestComplete), the field-name list (InitComplete to
' PreTest) and the label Tag (InitComplete to Test).
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

'*****************************************************************************************************************
'Créé le        : 16/05/2007
'Nom de la US   : 1x5402
'Description    : MSAccess 2007 - Répétition Boucle. 
'Fonctionnement : 
'   Create on a Form in DisplayMode using an existing Form Wizard
'           ( Single column (Disposition) and LabelAlign left (Alignement des étiquettes))
'*****************************************************************************************************************
Friend Class AU1x5402 : Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by PreInit and read by TestComplete, which restores these settings. If PreInit
    ''' returns early because the application is not valid, this stays Nothing.
    ''' </summary>
    Private pioUserParameters As Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Field names of the Var_Table table, in index order, captured in InitComplete before the user
    ''' acts. PreTest passes this snapshot to FieldTableOK so the table's structure can be compared
    ''' with its state at setup.
    ''' </summary>
    Private tInitFieldTable As New Components.Office.V2010.Access.AssignedUnits.Tools.MyListOfString
    ''' <summary>
    ''' One error number per phase, attached only to exceptions that this class wraps itself.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' The first value is 2247200 + 14 = 2247214, and each later member adds one in declaration
        ''' order, so Init_Error is 2247215 and TestComplete_Error is 2247219. Inserting a member
        ''' shifts every number after it.
        ''' </summary>
        AU1x5402_PreInit_Error = 2247200 + 14
        AU1x5402_Init_Error
        AU1x5402_InitComplete_Error
        AU1x5402_PreTest_Error
        AU1x5402_Test_Error
        AU1x5402_TestComplete_Error
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so callers get the Component.Paths type. The backing field pioPaths
    ''' lives in the base class.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast gives Nothing when the field is Nothing, but throws if the field holds an
            ' object of some other type.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '****************************************************************************************************************
    'Fonction          : PreInit
    'Créé le	       : 16/05/2007
    'Modifié le	       : 
    'Description De la Fonction : Exécute les traitements avant l'initialisation du TJS.
    'Paramètre In : Néant 
    'Paramètre Out : Néant 
    'Valeur de Retour : L'état du déroulement de l'action (peut-être arrêtée en cas d'erreur)
    'Remarque		   : 
    '****************************************************************************************************************	
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace before leaving, so each DebutTrace has a matching
        ' end entry in the trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim pioReadyState As AssignedUnit.ReadyState
            ' If the application check fails, its state goes back unchanged and none of the setup
            ' tasks below run.
            pioReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If

            ' Order matters here: the common tasks run first, the user parameters are saved next,
            ' and FinalTasks then receives the saved parameters.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, stamped with this phase's number, logged through
            ' Trace.TraceError and thrown. The original exception is kept as the inner exception.
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU1x5402_PreInit_Error
            Trace.TraceError("Error : " & pioEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation is reached only when every step above succeeded, and its result
        ' is what the caller receives.
        Return MyBase.PreInit()
    End Function

    '****************************************************************************************************************
    'Fonction          : Init
    'Créé le	       : 16/05/2007
    'Modifié le	       : 
    'Description De la Fonction : Initialise l'application.
    'Paramètre In : Néant 
    'Paramètre Out : Néant 
    'Valeur de Retour : L'état du déroulement de l'action (peut-être arrêtée en cas d'erreur)
    'Remarque		   : 
    '****************************************************************************************************************	
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source is the plug-in's source file path. The destination is the user's personal
            ' folder, so the user works on a copy and the original file is never opened.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' Only one file is copied. Its source and destination names come from the resources,
            ' and the destination name is used again to open, check and close the copy.
            pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)
            ' GetFullPath turns the combined folder and file name into an absolute path before
            ' Access opens it. The second argument opens the database non-exclusively, with an
            ' empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")
            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU1x5402_Init_Error
            Trace.TraceError("Error : " & pioEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioEx
        Finally
            ' The locals are cleared on every exit, whether the method succeeds or fails.
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    '****************************************************************************************************************
    'Fonction          : InitComplete
    'Créé le	       : 24/04/2007
    'Modifié le	       : 
    'Description De la Fonction : Initialise le PreTest de la classe
    'Paramètre In : Néant 
    'Paramètre Out : Néant 
    'Valeur de Retour : L'état du déroulement de l'action (peut-être arrêtée en cas d'erreur)
    'Remarque		   : 
    '****************************************************************************************************************	
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim pioDB As Microsoft.Office.Interop.Access.Dao.Database
        Dim i As Integer = 0
        Dim pioForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim j As Integer = 0
        Try
            ' Selects the form in the database window, then opens it in design view. Later phases
            ' expect the form to be open, and Application.Forms only finds open forms.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)

            ' CurrentDb refers to the database opened in Init, so Init must have run first.
            pioDB = My.Component.ApplicationManager.Application.CurrentDb
            j = 0
            ' The loop runs over indices 0 to Count - 1, which gives the fields in index order. A
            ' table with no fields leaves the list empty because the range 0 to -1 is empty. The
            ' table definition is looked up again on each pass.
            For i = j To pioDB.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(pioDB.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Item(i).Name)
            Next
            ' Works because OpenForm above has already opened the form, in design view.
            pioForm = My.Component.ApplicationManager.Application.Forms(Resources.GetStringValue("Var_Form"))
            j = 0
            ' Scans every control on the form. Only Label controls whose name matches
            ' Var_LabelName are touched.
            For i = j To pioForm.Controls.Count - 1
                ' Names are compared lower-cased, so the label is found whatever its case. The
                ' Tag "JALRALOR" is set only here, on the label present at setup, so Test can
                ' tell that label apart from one made later.
                If TypeOf pioForm.Controls.Item(i) Is Microsoft.Office.Interop.Access.Label AndAlso CType(pioForm.Controls.Item(i), Microsoft.Office.Interop.Access.Label).Name.ToLower = Resources.GetStringValue("Var_LabelName").ToLower Then
                    CType(pioForm.Controls.Item(i), Microsoft.Office.Interop.Access.Label).Tag = "JALRALOR"
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU1x5402_InitComplete_Error
            Trace.TraceError("Error : " & pioEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioEx
        Finally
            pioDB = Nothing
            pioForm = Nothing
        End Try
        ' Reached only when both the design-view opening and the tagging finished without an
        ' exception.
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '****************************************************************************************************************
    'Fonction          : PreTest
    'Créé le	       : 16/05/2007
    'Modifié le	       : 
    'Description De la Fonction : Initialise le PreTest de la classe.
    'Paramètre In : Néant 
    'Paramètre Out : Néant 
    'Valeur de Retour : L'état du déroulement de l'action (peut-être arrêtée en cas d'erreur)
    'Remarque		   : 
    '****************************************************************************************************************	
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim pioReadyState As AssignedUnit.ReadyState

            ' The checks below run in a fixed order, and the method returns the first state that
            ' is not Ok. Later checks rely on the conditions that the earlier ones confirmed.
            pioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Access is brought to the front before its open database and objects are inspected.
            My.Component.ApplicationManager.Activate()

            ' The path is built the same way as in Init, so this checks that the personal copy,
            ' and not some other database, is the one open.
            pioReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The table and the form must both exist before the code asks whether the form is
            ' open, active or in a valid view.
            pioReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The False argument is passed to IsInEditMode; a state other than Ok stops the test
            ' here.
            pioReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The view mode is checked for the form and then for the table, each against its own
            ' object type.
            pioReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If


            pioReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' SourceFormOK receives both the form and the table names, so it checks the form
            ' together with its table.
            pioReadyState = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_Table"), Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Compares the table with the field list recorded in InitComplete. If InitComplete did
            ' not run, that list is still empty.
            pioReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU1x5402_PreTest_Error
            Trace.TraceError("Error : " & pioEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only after every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    '****************************************************************************************************************
    'Fonction          : Test
    'Créé le	       : 16/05/2007
    'Modifié le	       : 
    'Description De la Fonction : Réalise le test de la classe pour vérifier l'exécution de la classe.
    'Paramètre Out : result : Variable contenant le retour du code de retour 
    'Valeur de Retour : L'état du déroulement de l'action (peut-être arrêtée en cas d'erreur)
    'Remarque		   : 
    '****************************************************************************************************************	
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim pioForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim pioMyForm As New Tools.MyForm
        ' A fresh Result is assigned before any check. Score is set to 100 only at the end, so
        ' every early return leaves the new object's default score in place.
        result = New Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Reads the form that InitComplete opened, by the same resource name.
            pioForm = My.Component.ApplicationManager.Application.Forms(Resources.GetStringValue("Var_Form"))

            ' Html_Response_A is given when the label named Var_LabelName still carries the Tag
            ' set in InitComplete, meaning the label present at setup is still there. A label with
            ' the same name made later has no such Tag, so the checks continue.
            If pioMyForm.FindControlName(pioForm, Resources.GetStringValue("Var_LabelName")) Then
                If CType(pioForm.Controls.Item(Resources.GetStringValue("Var_LabelName")), Microsoft.Office.Interop.Access.Label).Tag = "JALRALOR" Then
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Html_Response_B is given when no control named Var_FieldName is on the form.
            If Not pioMyForm.FindControlName(pioForm, Resources.GetStringValue("Var_FieldName")) Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The resource text is converted with CInt. If Var_CountControl is 5 and the form has
            ' 4 controls, 4 < 5 gives Html_Response_B; with 5 or more the check passes. A value
            ' that is not numeric makes CInt throw, and that exception is wrapped as Test_Error.
            If pioForm.Controls.Count < CInt(Resources.GetStringValue("Var_CountControl")) Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when the original label is gone, the field control exists and the
            ' control count is high enough.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU1x5402_Test_Error
            Trace.TraceError("Error : " & pioEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioEx
        Finally
            pioForm = Nothing
            pioMyForm = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every graded outcome, A, B or full marks, returns Ok. The grade is carried only in
        ' result; the base Test is not called.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '****************************************************************************************************************
    'Fonction          : TestComplete
    'Créé le	       : 16/05/2007
    'Modifié le	       : 
    'Description De la Fonction : Fin du test de la class
    'Paramètre In : Néant 
    'Paramètre Out : Néant 
    'Valeur de Retour : L'état du déroulement de l'action (peut-être arrêtée en cas d'erreur)
    'Remarque		   : 
    '****************************************************************************************************************	
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim pioReadyState As AssignedUnit.ReadyState
            ' If the common tasks do not return Ok, the method returns at once: the working file
            ' stays open and the user settings are not restored.
            pioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
            ' Closes the copy in the personal folder, named by the same destination file name used
            ' in Init.
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Puts back the settings captured in PreInit, so TestComplete relies on PreInit having
            ' run on this same instance.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            ' FinalTasks receives the paths, resources and destination file name and runs after
            ' the file is closed and the settings are restored.
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU1x5402_TestComplete_Error
            Trace.TraceError("Error : " & pioEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after all the clean-up steps above succeeded.
        Return MyBase.TestComplete()
    End Function
End Class
