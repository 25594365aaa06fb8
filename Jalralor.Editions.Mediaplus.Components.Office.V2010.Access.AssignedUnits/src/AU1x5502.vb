' Runs one assessed exercise in Microsoft Access through the six lifecycle overrides, which the
' caller invokes in the order PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit
' saves the user's settings into pioUserParameters, and TestComplete hands them back for
' restoring. Init copies the source database into the personal folder and opens that copy.
' InitComplete records the Clients table's field names in tInitFieldTable, and PreTest checks the
' table against them before Test grades the report's view. Every phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception with that phase's own error
' number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Friend Class AU1x5502
    Inherits AssignedUnitModel

#Region "Exceptions code"

    ''' <summary>
    ''' Only the first member has an explicit value; each later one is one higher, so Init_Error is
    ''' 2247184 and TestComplete_Error is 2247188. Each phase's Catch block stores its own member as
    ''' the wrapped exception's ErrorNumber.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5502_PreInit_Error = 2247183
        AU1x5502_Init_Error
        AU1x5502_InitComplete_Error
        AU1x5502_PreTest_Error
        AU1x5502_Test_Error
        AU1x5502_TestComplete_Error
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Stays Nothing until PreInit reaches SaveParamUser. TestComplete passes it to
    ''' RestoreParamUser, so an early return from PreInit leaves nothing saved to restore.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Filled by InitComplete and read by PreTest's FieldTableOK check. Nothing here clears it, so
    ''' each call to InitComplete appends to the names already in the list.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

#End Region

#Region "Initialisation"

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim tGuid As System.Guid
            Return tGuid
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths property to expose the inherited pioPaths as Component.Paths.
    ''' DirectCast passes Nothing through unchanged but throws InvalidCastException if pioPaths
    ''' holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            'Validation que l'application est compatible
            Dim tValidApplication As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok compatibility state is returned at once, before the common tasks run and
            ' before the user parameters are saved.
            If tValidApplication.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return tValidApplication
            End If

            'Aucun processus à tuer

            ' Processus commun de toutes les Uas du productor
            Call My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde des parametres de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            ' Processus commun de toutes les Uas du productor
            Call My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch ole2ex As WindowsApplicationException 'Remonte l'erreur sans la traiter
            ' The trace is closed before every exit, including rethrows, so each DebutTrace has a
            ' matching FinTrace.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception other than WindowsApplicationException is wrapped here, with the
            ' original kept as the inner exception, and logged before it is thrown.
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x5502_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base implementation's state is returned only after every step has succeeded.
        Return MyBase.PreInit
    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        ' Declared outside the Try block so that the Finally block can release them on every path.
        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Try

            'Copie de la base
            oFolderInfos = New Base.Component.FolderInfos

            ' The copy goes from the source path into the user's personal folder, which PreTest
            ' and TestComplete later rebuild from the same Paths and Resources.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' The file is renamed on copy: the source is named by File_SourceName_1 and the copy
            ' by File_DestinationName_1, the name that every later phase uses.
            oFileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must exist before the next line, which opens the copy in Access rather than
            ' the source file.
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Combine joins the folder and the file name, and GetFullPath turns the result into an
            ' absolute path. For example, "D:\Work\..\Perso" with "Data.accdb" gives
            ' "D:\Perso\Data.accdb".
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            Call My.Component.Init.FinalTasks(Me.Resources)

        Catch ole2ex As WindowsApplicationException 'Remonte l'erreur sans la traiter
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x5502_Init_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw err
        Finally
            ' Clears the local references on every path, whether the copy succeeded or failed.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Opens the report in layout view. Test accepts only print preview, so the report starts in a
    ''' view that Test does not accept.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            'Sélectionner l'état
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources.GetStringValue("var_reportClients_Name"), True)

            ' Loops from 0 to Count - 1, so a table with no fields leaves the list empty. The
            ' names are added in field index order, and each pass looks the table up by name again
            ' through CurrentDb.
            For nTable As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1

                'Remplir une collection avec les noms des champs de la table Clients (utilisé dans la phase de pré-test)
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Item(nTable).Name)
            Next nTable

            'ouvre l'état
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Me.Resources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewLayout)

        Catch ole2ex As WindowsApplicationException 'Remonte l'erreur sans la traiter
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x5502_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first state that is not Ok, so later checks run
    ''' only when every earlier one has passed. The chain checks the common tasks, then that the
    ''' copied database is open, that the table and the report exist, and that the report is open
    ''' and active. It then checks the edit mode, the mode of the table and of the report, the field
    ''' names, the record count and the report's source.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            Dim tbCommonIsOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If tbCommonIsOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbCommonIsOk
            End If

            My.Component.ApplicationManager.Activate()

            ' Rebuilds the same absolute path that Init opened, from the personal folder and
            ' File_DestinationName_1.
            Dim tbDataBaseIsOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If tbDataBaseIsOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbDataBaseIsOk
            End If

            Dim tbReportIsOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If tbReportIsOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbReportIsOk
            End If

            tbReportIsOk = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If tbReportIsOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbReportIsOk
            End If

            Dim tbIsReportOpened As Base.AssignedUnit.ReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If tbIsReportOpened.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbIsReportOpened
            End If

            Dim tbIsReportActivated As Base.AssignedUnit.ReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If tbIsReportActivated.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbIsReportActivated
            End If

            Dim tbIsInEditModeOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If tbIsInEditModeOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbIsInEditModeOk
            End If

            Dim tbIsValidMode As Base.AssignedUnit.ReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If tbIsValidMode.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbIsValidMode
            End If

            tbIsValidMode = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If tbIsValidMode.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbIsValidMode
            End If

            ' Compares the table's current fields with the names that InitComplete captured,
            ' passing an empty string as the last argument.
            Dim tbIsFieldNameOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Me.Resources, "")
            If tbIsFieldNameOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbIsFieldNameOk
            End If

            ' The expected count is stored as a string resource and converted with CInt, so "12"
            ' becomes 12. A non-numeric value throws, and the general Catch below reports it as
            ' PreTest_Error.
            Dim tbIsCountRecordOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.CountRecord(Me.Resources, Me.Resources.GetStringValue("var_tableClients_Name"), CInt(Me.Resources.GetStringValue("var_tableClients_recordsCount")))
            If tbIsCountRecordOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tbIsCountRecordOk
            End If

            'Vérifier la liaison entre l'état et la table Clients
            Dim tTestSourceReportOk As Base.AssignedUnit.ReadyState = My.Component.PreTest.SourceReportOK(Me.Resources.GetStringValue("var_reportClients_Name"), Me.Resources.GetStringValue("var_tableClients_Name"), Resources)
            ' The last check verifies that the report is bound to the Clients table.
            If tTestSourceReportOk.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tTestSourceReportOk
            End If

        Catch ole2ex As WindowsApplicationException 'Remonte l'erreur sans la traiter
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x5502_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Replaces the caller's result with a new instance before anything else. Every non-exception
    ''' exit returns an Ok state, so success shows only in Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim fToDeleteDatabase As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' SysCmd with acSysCmdGetObjectState returns 0 when the object is not open, and that case
        ' ends the test right away.
        Try

            'Vérifier si l'état est ouvert
            If CInt(My.Component.ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources.GetStringValue("var_reportClients_Name"))) = 0 Then
                ' The report is not open, so the response message is set without any Score, and
                ' the state returned is still Ok.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier si celui-ci est affiché dans le mode attendu (View = 5)
            If DirectCast(My.Component.ApplicationManager.Application.Reports(Me.Resources.GetStringValue("var_reportClients_Name")), Microsoft.Office.Interop.Access._Report3).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPreview Then
                ' The report is open but not in print preview, so it gets the same response
                ' message and no score. If the object cannot be cast to _Report3, the exception
                ' goes to the general Catch as Test_Error.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only after the report has been found open and in print preview.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ole2ex As WindowsApplicationException 'Remonte l'erreur sans la traiter
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x5502_Test_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw err
        Finally
            fToDeleteDatabase = Nothing
        End Try
        ' The success path logs "Ok" as the trace detail, while the early exits log the response
        ' key instead.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region
#Region "TestComplete"

    ''' <summary>
    ''' Runs the common tasks first and returns a non-Ok state before any file is closed or any
    ''' setting is restored.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            Dim tCommonTasks As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If tCommonTasks.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return tCommonTasks
            End If

            'Fermeture de tout fichier ouvert
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            'Remise en état de l environnement avant que tout soit modifier en l etat initial (surtout la barre d etat !)
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Last step, run after the database file is closed and the user parameters are
            ' restored, with the same Paths and destination file name as Init.
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ole2ex As WindowsApplicationException 'Remonte l'erreur sans la traiter
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU1x5502_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base TestComplete state is returned only after all the cleanup steps have succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
