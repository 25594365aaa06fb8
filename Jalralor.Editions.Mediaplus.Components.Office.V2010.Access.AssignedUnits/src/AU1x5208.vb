' Runs one graded Access exercise through the AssignedUnitModel phases. PreInit checks the host
' application and saves the user parameters that TestComplete later restores. Init copies the
' exercise database into the personal folder and opens the copy. InitComplete records the field
' names and primary-key fields of the articles table, and PreTest checks the learner's state
' against those records, so InitComplete has to run first. Test scores by looking for an index
' named after the family-code field, and TestComplete closes the copy.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

Friend Class AU1x5208
    Inherits AssignedUnitModel
#Region "Membres"

    ''' <summary>
    ''' Field names of the articles table, added by InitComplete in TableDefs order and passed to
    ''' every FieldTableOK check in PreTest.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

    ''' <summary>
    ''' Set by PreInit from SaveParamUser. TestComplete hands the same object to RestoreParamUser,
    ''' so PreInit must have succeeded on this instance for there to be anything to restore.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Primary-key field names returned by getListOfPrimaryFields in InitComplete. PreTest hands
    ''' this list to IsValidPrimaryKey. It stays Nothing until InitComplete runs.
    ''' </summary>
    Private oListFieldIndexInit As MyListOfString
    Private piocommon As Tools.Common = New Tools.Common
#End Region
#Region "Constructeurs"
#End Region

#Region "Destructeur"
#End Region

#Region "Proprietes"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths. The getter uses CType, so if pioPaths holds another
    ''' type it throws InvalidCastException, which each phase method then wraps with its own error
    ''' number.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "Interface AssignedUnitModel"


    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Each phase closes its trace before leaving. A WindowsApplicationException is rethrown
        ' unchanged with Throw, which keeps its number and stack. Any other exception is wrapped
        ' with the phase's own number, here AU1x5208_PreInit_Error. The same pattern repeats in
        ' every phase below.
        Try
            'Verifie que l'application courante soit Access
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from the application check is returned as is instead of the base
            ' result, so no user parameters are saved on that path.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' The returned parameters are kept in the field for RestoreParamUser in TestComplete.
            ' They are also passed to FinalTasks on the next line.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex1 As System.Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex1)
            oEx.ErrorNumber = enuExceptionNumber.AU1x5208_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class supplies the final state.
        Return MyBase.PreInit
    End Function

    'operations d'initialisations
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim pioFileInfos As FileInfos
        Dim pioFolderInfos As FolderInfos
        Try
            'Initialisations
            pioFolderInfos = New FolderInfos
            ' The source is the exercise's SourceFilePath and the destination is the personal
            ' folder resolved from the resources. The single FileInfos entry pairs
            ' File_SourceName_1 with File_DestinationName_1, so the copy can carry a different
            ' name from its source.
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            pioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            Base.Component.FileSystem.FileCopy(pioFolderInfos)

            ' Opens the copy, not the source: the path joins the same destination folder and
            ' File_DestinationName_1 used for the copy. GetFullPath turns a relative or dotted
            ' folder into an absolute path. False asks for a non-exclusive open.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex1 As System.Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex1)
            oEx.ErrorNumber = enuExceptionNumber.AU1x5208_Init_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Selects the articles table; the third argument True makes the selection in the
            ' database window.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, Me.Resources.GetStringValue("var_tableArticles_Name"), True)

            'On remplit la liste des champs et cle primaire de la table par soucis de rapidite
            Dim iIndex As Integer
            ' The loop runs from 0 to Count - 1. A table with three fields therefore appends the
            ' names at positions 0, 1 and 2 in order. A table with no fields adds nothing because
            ' the body never runs.
            For iIndex = 0 To CType(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue("var_tableArticles_Name")), Dao.TableDef).Fields.Count - 1
                tInitFieldTable.Add(CType(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue("var_tableArticles_Name")), Dao.TableDef).Fields.Item(iIndex).Name)
            Next

            Dim oTableDef As Dao.TableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue("var_tableArticles_Name"))

            Dim ListOfIndexes As New List(Of Dao.Index)
            For Each di As Dao.Index In oTableDef.Indexes
                ListOfIndexes.Add(di)
            Next

            ' The primary-key record is taken from this TableDef before the table is opened in
            ' design view, so it reflects the copied table before any learner edit.
            oListFieldIndexInit = piocommon.getListOfPrimaryFields(oTableDef)

            ' Leaves the learner in design view of the articles table, with editing allowed.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Me.Resources.GetStringValue("var_tableArticles_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex1 As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex1)
            oEx.ErrorNumber = enuExceptionNumber.AU1x5208_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The checks below run in a fixed order, and the first state that is not Ok is returned
        ' unchanged. The caller therefore sees only the earliest failing condition. When all
        ' checks pass, the base class result is returned.
        Try

            ' Vérifier que l'applicatif dans sa globalité n'est pas en état de travail

            'Vérifier que le paramétrage n'est pas erroné 'Avec un asynchisme forcé !

            Dim oResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            'Pas possible d'initialiser l'application que si l'application est active
            My.Component.ApplicationManager.Activate()

            'Verifier que la base que l'on veut ouvrir n'est pas deja ouverte

            ' verifier que l'application est operationnelle : 
            ' L'application est elle active ? 
            oResult = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path tested above is rebuilt from FullPersonalPath and File_DestinationName_1
            ' exactly as Init built it, so it names the copy that Init opened.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' The next checks all target the same table with type acTable, in this order: it
            ' exists, it is open and it is activated. IsInEditMode (given False) and IsValidMode
            ' follow.
            oResult = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' The three FieldTableOK calls each pass the tInitFieldTable record with one field
            ' named in the resources: var_FieldCodeCat_Name, var_FieldCodeArt_Name, then
            ' var_FieldCodeFamily_Name. If InitComplete never ran, they receive an empty list.
            oResult = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableArticles_Name"), tInitFieldTable, Me.Resources, Me.Resources.GetStringValue("var_FieldCodeCat_Name"))
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableArticles_Name"), tInitFieldTable, Me.Resources, Me.Resources.GetStringValue("var_FieldCodeArt_Name"))
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableArticles_Name"), tInitFieldTable, Me.Resources, Me.Resources.GetStringValue("var_FieldCodeFamily_Name"))
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' oListFieldIndexInit is Nothing unless InitComplete completed, so this check depends
            ' on that phase.
            oResult = My.Component.PreTest.IsValidPrimaryKey(Me.Resources.GetStringValue("var_tableArticles_Name"), oListFieldIndexInit, Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex1 As System.Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex1)
            oEx.ErrorNumber = enuExceptionNumber.AU1x5208_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' The result is replaced before the Try, so the caller holds a fresh object even when an
        ' exception escapes.
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")


        Dim jbrowserDB As Dao.Database = Nothing
        Try


            Dim jbrowserTableDef As Dao.TableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue("var_tableArticles_Name"))

            'Tester si l'index existe
            Dim oIndexFound As Boolean = False
            Dim ListOfIndexes As New List(Of Dao.Index)
            ' Compares index names, not the fields an index covers, with var_FieldCodeFamily_Name
            ' after lowering both. For example, an index named "ABC" matches a resource value
            ' "abc", while an index on that field under another name does not. The loop stops at
            ' the first match.
            For Each jIndex As Dao.Index In jbrowserTableDef.Indexes
                If jIndex.Name.ToLower = Me.Resources.GetStringValue("var_FieldCodeFamily_Name").ToLower Then
                    oIndexFound = True
                    Exit For
                End If
            Next

            ' A missing index still ends the phase with an Ok state. Only the message
            ' Html_Response_A is set, and Score is not assigned on this path.
            If oIndexFound = False Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                ' A score of 100 is given only when the index was found.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex1 As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex1)
            oEx.ErrorNumber = enuExceptionNumber.AU1x5208_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            jbrowserDB = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A non-Ok state from CommonTasks returns before the database is closed and before the
            ' parameters are restored.
            Dim oResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' On ferme la base
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Restores what PreInit saved. If PreInit never stored parameters, Nothing is passed.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

            ' finalTasks receives the same destination file name that Init opened and PreTest
            ' checked.
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex2 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex1 As System.Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex1)
            oEx.ErrorNumber = enuExceptionNumber.AU1x5208_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function
#End Region

    ''' <summary>
    ''' Each phase has its own number. It is assigned only to exceptions this class wraps, while
    ''' rethrown WindowsApplicationExceptions keep the number they already carry.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5208_PreInit_Error = 2247135                  'L'exception levee lors de la pre_isnitialisation de la classe AU1x5208 est 2247135
        AU1x5208_Init_Error = 2247136                     'L'exception levee lors de l'initialisation de la classe AU1x5208 est 2247136
        AU1x5208_InitComplete_Error = 2247137             'L'exception levee lors de l'initialisation complete de la classe AU1x5208 est 2247137
        AU1x5208_PreTest_Error = 2247138                  'L'exception levee lors du pre_test de la classe AU1x5208 est 2247138
        AU1x5208_Test_Error = 2247139                     'L'exception levee lors du test de la classe AU1x5208 est 2247139
        AU1x5208_TestComplete_Error = 2247140             'L'exception levee lors du testcomplete de la classe AU1x5208 est 2247140
    End Enum
    ''' <summary>
    ''' True when the DAO index is the table's primary key.
    ''' </summary>
    Private Function findPrimaryIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        Return index.Primary
    End Function

    ''' <summary>
    ''' Walks the index's fields and returns True at the first one whose lowered name equals the
    ''' lowered var_FieldCodeCat_Name. A match returns before FinTrace, so the end trace is written
    ''' only when no field matches and the result is False.
    ''' </summary>
    Private Function findCodeCatInIndex(ByVal oIndex As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "findCodeCatInIndex")

        Dim oIndexFields As Dao.IndexFields = oIndex.Fields
        For Each field As Dao.Field In oIndexFields
            If field.Name.ToLower.ToString = Me.Resources.GetStringValue("var_FieldCodeCat_Name").ToLower Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "findCodeCatInIndex")

        Return False
    End Function
    ''' <summary>
    ''' Same search and trace behaviour as findCodeCatInIndex, but against var_FieldCodeArt_Name.
    ''' </summary>
    Private Function findCodeArtInIndex(ByVal oIndex As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "findCodeArtInIndex")

        Dim oIndexFields As Dao.IndexFields = oIndex.Fields
        For Each field As Dao.Field In oIndexFields
            If field.Name.ToLower.ToString = Me.Resources.GetStringValue("var_FieldCodeArt_Name").ToLower Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "findCodeArtInIndex")

        Return False
    End Function


End Class
