Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop.Access
''' <summary>
''' ID          : 5408
''' Titre       : Manipuler les enregistrements dans la source d?un contrôle zone de 
'''               liste
''' Application : MS Access 2010 
''' Particularité   :   -
''' Dépendance :    -
''' </summary>
''' <remarks></remarks>
''' <history>
''' 09/01/2014	        creation	
''' 19/02/2014          modification après modifications de la mission
''' </history>
Friend Class AU1x5408
    Inherits AssignedUnitModel

#Region "Class exceptions"
    ''' <summary>
    ''' Each value tags the wrapped exception of one phase, so the values must stay unique
    ''' within the class.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5408_PreInit_Error = 2247275
        AU1x5408_Init_Error = 2247276
        AU1x5408_InitComplete_Error = 2247277
        AU1x5408_PreTest_Error = 2247278
        AU1x5408_Test_Error = 2247279
        AU1x5408_TestComplete_Error = 2247280
        AU1x5408_CorrectList_Error = 2247282
    End Enum
#End Region

#Region "Class variables"
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' The list is filled in InitComplete and read in PreTest. It is only ever appended to.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
#End Region

#Region "Class properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast throws if pioPaths holds anything other than Component.Paths.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Cette fonction effectue toutes les actions à réaliser avant l'initialisation de la tâche assistée.
    ''' Le champ Error du ReadyState doit être remplie en cas d'erreur.
    ''' </summary>
    ''' <history>
    ''' 09/01/2014	        creation	
    ''' 19/02/2014          modification après modifications de la mission
    ''' </history>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState
        Dim oError As WindowsApplicationException
        Const FUNCTION_NAME As String = "PreInit"

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), FUNCTION_NAME)

        Try
            Dim oReadyState As ReadyState

            'On test que l'application soit la bonne
            oReadyState = My.Component.PreInit.IsValidApplication(resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            '--------------------------------------------
            'custom script pre-init here

            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources)
            ' The user settings saved here are kept in pioUserParameters and restored in
            ' TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamUser(resources, Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, resources)

            'end custom script
            '--------------------------------------------


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw
        Catch ex As Exception
            oError = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", MyBase.GetType.ToString), ex)
            oError.ErrorNumber = enuExceptionNumber.AU1x5408_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oError.ToString))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), FUNCTION_NAME)
            Throw oError
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Cette fonction effectue toutes les actions d'initialisation de la tâche assistée.
    ''' Le champ Error du ReadyState doit être remplie en cas d'erreur.
    ''' </summary>
    ''' <history>
    ''' 09/01/2014	        creation	
    ''' 19/02/2014          modification après modifications de la mission
    ''' </history>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As ReadyState
        Dim oError As WindowsApplicationException
        Const FUNCTION_NAME As String = "Init"

        TraceHelp.DebutTrace(MyBase.GetType.ToString, FUNCTION_NAME)

        Dim oFileInfo As FileInfos = Nothing
        Dim oCopy As FolderInfos = Nothing

        Try

            '--------------------------------------------
            'custom script init here

            oCopy = New FolderInfos
            oCopy.SourceFolder = Paths.SourceFilePath()                         'Init du dossier source
            oCopy.DestinationFolder = Paths.FullPersonalPath(Resources)         'Init du dossier destination
            oFileInfo = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            oCopy.FileInfosList.Add(oFileInfo)
            FileSystem.FileCopy(oCopy)                                          'Copie physique du fichier

            ' This path is built the same way in PreTest and TestComplete, from
            ' FullPersonalPath and File_DestinationName_1. The three places must stay in step.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(oCopy.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))))           'Ouvre la base de données cible

            My.Component.Init.FinalTasks(Resources)

            'end custom script
            '--------------------------------------------

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), FUNCTION_NAME)
            Throw
        Catch ex As Exception
            oError = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", MyBase.GetType.ToString), ex)
            oError.ErrorNumber = enuExceptionNumber.AU1x5408_Init_Error
            Trace.TraceError(String.Concat("Error : ", oError.ToString))
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw oError
        Finally
            oFileInfo = Nothing
            oCopy = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Cette fonction effectue toutes les actions postérieures à l'initialisation de la tâche assistée.
    ''' Le champ Error du ReadyState doit être remplie en cas d'erreur.
    ''' </summary>
    ''' <history>
    ''' 09/01/2014	        creation	
    ''' 19/02/2014          modification après modifications de la mission
    ''' </history>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState
        Dim oError As WindowsApplicationException
        Const FUNCTION_NAME As String = "InitComplete"

        TraceHelp.DebutTrace(MyBase.GetType.ToString, FUNCTION_NAME)

        '--------------------------------------------
        'custom script init complete here

        'Remplissage de la liste d'initialisation
        Dim oDb As DAO.Database
        Dim lLoop As Integer

        Try
            ' The form is selected in the database window before being opened in design view.
            ' PreTest later requires the form to be open, active and in the expected mode.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, resources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(resources.GetStringValue("Var_Form"), AcFormView.acDesign)

            'Enregistrement des champs de la table à ne pas modifier
            oDb = My.Component.ApplicationManager.Application.CurrentDb
            ' The table is looked up by name on each pass. A missing table raises an error and
            ' is wrapped as an InitComplete error.
            For lLoop = 0 To oDb.TableDefs.Item(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(oDb.TableDefs.Item(Resources.GetStringValue("Var_Table")).Fields.Item(lLoop).Name)
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw
        Catch ex As Exception
            oError = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString(), ex)
            oError.ErrorNumber = enuExceptionNumber.AU1x5408_InitComplete_Error
            Trace.TraceError("Error : " & oError.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw oError
        Finally
            oDb = Nothing
        End Try

        'end custom script
        '--------------------------------------------

        TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Cette fonction effectue toutes les actions pré-test.
    ''' Le champ Error du ReadyState doit être remplie en cas d'erreur.
    ''' </summary>
    ''' <history>
    ''' 09/01/2014	        creation	
    ''' 19/02/2014          modification après modifications de la mission
    ''' </history>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim oError As WindowsApplicationException
        Const FUNCTION_NAME As String = "PreTest"

        TraceHelp.DebutTrace(MyBase.GetType.ToString, FUNCTION_NAME)

        Try

            Dim oReadyState As ReadyState

            '--------------------------------------------
            'custom script pre-test here

            'Vérification des propriétes communes
            oReadyState = My.Component.PreTest.CommonTasks(resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Remet l'application en avant-plan
            My.Component.ApplicationManager.Activate()

            'teste que le fichier soit bien ouvert
            oReadyState = My.Component.PreTest.IsDatabaseOpened(resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Verifie que la table existe
            oReadyState = My.Component.PreTest.isObjectExist(resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Verifie que le formulaire existe
            oReadyState = My.Component.PreTest.isObjectExist(resources.GetStringValue("Var_Form"), AcObjectType.acForm, Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Verifie si le formulaire est ouvert
            oReadyState = My.Component.PreTest.isObjectOpened(resources.GetStringValue("Var_Form"), AcObjectType.acForm, Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Vérifie si le formulaire est activé
            oReadyState = My.Component.PreTest.isObjectActivated(resources.GetStringValue("Var_Form"), AcObjectType.acForm, Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If


            'Vérifie si la table n'est pas en mode modification
            oReadyState = My.Component.PreTest.IsInEditMode(resources, False)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Verifie que la table soit tjr en mode modification
            oReadyState = My.Component.PreTest.IsValidMode(resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Vérifie que le formulaire soit en mode modification
            oReadyState = My.Component.PreTest.IsValidMode(resources.GetStringValue("Var_Form"), AcObjectType.acForm, Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Vérification que les proriétés sont ok
            oReadyState = My.Component.PreTest.SourceFormOK(resources.GetStringValue("Var_Form"), resources.GetStringValue("Var_Table"), resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Vérification que rien n'a été supprimé dans la table
            oReadyState = My.Component.PreTest.FieldTableOK(resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Resources, "")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If
            'end custom script
            '--------------------------------------------

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw
        Catch ex As Exception
            oError = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString(), ex)
            oError.ErrorNumber = enuExceptionNumber.AU1x5408_PreTest_Error
            Trace.TraceError("Error : " & oError.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw oError
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Cette fonction effectue tous les tests liés à la tâche.
    ''' Le champ Error du ReadyState doit être remplie en cas d'erreur.
    ''' </summary>
    ''' <history>
    ''' 09/01/2014	        creation	
    ''' 19/02/2014          modification après modifications de la mission
    ''' </history>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oError As WindowsApplicationException
        ' result is replaced on every call, so nothing from a previous attempt survives.
        result = New Result()
        Const FUNCTION_NAME As String = "Test"

        Dim oForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim oListBox As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim bLabel As Boolean = False
        Dim nNumberOfbox As Integer = 0

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), FUNCTION_NAME)

        Try

            '--------------------------------------------
            'custom script test here

            oForm = My.Component.ApplicationManager.Application.Forms.Item(Resources.GetStringValue("Var_Form"))
            ' The count must be checked before any property of oListBox is read. It is Nothing
            ' when no combo box exists, and only the last one when there are several.
            nNumberOfbox = countComboBox(oForm, oListBox, bLabel)

            'Pas de zone de liste dans le formulaire mais une invention de la contributrice
            If nNumberOfbox = 0 Then
                result.Message = resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME, "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Ajout d'un commentaire comme quoi l'apprenant a rajouté la zone de liste inutilement
            If nNumberOfbox > 1 Then
                result.Message = resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME, "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'La zone de liste ne contient pas de champ de table ou requete
            If oListBox.RowSourceType <> resources.GetStringValue("Var_DataList") Then
                result.Message = resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME, "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'La zone de liste n'a pas le bon nombre d'item ou premiere zone n'est pas ok
            If Not CorrectList(oListBox.RowSource) Then
                result.Message = resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME, "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'La zone de liste n'est pas liée au champ
            If oListBox.ControlSource.ToLower <> resources.GetStringValue("Var_StoredField").ToLower Then
                result.Message = resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME, "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Il n'y a pas d'etiquette
            If Not bLabel Then
                result.Message = resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME, "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The score is only set on this path. Every earlier return leaves it as it was
            ' after New Result().
            result.Score = 100
            result.Message = Resources.HtmlWellDone

            'end custom script
            '--------------------------------------------

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw
        Catch ex As Exception
            oError = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString(), ex)
            oError.ErrorNumber = enuExceptionNumber.AU1x5408_Test_Error
            Trace.TraceError("Error : " & oError.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString(), FUNCTION_NAME)
            Throw oError

        Finally
            oForm = Nothing
            oListBox = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString(), FUNCTION_NAME, "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cette fonction effectue toutes les actions de fin de la tâche.
    ''' Le champ Error du ReadyState doit être remplie en cas d'erreur.
    ''' </summary>
    ''' <history>
    ''' 09/01/2014	        creation	
    ''' 19/02/2014          modification après modifications de la mission
    ''' </history>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As ReadyState
        Dim oError As WindowsApplicationException
        Const FUNCTION_NAME As String = "TestComplete"

        TraceHelp.DebutTrace(MyBase.GetType.ToString, FUNCTION_NAME)

        Try
            Dim oReadyState As ReadyState

            '--------------------------------------------
            'custom script test complete here

            'Vérification des propriétés communes
            oReadyState = My.Component.TestComplete.CommonTasks(resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
                Return oReadyState
            End If

            'Fermeture du fichier pour avoir des propriétés correctes dans la collection après
            My.Component.TestComplete.CloseWorkingFile(resources, Path.Combine(Paths.FullPersonalPath(resources), resources.GetStringValue("File_DestinationName_1")))

            'Retablissement des paramètres utilisateurs modifiés
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Copie du fichier dans le dossier réseau
            My.Component.TestComplete.finalTasks(Paths, Resources, resources.GetStringValue("File_DestinationName_1"))

            'end custom script
            '--------------------------------------------

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw
        Catch ex As Exception
            oError = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString(), ex)
            oError.ErrorNumber = enuExceptionNumber.AU1x5408_TestComplete_Error
            Trace.TraceError("Error : " & oError.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
            Throw oError
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, FUNCTION_NAME)
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' compte le nombre de zone de liste dans le formulaire
    ''' </summary>
    ''' <param name="oForm">Objet formulaire</param>
    ''' <param name="oListBox">Récupération de la dernière zone de liste</param>
    ''' <param name="bLabel">Valeur true ou false booleeen par reference</param>
    ''' <returns>Le nombre de zone de liste</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 17/02/2012  Création
    ''' </history>
    Public Function countComboBox(ByVal oForm As Microsoft.Office.Interop.Access.Form, ByRef oListBox As Microsoft.Office.Interop.Access.ComboBox, ByRef bLabel As Boolean) As Integer
        Dim nCountBox As Integer = 0
        Dim oCommon As New Tools.Common

        Try
            ' bLabel is reset first because it is passed ByRef and is only ever set to True
            ' inside the loop.
            bLabel = False
            TraceHelp.DebutTrace(MyBase.GetType.ToString, "countComboBox")

            Dim nLoop As Integer

            For nLoop = 0 To oForm.Controls.Count - 1
                'Compte le nombre de combobox
                If oCommon.getControlType(oForm.Controls(nLoop)) = AcControlType.acComboBox Then
                    oListBox = oForm.Controls(nLoop)
                    nCountBox += 1
                End If

                'Recupération du label
                If oCommon.getControlType(oForm.Controls(nLoop)) = AcControlType.acLabel Then
                    If DirectCast(oForm.Controls(nLoop), Microsoft.Office.Interop.Access.Label).Caption.ToLower = Resources.GetStringValue("Var_LabelList").ToLower Then
                        bLabel = True
                    End If
                End If

            Next

        Catch ex As Exception
            TraceHelp.FinTrace(MyBase.GetType.ToString, "countComboBox", "0")
            Return 0
        Finally
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "countComboBox", nCountBox.ToString)
        Return nCountBox
    End Function

    ''' <summary>
    ''' Checks the row source of the drop-down list, split on the Var_SeparatorList resource. It
    ''' returns True only when there are exactly five items and each of "1" to "5" appears among
    ''' them. Order is not checked. Items are compared as they stand, without trimming, so an
    ''' item with a space next to the separator does not match. If the separator were ";",
    ''' "3;1;5;2;4" passes, while "1;2;3;4;4" and "1;2;3;4;5;6" fail.
    ''' </summary>
    Private Function CorrectList(ByVal sDatalist As String) As Boolean
        Dim bFirstItemFound As Boolean = False
        Dim bSecondItemFound As Boolean = False
        Dim bThirdItemFound As Boolean = False
        Dim bFourthItemFound As Boolean = False
        Dim bFifthItemFound As Boolean = False
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "CorrectList")

        Dim ListItem As String() = Nothing

        Try
            ListItem = Split(sDatalist, resources.GetStringValue("Var_SeparatorList"))
            Dim nLoop As Integer

            'Premier test
            'Verification du nombre d'item
            If ListItem.Length <> 5 Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "CorrectList", "False")
                Return False
            End If

            'Verification des items de la liste
            For nLoop = 0 To ListItem.Length - 1
                If ListItem(nLoop).ToString.ToLower = "1" Then
                    bFirstItemFound = True
                End If
                If ListItem(nLoop).ToString.ToLower = "2" Then
                    bSecondItemFound = True
                End If
                If ListItem(nLoop).ToString.ToLower = "3" Then
                    bThirdItemFound = True
                End If
                If ListItem(nLoop).ToString.ToLower = "4" Then
                    bFourthItemFound = True
                End If
                If ListItem(nLoop).ToString.ToLower = "5" Then
                    bFifthItemFound = True
                End If
            Next

            'verifie que tous les items sont présents
            If Not bFirstItemFound Or Not bSecondItemFound Or Not bThirdItemFound Or Not bFourthItemFound Or Not bFifthItemFound Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "CorrectList", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "CorrectList")
            Throw
        Catch ex As System.Exception
            Dim oError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectList du point : " & MyBase.GetType.ToString(), ex)
            oError.ErrorNumber = enuExceptionNumber.AU1x5408_CorrectList_Error
            Trace.TraceError("Error : " & oError.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "CorrectList")
            Throw oError
        Finally
            ListItem = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "CorrectList", "True")
        Return True
    End Function

End Class
