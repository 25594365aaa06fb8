' Grades one Access exercise across six lifecycle phases. PreInit saves the user's settings, and
' Init copies the exercise database into the personal folder and opens that copy. InitComplete
' records the field names of the target table, PreTest checks that the open database and table are
' still usable, and Test grades a form against the recorded field names. TestComplete closes the
' copy and restores the saved settings. The phases share two fields: tInitFieldTable is filled in
' InitComplete and read in PreTest and Test, and pioUserParameters is written in PreInit and read
' back in TestComplete, so the code relies on that call order.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

Friend Class AU1x5301
    Inherits AssignedUnitModel

#Region "Construtor"

    Public Sub New()
        MyBase.New()

        ' The list starts empty rather than Nothing, so PreTest and Test can read it even if
        ' InitComplete never added a name. In that case Test's field loop checks nothing.
        tInitFieldTable = New MyListOfString

    End Sub

#End Region

#Region "Constants"

    ''' <summary>
    ''' Each phase stamps its own number on the exception it wraps, so a logged error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5301_PreInit_Error = 2247103
        AU1x5301_Init_Error = 2247104
        AU1x5301_InitComplete_Error = 2247105
        AU1x5301_PreTest_Error = 2247106
        AU1x5301_Test_Error = 2247107
        AU1x5301_TestComplete_Error = 2247108
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Hides the base member and presents the same stored value as the Access Paths type.
    ''' DirectCast throws InvalidCastException if the base holds some other Paths type, and inside a
    ''' phase method that exception is wrapped like any other error.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Access.Component.Paths)
        End Get

        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim result As New System.Guid

            Return result
        End Get
    End Property

#End Region

#Region "Methodes"

#Region "PreInit Methods"

    ''' <summary>
    ''' Runs the environment checks, then saves the user's parameters. A non-Ok result from the
    ''' validity check returns before anything is saved, so pioUserParameters stays Nothing for a
    ''' later TestComplete.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim ReadyState As AssignedUnit.ReadyState

            ' Only a non-Ok readiness stops the phase quietly; an exception from the check goes
            ' through the Catch blocks below.
            ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The saved parameters are kept until TestComplete restores them, so this must run
            ' before any step that changes user settings.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch exp_WAE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp_Excep_Generic As Exception
            Dim res_exp As WindowsApplicationException

            res_exp = New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                        exp_Excep_Generic)
            res_exp.ErrorNumber = enuExceptionNumber.AU1x5301_PreInit_Error
            Trace.TraceError("Error : " & res_exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw res_exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

#End Region

#Region "Init Methods"

    ''' <summary>
    ''' Copies the source file into the personal folder under the destination name, then opens that
    ''' copy as the current database. The exercise therefore works on a copy, never on the source
    ''' file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim Dossier As Client.Plugin.Base.Component.FolderInfos
        Dim Fichier As Client.Plugin.Base.Component.FileInfos

        Try
            Dossier = New Client.Plugin.Base.Component.FolderInfos

            Dossier.SourceFolder = Paths.SourceFilePath
            Dossier.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' A single source/destination pair goes into the list, so FileCopy copies just this
            ' one file.
            Fichier = New Client.Plugin.Base.Component.FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))

            Dossier.FileInfosList.Add(Fichier)

            Client.Plugin.Base.Component.FileSystem.FileCopy(Dossier)

            ' The path is built from the same folder and destination name that FileCopy used.
            ' PreTest and TestComplete rebuild this path in the same way, so changing one of them
            ' means changing all three.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase( _
                System.IO.Path.GetFullPath( _
                    System.IO.Path.Combine(Dossier.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Resources)

        Catch exp_WAE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp_Excep_Generic As Exception
            Dim res_exp As WindowsApplicationException
            res_exp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp_Excep_Generic)
            res_exp.ErrorNumber = enuExceptionNumber.AU1x5301_Init_Error
            Trace.TraceError("Error : " & res_exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw res_exp
        Finally
            Fichier = Nothing
            Dossier = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete Methods"

    ''' <summary>
    ''' Selects the default table in the navigation pane, then stores each field name of the table
    ''' named by Var_Table. These names are the reference list for PreTest and Test.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' The table selected here comes from GetBaseStringValue("var_TableDefault"), a
            ' different lookup from the Var_Table key read by the loop below.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject( _
                AcObjectType.acTable, _
                Resources.GetBaseStringValue("var_TableDefault"), _
                True)

            ' Names are stored in TableDefs field order and appended without clearing the list, so
            ' calling this twice stores every name twice. Each iteration looks up CurrentDb and
            ' the TableDef again.
            For I = 0 To My.Component.ApplicationManager.Application.CurrentDb. _
                        TableDefs(Resources.GetStringValue("Var_Table")). _
                            Fields.Count - 1

                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb. _
                                            TableDefs(Resources.GetStringValue("Var_Table")). _
                                                Fields(I).Name)
            Next

        Catch exp_WAE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp_Excep_Generic As Exception
            Dim res_exp As WindowsApplicationException

            res_exp = New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                        exp_Excep_Generic)
            res_exp.ErrorNumber = enuExceptionNumber.AU1x5301_InitComplete_Error
            Trace.TraceError("Error : " & res_exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw res_exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "PreTest Methods"

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first non-Ok result. Later checks
    ''' assume the earlier ones passed: for example, the table check needs the opened database and
    ''' the field check needs the table to exist.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim ReadyState As AssignedUnit.ReadyState

            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The application is brought to the foreground before any check touches the open
            ' database.
            My.Component.ApplicationManager.Activate()

            ' This must resolve to the same full path that Init opened; otherwise the
            ' database-open check reports a different state.
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, _
                            System.IO.Path.GetFullPath( _
                                System.IO.Path.Combine(Paths.FullPersonalPath(Resources), _
                                    Resources.GetStringValue("File_DestinationName_1"))))

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The current table fields are compared with the names captured in InitComplete, so a
            ' table changed since then stops the test here.
            ReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch exp_WAE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp_Excep_Generic As Exception
            Dim res_exp As WindowsApplicationException

            res_exp = New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                        exp_Excep_Generic)
            res_exp.ErrorNumber = enuExceptionNumber.AU1x5301_PreTest_Error
            Trace.TraceError("Error : " & res_exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw res_exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region "Test Methods"

    ''' <summary>
    ''' Grades the form named by Var_Form. Every failed criterion sets its own message and still
    ''' returns Ok, because readiness reports whether grading could run, not whether the answer was
    ''' right. Score is set to 100 only when all four checks pass, in order: the form exists (A), it
    ''' is bound to the table (B), it has a control for each table field (C), and its DefaultView is
    ''' 0 (D).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' bVide stays True when the form was already open. It turns False only when this method
        ' opens the form, and only then does Finally close it.
        Dim bVide As Boolean = True
        Dim objForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim FieldForm As New MyListOfString

        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            If IsNothing(My.Component.ApplicationManager.getObjectInCurrentDb( _
                    Resources.GetStringValue("Var_Form"), AcObjectType.acForm)) Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' acSysCmdGetObjectState returns 0 for a form that is not open, and the form must be
            ' open before the Forms collection can return it.
            If CInt(My.Component.ApplicationManager.Application.SysCmd( _
                    AcSysCmdAction.acSysCmdGetObjectState, _
                    AcObjectType.acForm, _
                    Resources.GetStringValue("Var_Form"))) = 0 Then
                bVide = False
                My.Component.ApplicationManager.Application.DoCmd.OpenForm( _
                    Resources.GetStringValue("Var_Form"), _
                    AcFormView.acNormal, , , , AcWindowMode.acWindowNormal)
            End If

            objForm = My.Component.ApplicationManager.Application.Forms(Resources.GetStringValue("Var_Form"))

            ' The comparison ignores case, so a record source of "clients" matches a table named
            ' "Clients". A query name or SQL statement as record source fails check B.
            If objForm.RecordSource.ToLower <> Resources.GetStringValue("Var_Table").ToLower Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Every control's name is collected, labels and buttons included, so extra controls
            ' never cause a failure.
            For I = 0 To My.Component.ApplicationManager.Application.Forms(Resources.GetStringValue("Var_Form")).Controls.Count - 1
                FieldForm.Add( _
                    CType(My.Component.ApplicationManager.Application.Forms( _
                        Resources.GetStringValue("Var_Form")).Controls(I), Microsoft.Office.Interop.Access.Control).Name)
            Next

            ' For example, with table fields ID and Nom and form controls ID, Nom and Label1, both
            ' fields are found and check C passes. If the form lacks a control named Nom, the
            ' result is message C.
            For I = 0 To tInitFieldTable.Count - 1
                If Not FieldForm.Contains(tInitFieldTable(I)) Then
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            If objForm.DefaultView <> 0 Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp_WAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp_Excep_Generic As Exception
            Dim res_exp As WindowsApplicationException

            res_exp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp_Excep_Generic)
            res_exp.ErrorNumber = enuExceptionNumber.AU1x5301_Test_Error
            Trace.TraceError("Error : " & res_exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw res_exp
        Finally
            ' Close is given acDefault and no name, so it closes the active object without saving.
            ' This relies on the form opened above still being the active window.
            If bVide = False Then
                My.Component.ApplicationManager.Application.DoCmd.Close(AcObjectType.acDefault, , AcCloseSave.acSaveNo)
            End If

            objForm = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete Methods"

    ''' <summary>
    ''' Runs the common checks, closes the working copy, restores the parameters saved in PreInit,
    ''' then runs the final tasks for the copied file. A non-Ok common-task result returns before
    ''' closing or restoring anything.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ReadyState As AssignedUnit.ReadyState

            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' The same folder and destination name as in Init, combined here without GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch exp_WAE As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp_Excep_Generic As Exception
            Dim res_exp As WindowsApplicationException

            res_exp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp_Excep_Generic)
            res_exp.ErrorNumber = enuExceptionNumber.AU1x5301_TestComplete_Error
            Trace.TraceError("Error : " & res_exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw res_exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Privates"

    ''' <summary>
    ''' Field names of the Var_Table table, in field order: filled by InitComplete and read by
    ''' PreTest and Test.
    ''' </summary>
    Private tInitFieldTable As MyListOfString

    ''' <summary>
    ''' User parameters from PreInit's SaveParamUser, handed back unchanged to RestoreParamUser in
    ''' TestComplete.
    ''' </summary>
    Private pioUserParameters As UserParameters

#End Region

End Class
