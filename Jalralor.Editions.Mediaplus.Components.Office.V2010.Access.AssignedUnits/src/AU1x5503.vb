' Copies a source database into the user's personal folder, opens it in Access, records the field
' names of the table named by var_tableClients_Name, and opens the report named by
' var_ReportClientsDep_Name in design view. PreTest then checks that the copy, the table and the
' report are open and unchanged, and Test grades how the report is grouped. Two pieces of state
' link the phases: user parameters saved in PreInit are restored in TestComplete, and the field
' list recorded in InitComplete is compared in PreTest, so those phases must run in that order.
' Each phase traces its start and its end on every exit, returns any non-Ok ready state from a
' check at once, and rewraps unexpected exceptions with that phase's error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.ResultConstants
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Friend Class AU1x5503
    Inherits AssignedUnitModel

#Region " Declarations "
    ''' <summary>
    ''' Set by PreInit from SaveParamUser and handed unchanged to RestoreParamUser in TestComplete;
    ''' it stays Nothing if PreInit returned early before saving.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Field names of the clients table as they stood when InitComplete ran; PreTest gives it to
    ''' FieldTableOK. Nothing in this class clears it, so a second InitComplete on the same instance
    ''' would append every name again.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString

#End Region

    ' Solution En Ligne
    ' >>> Déclarations CPA

#Region " Enumerations "

    ''' <summary>
    ''' One number per lifecycle phase, stamped on the WindowsApplicationException built for an
    ''' unexpected failure, so a logged error tells which phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5503_PreInit_Error = 2247189
        AU1x5503_Init_Error = 2247190
        AU1x5503_InitComplete_Error = 2247191
        AU1x5503_PreTest_Error = 2247192
        AU1x5503_Test_Error = 2247193
        AU1x5503_TestComplete_Error = 2247194
    End Enum

#End Region

#Region " Propriétés "

    ' >>> Déclaration Propriétés
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get

    End Property

    ' Solution En Ligne
    ' >>> Propriétés CPA
    Protected Shadows Property Paths As Component.Paths
        Get
            ' Shadows the base Paths and exposes the base field pioPaths as Component.Paths, the
            ' type that provides SourceFilePath and FullPersonalPath used by the phases below.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns the application check's own ready state if it is not Ok. Otherwise it runs the
    ''' common tasks, saves the user's parameters for the source file path and runs the final tasks,
    ''' then returns the base class's result.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Début Trace
        DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' Vérification de l'application par défaut
            Dim oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here skips SaveParamUser, so pioUserParameters is still Nothing when
            ' TestComplete later restores it.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            ' Tache commune au fichier
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauvegarde des parmètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            ' Tache commune au fichier
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch ex As WindowsApplicationException
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "PreInit")
            ' A WindowsApplicationException passes through as is, so an error number set deeper
            ' down is kept; only other exceptions are wrapped below.
            Throw

        Catch ex As Exception
            ' The original exception becomes the inner exception and the phase number identifies
            ' where it happened; FinTrace runs before the throw so start and end traces stay
            ' paired.
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5503_PreInit_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "PreInit")
            Throw oWindowsApplicationException

        End Try

        ' Fin Trace
        FinTrace(Me.GetType().ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder into the user's personal folder under its
    ''' destination name, then opens that copy, not the source, as Access's current database.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Début Trace
        DebutTrace(Me.GetType().ToString, "Init")

        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' Only this one source and destination pair is listed, so it is the only file handed
            ' to FileCopy.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copie des fichier en local
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The path is built from the same DestinationFolder and destination name given to
            ' FileCopy, so it points at the fresh copy; PreTest and TestComplete rebuild this path
            ' from FullPersonalPath.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            ' Tache commune à l'initialisation
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5503_Init_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "Init")
            Throw oWindowsApplicationException

        Finally
            ' Runs on success and after any catch, releasing the local references before the
            ' method ends.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        ' Fin Trace
        FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Needs Init first, since it reads the database Init opened, and must precede PreTest, which
    ''' compares against the field list filled here.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Début Trace
        DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' Ouvre le rapport Clients par Départemeny
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources.GetStringValue("var_ReportClientsDep_Name"), True)
            ' Récupère tous les champs de la table Clients
            For i As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                ' The index runs from 0 to Count - 1, so a table with 7 fields adds 7 names in the
                ' order of its Fields collection.
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields(i).Name)
            Next
            ' Opening the report in design view keeps it open, which PreTest's isObjectOpened
            ' check and Test's Application.Reports lookup both depend on.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign)

        Catch ex As WindowsApplicationException
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5503_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "InitComplete")
            Throw oWindowsApplicationException

        End Try

        ' Fin Trace
        FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok ready state unchanged, so the
    ''' caller learns which check failed; the base class decides the result only when all pass.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Début Trace
        DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Active l'application
            My.Component.ApplicationManager.Activate()

            ' Teste si l'objet est ouvert
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The database checked is the copy Init opened, found by the same FullPersonalPath and
            ' File_DestinationName_1 combination.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Teste si la table clients existe
            oReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Teste si le rapport existe
            oReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Teste si le rapport est ouvert.
            oReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            ' Openness is checked only after the table and report are known to exist, and
            ' activation only after the report is known to be open, so a missing report is
            ' reported as missing rather than as closed.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Teste si le rapport est actif.
            oReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Est-ce que la base est en mode création de base ?
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Vérification du dernier mode utilisé sur la table clients
            oReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            ' Both the table and the report must pass IsValidMode, the table first.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Vérification du dernier mode utilisé sur le rapport Clients par département
            oReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Test si la table Clients contient les champs initiaux
            oReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Me.Resources, "")
            ' Compares the table against the names recorded in InitComplete, so this check is only
            ' meaningful after that phase has run.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Test si le rapport utilise bien la table clients comme source
            oReadyState = My.Component.PreTest.SourceReportOK(Me.Resources.GetStringValue("var_ReportClientsDep_Name"), Me.Resources.GetStringValue("var_tableClients_Name"), Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5503_PreTest_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "PreTest")
            Throw oWindowsApplicationException

        End Try

        ' Fin Trace
        FinTrace(Me.GetType().ToString, "PreTest")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Grades the report's grouping. A new Result replaces whatever the caller passed before any
    ''' work starts, so after an exception the caller holds that new Result with nothing filled in
    ''' by this run.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lengroupe As Integer
        Dim oDatabase As Microsoft.Office.Interop.Access.Dao.Database
        oDatabase = Nothing

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Début Trace
        DebutTrace(Me.GetType().ToString, "Test")

        Try

            ' Application.Reports holds only open reports, so this lookup relies on the report
            ' InitComplete opened still being open; otherwise it throws and is wrapped as
            ' AU1x5503_Test_Error.
            Dim oReport As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports(Me.Resources.GetStringValue("var_ReportClientsDep_Name"))
            lengroupe = countGroupLevels(oReport)
            ' A count of 0 means the report has no grouping at all.
            If lengroupe = 0 Then
                ' Fin Trace 
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                ' Every outcome of Test returns Ok. A wrong answer shows only in
                ' result.Message, and result.Score is set only on the success path below.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any level with a group header or footer is answered with Html_Response_C before any
            ' field is looked at; Or reads both properties on every pass.
            For i As Integer = 0 To lengroupe - 1
                If oReport.GroupLevel(i).GroupHeader Or oReport.GroupLevel(i).GroupFooter Then
                    ' Fin Trace 
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            Dim ok As Boolean = False
            For i As Integer = 0 To lengroupe - 1
                ' The control source is compared case-insensitively with
                ' var_reportFieldVille_Name, and in Access a SortOrder of False means ascending.
                ' Example: with 2 levels, level 0 on another field and level 1 on that field
                ' ascending, the loop stops at i = 1 with ok True; if level 1 were descending, no
                ' level matches.
                If oReport.GroupLevel(i).ControlSource.ToLower() = Me.Resources.GetStringValue("var_reportFieldVille_Name").ToLower() Then
                    If oReport.GroupLevel(i).SortOrder = False Then
                        ok = True
                        Exit For
                    End If
                End If
            Next
            ' No level groups ascending on the expected field, so Html_Response_B is given and
            ' Score is left unset.
            If ok = False Then
                ' Fin Trace
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Assigne le score 100.
            result.Score = 100
            ' Assigne le message
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5503_Test_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "Test")
            Throw oWindowsApplicationException
        Finally
            oDatabase = Nothing
        End Try


        ' Fin Trace
        FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Reached only on the success path, after Score and Message are set.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes the working copy, restores the parameters saved in PreInit and runs the final tasks.
    ''' A non-Ok state from CommonTasks skips all three, leaving the copy open and the parameters
    ''' unrestored.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Début Trace
        DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            ' The same file name as in Init and PreTest locates the copy to close and clean up.
            Dim oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin Trace
                FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Ferme le fichier de travail 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Restore les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            ' Tache final
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5503_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "TestComplete")
            Throw oWindowsApplicationException

        End Try

        ' Fin Trace
        FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#Region " Méthodes privées "
    ''' <summary>
    ''' Counts group levels by reading GroupLevel(0), GroupLevel(1) and so on until an index throws,
    ''' and returns how many succeeded. Example: with 3 levels, indices 0 to 2 succeed,
    ''' GroupLevel(3) throws and 3 is returned; with none, GroupLevel(0) throws and 0 is returned.
    ''' </summary>
    Private Function countGroupLevels(ByVal oReport As Microsoft.Office.Interop.Access.Report) As Integer

        ' Début Trace
        DebutTrace(Me.GetType().ToString, "countGroupLevels")

        Dim nbGroupLevels As Integer
        Try

            'GroupLevel est un tableau de groupes de longueur fixe !
            'Compte simplement jusqu'au premier groupe inexistant. Conseillé par Microsoft  
            'http://msdn.microsoft.com/en-us/library/aa211527(office.11).aspx  
            nbGroupLevels = 0
            ' The loop stops once the count reaches 10, so a report with ten levels returns 10
            ' through the normal path without probing an eleventh index.
            Do
                Dim oGroupLevel = oReport.GroupLevel(nbGroupLevels)
                'L'emploi d'une variable vide ici, car avec "oReport.GroupLevel(nbGroupLevels)" 
                'seul, un avertissement est levé par Visual Basic. 
                nbGroupLevels = nbGroupLevels + 1
            Loop While nbGroupLevels <= 9

            ' Fin Trace
            FinTrace(Me.GetType().ToString, "countGroupLevels")

            Return nbGroupLevels

        Catch ex As Exception
            ' Fin Trace
            FinTrace(Me.GetType().ToString, "countGroupLevels")
            ' The catch is the usual way out rather than an error path: any exception, whatever
            ' its cause, ends the count and returns it, and nothing is logged or rethrown.
            Return nbGroupLevels
        End Try

    End Function
#End Region

End Class
