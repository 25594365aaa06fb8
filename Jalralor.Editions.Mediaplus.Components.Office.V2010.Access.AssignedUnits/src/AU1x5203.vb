' Runs one graded Access exercise in lifecycle phases: checking the environment, copying a source
' database into the user's personal folder and opening it, then showing the orders table in design
' view so its fields can be edited. PreInit saves user parameters into pioUserParameters and
' TestComplete restores them, so both must run on the same instance and in that order. Init must
' open the copied database before InitComplete, PreTest and Test read it through CurrentDb. Test
' grades the table's field layout into the Result it is given. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Imports System.IO

Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU1x5203
    Inherits AssignedUnitModel
#Region "Constants"

    ''' <summary>
    ''' One error number per lifecycle phase, set on the WindowsApplicationException that wraps an
    ''' unexpected failure so the failing phase can be told apart.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5203_PreInit_Error = 2247079 'AA975F
        AU1x5203_Init_Error = 2247080 'AA9760
        AU1x5203_InitComplete_Error = 2247081 'AA9761
        AU1x5203_PreTest_Error = 2247082 'AA9762
        AU1x5203_Test_Error = 2247083 'AA9763
        AU1x5203_TestComplete_Error = 2247084 'AA9764
    End Enum
#End Region

#Region "Variables"

    ''' <summary>
    ''' Filled by InitComplete with the orders table's field names in table order, taken just before
    ''' the table opens in design view.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

    ''' <summary>
    ''' Set by PreInit and handed back to RestoreParamUser in TestComplete, so TestComplete must not
    ''' run on an instance whose PreInit did not get this far.
    ''' </summary>
    Private pioUserParameters As UserParameters
#End Region

#Region "Properties"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Chemins d'accès
    ''' </summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Protected Property Paths() As V2010.Access.Component.Paths
        Get
            ' Reads pioPaths, which must already be set when PreInit runs, since SourceFilePath
            ' and FullPersonalPath are read from PreInit through TestComplete.
            Return pioPaths
        End Get
        Set(ByVal Value As V2010.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Méthodes"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Controles avant initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState

        ' The start trace is matched by a FinTrace on every exit path: early return, rethrow,
        ' wrap, or normal end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try


            Dim objReadyState As ReadyState
            'Contrôle de la version de l'application et du système d'exploitation
            objReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the application check ends the phase at once, so no common tasks
            ' run and no user parameters are saved.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde du répertoire courant de l'utilisation, ainsi que du nom de l'utiilsateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'Tâches communes
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Only unexpected exceptions are wrapped; the message and the PreInit error number
            ' identify the phase and the concrete class.
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU1x5203_PreInit_Error
            Trace.TraceError("Error : " & EX2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw EX2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only after every local step has succeeded.
        Return MyBase.PreInit()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim objFolderInfos As FolderInfos
        Dim objFileInfos As FileInfos

        Try
            ' Describes one copy job: a single source and destination file pair, from the source
            ' path into the user's personal folder.
            objFolderInfos = New FolderInfos
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' The copy must finish before the open below, which points at the destination copy
            ' rather than the source file.
            FileSystem.FileCopy(objFolderInfos)

            'Ouverture de la base de données
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU1x5203_Init_Error
            Trace.TraceError("Error : " & EX2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw EX2
        Finally
            ' Clears the local references whether the copy and open succeeded or threw.
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Fin de l'initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Sélectionner la table des commandes
            Call My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, Resources.GetStringValue("var_tableCommandes_Name"), True)

            Dim ilCptField As Integer
            ' Walks the table's fields from index 0 to Count - 1 and appends each name in order. A
            ' table with no fields leaves tInitFieldTable unchanged.
            For ilCptField = 0 To CType(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name")), _TableDef).Fields.Count - 1
                tInitFieldTable.Add(CType(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name")), _TableDef).Fields(ilCptField).Name)
            Next

            'Afficher la table en mode Création
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("var_tableCommandes_Name"), AcView.acViewDesign)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU1x5203_InitComplete_Error
            Trace.TraceError("Error : " & EX2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw EX2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contrôles avant test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim objReadyState As ReadyState
            'Tâches communes
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below runs only if every earlier one returned Ok. The first non-Ok state
            ' is returned as is and skips the base PreTest.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Brings the application forward after the common tasks and before the database and
            ' table state checks.
            My.Component.ApplicationManager.Activate()


            'Test Database ouverte
            objReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Test objet existe
            objReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable, Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Test objet ouvert
            objReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable, Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Test objet activé
            objReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable, Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Is InEdit mode
            objReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Test Valid mode affichage
            objReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable, Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU1x5203_PreTest_Error
            Trace.TraceError("Error : " & EX2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw EX2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all checks returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contrôles du résultat de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState

        ' Field indexes within the orders table. The code field's index needs no -1 default
        ' because it is used only once IdentifiantOK is True.
        Dim FieldCodeCliPosition As Integer
        Dim FieldNumComPosition As Integer
        Dim FieldDateComPosition As Integer
        Dim FieldRegleComPosition As Integer
        Dim FieldLenght As Integer
        Dim FieldType As DataTypeEnum

        Dim CurrentDb As DAO.Database

        ' IdentifiantOK : Permet de savoir si le champ contenant l'identifiant (Numero de client) à été ajouté
        Dim IdentifiantOK As Boolean = False

        ' -1 means the field was not found. Index 0 is a valid position, so 0 cannot serve as the
        ' marker.
        FieldRegleComPosition = -1
        FieldNumComPosition = -1
        FieldDateComPosition = -1


        ' A fresh Result replaces the caller's. Score is set only on the all-pass path; each
        ' failed check sets just a message.
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Récupération de la table des commandes
            Dim ObjTable As DAO.TableDef
            CurrentDb = My.Component.ApplicationManager.Application.CurrentDb
            ' Reads the live table definition, so the grade reflects the design the user saved.
            ObjTable = CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name"))

            ' The expected layout has exactly four fields. Any other count fails here with
            ' Html_Response_A before names are checked, and the method still returns Ok because
            ' the unit ran; the grade is carried in result.
            If ObjTable.Fields.Count <> 4 Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            Dim iCptField As Integer 'Compteur de champs
            ' Field names are compared case-insensitively with the names from resources. If two
            ' fields matched the same name, the later index would win, since each match overwrites
            ' the stored position.
            For iCptField = 0 To ObjTable.Fields.Count - 1

                'Get the Type of the Field
                If ObjTable.Fields(iCptField).Name.ToLower = Resources.GetStringValue("var_FieldCodeCli_Name").ToLower Then
                    IdentifiantOK = True
                    FieldType = ObjTable.Fields(iCptField).Type
                    FieldLenght = ObjTable.Fields(iCptField).Size
                    FieldCodeCliPosition = iCptField

                End If

                'Get the position of the order number field
                If ObjTable.Fields(iCptField).Name.ToLower = Resources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                    FieldNumComPosition = iCptField
                End If

                'Get the position of the order date field
                If ObjTable.Fields(iCptField).Name.ToLower = Resources.GetStringValue("var_FieldDateCom_Name").ToLower Then
                    FieldDateComPosition = iCptField
                End If

                'Get the position of the payment field
                If ObjTable.Fields(iCptField).Name.ToLower = Resources.GetStringValue("var_FieldRegle_Name").ToLower Then
                    FieldRegleComPosition = iCptField
                End If
            Next

            'Test if the Field is Ok
            If IdentifiantOK = False Then
                ' The code field is missing, so its type, size and position are never checked.
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The code field must be a DAO text field.
            If FieldType <> DataTypeEnum.dbText Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The text field size must be exactly 5.
            If FieldLenght <> 5 Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Any of the order number, order date or payment fields missing gives Html_Response_F.
            ' Because the count is already four, this usually means a field was renamed.
            If FieldNumComPosition = -1 Or FieldDateComPosition = -1 Or FieldRegleComPosition = -1 Then
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' The code field must sit directly between the date and payment fields, in either
            ' direction. With date at 1, code at 2 and payment at 3, date + 1 = 2 and payment - 1
            ' = 2, so this check passes; with code at 0 and date at 2 it fails with
            ' Html_Response_E.
            If Not ((FieldDateComPosition + 1 = FieldCodeCliPosition And FieldRegleComPosition - 1 = FieldCodeCliPosition) Or (FieldRegleComPosition + 1 = FieldCodeCliPosition And FieldDateComPosition - 1 = FieldCodeCliPosition)) Then
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The exact order is then enforced: order number 0, date 1, payment 3, which leaves
            ' the code field at 2. For example, number 0, payment 1, code 2, date 3 passes the
            ' check above through its second branch but fails here with Html_Response_G.
            If FieldNumComPosition <> 0 Or FieldDateComPosition <> 1 Or FieldRegleComPosition <> 3 Then
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'If we get here then everything is OK.

            result.Score = 100
            ' All checks passed: full score and the shared success message.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU1x5203_Test_Error
            Trace.TraceError("Error : " & EX2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw EX2
        Finally
            'Libération de la référence à la base
            CurrentDb = Nothing
        End Try
        ' Only the all-pass path reaches this point. Every failure has already returned with its
        ' own trace tag.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Fin du test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Tâches communes
            Dim objReadyState As ReadyState
            ' A non-Ok state from the common tasks skips closing the file, restoring the user
            ' parameters and the final tasks.
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Restauration du rep+User
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Final tasks
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU1x5203_TestComplete_Error
            Trace.TraceError("Error : " & EX2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw EX2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after all local cleanup steps have succeeded.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
