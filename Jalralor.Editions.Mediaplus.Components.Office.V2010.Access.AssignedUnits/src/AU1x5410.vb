' Runs one graded Access exercise in six phases: PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each wrapped in the same trace and exception pattern. PreInit validates the
' application and saves the user's settings. Init copies the exercise database into the personal
' folder and opens the copy. InitComplete opens the target form in design view and records the
' table's field names. PreTest chains checks on the database, table, form and controls, reusing
' that recorded field list, and Test grades the combo box position against the label. TestComplete
' closes the working file and restores the settings saved in PreInit.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Classe de définition d'une UA
''' </summary>
Friend Class AU1x5410
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Settings returned by SaveParamUser in PreInit and handed back to RestoreParamUser in
    ''' TestComplete; stays Nothing if PreInit returns or throws before the save.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Field names of the exercise table, filled in InitComplete and passed to FieldTableOK in
    ''' PreTest so the table's current fields can be compared with those present at start.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

#Region "Constante"
    ''' <summary>
    ''' Each value becomes the ErrorNumber of the exception wrapped in the matching phase, so a
    ''' logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5410_PreInit_Error = 2247290
        AU1x5410_Init_Error = 2247291
        AU1x5410_InitComplete_Error = 2247292
        AU1x5410_PreTest_Error = 2247293
        AU1x5410_Test_Error = 2247294
        AU1x5410_TestComplete_Error = 2247295
    End Enum

#End Region

    ''' <summary>
    ''' Guid unique par unité d'apprentissage
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim responseGuid As System.Guid
            Return responseGuid
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the Access-specific Paths type; the getter casts the
    ''' inherited pioPaths with CType, which throws if it holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)

        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region "Méthodes"

    ''' <summary>
    '''Pré-Initialisation de l'unité
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit below calls FinTrace before leaving, including early returns and both Catch
        ' branches, so each DebutTrace is closed; any new exit path needs the same call.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' A non-Ok answer is returned unchanged, so none of the setup below runs for an
            ' invalid application.
            Dim headResponse As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return headResponse
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)

            ' The saved parameters are kept in the field rather than a local because TestComplete
            ' needs them to restore the user's settings.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU1x5410_PreInit_Error)
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when all steps succeeded; the final ReadyState comes from the base class.
        Return MyBase.PreInit

    End Function


    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fichierDeTravail As FileInfos
        Dim lioPathsInfosList1 As FolderInfos
        Try



            ' One copy job: the source file name in the source folder is copied under the
            ' destination name into the user's personal folder.
            lioPathsInfosList1 = New FolderInfos
            lioPathsInfosList1.SourceFolder = Paths.SourceFilePath
            lioPathsInfosList1.DestinationFolder = Paths.FullPersonalPath(Resources)

            fichierDeTravail = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lioPathsInfosList1.FileInfosList.Add(fichierDeTravail)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lioPathsInfosList1)
            ' Opens the copy, not the original; the path joins the same destination folder and
            ' name used for the copy, and GetFullPath makes it absolute.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(lioPathsInfosList1.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU1x5410_Init_Error)
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw myException
        Finally
            ' Runs on every exit, including the rethrows, dropping both locals.
            fichierDeTravail = Nothing
            lioPathsInfosList1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Try


            ' With True as the last argument the form is selected in the database window, then
            ' opened in design view in a normal window.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, Resources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"), AcFormView.acDesign, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)

            db = My.Component.ApplicationManager.Application.CurrentDb
            Dim i As Integer
            ' The upper bound is evaluated once before looping; a table with zero fields gives 0
            ' To -1 and adds nothing. Names are appended to whatever the list already holds.
            For i = 0 To db.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(db.TableDefs(Resources.GetStringValue("Var_Table")).Fields(i).Name)
            Next i
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU1x5410_InitComplete_Error)
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw myException
        Finally
            ' Releases the reference to CurrentDb on every exit.
            db = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function


    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            ' Checks run in a fixed order and the first non-Ok answer is returned at once, so each
            ' later check may assume the earlier ones passed; the control checks run only after
            ' the form is known to exist, be open and be active.
            Dim headResponse As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            ' Brings Access forward before the database and object checks.
            My.Component.ApplicationManager.Activate()


            ' Rebuilds the path the same way Init did, so it names the copy that Init opened.
            headResponse = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            headResponse = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            headResponse = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            headResponse = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            headResponse = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            headResponse = My.Component.PreTest.IsInEditMode(Resources, False)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            'Verifier ici le ObjectMode des objet que l'on va utiliser : Table, Query et Forms
            headResponse = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            headResponse = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            headResponse = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_Table"), Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            ' Compares against the names captured in InitComplete; if InitComplete did not run,
            ' the list is empty.
            headResponse = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            'Verifier ici si le controls combo existe
            headResponse = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_ComboBoxName"), AcControlType.acComboBox, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

            'Verifier ici si le controls label existe
            headResponse = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_LabelName"), AcControlType.acLabel, Me.Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return headResponse
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU1x5410_PreTest_Error)
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Reached only when every check returned Ok; the base class then supplies the ReadyState.
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Declared as Nothing so the Finally block can clear them even when a lookup below throws.
        Dim leComboBox As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim leForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim leLabel As Microsoft.Office.Interop.Access.Label = Nothing

        ' Assigned through ByRef before anything can fail, so the caller holds this new Result
        ' even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            ' The Forms collection holds only open forms, so this lookup throws if the form was
            ' closed; that exception is wrapped with the Test error number.
            leForm = My.Component.ApplicationManager.Application.Forms(Resources.GetStringValue("Var_Form"))
            leComboBox = leForm.Controls(Resources.GetStringValue("Var_ComboBoxName"))
            leLabel = leForm.Controls(Resources.GetStringValue("Var_LabelName"))

            ' Fails if the combo box starts at or left of the label's right edge, or if the two do
            ' not overlap vertically. Example: label Left 100, Width 500 gives a right edge of
            ' 600, and a combo Left of 700 passes. Label Top 200, Height 300 gives a bottom of
            ' 500, and combo Top 250 passes. Combo Top 250, Height 300 gives a bottom of 550,
            ' which is above label Top 200, so it passes too. VB Or evaluates all three
            ' comparisons.
            If leComboBox.Left <= (leLabel.Left + leLabel.Width) Or leComboBox.Top >= (leLabel.Top + leLabel.Height) Or leLabel.Top >= (leComboBox.Top + leComboBox.Height) Then
                ' Failure path: only the message is set and Score is left as the new Result gives
                ' it. The ReadyState is still Ok, so pass or fail reaches the caller only through
                ' result.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the combo box is right of the label and they overlap vertically.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU1x5410_Test_Error)
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw myException
        Finally
            leForm = Nothing
            leComboBox = Nothing
            leLabel = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            'Validation commune des l'application pour tous les tests complete
            Dim headResponse As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok answer here returns before the working file is closed and before the
            ' settings are restored.
            headResponse = My.Component.TestComplete.CommonTasks(Resources)
            If headResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return headResponse
            End If

            'Ici le code a executer dans le test complete. 
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Restores the settings saved in PreInit, after the working file has been closed.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            ' Receives the same destination file name used to copy, open and close the working
            ' file.
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU1x5410_TestComplete_Error)
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only after the close, restore and final tasks succeeded; the base class supplies
        ' the ReadyState.
        Return MyBase.TestComplete
    End Function
#End Region

End Class
