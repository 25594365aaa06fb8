Imports System.Reflection
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Common

''' <summary>
''' Drives one Access exercise through its phases: PreInit, Init, InitComplete, PreTest, Test
''' and TestComplete. The caller runs each phase once, in that order. Every phase rethrows a
''' WindowsApplicationException unchanged and wraps any other exception in one that carries the
''' phase's own error number.
''' </summary>
Friend Class AU1x5304
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' There is one number per phase, so a logged error shows which phase failed. Keep the
    ''' values unique if a phase is added.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x5304_PreInit_Error = 2247129
        AU1x5304_Init_Error = 2247130
        AU1x5304_InitComplete_Error = 2247131
        AU1x5304_PreTest_Error = 2247132
        AU1x5304_Test_Error = 2247133
        AU1x5304_TestComplete_Error = 2247134

    End Enum

#Region "Private"

    ' Paramétrage des modes utilisateur
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Field names of the table, captured in InitComplete and compared again in PreTest by
    ''' FieldTableOK. InitComplete only appends to this list, so the comparison relies on
    ''' InitComplete running once per instance.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' One entry per form control, as a two-element array: the control name, then the type name
    ''' of the control object. InitComplete fills it and PreTest hands it to ControlFormOK.
    ''' </summary>
    Private tInitControlForm As New List(Of String())

#End Region

#End Region

#Region "Proprietes"

    ' Identifiant technique de l'UA
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base Paths with the Access-specific type. Reads and writes go straight
    ''' to pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As V2010.Access.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes"

#Region "Methodes Publiques"

    ''' <summary>
    '''     PreInit est appelé une seule fois, par l'appelant de l'objet, immédiatement après la création de l'objet.
    ''' 	Pour chaque Assigned Unit, cette méthode permet d'effectuer des actions qui devraient intervenir avant l'initialisation (Init)
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace, so begin and end traces stay paired. A new
        ' early return must call FinTrace too.
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try

            ' Vérification de l'application
            Dim tReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On a non-Ok state this returns before SaveParamUser, so pioUserParameters stays
            ' Nothing when TestComplete later restores it.
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Sauvegarde des paramètres utilisateurs dans le registry
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw

        Catch ex As Exception

            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x5304_PreInit_Error
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw exApp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    '''     Init est appelé une seule fois, par l'appelant de l'objet, immédiatement après le traitement de PreInit.
    '''     <para>Pour chaque Assigned Unit, cette méthode permet d'effectuer des actions qui devraient intervenir avant le test (Test) </para>
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Dim objFileSystemInfos As Base.Component.FileInfos
        Dim objFolderInfos As Base.Component.FolderInfos

        Try

            objFolderInfos = New Base.Component.FolderInfos
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' Copie de la database se trouvant dans le répertoire source vers le personnal répertoire
            objFileSystemInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileSystemInfos)
            Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' Ouverture de la Bdd se trouvant dans le répertoire personal
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            ' Fin du Init
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw

        Catch ex As Exception

            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x5304_Init_Error
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw exApp

        Finally

            ' Runs on success and on failure, so the local references are dropped either way.
            objFileSystemInfos = Nothing
            objFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.Init()

    End Function

    ''' <summary>
    '''     Phase de finalisation de l'initialisation.
    '''     <para>InitComplete est appelé une seule fois, par l'appelant de l'objet, immédiatement après le traitement de Init.
    ''' 	Pour chaque Assigned Unit, cette méthode a pour fin de compléter les tâches qui devraient intervenir avant le pré-test de l'UA</para>
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim objForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim objDatabase As Microsoft.Office.Interop.Access.Dao.Database
        Dim objControl As Microsoft.Office.Interop.Access.Control = Nothing
        Dim objFieldsIndex, objControlsIndex As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try

            ' This inner Try sits inside an outer Try/Finally, so the COM references are
            ' cleared even when an error is rethrown.
            Try

                ' Sélection de la form
                My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources.GetStringValue("Var_Form"), True)

                ' Ouverture de la form
                My.Component.ApplicationManager.Application.DoCmd.OpenForm(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)

                '  Récupére la base de données                    
                objDatabase = My.Component.ApplicationManager.Application.CurrentDb()

                '  Récupère les noms des champs de la table

                For objFieldsIndex = 0 To objDatabase.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count() - 1
                    tInitFieldTable.Add(objDatabase.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(objFieldsIndex).Name)
                Next

                ' Récupère les différents contrôles de la form avec leur type
                objForm = My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form"))

                For objControlsIndex = 0 To objForm.Controls.Count() - 1
                    objControl = objForm.Controls(objControlsIndex)
                    tInitControlForm.Add({objControl.Name, TypeName(objControl)})
                Next

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw

            Catch ex As Exception

                Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                exApp.ErrorNumber = enuExceptionNumber.AU1x5304_InitComplete_Error
                Trace.TraceError("Error : " & exApp.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw exApp

            End Try

        Finally
            ' Libérer les objets

            objDatabase = Nothing
            objForm = Nothing
            objControl = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    '''     PreTest est appelé une seule fois, par l'appelant de l'objet, immédiatement après le traitement de InitComplete.
    '''     <para>Pour chaque Assigned Unit, cette méthode permet d'effectuer des actions qui devraient intervenir avant le test (Test),
    ''' 	comme la vérification que les conditions pour effectuer le test sont corrects </para>
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Dim tReadyState As Base.AssignedUnit.ReadyState

        Try
            ' Pré-tâches communes 
            tReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Activate de l'application
            My.Component.ApplicationManager.Activate()

            ' Vérification que la database est ouverte
            tReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification que la table étudiée  existe
            tReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification que la form existe
            tReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification ouverte de la form 
            tReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification form activée
            tReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification pas en mode saisie
            tReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification  mode création pour la form 
            tReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification mode création pour la table 
            tReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification que la form source est correcte
            tReadyState = My.Component.PreTest.SourceFormOK(Me.Resources.GetStringValue("Var_Form"), Me.Resources.GetStringValue("Var_SourceForm"), Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            '  Vérification de l'ensemble de champs
            tReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Me.Resources, "")
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' Vérification de l'ensemble de contrôles 
            tReadyState = My.Component.PreTest.ControlFormOK(Me.Resources.GetStringValue("Var_Form"), Me.tInitControlForm, Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw

        Catch ex As Exception

            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x5304_PreTest_Error
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw exApp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    '''     Test est appelé une seule fois, par l'appelant de l'objet, immédiatement après le traitement de PreTest.
    '''     <para>Pour chaque Assigned Unit, cette méthode a pour fin d'évaluer le travail réalisé par
    ''' 	l'apprenant pour déterminer s'il a réussi ou s'il a échoué.</para>
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim objForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim objControlsIndex As Integer

        ' Assigned before any work, so the caller holds a non-Nothing Result even if the test
        ' throws.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try

            Try
                objForm = My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form"))

                ' Vérifie qu'aucun contrôle de la form n'est activé
                For objControlsIndex = 0 To objForm.Controls.Count() - 1
                    If TypeOf objForm.Controls(objControlsIndex) Is Microsoft.Office.Interop.Access.TextBox AndAlso CType(objForm.Controls(objControlsIndex), Microsoft.Office.Interop.Access.TextBox).Enabled = True Then
                        result.Message = Me.Resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_A")
                        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next

                ' Reached only when no control is enabled. A form with no controls also gets
                ' 100.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw

            Catch ex As Exception

                Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
                exApp.ErrorNumber = enuExceptionNumber.AU1x5304_Test_Error
                Trace.TraceError("Error : " & exApp.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw exApp

            End Try

        Finally

            ' Runs after the early return above as well, so the form reference is always
            ' released.
            objForm = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    '''     TestComplete est appelé une seule fois, par l'appelant de l'objet, immédiatement après le traitement de Test.
    ''' 	Pour chaque Assigned Unit, cette méthode a pour fin de réinstaurer l'environnement utilisateur dans l'état qu'il était avant que l'UA ait été appelé
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try

            ' A non-Ok state here returns before the working file is closed and before the
            ' user settings are restored.
            Dim tReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If tReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return tReadyState
            End If

            ' fermeture des modes utilisateur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Restitution des paramètres utilisateurs 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

            ' Tâches communes de fin d'exercice
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw

        Catch ex As Exception

            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x5304_TestComplete_Error
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw exApp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
