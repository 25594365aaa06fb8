' Checks an Access exercise in which the learner must set a report text box to a given width,
' following the plug-in lifecycle PreInit, Init, InitComplete, PreTest, Test, TestComplete.
' PreInit validates the application and saves user parameters, which TestComplete restores. Init
' copies the exercise database into the personal folder and opens the copy, and InitComplete opens
' the report in design view and records the table's field names. PreTest chains state checks and
' returns the first non-Ok state. Test then compares the text box width with a metric or imperial
' resource value. Each phase wraps unexpected exceptions in a WindowsApplicationException carrying
' its own error number.
Option Explicit On 
Option Strict On
Imports System.IO
Imports System.Globalization
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Common.Exceptions
Imports MsAccess = Microsoft.Office.Interop.Access
Imports Dao = Microsoft.Office.Interop.Access.Dao


''' <summary>
''' The file names, report, table and text box all come from resource keys, so each key must name
''' the same object in every phase that reads it.
''' </summary>
Friend Class AU1x5414
    Inherits AssignedUnitModel

    ' Classe de l'unité du composant
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled by InitComplete with the table's field names and passed to FieldTableOK in PreTest as
    ''' the reference list; InitComplete appends without clearing, so it must run before PreTest,
    ''' and if it never ran the list passed is the empty one created here.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString

#Region "Error Numbers"
    ''' <summary>
    ''' Distinct consecutive values, one per phase, assigned as ErrorNumber whenever an exception
    ''' other than WindowsApplicationException is wrapped, so a logged error identifies the failing
    ''' phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5414_PreInit_Error = 2247321
        AU1x5414_Init_Error = 2247322
        AU1x5414_InitComplete_Error = 2247323
        AU1x5414_PreTest_Error = 2247324
        AU1x5414_Test_Error = 2247325
        AU1x5414_TestComplete_Error = 2247326
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths field; the getter uses CType, so a pioPaths of another
    ''' type throws on every read, and that exception is then wrapped by the calling phase.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"

    ''' <summary>
    ''' Checks the application first and returns its state unchanged when not Ok; otherwise it runs
    ''' the common, project-specific and final tasks in that order, keeping the saved user
    ''' parameters for TestComplete, then defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            'Test si la version de l'application est convenable
            Dim readystate As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On this early return pioUserParameters is not assigned, so TestComplete will restore
            ' whatever the field held before.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readystate
            End If

            'Tache user classique de pre initialisation
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            'Tache User particuliere au projet 
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            'Tache user final
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Exceptions already of the application's own type are rethrown as they are, keeping
            ' their original error number; only the trace is closed first.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with this phase's number and logged before being
            ' thrown; every phase below repeats this pattern.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5414_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Builds a copy request for one file from the source folder to the learner's personal folder,
    ''' copies it, then opens the copy so Access works on it rather than on the source file.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim oCopiedFile As Base.Component.FileInfos
        Dim pLocalFolderStruct As Base.Component.FolderInfos

        Try

            'Recuperation du répertoire personnel
            pLocalFolderStruct = New Base.Component.FolderInfos
            pLocalFolderStruct.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest and TestComplete rebuild this folder the same way to locate the opened
            ' database, so the three computations must stay in agreement.
            pLocalFolderStruct.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            'Ajout du fichier a copier
            oCopiedFile = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' File_DestinationName_1 names the copy here and is combined again with the
            ' destination folder when opening; the database is opened non-exclusively with an
            ' empty password argument.
            pLocalFolderStruct.FileInfosList.Add(oCopiedFile)

            'Copie du fichier dans le répertoire ou l'on travaille
            Base.Component.FileSystem.FileCopy(pLocalFolderStruct)

            'Ouverture du fichier dans le répertoire ou l'on travaille
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(pLocalFolderStruct.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            'Tache user final
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5414_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw e
        Finally
            oCopiedFile = Nothing
            pLocalFolderStruct = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Selects the report in the database window and opens it in design view, then reads the table
    ''' definition from the current database to capture the field names PreTest compares against.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Dim pDataB As Dao.Database
        Dim iCycle As Integer

        Try

            ' Opening the report here places it in the Reports collection, which Test later uses
            ' to reach the text box.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(MsAccess.AcObjectType.acReport, Me.Resources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Me.Resources.GetStringValue("Var_Report"), MsAccess.AcView.acViewDesign)
            pDataB = My.Component.ApplicationManager.Application.CurrentDb
            ' Iterates by ordinal from 0 to Count - 1: a table with 3 fields gives indices 0, 1
            ' and 2, and a table with no fields skips the loop.
            For iCycle = 0 To CInt(pDataB.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1)
                ' The index is boxed with CObj so DAO's Fields.Item reads it as an ordinal
                ' position rather than a field name; the TableDefs lookup is repeated on each
                ' pass.
                tInitFieldTable.Add(pDataB.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Item(CObj(iCycle)).Name)
            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5414_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw e
        Finally
            pDataB = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs its checks in a fixed order, each later one relying on the earlier ones: application
    ''' state, open database, existing table and report, report opened and active, edit mode, valid
    ''' modes for table and report, report source, group header section, text box control, then the
    ''' table's fields. The first non-Ok state is returned at once and later checks do not run.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Dim readystate As Base.AssignedUnit.ReadyState

        Try

            'Test si la solution est dans un état convenable
            readystate = My.Component.PreTest.CommonTasks(Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Active l'appliaction
            My.Component.ApplicationManager.Activate()

            'Verifie que la database est bien ouverte
            readystate = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path checked here is built from the same personal folder and destination name
            ' that Init opened.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie l'existence de la table
            readystate = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable, Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie l'existence du rapport
            readystate = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie que l'objet est ouvert
            readystate = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie que l'objet est activé
            readystate = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie qu'on est pas dans la vue conception 
            readystate = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie que le mode est valide pour pouvoir utiliser nos acces au differents objets
            readystate = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable, Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie que le mode est valide pour pouvoir utiliser nos acces au differents objets
            readystate = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport, Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie que le rapport source est correct
            readystate = My.Component.PreTest.SourceReportOK(Me.Resources.GetStringValue("Var_Report"), Me.Resources.GetStringValue("Var_Table"), Me.Resources)
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verify existing report section
            readystate = My.Component.PreTest.isSectionReportExist(Me.Resources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, Me.Resources)
            ' Test reads the text box from the acGroupLevel1Header section, so this check and the
            ' control check after it guard the lookups Test performs.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verify existing control
            readystate = My.Component.PreTest.isControlExist(Me.Resources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, Me.Resources.GetStringValue("Var_TextBoxName"), MsAccess.AcControlType.acTextBox, CType(Me.Resources, Base.V1.ResourceManager))
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

            'Verifie que la table possede les champs
            readystate = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Me.Resources, "")
            ' Compares the table against the field names captured in InitComplete.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5414_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Both normal exits return Ok. The verdict travels in result, with Score set to 100 and the
    ''' well-done message only when the width matches exactly. Unexpected failures are thrown
    ''' instead.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim pReport As MsAccess.Report = Nothing
        Dim pSection As MsAccess.Section = Nothing
        Dim pTextBox As MsAccess.TextBox = Nothing
        Dim pComModule As New Tools.Common
        Dim intMultiply As Single = 0
        ' A new Result replaces the caller's variable before any lookup, so the caller gets a
        ' fresh object even when Test throws.
        result = New Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            'Recupere notre objet report puis section puis textbox
            pReport = My.Component.ApplicationManager.Application.Reports.Item(Me.Resources.GetStringValue("Var_Report"))
            ' The Access Reports collection holds only open reports, which is why PreTest first
            ' checks that the report is opened and active.
            pSection = pReport.Section(MsAccess.AcSection.acGroupLevel1Header)
            ' The control is cast to TextBox; the isControlExist check with acTextBox in PreTest
            ' is what makes this cast expected to succeed.
            pTextBox = CType(pSection.Controls.Item(Me.Resources.GetStringValue("Var_TextBoxName")), MsAccess.TextBox)

            'Verifie si unites metrique ou imperial
            If RegionInfo.CurrentRegion.IsMetric Then
                'Cm
                intMultiply = CSng(pComModule.convertDecimalSeparator(Me.Resources.GetStringValue("Var_Width_Cm")))
            Else
                'Pouce
                intMultiply = CSng(pComModule.convertDecimalSeparator(Me.Resources.GetStringValue("Var_Width_Pouce")))
            End If

            'Verification que la largeur du textbox corresponde à la valeur.
            If pTextBox.Width <> intMultiply Then
                ' IsMetric on the current region picks the Var_Width_Cm or Var_Width_Pouce
                ' resource, and CSng converts the string under the current culture. The comparison
                ' is exact with no tolerance: if the expected value is 1440, a width of 1440
                ' passes and 1439 gets Html_Response_A.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' A wrong width still returns Ok, because Ok only says the test ran; Score is not
                ' set on this path, and the answer shows through result.Message.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Bonne reponse
            result.Score = 100
            ' The only path that sets Score, so passing requires every lookup above to succeed and
            ' the width to match.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5414_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw e
        Finally
            ' Runs on every exit, including the early return for a wrong width, so all four
            ' references are dropped whatever the outcome.
            pReport = Nothing
            pSection = Nothing
            pTextBox = Nothing
            pComModule = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Runs the common end-of-test tasks and returns their state if not Ok. Otherwise it closes the
    ''' working copy, restores the user parameters saved in PreInit, and runs the final tasks with
    ''' the destination file name.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            'Tache user classique de fin de test
            Dim readystate As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' On this early return the working file stays open and the user parameters are not
            ' restored.
            If readystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readystate
            End If

            'Fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            'Restauration des paramètres utilisateur modifiés
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)
            'Tache user classique de post-test
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5414_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' As in the other phases, the base implementation is reached only after this class's own
        ' steps succeed.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
