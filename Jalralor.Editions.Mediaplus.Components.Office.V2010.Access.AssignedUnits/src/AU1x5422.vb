' Runs one assigned unit through an Access lifecycle. PreInit checks the target application and
' saves the user's path settings. Init copies two resource-named files into the personal folder
' and opens the first copy as the current database. InitComplete opens the configured form in
' design view and records the configured table's field names. PreTest runs ordered readiness
' checks, and TestComplete closes the working file and restores the saved settings.
' pioUserParameters carries state from PreInit to TestComplete, and tInitFieldTable from
' InitComplete to PreTest, so those phases must run in that order.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access


Friend Class AU1x5422
    Inherits AssignedUnitModel

#Region "Attributs et enumerations"
    ''' <summary>
    ''' Set in PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned before that step.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Field names of the configured table as read in InitComplete, later passed to FieldTableOK in
    ''' PreTest. Names are only appended and never cleared, so calling InitComplete twice on one
    ''' instance adds every name a second time.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' One error number per phase, set on the WindowsApplicationException that wraps an unexpected
    ''' error raised in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5422_PreInit_Error = 2247393
        AU1x5422_Init_Error = 2247394
        AU1x5422_InitComplete_Error = 2247395
        AU1x5422_PreTest_Error = 2247396
        AU1x5422_Test_Error = 2247397
        AU1x5422_TestComplete_Error = 2247398
    End Enum
#End Region

#Region "Proprietes"
    ' "Guid" indique l'identifiant unique de l'UL
    '  Choisissez un GUID différent pour chaque UL
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    '*** (Paths) Chemin d'acces System et Applicatifs ***
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads the inherited pioPaths field as Component.Paths; CType throws
            ' InvalidCastException if the field holds an incompatible type, and inside a phase
            ' that surfaces as that phase's wrapped error.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal VToken As Component.Paths)
            ' Writes the same inherited field, so base class code reading pioPaths sees the new
            ' value.
            pioPaths = VToken
        End Set
    End Property

#End Region

#Region "Pre-initialisation"
    ''' <summary>
    ''' Checks the target application, runs common startup tasks, saves the user's path settings for
    ''' later restoration and runs final tasks; it returns the base class state unless the
    ''' application check fails.
    ''' </summary>
    Public Overrides Function [PreInit]() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Verifie que l'application ciblee est correcte
            Dim CorrectApp As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than 1 ends the phase here and returns that state unchanged, so the
            ' common tasks never run and nothing is saved in pioUserParameters.
            If CorrectApp.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return CorrectApp
            End If

            '*** Traitement Spécifique du composant, Code a relativiser en Fonction composant ***
            ' Verification de l'etat du Service, Lance et Arrete l'application Source
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Verification / Enregistrement des Chemins d'acces du Parametrage User
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            ' FinalTasks receives the parameters saved just above, so it must follow
            ' SaveParamUser.
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch gerEx As WindowsApplicationException
            ' Les "WindowsApplicationException" sont levees par nous, il n'y a rien à ajouter au Message
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the same exception with its stack trace intact, so its own
            ' message and error number are not buried under the phase number.
            Throw

        Catch Ex As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' tagged with the PreInit number, and is logged before being thrown.
            Dim EnvEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)
            EnvEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5422_PreInit_Error)
            Trace.TraceError("Error : " & EnvEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Le reste des exceptions doivent etre traitees pour une presentation "User Friendly"
            ' Elles sont enveloppees dans une "WindowsApplicationException"
            Throw EnvEx
        End Try
        ' FinTrace is called by hand on every exit path to pair with the DebutTrace at entry; any
        ' new return or throw added to a phase needs its own call.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Copies two files named by resource keys from the source folder into the personal folder,
    ''' then opens the copy of the first file as the current Access database.
    ''' </summary>
    Public Overrides Function [Init]() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim pioFileInfos As FileInfos
        Dim pioFolderInfos As FolderInfos
        Try
            ' Initialisation de la classe
            ' Ajouter ici les instanciations que vous estimez necessaires

            '*** Traitement Spécifique du composant, Code a relativiser en Fonction composant ***
            pioFolderInfos = New FolderInfos
            ' Both files are read from this folder and written to the one below, since FileCopy
            ' takes the whole FolderInfos with its list.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            'BaseName
            pioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Pair 1 is the database the later phases work on; its destination name is reused in
            ' PreTest and TestComplete to rebuild the same path.
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            ' Pair 2 is only copied alongside; no later step in this class opens it.
            pioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            'Copie de fichiers
            FileSystem.FileCopy(pioFolderInfos)

            'Activation de la Database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(pioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            '*** Fin Traitement Spécifique du composant, Code a relativiser en Fonction composant ***

            ' Taches finales 
            My.Component.Init.FinalTasks(Me.Resources)
        Catch Ex As WindowsApplicationException
            ' Les "WindowsApplicationException" sont levees par nous, il n'y a rien à ajouter au Message
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Exc As Exception
            Dim EnvEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exc)
            EnvEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5422_Init_Error)
            Trace.TraceError("Error : " & EnvEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw EnvEx
        Finally
            ' Only the local references are cleared here; the copied files and the opened database
            ' stay in place whichever way the Try ends.
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' On success the returned state comes from the base class, not from any step above.
        Return MyBase.Init
    End Function
#End Region

#Region "Initialisation Complete"
    ''' <summary>
    ''' Selects and opens the configured form in design view, then records the configured table's
    ''' field names from the database Init opened.
    ''' </summary>
    Public Overrides Function [InitComplete]() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim pioDatabase As Microsoft.Office.Interop.Access.Dao.Database
        Try

            '*** Traitement Spécifique du composant, Code a relativiser en Fonction composant ***
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, Me.Resources.GetStringValue("Var_Form"), True)
            ' The form is opened in design view with every optional argument left at its default;
            ' PreTest later checks that this form is open and activated.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Me.Resources.GetStringValue("Var_Form"), AcFormView.acDesign, , , , , )

            ' CurrentDb returns the database opened by OpenCurrentDatabase in Init, so Init must
            ' have succeeded first.
            pioDatabase = My.Component.ApplicationManager.Application.CurrentDb()

            With pioDatabase
                ' The table is looked up by name on every pass, and an unknown name throws and is
                ' wrapped as the InitComplete error. With no fields, Count - 1 is -1 and the loop
                ' body never runs. With three fields, index takes 0, 1 and 2 and three names are
                ' appended in collection order.
                For index As Integer = 0 To .TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1 Step 1
                    tInitFieldTable.Add(.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(index).Name)
                Next
            End With

            '*** Fin Traitement Spécifique du composant, Code a relativiser en Fonction composant ***

        Catch GerEx As WindowsApplicationException
            ' Les "WindowsApplicationException" sont levees par nous, il n'y a rien à ajouter au Message
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As Exception
            Dim EnvEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            EnvEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5422_InitComplete_Error)
            Trace.TraceError("Error : " & EnvEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw EnvEx
        Finally
            ' Only the local reference is cleared; the database stays open for PreTest.
            pioDatabase = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Pre-Test"

    ''' <summary>
    ''' Runs an ordered chain of checks and returns the first state other than 1, skipping every
    ''' check after it; only when all pass does it return the base class state.
    ''' </summary>
    Public Overrides Function [PreTest]() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Verifie que l'application ciblee est correcte
            Dim TestState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' A failed common check returns before Activate runs, so nothing below touches the
            ' application.
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            ' Suppression Avertissement Contenu Desactive
            My.Component.ApplicationManager.Activate()

            '*** Traitement Spécifique du composant, Code a relativiser en Fonction composant ***

            TestState = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path checked is built from FullPersonalPath and the first destination name, the
            ' same way Init built it, so both places must stay in step for this check to find the
            ' open database.
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            ' Table existence is checked before the form checks, and the later checks also name
            ' this table.
            TestState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            TestState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            ' Checks, in order, that the form opened in design view by InitComplete is still open
            ' and then that it is the active object.
            TestState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            TestState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            ' IsInEditMode runs before the two IsValidMode checks, which test the table first and
            ' then the form.
            TestState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            TestState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            TestState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            ' SourceFormOK takes both the form and the table names, after each has been shown to
            ' exist on its own.
            TestState = My.Component.PreTest.SourceFormOK(Me.Resources.GetStringValue("Var_Form"), Me.Resources.GetStringValue("Var_Table"), Me.Resources)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            ' Requires the form to have a detail section before the field comparison runs.
            TestState = My.Component.PreTest.isSectionFormExist(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcSection.acDetail, Me.Resources)
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            ' Compares against the names captured in InitComplete; if InitComplete has not run on
            ' this instance, the list passed is empty.
            TestState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), tInitFieldTable, Me.Resources, "")
            If TestState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestState
            End If

            '*** Fin Traitement Spécifique du composant, Code a relativiser en Fonction composant ***

        Catch GerEx As WindowsApplicationException
            ' Les "WindowsApplicationException" sont levees par nous, il n'y a rien à ajouter au Message
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim EnvEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            EnvEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5422_PreTest_Error)
            Trace.TraceError("Error : " & EnvEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw EnvEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned 1.
        Return MyBase.PreTest
    End Function




#End Region


#Region "Testcomplete"
    ''' <summary>
    ''' After the common check passes, closes the working database, restores the user settings saved
    ''' in PreInit and runs final tasks with the working file name.
    ''' </summary>
    Public Overrides Function [TestComplete]() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Verifie que l'application ciblee est correcte
            Dim pioReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' An early return here skips closing the file and restoring the saved settings.
            If pioReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            '*** Traitement Spécifique du composant, Code a relativiser en Fonction composant ***
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Restauration Chemins Parametrage
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            'Taches Finales
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch Ex As WindowsApplicationException
            ' Les "WindowsApplicationException" sont levees par nous, il n'y a rien à ajouter au Message
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' Rethrown unchanged, so RestoreParamUser is skipped if CloseWorkingFile threw.
            Throw

        Catch Exc As Exception
            Dim EnvEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Exc)
            EnvEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5422_TestComplete_Error)
            Trace.TraceError("Error : " & EnvEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw EnvEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' On success the returned state comes from the base class.
        Return MyBase.TestComplete
    End Function
#End Region


End Class
