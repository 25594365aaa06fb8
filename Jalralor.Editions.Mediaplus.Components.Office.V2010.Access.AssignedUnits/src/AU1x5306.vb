Option Strict On
Option Explicit On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access
Imports System.IO


''' <summary>
''' Checks one Access exercise through six phases called in order: PreInit, Init, InitComplete,
''' PreTest, Test and TestComplete. InitComplete records the field names and form controls of
''' the freshly copied database. PreTest then compares the learner's database against that
''' record before Test scores the subform link. The phases share state through the instance
''' fields, so skipping or reordering a phase leaves those fields empty or Nothing.
''' </summary>
Friend Class AU1x5306 : Inherits AssignedUnitModel

#Region "Declaration"
#Region "Enumerations"
    ''' <summary>
    ''' Numéros d'exceptions de la classe (valeurs imposées)
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' These values are fixed and must not be renumbered. Each phase puts its own number
        ''' only on exceptions it wraps itself. An exception that already arrives as a
        ''' WindowsApplicationException keeps whatever number it carries.
        ''' </summary>
        AU1x5306_PreInit_Error = 2247147
        AU1x5306_Init_Error = 2247148
        AU1x5306_InitComplete_Error = 2247149
        AU1x5306_PreTest_Error = 2247150
        AU1x5306_Test_Error = 2247151
        AU1x5306_TestComplete_Error = 2247152
    End Enum

#End Region

#Region "Attributes"


    ''' <summary>Paramètres initiaux de l'utilisateur</summary>
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' Contient les noms des champs de la table CLIENTS lues en pre-init 
    ''' </summary>
    Private tInitFieldTable1 As New MyListOfString

    ''' <summary>
    ''' Contient les noms des champs de la table COMMANDES lues en pre-init 
    ''' </summary>
    Private tInitFieldTable2 As New MyListOfString

    ''' <summary>
    ''' Contient les noms de tous les contrôles de la formulaire lue en pre-init 
    ''' </summary>
    Private tInitControlForm As New List(Of String())

    ''' <summary>
    ''' Contient les noms de tous les contrôles de la sous formulaire lue en pre-init 
    ''' </summary>
    Private tInitControlSubForm As New List(Of String())

#End Region
#End Region

    ''' <summary>
    ''' Guid de la classe invariant du plateau.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid
        End Get
    End Property

#Region "Properties"

    ''' <summary>
    ''' Chemins de la base COMMANDES
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base field holds a paths object of
            ' another type. Every phase that reads Paths would then fail inside its Try and be
            ' wrapped with that phase's number.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region "AU methods"

    ''' <summary>
    ''' Phase de pre-initialisation de l'AU
    ''' </summary>
    ''' <returns>ReadyState on completion</returns>
    ''' <remarks>
    ''' Cette phase peut échouer si :
    ''' <list type="bullet">
    ''' <item>Microsoft Access est absent.</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Débuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Controler que Microsoft Access est installé sur le poste et qu'il n'y a aucune fenêtre d'alerte ouverte
            Dim result As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Returning early here also skips SaveParamUser. pioUserParameters then stays
            ' Nothing, and TestComplete later passes that Nothing to RestoreParamUser.
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
            'Controler si aucun processus bloquant est en cours
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarder les paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Lancer la procédure finale du pre-init
            Call My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' The exception is rethrown unchanged so its own error number and message survive.
            ' Only exceptions of other types are wrapped below with AU1x5306_PreInit_Error.
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5306_PreInit_Error
            Call Trace.TraceError("Error : " & e.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        'Terminer log
        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when every check above passed and the user settings
        ' were saved.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Phase d'initialisation de l'AU
    ''' </summary>
    ''' <returns>ReadyState on completion</returns>
    ''' <remarks>
    ''' Cette phase peut échouer si :
    ''' <list type="bullet">
    ''' <item>La copie de la base se passe mal.</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Débuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim ioFilesInfos As FileInfos
        Dim lioFolderInfos As FolderInfos
        Try
            '+ Création des infos de fichiers à copier
            lioFolderInfos = New FolderInfos
            ' The source folder holds the exercise file, and the destination is the learner's
            ' personal folder. The exercise runs on the copy, so the source file is never
            ' opened by this class.
            lioFolderInfos.SourceFolder = Paths.SourceFilePath
            lioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' File_DestinationName_1 is read again by PreTest, by TestComplete's
            ' CloseWorkingFile and by finalTasks to find this same copy. The resource must
            ' name the same file in every phase. The copy is then opened with exclusive set to
            ' False and an empty password.
            ioFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                           Resources.GetStringValue("File_DestinationName_1"))

            lioFolderInfos.FileInfosList.Add(ioFilesInfos)

            '+ Copie des fichiers
            Call FileSystem.FileCopy(lioFolderInfos)

            'Ouverture de la base de données Tables-Formulaires.accdb
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(lioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            '+Lancement de la tâche InitApplication commune à tout le plateau
            Call My.Component.Init.FinalTasks(Resources)


        Catch ex As WindowsApplicationException
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5306_Init_Error
            Call Trace.TraceError("Error : " & e.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            'libération de la mémoire
            ioFilesInfos = Nothing : lioFolderInfos = Nothing
        End Try

        'Terminer log
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Phase de initComplete de l'AU
    ''' </summary>
    ''' <returns>ReadyState on completion</returns>
    ''' <remarks>
    ''' Cette phase peut échouer si :
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim ioForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim ioSubform As Microsoft.Office.Interop.Access.Form = Nothing
        Dim ioControl As Microsoft.Office.Interop.Access.Control = Nothing
        Dim ioCurrentDb As Microsoft.Office.Interop.Access.Dao.Database = Nothing 'Base courante

        'Débuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            '+ Ouverture de la base de données Tables-Formulaires.accdb  
            'Ouvrir le formulaire cible
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, Resources.GetStringValue("Var_Form"), True)
            ' The form is opened in normal view and left open. PreTest later requires it to be
            ' open and active, and Test reads its controls from Application.Forms.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acNormal, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)

            'dictionnaire de données
            ioCurrentDb = My.Component.ApplicationManager.Application.CurrentDb

            ' This snapshot must come from the freshly copied file, before the learner changes
            ' anything. PreTest's FieldTableOK, ControlFormOK306 and ControlSubFormOK calls
            ' compare against these lists, so InitComplete must run before PreTest.
            Dim i As Integer
            'extraction des noms de champs depuis le fichier access de test vierge pour la table CLIENTS
            For i = 0 To ioCurrentDb.TableDefs.Item(Resources.GetStringValue("Var_TableCommandes")).Fields.Count - 1
                Call tInitFieldTable1.Add(ioCurrentDb.TableDefs.Item(Resources.GetStringValue("Var_TableCommandes")).Fields(i).Name)
            Next

            'extraction des noms de champs depuis le fichier access de test vierge pour la table COMMANDES
            For i = 0 To ioCurrentDb.TableDefs.Item(Resources.GetStringValue("Var_TableClients")).Fields.Count - 1
                Call tInitFieldTable2.Add(ioCurrentDb.TableDefs.Item(Resources.GetStringValue("Var_TableClients")).Fields(i).Name)
            Next

            'extraction des noms de contrôles  du formulaire
            ioForm = My.Component.ApplicationManager.Application.Forms.Item(Resources.GetStringValue("Var_Form"))

            ' Each entry is a two-item array holding the control name and its type name, kept
            ' in collection order. CompareList306 compares entries position by position, so
            ' this order is part of what is checked.
            For i = 0 To ioForm.Controls.Count - 1
                ioControl = CType(ioForm.Controls.Item(i), Microsoft.Office.Interop.Access.Control)
                'Remplire la liste sListControlForm (Name, Type)
                'Remplire le tableau de 2 dimensions tInitControlForm
                tInitControlForm.Add(New String() {ioControl.Name, TypeName(ioControl)})
            Next
            '+ Ouverture de la sous formulaire
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_SubForm"), Microsoft.Office.Interop.Access.AcFormView.acNormal, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
            ' The subform is opened as a standalone form only to read its controls. It is
            ' closed again right after the loop, so that only the main form stays open for the
            ' learner. acSavePrompt lets Access ask before saving any change.
            ioSubform = My.Component.ApplicationManager.Application.Forms.Item(Resources.GetStringValue("Var_SubForm"))


            For i = 0 To ioSubform.Controls.Count - 1
                ioControl = CType(ioSubform.Controls.Item(i), Microsoft.Office.Interop.Access.Control)
                'Remplire la liste sListControlForm (Name, Type)
                'Remplire le tableau de 2 dimensions tInitControlForm
                tInitControlSubForm.Add(New String() {ioControl.Name, TypeName(ioControl)})
            Next
            'Fermer la sous-formulaire
            My.Component.ApplicationManager.Application.DoCmd.Close(AcObjectType.acForm, Resources.GetStringValue("Var_SubForm"), AcCloseSave.acSavePrompt)

        Catch ex As WindowsApplicationException
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5306_InitComplete_Error
            Call Trace.TraceError("Error : " & e.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        Finally
            'libèrer la mémoire 
            ioCurrentDb = Nothing
            ' These references are cleared in Finally, so they are released on the normal path
            ' and after either rethrow.
            ioForm = Nothing : ioSubform = Nothing : ioControl = Nothing
        End Try

        'Terminer log
        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Phase de pré-test de l'AU
    ''' </summary>
    ''' <returns>ReadyState on completion</returns>
    ''' <remarks>
    ''' Cette phase peut échouer si :
    ''' <list type="bullet">
    ''' <item>Le poste est figé : Access est bloqué avant même d'effectuer l'intervention.</item>
    ''' <item>Les chemins entrés dans le scope "Access2007Paths" ne sont pas valides.</item>
    ''' <item>L'objet ou la table existe déjà.</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Debuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oResult As ReadyState
        Try
            '+ Accès à Access via l'interface COM
            'Controler si aucun processus bloquant est en cours
            oResult = My.Component.PreTest.CommonTasks(Resources)
            ' Every check returns the first non-Ready state as it is, so the order decides
            ' which message the learner sees. Later checks assume earlier ones passed; for
            ' example, the form must exist and be open before its record source or controls
            ' are read.
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            'Activer la fenêtre visible de l'application au premier plan
            My.Component.ApplicationManager.Activate()

            '+ Controler si le fichier COMMANDES.accdb est ouvert
            'ouverture de la base de données Tables-Formulaires.accdb
            oResult = My.Component.PreTest.IsDatabaseOpened(Resources, _
                                                          Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built from the same folder and file name as in Init. Only the copied
            ' file counts as the exercise database.
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If


            '+ Vérifier si la table CLIENTS existe
            oResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_TableCommandes"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier si la table COMMANDES existe
            oResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_TableClients"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier si le formulaire existe
            oResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier si la sous-formulaire existe
            oResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_SubForm"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier si aucun objet n'est ouvert
            oResult = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier l'existence du formulaire et s'il est bien activé 
            oResult = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier s'il ne se trouve pas  en mode saisie
            oResult = My.Component.PreTest.IsInEditMode(Resources, False)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier le mode d'affichage du formulaire ouvert
            oResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier le mode d'affichage de la table CLIENTS
            oResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_TableCommandes"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Vérifier le mode d'affichage de la table COMMANDES
            oResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_TableClients"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Controler la source de données du formulaire
            oResult = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SourceForm"), Resources)
            ' SourceFormOK is the shared check for the main form. The subform check below is
            ' this class's own SourceSubFormOK, which may open the subform itself and always
            ' closes it again if it did.
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'effectuer un Log Trace puis return du readyState
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Controler la source de données du sous-formulaire
            oResult = SourceSubFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SubForm"), Resources.GetStringValue("Var_SourceSubForm"), Resources)
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'effectuer un Log Trace puis return du readyState
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+Controler ( cohérence des champs) de la table CLIENTS
            oResult = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_TableCommandes"), tInitFieldTable1, Resources, "")
            ' These compare the current tables with the field lists captured in InitComplete.
            ' If InitComplete did not run, the lists are empty.
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'effectuer un Log Trace puis return du readyState        
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+Controler (la cohérence des champs) de la table COMMANDES
            oResult = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_TableClients"), tInitFieldTable2, Resources, "")
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'effectuer un Log Trace puis return du readyState        
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '+ Controler l'existence de la combobox  du formulaire
            oResult = ControlFormOK306(Resources.GetStringValue("Var_Form"), tInitControlForm, Resources, "")
            ' ControlFormOK306 uses CompareList306, so controls present at InitComplete must
            ' keep their names, types and positions. Controls listed after them are not
            ' checked.
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'effectuer un Log Trace puis return du readyState
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            '+ Controler l'existence du sous formulaire
            oResult = ControlSubFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_SubForm"), tInitControlSubForm, Resources, "")
            ' The comparison uses the subform snapshot from InitComplete, not the main form's
            ' list.
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'effectuer un Log Trace puis return du readyState
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5306_PreTest_Error
            Call Trace.TraceError("Error : " & e.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try
        ' This point is reached only when every PreTest check returned Ready.
        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Phase de test de l'AU
    ''' </summary>
    ''' <param name="result">Contains the result of the test process.</param>
    ''' <returns>ReadyState on completion</returns>
    ''' <remarks>
    ''' Cette phase peut échouer si :
    ''' <list type="bullet">
    ''' <item>La source de données du formulaire est mal déclarée</item>
    ''' <item>La source de données du sous-formulaire est mal déclarée</item>
    ''' <item>Les champs liens ( fields master et fields child) du sous-formulaire sont mal déclarés</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim ioForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim ioSubForm As SubForm = Nothing
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        'Débuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            '+ Récupérer les données de la table CLIENTS et de la table COMMANDES
            'get de la source du formulaire
            ioForm = My.Component.ApplicationManager.Application.Forms.Item(Resources.GetStringValue("Var_Form"))
            Dim i As Integer
            ' The loop does not stop at the first match, so if several subform controls carry
            ' the name, the last one wins. The name comparison here is case-sensitive, unlike
            ' the ToLower comparisons in the helper functions.
            For i = 0 To ioForm.Controls.Count - 1
                If TypeOf (ioForm.Controls(i)) Is SubForm Then
                    If DirectCast((ioForm.Controls(i)), SubForm).Name = Resources.GetStringValue("Var_SubForm") Then
                        ioSubForm = (DirectCast((ioForm.Controls(i)), SubForm))
                    End If
                End If
            Next

            ' A missing subform is a graded answer, not an error. The phase returns Ready with
            ' message A, and result.Score is left at its default.
            If ioSubForm Is Nothing Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Controler la source de données du sous-formulaire
            If Not ioSubForm.LinkChildFields = Resources.GetStringValue("Var_FieldCode") Or Not ioSubForm.LinkMasterFields = Resources.GetStringValue("Var_FieldCode") Then
                result.Message = Resources.GetStringValue("Html_Response_B")

                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The score is all or nothing. 100 is set only when the subform control exists and
            ' both link fields match; no partial score is set anywhere.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5306_Test_Error
            Call Trace.TraceError("Error : " & e.ToString)
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            ioForm = Nothing : ioSubForm = Nothing
        End Try

        'Terminer log
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test returns Ready on every graded path. Success or failure is carried by
        ' result.Score and result.Message, not by the returned state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase de test complete de l'AU
    ''' </summary>
    ''' <returns>ReadyState on completion</returns>
    ''' <remarks>
    ''' Cette phase peut échouer si :
    ''' <list type="bullet">
    ''' <item>La fermeture du fichier Tables-Formulaires.accdb échoue.</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Débuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' The Finally below sets the four snapshot lists to Nothing even when this phase
        ' fails. After TestComplete, InitComplete's Add calls and PreTest's comparisons have
        ' no list to work on for this instance.
        Try
            '+Controle qu'il y a bien un processus d'access ouvert et un seul
            Dim oResult As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Returning here skips closing the working file and restoring the user settings
            ' for this call.
            If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If
            '+Fermer le fichier de travail.
            Call My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            '+Restaurer les paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            '+Lancer la procédure finale du TestComplete
            Call My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))


        Catch ex As WindowsApplicationException
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x5306_TestComplete_Error
            Call Trace.TraceError("Error : " & e.ToString)
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        Finally
            'libérer la mémoire
            tInitFieldTable1 = Nothing : tInitFieldTable2 = Nothing : tInitControlForm = Nothing : tInitControlSubForm = Nothing
        End Try

        'Terminer log
        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Fonction permettant de vérifier si tous les labels du formulaire existent toujours
    ''' </summary>
    ''' <param name="sNameForm">Le nom du formulaire</param>
    ''' <param name="tInitControlForm">tableau contenant les noms des labels du formulaire introduits par l'utilisateur</param>
    ''' <param name="oResources">Interface ressources</param>
    ''' <returns>ReadyState Ready : si le formulaire contient les noms des cadres de formulaire et leurs propriétés sinon elle renvoie un ReadyState à False</returns>
    ''' <remarks>Les paramètres "nom du formulaire" et "tableau contenant les noms des labels du formulaire introduits par l'utilisateur"
    ''' le nom de l'objet  former Access possédant la donnée à contrôler qui sera testé afin de voir si elle existe toujours
    ''' se met en variable de session globale</remarks>
    Public Function ControlFormOK306(sNameForm As String, tInitControlForm As List(Of String()), oResources As V1.ResourceManager, Optional sNameField As String = "") As AssignedUnit.ReadyState

        ' sNameField is accepted but not read in this function.
        Dim oMessageBoxContent As MessageBoxContent = New MessageBoxContent
        Dim ioForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim ioControl As Microsoft.Office.Interop.Access.Control = Nothing
        Dim tFinalControlForm As New List(Of String())
        Dim ioCommon As New Tools.Common

        'débuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "ControlFormOK306")
        Try
            '+contrôle de la récupération de la Caption de la combobox du formulaire
            ioForm = My.Component.ApplicationManager.Application.Forms.Item(sNameForm)
            Dim i As Integer
            ' The current controls are collected in exactly the same way as in InitComplete,
            ' as name and type name in collection order. Only then can entries at equal
            ' positions be compared.
            For i = 0 To ioForm.Controls.Count - 1
                ioControl = CType(ioForm.Controls.Item(i), Microsoft.Office.Interop.Access.Control)
                'Remplire la liste sListControlForm (Name, Type)
                'Remplire le tableau de 2 dimensions tFinalControlForm
                tFinalControlForm.Add(New String() {ioControl.Name, TypeName(ioControl)})
            Next

            'Comparer les deux listes de noms de formulaire tInitControlForm et sListControlForm
            If Not CompareList306(tInitControlForm, tFinalControlForm) Then
                ' "#1" in the resource text is replaced with the form name.
                ' ShowDialogAndStartAgain hands this warning to the caller instead of
                ' throwing.
                With oMessageBoxContent
                    .Message = oResources.GetStringValue("General_Message_N").Replace("#1", sNameForm)
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "ControlFormOK306", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "ControlFormOK306", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exAccess As WindowsApplicationException
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "ControlFormOK306")
            Throw
        Catch ex As Exception
            ' Unlike the phase methods, this wrapper sets no ErrorNumber. It is also not
            ' written with Trace.TraceError before being thrown.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune FieldTableOk de pré-test d'une AU", ex)

            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "ControlFormOK306")
            Throw e
        Finally
            'libèrer la mémoire
            tFinalControlForm = Nothing
            ioForm = Nothing : ioControl = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Fonction privée permettant de vérifier si la sous-formulaire et ajouté et de controler la source de données du sous-formulaire
    ''' </summary>
    ''' <param name="sNameForm">Le nom du formulaire</param>
    ''' <param name="sNameSubForm">Le nom du sous-formulaire</param>
    ''' <param name="sSourceSubForm">La source de données de la sous-formulaire</param>
    ''' <param name="oResources">Interface ressources</param>
    ''' <returns>ReadyState Ready : si Le sous-formulaire existe et sa source données est OK sinon elle renvoie un ReadyState à False</returns>
    ''' <remarks> Les paramètres "nom du sous-formulaire" et "La source de données de la sous-formulaire" ,l'objet access formulaire possédant la donnée à contrôler 
    ''' qui sera testé afin de voir si elle existe et la source de données est OK toujours cet objet former Access se met en variable de session globale</remarks>
    Public Function SourceSubFormOK(sNameForm As String, sNameSubForm As String, sSourceSubForm As String, oResources As V1.ResourceManager) As AssignedUnit.ReadyState
        Dim oMessageBoxContent As MessageBoxContent = New MessageBoxContent
        Dim bFind, bFind2 As Boolean
        bFind = False : bFind2 = False
        'débuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "SourceSubFormOK")

        Try
            'controler si le sous-formulaire est ajouté ou pas 
            With oMessageBoxContent
                .Message = oResources.GetStringValue("General_Message_M").Replace("#1", sNameSubForm)
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Warning
            End With


            ' The first search covers forms open on their own, with names compared
            ' case-insensitively. A matching record source ends the search, and a different
            ' one fails at once without looking further.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
                If My.Component.ApplicationManager.Application.Forms.Item(i).Name.ToLower = sNameSubForm.ToLower Then
                    bFind = True
                    If My.Component.ApplicationManager.Application.Forms.Item(i).RecordSource.ToLower = sSourceSubForm.ToLower Then
                        Exit For
                    Else
                        'Terminer log
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "SourceSubFormOK", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                    End If

                End If
            Next


            '+ Controle la présence du sous-formulaire dans le formulaire
            If Not bFind = True Then
                ' If the subform is not open on its own, the main form's controls are searched
                ' for a subform control of that name. The record source of the form it hosts
                ' is then checked. This reads Forms.Item(sNameForm), so the main form must be
                ' open; otherwise Access raises an error, which is wrapped below.
                For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Count - 1
                    If TypeOf (My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls(i)) Is Microsoft.Office.Interop.Access.SubForm Then
                        If DirectCast(My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls(i), Microsoft.Office.Interop.Access.SubForm).Name.ToLower = sNameSubForm.ToLower Then
                            bFind2 = True
                            If DirectCast(My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls(i), Microsoft.Office.Interop.Access.SubForm).Form.RecordSource.ToLower = sSourceSubForm.ToLower Then
                                Exit For
                            Else
                                'Terminer log
                                Call TraceHelp.FinTrace(Me.GetType.ToString, "SourceSubFormOK", "ShowDialogAndStartAgain")
                                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                            End If
                        End If
                    End If
                Next
                ' Found neither open nor embedded, the form named by Var_SubForm is opened
                ' directly and its RecordSource is checked. The name comes from Resources, not
                ' from sNameSubForm, so the two must name the same form.
                If Not bFind2 = True Then
                    'ouverture du sous-formulaire
                    My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_SubForm"), Microsoft.Office.Interop.Access.AcFormView.acNormal, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                    If Not My.Component.ApplicationManager.Application.Forms.Item(Resources.GetStringValue("Var_SubForm")).RecordSource.ToLower = sSourceSubForm.ToLower Then
                        'Terminer log
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "SourceSubFormOK", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                    End If
                End If
            End If
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "SourceSubFormOK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exAccess As WindowsApplicationException
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "SourceSubFormOK")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune FieldTableOk de pré-test d'une AU", ex)

            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "SourceSubFormOK")
            Throw e
        Finally
            'Fermeture du sous-formulaire
            If Not bFind = True And Not bFind2 = True Then
                My.Component.ApplicationManager.Application.DoCmd.Close(AcObjectType.acForm, Resources.GetStringValue("Var_SubForm"), AcCloseSave.acSavePrompt)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Fonction permettant de vérifier si les listes sont identiques
    ''' </summary>
    ''' <param name="oList1">Liste 1</param>
    ''' <param name="oList2">Liste 2</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>Retourne un booléen True si les listes sont les mêmes
    ''' False si la liste n'est pas la même </remarks>
    Public Function CompareList306(oList1 As List(Of String()), oList2 As List(Of String())) As Boolean
        'debuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "CompareList306")
        ' Worked examples: 5 initial entries against 4 current ones returns False. 5 initial
        ' against 7 current compares only the first 5 pairs and ignores the last 2. Controls
        ' can therefore be added after the recorded ones, but recorded ones cannot be removed,
        ' renamed, retyped or moved. This early return skips FinTrace.
        If oList2.Count < oList1.Count Then
            Return False
        End If
        ' After the check above, this condition is always true. It is equivalent to
        ' oList2.Count >= oList1.Count.
        If oList2.Count = oList1.Count Or oList2.Count > oList1.Count Then
            For i As Integer = 0 To oList1.Count - 1
                For j As Integer = 0 To oList1(i).Length - 1
                    ' Entries are matched by index, not by searching. Each inner array built
                    ' in this class holds two strings, name then type name, and both must
                    ' match.
                    If Not oList1(i)(j).ToString = oList2(i)(j).ToString Then
                        'terminer log
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "CompareList306")
                        Return False
                    End If
                Next
            Next

        End If

        'terminer log
        Call TraceHelp.FinTrace(Me.GetType.ToString, "CompareList306")
        Return True

    End Function
    ''' <summary>
    ''' Fonction permettant de vérifier si tous les champs liens ( Master et Child) du sous-formulaire existe toujours
    ''' </summary>
    ''' <param name="sNameForm">Nom du formulaire</param>
    ''' <param name="sNameSubForm">Nom du sous-formulaire</param>
    ''' <param name="tInitControlForm">Tableau  de 2 dimensions contenant les noms des labels de sous-formulaire introduits par l'utilisateur</param>
    ''' <param name="oResources">Interface ressources</param>
    ''' <returns>ReadyState Ready : si le sous-formulaire contient les noms établis et leurs propriétés sinon elle renvoie un ReadyState à False</returns>
    ''' <remarks>Les paramètres "tableau contenant les noms des labels du sous-formulaire introduits par l'utilisateur" et "Nom du sous-formulaire "
    ''' l'objet  former Access possédant la donnée à contrôler sera testé afin de voir si elle existe toujours
    ''' cet objet former Access se met en variable de session globale</remarks>
    Public Function ControlSubFormOK(sNameForm As String, sNameSubForm As String, tInitControlForm As List(Of String()), oResources As V1.ResourceManager, Optional sNameField As String = "") As AssignedUnit.ReadyState

        ' sNameField is accepted but not read in this function.
        Dim oMessageBoxContent As MessageBoxContent = New MessageBoxContent
        Dim ioControl As Microsoft.Office.Interop.Access.Control = Nothing
        Dim ioCommon As New Tools.Common
        Dim tFinalControlForm As New List(Of String())
        Dim bFind, bFind2 As Boolean
        bFind = False : bFind2 = False
        'débuter log
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "ControlSubFormOK")

        Try
            'controler si le sous-formulaire est ajouté ou pas 
            With oMessageBoxContent
                .Message = oResources.GetStringValue("General_Message_L").Replace("#1", sNameSubForm)
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Warning
            End With


            ' This is the same three-step search as in SourceSubFormOK: open standalone form,
            ' then embedded subform control, then opening the form. Here it collects the
            ' subform's controls as name and type name instead of checking the record source.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
                If My.Component.ApplicationManager.Application.Forms.Item(i).Name.ToLower = sNameSubForm.ToLower Then
                    bFind = True
                    ' The controls are read through Forms(sNameSubForm). bFind records that
                    ' the form was already open, so Finally will not close it.
                    For j As Integer = 0 To My.Component.ApplicationManager.Application.Forms(sNameSubForm).Controls.Count - 1
                        ioControl = CType(My.Component.ApplicationManager.Application.Forms(sNameSubForm).Controls.Item(j), Microsoft.Office.Interop.Access.Control)
                        tFinalControlForm.Add(New String() {ioControl.Name, TypeName(ioControl)})
                    Next
                End If
            Next

            '+ Controle la présence du sous-formulaire dans le formulaire
            If Not bFind = True Then
                For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Count - 1
                    If TypeOf (My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls(i)) Is Microsoft.Office.Interop.Access.SubForm Then
                        If DirectCast(My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls(i), Microsoft.Office.Interop.Access.SubForm).Name.ToLower = sNameSubForm.ToLower Then
                            bFind2 = True
                            ' The controls are read from the form hosted by the subform
                            ' control, so they come out in the same shape as the standalone
                            ' snapshot taken in InitComplete.
                            For j As Integer = 0 To DirectCast((My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Item(i)), Microsoft.Office.Interop.Access.SubForm).Form.Controls.Count - 1
                                ioControl = CType(DirectCast((My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Item(i)), Microsoft.Office.Interop.Access.SubForm).Form.Controls.Item(j), Microsoft.Office.Interop.Access.Control)
                                tFinalControlForm.Add(New String() {ioControl.Name, TypeName(ioControl)})
                            Next
                        End If
                    End If
                Next
                ' As in SourceSubFormOK, the form opened here is the one named by Var_SubForm,
                ' and its controls are then read back by sNameSubForm. The two names must
                ' refer to the same form.
                If Not bFind2 = True Then
                    'ouverture du sous-formulaire
                    My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_SubForm"), Microsoft.Office.Interop.Access.AcFormView.acNormal, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                    For j As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Item(sNameSubForm).Controls.Count - 1
                        ioControl = CType(My.Component.ApplicationManager.Application.Forms.Item(sNameSubForm).Controls.Item(j), Microsoft.Office.Interop.Access.Control)
                        tFinalControlForm.Add(New String() {ioControl.Name, TypeName(ioControl)})
                    Next
                End If
            End If
            'Comparer les deux listes de noms de formulaire tInitControlForm et sListControlForm
            If Not ioCommon.CompareList(tInitControlForm, tFinalControlForm) Then
                'Terminer log
                Call TraceHelp.FinTrace(Me.GetType.ToString, "ControlSubFormOK", "ShowDialogAndStartAgain")
                ' This comparison uses Tools.Common.CompareList, not CompareList306. The
                ' position-by-position rule described for CompareList306 is therefore not
                ' assumed to apply here.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "ControlSubFormOK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


        Catch exAccess As WindowsApplicationException
            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "ControlSubFormOK")
            Throw
        Catch ex As Exception
            ' This wrapper sets no ErrorNumber. It is also not written with Trace.TraceError
            ' before being thrown.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune FieldTableOk de pré-test d'une AU", ex)

            'Terminer log
            Call TraceHelp.FinTrace(Me.GetType.ToString, "ControlSubFormOK")
            Throw e
        Finally
            'Fermeture du sous-formulaire
            If Not bFind = True And Not bFind2 = True Then
                My.Component.ApplicationManager.Application.DoCmd.Close(AcObjectType.acForm, Resources.GetStringValue("Var_SubForm"), AcCloseSave.acSavePrompt)
            End If
            'libèrer la mémoire
            tFinalControlForm = Nothing
            ioControl = Nothing


        End Try

    End Function

#End Region

End Class
