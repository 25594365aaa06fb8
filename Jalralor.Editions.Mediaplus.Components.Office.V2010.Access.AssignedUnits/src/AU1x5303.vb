#Region "Imports"

Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component

#End Region

''' <summary>Afficher un formulaire bureautique (1*5303)</summary>
Friend Class AU1x5303
    Inherits AssignedUnitModel

#Region "Constantes / Enumerations"
    ''' <summary>Définition des numéros d'exceptions</summary>
    Private Enum enuExceptionNumber

        ''' <summary>Erreur lors du PreInit </summary>
        AU1x5303_PreInit_Error = 2247115

        ''' <summary>Erreur lors de l'Init</summary>
        AU1x5303_Init_Error = 2247116

        ''' <summary>Erreur lors de l'InitComplete</summary>
        AU1x5303_InitComplete_Error = 2247117

        ''' <summary>Erreur lors du PreTest</summary>
        AU1x5303_PreTest_Error = 2247118

        ''' <summary>Erreur lors du Test</summary>
        AU1x5303_Test_Error = 2247119

        ''' <summary>Erreur lors du TestComplete</summary>
        AU1x5303_TestComplete_Error = 2247120
    End Enum
#End Region

#Region "Properties"
    ''' <summary>Retourne le Guid spécifique à cette classe</summary>
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

#End Region

#Region "Attributes"
    ''' <summary>Stocke les paramètres utilisateurs à sauvegarder avant l'exercice</summary>
    Dim pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Baseline of the table's field names, taken in InitComplete before the learner works and
    ''' handed to FieldTableOK in PreTest. It is only ever appended to, never cleared here, so
    ''' it holds one entry per field only if InitComplete runs once for this instance.
    ''' </summary>
    Dim tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Baseline of the form's controls, one two-element array per control: index 0 is the
    ''' control name, index 1 its type name. It is filled in InitComplete and handed to
    ''' ControlFormOK in PreTest, so InitComplete must run first or the comparison gets an empty
    ''' list.
    ''' </summary>
    Dim tInitControlForm As New List(Of String())

#End Region

#Region "Constructeurs - Destructeur"
    ''' <summary>
    ''' Constructeur de la classe. Provoque le déclenchement de Inherits de New de AssignedUnitModel
    ''' </summary>
    Public Sub New()
        ' L'initialisation est placée après l'appel à New de la classe mère
        MyBase.New()
    End Sub
#End Region

#Region "Méthodes finalement non utilisées"
#End Region

#Region "AssignedUnits Implementation"
    ''' <summary>
    ''' Retourne ou définit l'objet Paths.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Nouvelle instance de l'objet</returns>
    ''' <remarks>Le modificateur Protected est nécessaire pour avoir accès à l'objet </remarks>
    Protected Shadows Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            ' Shadows hides the base member by name, so code holding an AssignedUnitModel
            ' reference reaches the base Paths, not this property.
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>Pré-initialiser la classe si nécessaire</summary>
    ''' <returns>ReadyState de type statique et spécifique informant le moteur</returns>
    ''' <remarks>Cette méthode est exécutée avant l'initialisation de la classe.
    ''' Elle permet, si nécessaire, de pré-initialiser la classe avant son exécution.
    ''' Les tâches comme la copie de fichiers ou la réinitialisation de la base de registre sont conseillées.
    ''' </remarks>
    Public Overrides Function [PreInit]() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim rdsReturnState As ReadyState

            'Vérifier que l'application associée est compatible avec la classe. 
            rdsReturnState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On a non-Ready result the shared tasks and the saving of user settings are
            ' skipped, so pioUserParameters stays as it was.
            If rdsReturnState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdsReturnState
            End If

            ' -- Commun --
            ' - - - - - - - - - - - - - - -
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauvegarder les paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

            ' Tâches de fin de PreInit
            ' - - - - - - - - - - - - - - - - - - - - 
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)


        Catch exection As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as is,
            ' keeping its own ErrorNumber; only other exceptions are wrapped with this phase's
            ' number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Each phase has its own enum value, so the ErrorNumber shows which phase failed.
            Dim objNewAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objNewAppException.ErrorNumber = enuExceptionNumber.AU1x5303_PreInit_Error
            Trace.TraceError("Error : " & objNewAppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNewAppException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class's state is returned only after every step above has succeeded.
        Return MyBase.PreInit
    End Function

    ''' <summary>Initialiser la classe</summary>
    ''' <returns>ReadyState de type statique et spécifique informant le moteur</returns>
    ''' <remarks>Cette méthode est exécutée avant le lancement du logiciel.
    ''' Elle est exécutée avant d'afficher les différentes pages de l'exercice à l'utilisateur
    ''' </remarks>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fi As Client.Plugin.Base.Component.FileInfos
        Dim fio As Client.Plugin.Base.Component.FolderInfos

        Try

            fio = New Client.Plugin.Base.Component.FolderInfos

            fio.SourceFolder = Paths.SourceFilePath
            fio.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            ' File_DestinationName_1 must name the same file that is opened here, checked in
            ' PreTest and closed in TestComplete; all of these build the path from this one
            ' resource key.
            fi = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Ajouter les informations de fichier à la liste
            fio.FileInfosList.Add(fi)

            ' -- Copier les fichiers --
            Call Client.Plugin.Base.Component.FileSystem.FileCopy(fio)

            ' -- Ouvrir la base --
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(fio.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))


            ' Tâches de fin de Init
            ' - - - - - - - - - - - - - - - - - - - - 
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exection As Exception
            Dim objNewAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exection)
            objNewAppException.ErrorNumber = enuExceptionNumber.AU1x5303_Init_Error
            Trace.TraceError("Error : " & objNewAppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objNewAppException

        Finally
            ' Runs on every exit, including the rethrow paths.
            fi = Nothing
            fio = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary>La méthode InitComplete est déclenchée juste après la méthode Init </summary>
    ''' <returns>ReadyState de type statique et spécifique informant le moteur</returns>
    ''' <remarks>Cette méthode est exécutée alors que le logiciel est lancé et est (partiellement) à l'état d'attente.
    ''' Les actions de cette fonction sont identiques à celles de la méthode init, 
    ''' à savoir des actions dont on n'est pas sûr qu'elles sont exécutées avant le lancement du logiciel.
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState
        Dim ctl As Microsoft.Office.Interop.Access.Control
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim frm As Microsoft.Office.Interop.Access.Form = Nothing

        ctl = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Pré-initialisation des informations de table et de formulaire
            ' - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Me.Resources.GetStringValue("Var_Form"))
            db = My.Component.ApplicationManager.Application.CurrentDb

            ' On remplit la tableau des infos contrôle <-> champ
            For i = 0 To db.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(db.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(i).Name)
            Next

            ' On récupère les infos des contrôles sur le formulaire
            frm = My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form"))
            ' Controls are indexed from 0; a form with no controls adds nothing.
            For i = 0 To frm.Controls.Count - 1
                ctl = frm.Controls(i)
                ' The stored type name comes from the .NET type of the interop object, so
                ' PreTest must derive the type name the same way for the comparison to match.
                tInitControlForm.Add({ctl.Name, TypeName(ctl)})
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exection As Exception
            Dim objNewAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exection)
            objNewAppException.ErrorNumber = enuExceptionNumber.AU1x5303_InitComplete_Error
            Trace.TraceError("Error : " & objNewAppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objNewAppException

        Finally
            ' Clears the references to Access objects on every exit path, including when a
            ' lookup by name fails.
            db = Nothing
            frm = Nothing
            ctl = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>Précède le Test</summary>
    ''' <returns>ReadyState de type statique et spécifique informant le moteur</returns>
    ''' <remarks>Cette méthode est exécutée avant le Test.
    ''' Elle permet de vérifier que l'application est dans une bonne situation pour tester, la table, le champ, la requete ... sont valides.
    ''' </remarks>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim rsTmp As ReadyState

            ' -- Commun --
            ' - - - - - - - - - - - - - - -

            rsTmp = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns the first non-Ready state unchanged, so the order of these
            ' checks decides which message the learner sees. The database must be open before
            ' objects are looked up, and an object must exist before it is checked for being
            ' open or active.
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Activer l'application pour pouvoir voir les actions
            My.Component.ApplicationManager.Activate()

            ' Vérifie que la base de travail est ouverte
            rsTmp = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Vérifie que la table existe
            rsTmp = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Vérifie que le form existe
            rsTmp = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Check is visible
            ' ----------------
            rsTmp = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Check gets focus 
            ' ----------------
            rsTmp = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' On ne veut pas être en mode modif
            rsTmp = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Contrôle que le mode est OK pour le form
            rsTmp = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Contrôle que le mode est OK pour la table
            rsTmp = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Contrôle que la table a bien le bon champ
            rsTmp = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), tInitFieldTable, Me.Resources)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

            ' Contrôle que le form a bien le bon contrôle
            rsTmp = My.Component.PreTest.ControlFormOK(Me.Resources.GetStringValue("Var_Form"), tInitControlForm, Me.Resources)
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTmp
            End If

        Catch exection As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exection As Exception
            Dim objNewAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exection)
            objNewAppException.ErrorNumber = enuExceptionNumber.AU1x5303_PreTest_Error
            Trace.TraceError("Error : " & objNewAppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNewAppException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function


    ''' <summary>Effectuer le Test</summary>
    ''' <param name="result">Instance contenant le résultat </param>
    ''' <returns>ReadyState de type statique et spécifique informant le moteur</returns>
    ''' <remarks>Cette méthode est exécutée lorsque l'élève effectue un test sur sa réalisation</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim frm As Microsoft.Office.Interop.Access.Form

        frm = Nothing
        ' A new Result replaces whatever the caller passed in, because the parameter is ByRef.
        ' Score and message from an earlier test therefore never carry over.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            frm = My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form"))

            ' Both sides are lower-cased, so case differences in the record source are
            ' ignored. This check runs first: if the record source still equals the table
            ' name, the learner gets response A even if Var_EndSourceForm held the same value.
            If frm.RecordSource.ToLower = Me.Resources.GetStringValue("Var_Table").ToLower Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any record source other than the expected final one, matched without regard to
            ' case, gives response B. Like response A, it returns Ready without touching
            ' Score.
            If frm.RecordSource.ToLower <> Me.Resources.GetStringValue("Var_EndSourceForm").ToLower Then
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is the only place in the class that sets a score; it is reached only when
            ' the record source matches Var_EndSourceForm and differs from Var_Table.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exection As Exception
            Dim objNewAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exection)
            objNewAppException.ErrorNumber = enuExceptionNumber.AU1x5303_Test_Error
            Trace.TraceError("Error : " & objNewAppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objNewAppException

        Finally

            frm = Nothing

        End Try

        ' Reached only when the full match set Score to 100.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Terminer ou fermer la classe
    ''' </summary>
    ''' <returns>ReadyState de type statique et spécifique informant le moteur</returns>
    ''' <remarks>Cette méthode est exécutée juste après la validation par l'utilisateur.
    ''' Tâches comme la suppression du répertoire de travail et restauration des réglages d'origine.
    ''' </remarks>
    Public Overrides Function [TestComplete]() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim rsTmp As ReadyState

            ' -- Commun --
            ' - - - - - - - - - - - - - - -
            rsTmp = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ready result returns before the working file is closed and the user
            ' settings are restored.
            If rsTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsTmp
            End If

            ' Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Restaurer les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            ' Runs last, after the working file has been closed and the settings restored.
            My.Component.TestComplete.finalTasks(Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exection As Exception
            Dim objNewAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exection)
            objNewAppException.ErrorNumber = enuExceptionNumber.AU1x5303_TestComplete_Error
            Trace.TraceError("Error : " & objNewAppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNewAppException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function


#End Region
End Class
