' Runs a graded Microsoft Access exercise in which the user fills in a text box in a report's page
' footer. PreInit saves the user's parameters, Init copies the source database into the personal
' folder and opens the copy, and InitComplete opens the report in design view and records the
' table's field names. PreTest then runs a chain of environment checks, Test grades the text box
' and fills the Result, and TestComplete closes the copy and restores the saved parameters. State
' is shared through pioUserParameters (PreInit to TestComplete) and tInitFieldTable (InitComplete
' to PreTest). Each phase rethrows WindowsApplicationException unchanged and wraps any other
' exception with its own error number.
Imports Microsoft.Office.Interop.Access
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

'''<summary>
'''Points de validation :
'''1.	Création d’un rapport (Mode création)
'''2.	Compléter la propriété "ControlSource" d'un contrôle.
'''3.	Utilisation de la propriété "Visible".
'''</summary>
Friend Class AU1x5421
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Enumération contenant les Id exception de la classe.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase's generic catch stamps one of these numbers on the wrapping exception. The
        ''' values are consecutive, from PreInit to TestComplete, so a logged number identifies the
        ''' phase that failed.
        ''' </summary>
        AU1x5421_PreInit_Error = 2247375
        AU1x5421_Init_Error = 2247376
        AU1x5421_InitComplete_Error = 2247377
        AU1x5421_PreTest_Error = 2247378
        AU1x5421_Test_Error = 2247379
        AU1x5421_TestComplete_Error = 2247380
    End Enum

#Region "Déclaration des variables"
    ''' <summary>
    ''' Set by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returns early or throws before the save.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Created with the instance and only appended to, in InitComplete. PreTest passes it to
    ''' FieldTableOK to confirm that these names are still fields of the table.
    ''' </summary>
    Private tInitFieldTable As MyListOfString = New MyListOfString
#End Region

#Region "1.3 Propriétés"
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Permet de récupérer ou de modifier la valeur de la propriété Paths.
    ''' </summary>
    ''' <value>Instance de la classe Paths</value>
    ''' <returns>La valeur de la propriété Paths</returns>
    Protected Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            ' Paths reads and writes the pioPaths field inherited from the base. The getter casts
            ' it to Component.Paths, so a stored value of another type makes the cast throw.
            pioPaths = value
        End Set
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
    End Property


#End Region

#Region "1.4.1 Méthodes PréInit"

    ''' <summary>
    ''' Pré-initialiser
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit below (early return, rethrow, wrapped throw and normal end) calls FinTrace
        ' first, so the DebutTrace/FinTrace pairs stay balanced.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            'Méthode PreInit de l'architecture 
            Dim oReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources())
            ' A non-Ok state from the application check is returned at once, which skips
            ' CommonTasks, the parameter save and FinalTasks. pioUserParameters therefore stays
            ' Nothing in that case.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            '.Save des paramètres de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            ' FinalTasks receives the parameters that were just saved, so it must run after
            ' SaveParamUser.
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as is. Only other exception types are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            ' The original exception becomes the inner exception, and the PreInit number is set
            ' before logging so that the trace output includes it.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5421_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' On success the base class's ReadyState is returned, not a fixed Ok.
        Return MyBase.PreInit

    End Function

#End Region

#Region "1.4.2 Méthodes Init"

    ''' <summary>
    ''' Initialiser 
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim foInfosFolder As FolderInfos
        Dim foInfosFile As FileInfos
        Try

            ' One FolderInfos describes the copy: files go from the source path to the user's
            ' personal path.
            foInfosFolder = New FolderInfos
            foInfosFolder.SourceFolder = Me.Paths.SourceFilePath
            foInfosFolder.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources())
            ' The only file pair in the copy. Its destination name is read again later by Init,
            ' PreTest and TestComplete to locate the copy.
            foInfosFile = New FileInfos(Me.Resources().GetStringValue("File_SourceName_1"), Me.Resources().GetStringValue("File_DestinationName_1"))
            foInfosFolder.FileInfosList.Add(foInfosFile)
            FileSystem.FileCopy(foInfosFolder)
            ' The copy in the destination folder is opened, not the source, so the user's edits
            ' never touch the original. GetFullPath turns the combined folder and file name into
            ' an absolute path.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(foInfosFolder.DestinationFolder, Me.Resources().GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Me.Resources())
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5421_Init_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exc
        Finally
            ' Runs on every exit, including thrown errors, to drop the local references.
            foInfosFile = Nothing
            foInfosFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function
#End Region

#Region "1.4.3 Méthodes InitComplete"

    ''' <summary>
    ''' Initialiser complet
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Dim foDb As Microsoft.Office.Interop.Access.Dao.Database
        Try
            ' The report is selected in the navigation pane (the third argument is True) and then
            ' opened in design view. The PreTest checks that the report is open and activated
            ' depend on this step.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, Me.Resources().GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Me.Resources().GetStringValue("Var_Report"), AcView.acViewDesign)
            foDb = My.Component.ApplicationManager.Application.CurrentDb()
            ' The loop runs Count - 1 + 1 times, so a table with 3 fields adds 3 names and a table
            ' with no fields leaves the list unchanged. The TableDefs lookup by name is repeated
            ' on every pass.
            For i As Integer = 0 To foDb.TableDefs(Me.Resources().GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(foDb.TableDefs(Me.Resources().GetStringValue("Var_Table")).Fields(i).Name)
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5421_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exc
        Finally
            ' The DAO Database reference is released on every exit path.
            foDb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function
#End Region

#Region "1.4.4 Méthodes PreTest"
    ''' <summary>
    ''' Pré-tester 
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        ' Runs a chain of checks in which the first non-Ok ReadyState is returned at once and the
        ' remaining checks are skipped. Only when every check passes is the base class's PreTest
        ' result returned.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            'Méthode CommonTask de l'architecture 
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources())
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Vérification de l'ouverture de la base
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources(), System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources().GetStringValue("File_DestinationName_1"))))
            ' The database path is built the same way as in Init (personal path plus destination
            ' name, made absolute), so the check targets the copy that Init opened.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification de l'existence de la table
            oReadyState = My.Component.PreTest.isObjectExist(Me.Resources().GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources())
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification de l'existence du rapport
            oReadyState = My.Component.PreTest.isObjectExist(Me.Resources().GetStringValue("Var_Report"), AcObjectType.acReport, Me.Resources())
            ' The report must exist before the checks below ask whether it is opened and
            ' activated.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification de l'ouverture du rapport
            oReadyState = My.Component.PreTest.isObjectOpened(Me.Resources().GetStringValue("Var_Report"), AcObjectType.acReport, Me.Resources())
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification de l'activation du rapport
            oReadyState = My.Component.PreTest.isObjectActivated(Me.Resources().GetStringValue("Var_Report"), AcObjectType.acReport, Me.Resources())
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification de l'état du programme
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources(), False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification de l'état du Table
            oReadyState = My.Component.PreTest.IsValidMode(Me.Resources().GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources())
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification de l'état du rapport
            oReadyState = My.Component.PreTest.IsValidMode(Me.Resources().GetStringValue("Var_Report"), AcObjectType.acReport, Me.Resources())
            ' The table and the report are checked separately, each with its own object type.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification que le rapport possède au moins 5 items ou ces mêmes items
            oReadyState = My.Component.PreTest.SourceReportOK(Me.Resources().GetStringValue("Var_Report"), Me.Resources().GetStringValue("Var_Table"), Me.Resources())
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            '   Vérification que la section est bien existante
            oReadyState = My.Component.PreTest.isSectionReportExist(Me.Resources().GetStringValue("Var_Report"), AcSection.acPageFooter, Me.Resources())
            ' Test reads the page footer section directly, so this check is what keeps that lookup
            ' from failing later.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Nos champs aléatoires existent bien dans la table
            '   Vérification que chacun des champs est bien dans la table
            oReadyState = My.Component.PreTest.FieldTableOK(Me.Resources().GetStringValue("Var_Table"), tInitFieldTable, Me.Resources(), "")
            ' This compares the field names recorded in InitComplete with the current table. It is
            ' the only place tInitFieldTable is read.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5421_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region "1.4.5 Méthodes Test"
    ''' <summary>
    ''' Tester 
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' Released in the Finally block on every exit.
        Dim oReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim oSection As Microsoft.Office.Interop.Access.Section = Nothing
        Dim oCommon As New AssignedUnits.Tools.Common()

        ' Because result is ByRef, the caller gets this fresh Result even when a later step
        ' throws. Score and Message keep their defaults unless a branch below sets them.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' Application.Reports holds only open reports, so this lookup relies on the report
            ' that InitComplete opened and PreTest confirmed.
            oReport = My.Component.ApplicationManager.Application.Reports(Me.Resources().GetStringValue("Var_Report"))
            oSection = oReport.Section(AcSection.acPageFooter)

            '------------------------------------------------------------------------------------------------------
            '-- Recherche de l'existence d'un contrôle possédant comme nom la valeur spécifiée à la Resources et 

            If oCommon.FindControlName(oSection, Me.Resources().GetStringValue("Var_ControlName")) = False Then
                ' Outcome A: the page footer has no control with the expected name. The method
                ' returns Ok with only a message, and the score is left unset.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Outcome B: a control with that name exists but is not a TextBox. The same
                ' control is looked up again by name in each later test.
                If Not TypeOf (oSection.Controls(Me.Resources().GetStringValue("Var_ControlName"))) Is Microsoft.Office.Interop.Access.TextBox Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    '--------------------------------------------------------------------------------------------------------
                    '-- Recherche de l'existence de la propriété ControlSource qui contienne la valeur spécifiée aux Resources.
                    If CType(oSection.Controls(Me.Resources().GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.IndexOf(Me.Resources().GetStringValue("Var_FirstPageVisible").ToLower()) <> -1 Then
                        ' Outcome C: the ControlSource contains the Var_FirstPageVisible text
                        ' anywhere, compared after lowercasing both sides. For example, a source
                        ' "=ABC+1" and a resource "abc" give IndexOf 1, not -1, so C is chosen.
                        ' This test runs before the equality test below, so a source that matches
                        ' both gets C.
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else

                        '---------------------------------------------------------------------------------
                        '--- Vérification que la propriété ControlSource est celle attendue
                        If CType(oSection.Controls(Me.Resources().GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> Me.Resources().GetStringValue("Var_ControlSource").ToLower Then

                            ' Outcome B is reused here: the TextBox exists, but its ControlSource
                            ' does not equal Var_ControlSource when both are lowercased. Equality
                            ' is exact apart from case, so extra spaces count as a mismatch.
                            result.Message = Me.Resources.GetStringValue("Html_Response_B")
                            TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                        End If
                    End If
                End If
            End If

            '---------
            '--- Note de l'UT
            result.Score = 100
            ' Reached only when none of the branches above returned. A score of 100 is set only
            ' here, so every failing outcome leaves the score at its default.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5421_Test_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exc

        Finally
            ' Clears the report, section and helper references, whether the method returns or
            ' throws.
            oReport = Nothing
            oSection = Nothing
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' A normal return is always Ok. The grade travels in result, and ReadyState signals only
        ' whether the test itself could run.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "1.4.6 Méthodes TestComplete"
    ''' <summary>
    ''' Finaliser TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        ' CommonTasks gates the cleanup. If it is not Ok, the working file stays open and the user
        ' parameters are not restored.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            'Méthode CommonTasks de l'architecture 
            Dim oReadyState As ReadyState
            ' The cleanup order matters: the working copy is closed first, then the parameters
            ' saved in PreInit are restored, and finalTasks runs last with the same destination
            ' file name.
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources())
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            '   Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources(), System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources().GetStringValue("File_DestinationName_1")))

            '   Restauration des paramètres utilisateurs.
            My.Component.TestComplete.RestoreParamUser(Me.Resources(), pioUserParameters)

            ' finalTasks receives Paths and the destination name, the same values that located the
            ' copy in Init.
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources(), Me.Resources().GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5421_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' As in the other phases, success returns the base class's ReadyState.
        Return MyBase.TestComplete

    End Function
#End Region

End Class
