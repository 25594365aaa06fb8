' Sets up, checks and scores an Access exercise in which the label in a report's header section
' must be restyled, by overriding the lifecycle phases of AssignedUnitModel. PreInit checks the
' application and saves the user's settings. Init copies the source database into the personal
' folder and opens the copy, and InitComplete opens the report in design view and records the
' table's field names. PreTest runs a chain of prerequisite checks, Test reads the label's font
' name, size, colour and italic flag, and TestComplete closes the working copy and restores the
' saved settings. The phases share pioUserParameters, tInitFieldTable, Paths and Resources, so
' they must run in that order on one instance.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools


''' <summary>Unité mesurée : 1x5415 - Rapport ETAT (Mise en forme du texte d'une étiquette)</summary>
Friend Class AU1x5415
    Inherits AssignedUnitModel

#Region " Membres "

    ''' <summary>
    ''' One error number per lifecycle phase, set on the WindowsApplicationException that wraps an
    ''' unexpected exception so that a logged error shows which phase failed; the six values are
    ''' consecutive in phase order.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5415_PreInit_Error = 2247327
        AU1x5415_Init_Error = 2247328
        AU1x5415_InitComplete_Error = 2247329
        AU1x5415_PreTest_Error = 2247330
        AU1x5415_Test_Error = 2247331
        AU1x5415_TestComplete_Error = 2247332
    End Enum

    ''' <summary>
    ''' Settings captured by PreInit through SaveParamUser and handed back to RestoreParamUser in
    ''' TestComplete; it stays Nothing if PreInit returns early on an incompatible application.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Field names of the source table, read right after the working copy is opened, filled by
    ''' InitComplete and passed to FieldTableOK in PreTest; Add only appends, so each InitComplete
    ''' run on this instance adds one entry per field.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString()

#End Region ' Membres

#Region " Propriétés "

    ''' <summary>Retourne le GUID de la classe</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>Propriété permettant d'accéder aux chemins 'SourceFileName' du fichier source contenant l'unité mesurée.</summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads the shared pioPaths field as the more specific Component.Paths type; CType
            ' raises InvalidCastException if that field holds an object of another type, and
            ' Shadows hides the base property only when accessed through this class's type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes straight to the shared field, so the base class sees the same Paths object
            ' that this class reads back.
            pioPaths = value
        End Set
    End Property

#End Region ' Propriétés

#Region " 1-PrepareComponent "

    ''' <summary>[ PRE INIT ] Contrôle de la pré - initialisation du composant.</summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit from each phase, normal or through a catch, calls FinTrace with the same
        ' method name, so each DebutTrace entry gets a matching end entry in the log.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' ---------------------------------------------------------------------------------------------
            ' PARAMETRAGE DE L ENVIRONNEMENT ( PREPARECOMPONENT )
            ' ---------------------------------------------------------------------------------------------

            ' --> VERIFICATION COMPATIBILITE
            Dim oResult As AssignedUnit.ReadyState =
                My.Component.PreInit.IsValidApplication(Resources)
            ' An incompatible application stops the phase here with the checker's own state,
            ' before any common task runs or any user setting is saved.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ' --> EXECUTION DES TACHES COMMUNES
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName,
                Resources)

            ' --> SAUVEGARDER LES PARAMETRES UTILISATEUR
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources,
                Paths.SourceFilePath)

            ' --> TACHES FINALES
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException

            ' Exceptions already of this type carry their own error number and are rethrown
            ' unchanged with their stack trace; only the trace entry is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with this phase's error number, logged once through
            ' Trace.TraceError and thrown; the original stays reachable as the inner exception.
            Dim woWindowsApplicationException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase " &
                "de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            woWindowsApplicationException.ErrorNumber =
                enuExceptionNumber.AU1x5415_PreInit_Error
            Trace.TraceError("Error : " & woWindowsApplicationException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw woWindowsApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step above succeeded; the final ready state then comes from the
        ' base implementation.
        Return MyBase.PreInit()

    End Function

    ''' <summary>[ INIT ] Initialisation de l'environnement et ouverture de la base de données de travail</summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            ' ---------------------------------------------------------------------------------------------
            ' INITIALISATION DE L'ESPACE DE TRAVAIL ET PROVOCATION DU RISQUE POUR CALCULER LA QUALITE
            ' ---------------------------------------------------------------------------------------------

            ' --> COPIE DU FICHIER SOURCE
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The source folder is where the source file lives and the destination is the
            ' candidate's personal folder, both resolved from Paths and Resources at call time.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' Only this one name pair, source name to destination name, both from resources, is
            ' added to the list handed to FileCopy.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(
                Resources.GetStringValue(
                "File_SourceName_1"),
                Resources.GetStringValue(
                "File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The database opened just after is the copy at the destination folder joined with
            ' File_DestinationName_1, opened non-exclusively; PreTest and TestComplete rebuild
            ' this same path from the same folder and resource key, so changing either means
            ' changing all three places.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' --> OUVERTURE DU FICHIER DE TRAVAIL
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(
                System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder,
                Resources.GetStringValue(
                "File_DestinationName_1"))), False, "")

            ' --> TACHES FINALES
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim woWindowsApplicationException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase " &
                "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            woWindowsApplicationException.ErrorNumber =
                enuExceptionNumber.AU1x5415_Init_Error
            Trace.TraceError("Error : " & woWindowsApplicationException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw woWindowsApplicationException

        Finally

            ' Only the local references are dropped; the working database stays open in Access for
            ' the later phases.
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Returns the base state once the copy is open and the final tasks are done.
        Return MyBase.Init()

    End Function

    ''' <summary>[ INIT COMPLETE ] </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim oDatabase As DAO.Database

        Try

            ' -> OUVERTURE DU RAPPORT EN MODE CREATION
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(
                AcObjectType.acReport,
                Resources.GetStringValue("Var_Report"), True)
            ' SelectObject with True first selects the report in the navigation pane, then
            ' OpenReport opens it in design view; Test later finds it through Application.Reports,
            ' which lists open reports only, so this step must run before Test.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(
                Resources.GetStringValue("Var_Report"),
                AcView.acViewDesign)

            ' -> RECUPERER LISTE DES ELEMENTS DE LA TABLE SOURCE
            oDatabase = My.Component.ApplicationManager.Application.CurrentDb()
            ' Walks Fields from 0 to Count - 1, so a table with three fields appends three names
            ' in table order, and a table with no fields gives an empty range and leaves the list
            ' unchanged. The table definition is looked up by name on each access; a missing table
            ' raises an error wrapped below with the InitComplete number.
            For iLoop As Integer = 0 To _
                oDatabase.TableDefs(
                Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(
                    oDatabase.TableDefs(
                    Resources.GetStringValue("Var_Table")).Fields(
                    iLoop).Name)
            Next

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            ' The message text matches the one in Init, so only the InitComplete error number
            ' tells these two phases apart in the log.
            Dim woWindowsApplicationException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase " &
                "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            woWindowsApplicationException.ErrorNumber =
                enuExceptionNumber.AU1x5415_InitComplete_Error
            Trace.TraceError("Error : " & woWindowsApplicationException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw woWindowsApplicationException

        Finally
            ' ---------------------------------------------------------------------------------------------
            ' FERMETURE ET/OU NETTOYAGE
            ' ---------------------------------------------------------------------------------------------
            oDatabase = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region ' PrepareComponent

#Region " 2-Evaluate "

    ''' <summary>[ PRE TEST ] Prétraitement de l'épreuve</summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' ---------------------------------------------------------------------------------------------
            ' TACHES COMMUNES
            ' ---------------------------------------------------------------------------------------------
            Dim oResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(
                Resources)

            ' A failed common check ends PreTest at once with its state, before the application is
            ' activated or any object is queried.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' Brings the Access application to the front before the object, view and mode checks
            ' that follow query it.
            My.Component.ApplicationManager.Activate()

            ' ---------------------------------------------------------------------------------------------
            ' PRE - REQUIS
            ' ---------------------------------------------------------------------------------------------

            ' --> VERIFICATION DE LA PRESENCE DE LA BASE DE DONNEES
            oResult = My.Component.PreTest.IsDatabaseOpened(Resources,
                System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(
                Resources),
                Resources.GetStringValue(
                "File_DestinationName_1"))))
            ' The prerequisite checks run in this order, and the first one that is not Ok
            ' is returned as is. Later checks assume earlier ones passed; for example, the
            ' label check needs the header section, which needs the report.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DE L'EXISTENCE DE LA TABLE
            oResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"),
                AcObjectType.acTable, Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DE L'EXISTENCE DU RAPPORT
            oResult =
                My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"),
                AcObjectType.acReport, Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DE L'OUVERTURE DU RAPPORT
            oResult =
                My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"),
                AcObjectType.acReport, Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DE SI LE RAPPORT EST ACTIVE
            oResult =
                My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"),
                AcObjectType.acReport, Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DU MODE EDITION
            oResult = My.Component.PreTest.IsInEditMode(Resources, False)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DU MODE D'AFFICHAGE
            oResult =
                My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"),
                AcObjectType.acTable, Resources)
            ' The view check runs twice, first for the table and then for the report, each with
            ' its own object type.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DU MODE D'AFFICHAGE
            oResult =
                My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"),
                AcObjectType.acReport, Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> VERIFICATION DES PRE-REQUIS
            oResult =
                My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"),
                Resources.GetStringValue("Var_Table"),
                Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DU SECTION DU RAPPORT
            oResult = My.Component.PreTest.isSectionReportExist(
                Resources.GetStringValue("Var_Report"), AcSection.acHeader, Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> CONTROLE DE L'EXISTENCE D'UN CONTROLE LABEL
            oResult = My.Component.PreTest.isControlExist(
                Resources.GetStringValue("Var_Report"), AcSection.acHeader, Resources.GetStringValue(
                "Var_LabelName"),
                AcControlType.acLabel, CType(Resources, V1.ResourceManager))
            ' The call above casts Resources to V1.ResourceManager; if it holds another type,
            ' CType raises InvalidCastException, which the generic catch wraps with the PreTest
            ' number.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> VERIFICATION DE LA PRESENCE DU LABEL ET DE SON CONTENU STANDARD
            oResult = My.Component.PreTest.TextLabelOK(
                Resources.GetStringValue("Var_Report"), 1,
                Resources.GetStringValue(
                "Var_LabelName"), Resources.GetStringValue(
                "Var_LabelText"), Resources)
            ' TextLabelOK receives the label name and the expected label text from resources, plus
            ' the literal 1 as its second argument.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' --> VERIFICATION POUR IDENTIFIER SI LES CHAMPS DE LA TABLE SONT ENCORE LA
            oResult = My.Component.PreTest.FieldTableOK(Resources.GetStringValue(
                "Var_Table"), tInitFieldTable, Resources, "")
            ' The list compared here is the one recorded by InitComplete; if InitComplete did not
            ' run on this instance, FieldTableOK is given an empty list.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim woWindowsApplicationException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase " &
                "de pré-test de la classe : " & Me.GetType.ToString, ex)
            woWindowsApplicationException.ErrorNumber =
                enuExceptionNumber.AU1x5415_PreTest_Error
            Trace.TraceError("Error : " & woWindowsApplicationException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw woWindowsApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check returned Ok; the base implementation then supplies the
        ' final state.
        Return MyBase.PreTest()

    End Function

    ''' <summary>[ TEST ] Calcul du score de l'épreuve</summary>
    ''' <param name="result">Object ScoreResult contenant le score brut et le message.</param>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) _
        As AssignedUnit.ReadyState

        Dim Report As Microsoft.Office.Interop.Access.Report = Nothing
        Dim section As Microsoft.Office.Interop.Access.Section = Nothing
        Dim wolabel As Microsoft.Office.Interop.Access.Label = Nothing
        Dim oCommon As Tools.Common = New Tools.Common()
        ' The result is created before the trace and the Try block, so the caller's ByRef variable
        ' holds a new object even if an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' ---------------------------------------------------------------------------------------------
            ' CONTROLE QUALITE
            ' ---------------------------------------------------------------------------------------------

            ' ---------------------------------------------------------------------------------------------
            ' TEST SUR LABEL - PROPRIETE FONTNAME
            ' ---------------------------------------------------------------------------------------------
            Report = My.Component.ApplicationManager.Application.Reports(
                Resources.GetStringValue("Var_Report"))
            ' Application.Reports(name) finds the report only while it is open, as InitComplete
            ' left it; a missing section or label raises an error wrapped with the Test number.
            section = Report.Section(AcSection.acHeader)
            wolabel = section.Controls(
                Resources.GetStringValue("Var_LabelName"))
            ' Each property check below ends the test as soon as the label still matches its
            ' resource value. It returns Ok with that check's message and leaves Score
            ' unassigned. The font name is compared after ToLower on both sides, so "Arial"
            ' and "ARIAL" count as equal.
            If wolabel.FontName.ToLower() =
                Resources.GetStringValue("Var_FontName").ToLower() Then
                result.Message = Resources.GetStringValue(
                    "Html_Response_A")
                ' FinTrace gets the response key as a third argument, so the log shows which check
                ' ended the test.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ---------------------------------------------------------------------------------------------
            ' TEST SUR LABEL - PROPRIETE FONTSIZE
            ' ---------------------------------------------------------------------------------------------
            If wolabel.FontSize =
                CType(Resources.GetStringValue(
                "Var_FontSize"), Integer) Then
                ' Reached when FontSize equals Var_FontSize converted with CType: for a resource
                ' of "11" and a label at 11 points the size is unchanged, so this message is
                ' returned with no score. A non-numeric resource raises InvalidCastException,
                ' wrapped with the Test number.
                result.Message = Resources.GetStringValue(
                    "Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ---------------------------------------------------------------------------------------------
            ' TEST SUR LABEL - PROPRIETE FORECOLOR
            ' ---------------------------------------------------------------------------------------------
            If wolabel.ForeColor =
                CType(Resources.GetStringValue(
                "Var_FontColor"), Integer) Then
                ' Same rule for ForeColor, compared as integers: a label whose colour value equals
                ' the converted Var_FontColor resource ends the test here without a score.
                result.Message = Resources.GetStringValue(
                    "Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ---------------------------------------------------------------------------------------------
            ' TEST SUR LABEL - PROPRIETE FONTITALIC
            ' ---------------------------------------------------------------------------------------------
            If Not wolabel.FontItalic Then
                ' Reached when FontItalic is False; unlike the three checks above, this one tests
                ' the label's own state rather than a resource value, so full marks need the label
                ' in italics.
                result.Message = Resources.GetStringValue(
                    "Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' --> ATTRIBUTION DU SCORE
            result.Score = 100
            ' Together with the score of 100 set just above, this is reached only when the font
            ' name, size and colour all differ from their resource values and the label is italic;
            ' an unchanged font name alone stops at the first check with Html_Response_A.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim woWindowsApplicationException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " &
                Me.GetType.ToString, ex)
            woWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5415_Test_Error
            Trace.TraceError("Error : " & woWindowsApplicationException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw woWindowsApplicationException

        Finally

            ' Only the local COM references are dropped; the report stays open in design view
            ' until TestComplete closes the working file.
            Report = Nothing
            section = Nothing
            wolabel = Nothing
            oCommon = Nothing

        End Try

        ' ---------------------------------------------------------------------------------------------
        ' SUCCES DU TEST
        ' ---------------------------------------------------------------------------------------------

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Unlike the other phases, Test returns Ok directly instead of the base result; whether
        ' the candidate succeeded is carried by result.Score and result.Message, not by this
        ' state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region ' Evaluate

#Region " 3-JustRevaluate "

    ''' <summary>[ TEST COMPLETE ] </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' ---------------------------------------------------------------------------------------------
            ' VERIFICATIONS GENERIQUES
            ' ---------------------------------------------------------------------------------------------
            Dim oResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(
                Resources)
            ' A failed common check returns here before the working copy is closed and before the
            ' settings saved in PreInit are restored.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' ---------------------------------------------------------------------------------------------
            ' FERMETURE DE LA BASE DE TRAVAIL SANS ENREGISTRER LES MODIFICATIONS
            ' ---------------------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources,
                System.IO.Path.Combine(Paths.FullPersonalPath(
                Resources),
                Resources.GetStringValue(
                "File_DestinationName_1")))

            ' ---------------------------------------------------------------------------------------------
            ' RESTAURER LES PARAMETRES UTILISATEUR
            ' ---------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamUser(Resources,
                pioUserParameters)

            ' ---------------------------------------------------------------------------------------------
            ' TACHES FINALES
            ' ---------------------------------------------------------------------------------------------
            My.Component.TestComplete.finalTasks(Paths,
                Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim woWindowsApplicationException As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " &
                Me.GetType.ToString, ex)
            ' Same wrapping as the other phases, with the TestComplete number so a failure during
            ' closing or restoring is told apart from one in Test.
            woWindowsApplicationException.ErrorNumber =
                enuExceptionNumber.AU1x5415_TestComplete_Error
            Trace.TraceError("Error : " & woWindowsApplicationException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw woWindowsApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Returns the base state after the working copy was closed, the saved user settings handed
        ' back and the final tasks run with the destination file name.
        Return MyBase.TestComplete()

    End Function

#End Region ' JustRevaluate

End Class
