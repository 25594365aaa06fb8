' Implements one Access exercise as overrides of AssignedUnitModel's phases. PreInit checks that
' the running Access is recognized and saves the user's settings. Init copies the exercise
' database into the user's personal folder and opens it, and InitComplete opens the table named by
' var_tableCommandes_Name for editing. PreTest checks the application and table state, Test grades
' the table's structure, and TestComplete closes the copy and restores the settings. The phases
' share the settings saved in PreInit and the working-file path built from the personal folder and
' File_DestinationName_1. Each phase traces its entry and every exit, rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports VB = Microsoft.VisualBasic
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports Access2 = Microsoft.Office.Interop.Access.Dao


''' <summary>
''' Unité affectée AU1x5202
''' </summary>
Friend Class AU1x5202
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Consecutive error numbers, one per phase. Each is set on the WindowsApplicationException
    ''' that its phase builds when it wraps an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur durant le PreInit de la classe
        ''' </summary>
        AU1x5202_PreInit_Error = 2247066
        ''' <summary>
        ''' Erreur durant l'Init de la classe
        ''' </summary>
        AU1x5202_Init_Error = 2247067
        ''' <summary>
        ''' Erreur durant l'InitComplete de la classe
        ''' </summary>
        AU1x5202_InitComplete_Error = 2247068
        ''' <summary>
        ''' Erreur durant le PreTest de la classe
        ''' </summary>
        AU1x5202_PreTest_Error = 2247069
        ''' <summary>
        ''' Erreur durant le Test du la classe
        ''' </summary>
        AU1x5202_Test_Error = 2247070
        ''' <summary>
        ''' Erreur durant le TestComplete  du la classe
        ''' </summary>
        AU1x5202_TestComplete_Error = 2247071
    End Enum

    ''' <summary>
    ''' Field names of the var_tableCommandes_Name table, in TableDefs order, as they stood when
    ''' InitComplete ran.
    ''' </summary>
    Private tInitFieldTable As MyListOfString
    ''' <summary>
    ''' User settings saved by PreInit and handed back by TestComplete to RestoreParamUser. It stays
    ''' Nothing if PreInit returned early or failed before SaveParamUser.
    ''' </summary>
    Private pioUserParameters As UserParameters

    Sub New()
        ' Creates the list here so that InitComplete can append to it without a null check.
        Me.tInitFieldTable = New Tools.MyListOfString
    End Sub

    ''' <summary>
    ''' Identifiant unique de l'exerice
    ''' </summary>
    ''' <returns>Guid</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Objet gérant les chemins
    ''' </summary>
    ''' <returns>Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths</returns>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            ' Uses the pioPaths field inherited from the base class. Shadows hides the base Paths
            ' by name, so code in this class sees the Access component's Paths type, while callers
            ' holding a base-class reference still reach the base member.
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property


    ''' <summary>
    ''' Phase de pré-initialisation de la classe.
    ''' Cette fonction est systématiquement lancée au démarrage de Mediaplus.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace with the same type name and phase, so each
        ' DebutTrace is paired with exactly one FinTrace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Teste si la version d'Access est reconnue par le composant
            Dim currentState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An unrecognized Access version returns its state at once. CommonTasks, SaveParamUser
            ' and FinalTasks are then skipped, and pioUserParameters keeps its previous value.
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentState
            End If
            ' Vérifie si le processus d'Access est chargé
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Sauvegarde des paramètres utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            ' Ajoute le complément de nom pour le dossier de l'utilisateur
            My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the application type pass through unchanged, and the bare
            ' Throw keeps their original stack trace.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this phase's error number and logged before it is
            ' rethrown, keeping the original as the inner exception.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5202_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded, so the result of the base implementation decides
        ' the final state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Phase d'initialisation de la classe
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fiFileInfos As FileInfos
        Dim fiFolderInfos As FolderInfos
        Try
            fiFolderInfos = New FolderInfos
            ' The source folder and the personal destination folder come from Paths. The personal
            ' path depends on Resources, so PreTest and TestComplete rebuild the same folder from
            ' the same inputs.
            fiFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            fiFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' One source/destination file pair is taken from resources. Its destination name must
            ' match File_DestinationName_1, which later phases use to find the working copy.
            fiFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fiFolderInfos.FileInfosList.Add(fiFileInfos)
            ' Transfert du fichier de travail ......
            FileSystem.FileCopy(fiFolderInfos)
            ' Ouverture du fichier de travail ......
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(fiFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False)
            ' Tâches intermédiaires avant la vérification des champs ......
            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5202_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            ' Runs on both success and failure, releasing the local references before the method
            ' returns or rethrows.
            fiFileInfos = Nothing
            fiFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Phase d'initialisation complémentaire dela classe
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Selects the table in the database window (True) before its structure is read, then
            ' opens it for editing at the end of the method.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acTable, Me.Resources.GetStringValue("var_tableCommandes_Name"), True)
            Dim i As Integer
            ' Reads the field count and each field name from the table's TableDefs entry.
            ' CurrentDb is called again on every pass, and each name is appended to
            ' tInitFieldTable without clearing earlier entries.
            For i = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableCommandes_Name")).Fields.Count - 1
                Me.tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableCommandes_Name")).Fields(i).Name)
            Next i
            ' Opens the table in normal view with acEdit, the state that PreTest's isObjectOpened,
            ' isObjectActivated and IsValidMode checks then examine.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Me.Resources.GetStringValue("var_tableCommandes_Name"), AccessInterop.AcView.acViewNormal, AccessInterop.AcOpenDataMode.acEdit)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5202_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Phase de pré-test de la classe.
    ''' Contrôle des états des objets
    ''' et de l'état de l'application
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Runs the checks in a fixed order and returns the first state that is not Ok, so
            ' later checks only run when all earlier ones passed.
            Dim currentState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Brings Access forward before the state of its open database and table is inspected.
            My.Component.ApplicationManager.Activate()
            ' ****** 4ème Teste ****** (Tester ici FIchier ouvert)
            currentState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' ****** 5ème Teste ****** 
            currentState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableCommandes_Name"), AccessInterop.AcObjectType.acTable, Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If
            ' ****** 6ème Teste ****** 
            currentState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_tableCommandes_Name"), AccessInterop.AcObjectType.acTable, Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If
            ' ****** 7ème Teste ****** 
            currentState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_tableCommandes_Name"), AccessInterop.AcObjectType.acTable, Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Checks the editing state, followed by whether the table is in a valid view mode.
            currentState = My.Component.PreTest.IsInEditMode(Resources, False)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            currentState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableCommandes_Name"), AccessInterop.AcObjectType.acTable, Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5202_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' When no check failed, the base implementation supplies the returned state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Phase de test de la classe
    ''' </summary>
    ''' <param name="result">Indique le résultat du test</param>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim DcmDataBase As Access2.Database = Nothing
        Dim bolHasRegle As Boolean = False
        Dim i As Integer
        Dim DcmTypeFieldReference As Access2.DataTypeEnum
        Dim iColNum_Com As Integer = -1
        Dim iColDate_Com As Integer = -1
        ' A fresh Result is assigned before anything else, so the caller gets a non-null result
        ' even if grading stops early or throws.
        result = New AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' ****** 1ème Teste ****** 
            With My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableCommandes_Name"))
                ' Grading stops at the first failed rule, and result.Message names that rule. Each
                ' early exit still returns an Ok state, because the Ok state only means the phase
                ' ran; the verdict is carried by Message, and Score is set only on full success.
                If .Fields.Count <> 3 Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' Field names are compared case-insensitively against resource names. Each loop
                ' records whether the rule field exists, along with its type, and the indexes of
                ' the number and date fields, which stay -1 when absent.
                For i = 0 To .Fields.Count - 1
                    If .Fields(i).Name.ToLower = Me.Resources.GetStringValue("var_FieldRegle_Name").ToLower Then
                        bolHasRegle = True
                        DcmTypeFieldReference = .Fields(i).Type
                    End If
                    If .Fields(i).Name.ToLower = Me.Resources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                        iColNum_Com = i
                    End If
                    If .Fields(i).Name.ToLower = Me.Resources.GetStringValue("var_FieldDateCom_Name").ToLower Then
                        iColDate_Com = i
                    End If
                Next
                ' ****** 2ème Teste ****** 
                If Not bolHasRegle Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' ****** 3ème Teste ****** 
                If DcmTypeFieldReference <> Access2.DataTypeEnum.dbBoolean Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Missing fields are reported here before their order is checked, so a table
                ' lacking the date field gets Html_Response_E rather than Html_Response_D.
                If iColNum_Com = -1 Or iColDate_Com = -1 Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' The number field must be first and the date field second. For fields DateCom,
                ' NumCom, Regle the indexes are 1 and 0, giving Html_Response_D; for NumCom,
                ' DateCom, Regle they are 0 and 1, which passes. With exactly three fields, that
                ' leaves the rule field in the third place.
                If iColNum_Com <> 0 Or iColDate_Com <> 1 Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            End With
            ' Reached only when all five rules passed. Score 100 is written only here, and
            ' HtmlWellDone replaces any message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5202_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        Finally
            ' Runs on every exit, including the early returns inside the With block.
            DcmDataBase = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase de post-test de la classe.
    ''' Cette fonction est lancée systématiquement à la fin de la classe et indépendement du test.
    ''' Elle permet de restaurer les paramètres globaux, fermer l'application.....
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A failing common check returns early. The working file then stays open and the user
            ' settings are not restored.
            Dim currentState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If
            ' fermeture du fichier de travail ....
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)
            ' Vérifie si des fichiers temporaire existent dans le dossier personnel. Si oui, il les supprime tous !
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x5202_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After cleanup succeeds, the base implementation supplies the final state.
        Return MyBase.TestComplete()
    End Function

End Class
