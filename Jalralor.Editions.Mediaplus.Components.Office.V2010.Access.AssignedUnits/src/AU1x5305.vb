Imports BaseException = Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnitManagement
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Access
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools


''' <summary>
''' Assigned unit driven through PreInit, Init, InitComplete, PreTest and TestComplete in that
''' order. Each phase returns the base result only when all of its own steps succeed.
''' </summary>
Friend Class AU1x5305
    Inherits AssignedUnitModel


    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapped exception when a generic
    ''' Exception is caught. The values must stay distinct so that a failure can be traced to
    ''' its phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5305_PreInit_Error = 2247141
        AU1x5305_Init_Error = 2247142
        AU1x5305_InitComplete_Error = 2247143
        AU1x5305_PreTest_Error = 2247144
        AU1x5305_Test_Error = 2247145
        AU1x5305_TestComplete_Error = 2247146
    End Enum

#Region "Variable private de la class"

    ''' <summary>
    ''' Set only in PreInit and read by RestoreParamUser in TestComplete. If PreInit returns
    ''' early because the application is not Ready, it is never assigned and TestComplete
    ''' receives Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Snapshot of the table's field names, in field order, taken in InitComplete. PreTest
    ''' passes it to FieldTableOK to check that the fields are unchanged.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' Snapshot of the form's controls. Each entry is a two-element array holding the control
    ''' name and its type name. PreTest passes it to ControlFormOK.
    ''' </summary>
    Private tInitControlForm As New List(Of String())

#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Variable protected de la class"
    ''' <summary>
    ''' Typed view over the inherited pioPaths field. The getter throws InvalidCastException if
    ''' that field holds an object that is not a Paths, and the setter writes straight back to
    ''' the base field.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Overrides"

    ''' <summary>
    ''' Pré-Initialisation de l'unité affectée
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        '--- Trace application
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try

            '------------------------------------
            'Vérification de l'application
            Dim toReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An early return skips SaveParamUser and FinalTasks, and also MyBase.PreInit.
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '------------------------------------
            'Préparation de l'environnement de test
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            '------------------------------------
            'Save Parameter User
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            '------------------------------------
            'Fermeture des applications (bureautique + objets)
            My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)

        Catch ex As BaseException.WindowsApplicationException
            ' This catch must stay ahead of the generic one. Exceptions already wrapped lower
            ' down are rethrown with Throw, which keeps their stack and error number instead
            ' of wrapping them a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw
        Catch ex As Exception
            Dim nwx As New BaseException.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            nwx.ErrorNumber = enuExceptionNumber.AU1x5305_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & nwx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw nwx
        End Try

        '--- Trace application
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        ' Reached only when every step above succeeded without an early return.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation de l'unité affectée
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        '--- Trace application
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Dim tFileInfos As FileInfos
        Dim tFoldersInfos As FolderInfos

        Try

            '--------------------------------------
            'Création du dossier de travail :
            tFoldersInfos = New FolderInfos

            ' The source comes from Paths.SourceFilePath, the same path passed to
            ' SaveParamUser in PreInit.
            tFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            tFoldersInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' The destination name File_DestinationName_1 is reused by PreTest and
            ' TestComplete to locate, close and clean up the working copy.
            tFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            tFoldersInfos.FileInfosList.Add(tFileInfos)

            'Copie des fichiers sources dans le dossier de travail
            FileSystem.FileCopy(tFoldersInfos)

            ' Must run after FileCopy so that the working copy is opened, not the source. The
            ' arguments open the file non-exclusively with an empty password. The path built
            ' here from DestinationFolder and File_DestinationName_1 must stay the same as the
            ' one checked in PreTest.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(tFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            '------------------------------------
            'Actions complémentaires 
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As BaseException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw
        Catch ex As Exception
            ' The message reads the same as Init's. Only ErrorNumber tells an InitComplete
            ' failure apart from an Init one.
            Dim nwx As New BaseException.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            nwx.ErrorNumber = enuExceptionNumber.AU1x5305_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & nwx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw nwx
        Finally
            'Libération de la mémoire
            tFileInfos = Nothing
            tFoldersInfos = Nothing
        End Try

        '--- Trace application
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        ' Reached only after the copy, the open and the final tasks have all completed.
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Concrétise l'initialisation de l'unité affectée
    ''' </summary>
    ''' <remarks>
    ''' Remplit les tableaux devant servir à la phase de PreTest
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        '---Variable pour le test
        Dim tdb As DAO.Database = Nothing
        Dim tfrm As Form = Nothing
        Dim tctrl As Control = Nothing

        '--- Trace application
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try
            '---Ouvre formulaire
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, Me.Resources.GetStringValue("Var_Form"), True)
            ' Access lists only open forms in its Forms collection, so the form must be opened
            ' here before the lookup below. It is opened in design view, and the PreTest mode
            ' check for the form runs against that state.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Me.Resources.GetStringValue("Var_Form"), AcFormView.acDesign)

            '--- Récupération des champs de la table
            tdb = My.Component.ApplicationManager.Application.CurrentDb
            ' The table is looked up again on every pass, and indexes run from 0 to Count - 1.
            ' A missing table raises an error here, which is reported as
            ' AU1x5305_InitComplete_Error. A table with no fields adds nothing.
            For i As Integer = 0 To tdb.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1
                Me.tInitFieldTable.Add(tdb.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(i).Name)
            Next

            '--- Récupération des contrôles du formulaire
            tfrm = My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form"))
            For i As Integer = 0 To tfrm.Controls.Count - 1
                tctrl = tfrm.Controls(i)
                ' Stores the pair in the same name-then-type order that ControlFormOK receives
                ' in PreTest.
                Me.tInitControlForm.Add(New String() {tctrl.Name, TypeName(tctrl)})
            Next
        Catch ex As BaseException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw
        Catch ex As Exception
            Dim nwx As New BaseException.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            nwx.ErrorNumber = enuExceptionNumber.AU1x5305_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & nwx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw nwx
        Finally
            tdb = Nothing
            tfrm = Nothing
            tctrl = Nothing
        End Try

        '--- Trace application
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        ' Reached only when both snapshots were filled without error.
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Pré-Test de l'unité affectée
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        '--- Trace application
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        ' Each check returns the first non-Ready state and skips the remaining checks and
        ' MyBase.PreTest. The order matters: the database must be open before objects are
        ' looked up, objects must exist before their open, active and mode states are read,
        ' and the structure comparisons run last.
        Try
            '******************
            '    PRECAUTION    *
            '******************

            '------------------------------------
            'Vérification de l'environnement
            Dim toReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '*****************************
            'Activation de l'application :
            My.Component.ApplicationManager.Activate()

            '------------------------------------
            'Vérifie que le fichier de Test est ouvert
            toReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '-------------------------------------
            'Coherence de la base : existence de l'objet table
            toReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '-------------------------------------
            'Coherence de la base : existence de l'objet formulaire
            toReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '-----------------------------------
            'Coherence de la base : formulaire déjà ouvert
            toReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '-----------------------------------
            'Coherence de la base : formulaire activé
            toReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '------------------------------------
            'Coherence de la base : pas deja en mode edition
            toReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '**************************************
            'Coherence de la base : formulaire deja en mode conception
            toReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '-----------------------------------
            'Coherence de la base : table en mode normal
            toReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '-----------------------------------
            'Coherence de fichier forme source : donnees inchangées
            toReadyState = My.Component.PreTest.SourceFormOK(Me.Resources.GetStringValue("Var_Form"), Me.Resources.GetStringValue("Var_SourceForm"), Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If
            '----------------------------------
            'Coherence table : champs inchangés 
            toReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), tInitFieldTable, Me.Resources, "")
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If
            '-----------------------------------------
            'Coherence formulaire : Controles inchangés 
            toReadyState = My.Component.PreTest.ControlFormOK(Me.Resources.GetStringValue("Var_Form"), Me.tInitControlForm, Me.Resources)
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

        Catch ex As BaseException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw
        Catch ex As Exception
            Dim nwx As New BaseException.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            nwx.ErrorNumber = enuExceptionNumber.AU1x5305_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & nwx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw nwx
        End Try

        '--- Trace application
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Concrétise le test de l'unité affectée
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        '--- Trace application
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try

            '******************
            '    PRECAUTION    *
            '******************

            '------------------------------------
            'Vérification de l'environnement
            Dim toReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' If the environment is not Ready, the method returns before the working file is
            ' closed and before user parameters are restored.
            If toReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return toReadyState
            End If

            '------------------------------------
            'Fermetures des fichiers de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            '------------------------------------
            'Restauration des paramètres du poste de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

            '------------------------------------
            'Nettoyage systeme
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As BaseException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw
        Catch ex As Exception
            Dim nwx As New BaseException.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            nwx.ErrorNumber = enuExceptionNumber.AU1x5305_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & nwx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            'Ici, mettre juste des MsgBox pas de Traces ...

            'On leve l'erreur au niveau supérieur
            Throw nwx
        End Try

        '--- Trace application
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        ' Reached only after the close, the restore and the cleanup have all run.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
