' Runs one Access exercise through a staged lifecycle: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. Each stage returns a ReadyState and hands off to the base implementation only
' when every step succeeds. PreInit stores user parameters that TestComplete later restores. Init
' copies the source database into the personal folder and opens it, and InitComplete records the
' configured table's field names and record count, which PreTest later compares against. Each
' stage rethrows WindowsApplicationException unchanged, wraps any other exception with a
' stage-specific error number, and closes its trace on every exit path.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component

''' <summary>
''' The fields below are filled by earlier stages and read by later ones, so the stages must run in
''' lifecycle order on the same instance.
''' </summary>
Class AU1x5114

    Inherits AssignedUnitModel

#Region "Constante & Variable(s)"

    ''' <summary>
    ''' Set in PreInit and passed back to RestoreParamUser in TestComplete; if PreInit exits before
    ''' assigning it, TestComplete receives Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Field names of the configured table, in TableDefs order, captured by InitComplete and
    ''' checked by PreTest; nothing here clears the list, so every InitComplete call appends to it.
    ''' </summary>
    Private tInitFieldTable As MyListOfString = New MyListOfString
    ''' <summary>
    ''' Record count snapshot taken in InitComplete and compared in PreTest; it stays 0 until
    ''' InitComplete has run.
    ''' </summary>
    Private iCountRecord As Integer = 0

#End Region

#Region "New"

#End Region

#Region "Property"
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property so this class sees the Access-specific Paths type; CType throws
    ''' InvalidCastException if pioPaths holds an unrelated type, while Nothing passes through as
    ''' Nothing.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return (CType(pioPaths, Component.Paths))
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#End Region

#Region "Method"

    ''' <summary>
    ''' Validates the running application first, then runs the shared pre-initialisation steps and
    ''' captures the user's current settings before FinalTasks changes them.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Dim ioReadyState As Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "PreInit")
        Try


            ' A non-OK state is returned as is, skipping every later step and the base call, so
            ' the caller sees exactly why the unit is not ready.
            ioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            ' Runs only after the application check passed; SaveParamUser below must follow it and
            ' precede FinalTasks so the saved settings are the ones in place before FinalTasks
            ' runs.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            '-> Sauvegarde le user courant
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)
            '-> Paramétrage de l'utilisateur -> Voir dans le composant PreInit pour voir ce qu'on désactive ou active.
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch excAppException As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrowing keeps the inner error number and stack trace instead of wrapping a second
            ' time.
            Throw

        Catch exException As Exception

            ' Any other failure is wrapped with the original exception as inner exception, so the
            ' root cause stays visible in the trace log.
            Dim excAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exException)

            excAppEx.ErrorNumber = enuExceptionNumber.AU1x5114_PreInit_Error
            Trace.TraceError("Error : " & excAppEx.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw excAppEx

        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded without an early return.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise database into the personal folder and opens that copy in Access, so the
    ''' source file itself is never opened.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim ioFolderInfos As FolderInfos
        Dim ioFilesInfos As FileInfos

        DebutTrace(Me.GetType.ToString, "Init")


        Try
            '################################################################################
            '######################## Copie du fichier source a son ########################
            '###################### emplacement dans le dossier perso #######################
            '################################################################################
            ioFolderInfos = New FolderInfos()
            ' One folder pair with a single file pair: the source name and destination name both
            ' come from resources, so the copy may be renamed on the way.
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)
            ioFilesInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFilesInfos)
            ' The database path opened next is rebuilt from the same destination folder and
            ' File_DestinationName_1, and PreTest and TestComplete rebuild it from Paths again, so
            ' that key must name the same file in all three places.
            FileSystem.FileCopy(ioFolderInfos)

            '################################################################################
            '######################## Ouvre Access ##########################################
            '################################################################################

            '-> Ouverture de la base de données
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(ioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))


            ' Runs after the database is open, so its tasks act on the copied file.
            My.Component.Init.FinalTasks(Me.Resources)

        Catch excAppException As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exException As Exception

            Dim excAppEx As WindowsApplicationException

            excAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exException)
            excAppEx.ErrorNumber = enuExceptionNumber.AU1x5114_Init_Error
            Trace.TraceError("Error : " & excAppEx.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw excAppEx

        Finally

            ' Clearing the locals in Finally releases them on success and on both exception paths
            ' alike.
            ioFilesInfos = Nothing
            ioFolderInfos = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Opens the configured table and records a baseline of its structure and size that PreTest
    ''' later checks against.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim i As Integer
        Dim dbdbSource As Microsoft.Office.Interop.Access.Dao.Database

        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Selecting and then opening the table in edit mode makes it the active datasheet,
            ' which the FilterOn assignment at the end of this block reads through
            ' Screen.ActiveDatasheet.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            dbdbSource = My.Component.ApplicationManager.Application.CurrentDb

            ' Walks indices 0 to Count - 1; a table with 3 fields appends 3 names, in TableDefs
            ' order, to the list.
            For i = 0 To dbdbSource.TableDefs.Item(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1
                Me.tInitFieldTable.Add(dbdbSource.TableDefs.Item(Me.Resources.GetStringValue("Var_Table")).Fields.Item(i).Name)
            Next

            ' Taken after opening so PreTest compares against the record count seen at this point.
            Me.iCountRecord = dbdbSource.TableDefs.Item(Me.Resources.GetStringValue("Var_Table")).RecordCount

            'Active le filtre de la vue Feuille de données pour être sûr de ne pas avoir de problèmes.
            My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn = True

        Catch excAppException As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim excAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excAppEx.ErrorNumber = enuExceptionNumber.AU1x5114_InitComplete_Error
            Trace.TraceError("Error : " & excAppEx.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw excAppEx
        Finally
            ' Drops the DAO reference whether or not the block above succeeded.
            dbdbSource = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-OK state, so later checks assume
    ''' earlier ones passed, such as the table existing before it is tested for being open, active
    ''' or in datasheet view.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim ioReadyState As Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Activation below happens only after the common tasks report OK, and every check
            ' after it runs against the activated Access window.
            ioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '-> Activation de l'application
            My.Component.ApplicationManager.Activate()

            '-> Vérification qu'une base de données est ouverte
            ioReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The expected path is built exactly as in Init, with GetFullPath, from the personal
            ' folder and the destination file name.
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If


            '-> Vérification que la table existe
            ioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '-> Vérification que la table est déja affichée
            ioReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If


            '-> Vérification si l'objet est actif
            ioReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '-> Vérification si Access est en mode Edition
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '-> Vérification du mode démarrage
            ioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '-> Vérification de l'affichage dans la vue idoine
            ioReadyState = My.Component.PreTest.isTableViewOk(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, Me.Resources)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '-> Vérification des champs
            ioReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Me.Resources, "")
            ' Compares the table's current fields with the list captured by InitComplete.
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '-> Vérification du nombre d'enregistrements
            ioReadyState = My.Component.PreTest.CountRecord(Me.Resources, Me.Resources.GetStringValue("Var_Table"), Me.iCountRecord)
            ' Uses the count recorded in InitComplete; if that stage never ran, the expected count
            ' is 0.
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch excAppException As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exException As Exception
            Dim excAppEx As WindowsApplicationException
            excAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exException)
            excAppEx.ErrorNumber = enuExceptionNumber.AU1x5114_PreTest_Error
            Trace.TraceError("Error : " & excAppEx.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw excAppEx

        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest runs only when all ten checks returned OK.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The caller's Result is replaced by a new one first, so nothing passed in survives; the
    ''' returned ReadyState only says whether the test ran, and the grade lives in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Base.AssignedUnit.ReadyState
        result = New Result
        DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' An exception raised while reading TotalsRow from the table's properties is caught by
            ' the generic handler below and wrapped with the Test error number.
            With My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue("Var_Table")).Properties
                '-> Vérification de l'état de la ligne de total imposée
                If CBool(.Item("TotalsRow").Value) = False Then

                    ' A False value yields response A with the score left at the new Result's
                    ' default, yet the stage still returns OK because the test itself completed.
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)

                End If

            End With

            ' Reached only when TotalsRow converts to True: full marks and the standard success
            ' message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch excAppException As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exException As Exception

            Dim excAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exException)
            excAppEx.ErrorNumber = enuExceptionNumber.AU1x5114_Test_Error
            Trace.TraceError("Error : " & excAppEx.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw excAppEx

        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function


    ''' <summary>
    ''' Order matters: the working file is closed before the user's settings are restored, and
    ''' finalTasks, which deletes and copies the file, runs last.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Dim ioReadyState As Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' A non-OK state here returns before the working file is closed or any settings are
            ' restored.
            ioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If


            '-> Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            '-> Remets les paramètres de microsoft access à ceux actifs avant l'execution de la mise à jour.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            '-> Supression et copie du fichier du Dossier AssignedUnit
            My.Component.TestComplete.finalTasks(Paths, Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch excAppException As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exException As Exception

            Dim excAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exException)
            excAppEx.ErrorNumber = enuExceptionNumber.AU1x5114_TestComplete_Error
            Trace.TraceError("Error : " & excAppEx.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw excAppEx

        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Enum"

    ''' <summary>
    ''' One value per lifecycle stage, each used only by that stage's generic catch to tag the
    ''' wrapped exception.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5114_PreInit_Error = 2247026
        AU1x5114_Init_Error = 2247027
        AU1x5114_InitComplete_Error = 2247028
        AU1x5114_PreTest_Error = 2247029
        AU1x5114_Test_Error = 2247030
        AU1x5114_TestComplete_Error = 2247031
    End Enum

#End Region

End Class
