' Prepares and grades an Access exercise: it checks the running Access application, copies a
' resource-named database into the user's personal folder and opens that copy, then checks whether
' the active report lists the clients table correctly. PreInit stores the user's environment in
' pioUserParameters, and TestComplete restores it from there after closing the copied database.
' InitComplete captures the clients table's field names in tInitFieldTable, and both PreTest and
' Test compare against that list, so InitComplete must run before either of them. Every phase ends
' its trace before it returns or throws. Each phase rethrows WindowsApplicationException as is and
' wraps any other error with a phase-specific number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Friend Class AU1x5501
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Reference list of clients-table field names, in TableDefs order. It is filled only by
    ''' InitComplete, and entries are only ever added. The same list is compared with the table in
    ''' PreTest and with the report's text box names and label captions in Test.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Holds what SaveParamUser returned in PreInit; TestComplete hands it to RestoreParamUser. It
    ''' stays Nothing until PreInit gets past the application and common-task steps.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region " Properties which return the data associated with the Model "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Always returns Guid.Empty, whatever the instance.
            Return System.Guid.Empty
        End Get
    End Property

    'Récupération des chemins de librairies
    'qui nécessite un casting
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base field holds a paths object of another
            ' type. The setter stores into the same base field, so the base class and this
            ' property always see one shared object.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Cycle de vie"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' A ReadyState other than 1 stops the phase and is returned to the caller unchanged; only
        ' 1 lets execution continue to the next step.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim rsReadyState As AssignedUnit.ReadyState
            rsReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsReadyState
            End If

            ' Runs only once the application check above has returned 1.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The saved parameters are tied to the source file path and kept in the field so that
            ' TestComplete can undo the changes made during the exercise.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException 'Quand c'est une de nos erreurs on affiche à l'utilisateur
            ' Exceptions this component already wraps reach the user as they are, after the trace
            ' is closed. Any other exception falls through to the next branch, where it is
            ' wrapped, numbered and logged before being thrown.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception 'Erreur non prevue
            ' The original exception is kept as the inner exception, and the PreInit number lets
            ' callers tell which phase failed.
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU1x5501_PreInit_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw we

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the phase's own result is not returned; the base class's PreInit decides the
        ' final ReadyState.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim rsFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim rsFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            ' One FolderInfos describes a single copy job: the source folder comes from the
            ' configured paths and the destination is the user's personal folder.
            rsFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            rsFolderInfos.SourceFolder = Me.Paths.SourceFilePath

            rsFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            ' Exactly one file pair is queued, mapping the resource source name to the resource
            ' destination name, so the copy can be renamed on the way.
            rsFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            rsFolderInfos.FileInfosList.Add(rsFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(rsFolderInfos)

            ' Opens the copy, not the original: the destination folder is combined with the same
            ' destination name used for the copy. GetFullPath resolves any relative parts before
            ' Access receives the path.
            ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(rsFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU1x5501_Init_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw we

        Finally
            ' Both locals are released on every exit path, whether the phase succeeds or throws.
            rsFileInfos = Nothing
            rsFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Selects the default table in the database window (third argument True) before any
            ' check runs.
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetBaseStringValue("var_TableDefault"), True)

            ' Reads each field of the clients table through DAO TableDefs. For fields Id, Nom,
            ' Ville the list becomes [Id, Nom, Ville]. A table with no fields gives a Count of 0,
            ' the loop runs zero times and the list stays empty.
            For i As Integer = 0 To (ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1)
                ' Each Fields item is cast to Dao.Field only to read its Name; the TableDefs
                ' lookup by name is repeated on every pass.
                tInitFieldTable.Add(CType(ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableClients_Name")).Fields.Item(i), Microsoft.Office.Interop.Access.Dao.Field).Name)
            Next


        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU1x5501_InitComplete_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw we

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first ReadyState that is not 1, so later
    ''' checks assume the earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim rsReadyState As AssignedUnit.ReadyState

            'Test des blocages avant le test.
            rsReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            ' The application is activated before the checks that query the open database and its
            ' objects.
            ApplicationManager.Activate()

            ' Checks that the open database is the copy opened in Init, rebuilt from the same
            ' folder and file name.
            rsReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Test des objets qui existent
            rsReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Test du mode modification
            rsReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            ' The same clients-table name is checked twice by IsValidMode, first as a table and
            ' then as a form.
            rsReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            rsReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            ' Compares the live table against the snapshot from InitComplete; an empty snapshot,
            ' if InitComplete did not run, is passed as is.
            rsReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Resources, "")
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

        Catch ex As WindowsApplicationException 'Quand c'est une de nos erreurs on affiche à l'utilisateur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception 'Erreur non prevue
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU1x5501_PreTest_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw we

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Every graded outcome returns ReadyState(1), so pass or fail is carried only in result:
    ''' Message holds the resource keyed E, A, B or C. Score is set to 100 only when every check
    ''' passes. A fresh Result is assigned first, so the caller never sees values from an earlier
    ''' run.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim fillDao As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rpClientListing As Microsoft.Office.Interop.Access.Report
        Dim rsReadyState As AssignedUnit.ReadyState
        Dim tReportFieldTable As New Tools.MyListOfString
        Dim tReportCaptionTable As New Tools.MyListOfString

        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' With no open report there is nothing to grade, and the answer is marked E.
            If ApplicationManager.Application.Reports.Count = 0 Then
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(1)
            End If

            If Not ApplicationManager.Application.CurrentObjectType = Microsoft.Office.Interop.Access.AcObjectType.acReport Then
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(1)
            End If

            ' The active object must be named like the clients table or the default report name;
            ' the comparison ignores case. For example, "CLIENTS" matches "Clients".
            If Not (ApplicationManager.Application.CurrentObjectName.ToLower = Resources.GetStringValue("var_tableClients_Name").ToLower) And Not (ApplicationManager.Application.CurrentObjectName.ToLower = Resources.GetStringValue("var_defaultReport_Name").ToLower) Then
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(1)
            End If

            ' The report is looked up in the open Reports collection by the active object's name,
            ' which the checks above have already confirmed.
            rpClientListing = ApplicationManager.Application.Reports.Item(ApplicationManager.Application.CurrentObjectName)

            ' The report must be bound straight to the clients table, ignoring case; any other
            ' record source, such as a query name or SQL text, is marked A.
            If Not rpClientListing.RecordSource.ToLower = Resources.GetStringValue("var_tableClients_Name").ToLower Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(1)
            End If

            ' Collects, in control order, the names of text boxes in the Detail section whose name
            ' does not start with the default text box prefix. Labels and other controls are
            ' skipped. With prefix "Texte", text boxes Nom, Texte12 and Ville give [Nom, Ville].
            For cptReportField As Integer = 0 To rpClientListing.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Count - 1
                If TypeOf rpClientListing.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(cptReportField) Is Microsoft.Office.Interop.Access.TextBox Then
                    If Not (CType(rpClientListing.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(cptReportField), Microsoft.Office.Interop.Access.TextBox).Name.ToLower.StartsWith(Resources.GetStringValue("var_defaultTextBox_Name").ToLower)) Then
                        tReportFieldTable.Add(CType(rpClientListing.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(cptReportField), Microsoft.Office.Interop.Access.TextBox).Name)
                    End If
                End If
            Next

            ' MyListOfString.Equals decides whether the report's text boxes match the table's
            ' fields; a mismatch is marked B.
            If Not (tInitFieldTable.Equals(tReportFieldTable)) Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(1)
            End If


            ' Collects the Caption of each label in the page header, in control order; controls of
            ' any other type are ignored.
            For cptReportCaption As Integer = 0 To rpClientListing.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Count - 1
                If TypeOf rpClientListing.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Item(cptReportCaption) Is Microsoft.Office.Interop.Access.Label Then
                    tReportCaptionTable.Add(CType(rpClientListing.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Item(cptReportCaption), Microsoft.Office.Interop.Access.Label).Caption)

                End If
            Next

            ' Captions are compared with field names, not with the text box names, so each header
            ' label must read exactly as its field; a mismatch is marked C.
            If Not (tInitFieldTable.Equals(tReportCaptionTable)) Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(1)
            End If

            ' Reached only when all six checks above pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU1x5501_Test_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw we

        Finally
            fillDao = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(1)
    End Function

    ''' <summary>
    ''' Closes the working copy first and restores the user's environment afterwards, then runs the
    ''' final tasks on the copied file's name.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rsReadyState As AssignedUnit.ReadyState

            'Test des blocages avant le test.
            rsReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not (rsReadyState.ReadyState = 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

            'on force la fermeture fichier ACCESS
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            'on remet l'environement utilisateur d'origine
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            'Post traitement
            My.Component.TestComplete.finalTasks(Me.Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException 'Quand c'est une de nos erreurs on affiche à l'utilisateur
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception 'Erreur non prevue
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU1x5501_TestComplete_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw we

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' One error number per lifecycle phase. Only the generic catch branches assign these numbers,
    ''' to the exception they wrap.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5501_PreInit_Error = 2247171
        AU1x5501_Init_Error = 2247172
        AU1x5501_InitComplete_Error = 2247173
        AU1x5501_PreTest_Error = 2247174
        AU1x5501_Test_Error = 2247175
        AU1x5501_TestComplete_Error = 2247176
    End Enum

#End Region

End Class
