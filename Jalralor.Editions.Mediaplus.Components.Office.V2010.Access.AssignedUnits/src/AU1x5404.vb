' Grades one Access exercise in which the learner builds a single option group of three buttons on
' a form. The host calls the overrides in lifecycle order: PreInit, Init, InitComplete, PreTest,
' Test, TestComplete. PreInit saves the user's settings, and TestComplete restores them. Init
' copies the working database into the personal folder and opens it. InitComplete records the
' table's original field names, which PreTest later passes to its field check. Test walks the
' form's single option group and writes the first failing check's message, or a full score, into
' the result.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Access.Dao

Friend Class AU1x5404

    Inherits AssignedUnitModel


#Region " Déclaration "

    ''' <summary>
    ''' propriétés
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Field names of the configured table as they stood in InitComplete, before the learner
    ''' worked; PreTest passes them to FieldTableOK. The list is only appended to, so a second
    ''' InitComplete on the same instance adds each name again.
    ''' </summary>
    Private tInitFieldTable As myListOfString = New myListOfString


    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property


    ''' <summary>
    ''' Exception specifique
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One error number per lifecycle phase; each phase stamps its own number on the
        ''' WindowsApplicationException it builds when wrapping any other exception.
        ''' </summary>
        AU1x5404_PreInit_Error = 2247250
        AU1x5404_Init_Error = 2247251
        AU1x5404_InitComplete_Error = 2247252
        AU1x5404_PreTest_Error = 2247253
        AU1x5404_Test_Error = 2247254
        AU1x5404_TestComplete_Error = 2247255
    End Enum

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Gestion du chemin
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Views the base class's path object as the plugin's Component.Paths; CType throws
            ' InvalidCastException if the base holds a different paths type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region " Méthodes "

#Region " PreInit "

    ''' <summary>
    ''' Sauvegarde du paramétrage utilisateur
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path, whether an early return, a rethrow or the normal end, calls FinTrace
        ' once so each DebutTrace is closed.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' A non-Ok state from the application check is handed back unchanged, and none of the
            ' later steps run, so user settings are not saved.
            Dim oAppStart As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oAppStart.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oAppStart
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' The saved settings are kept on the instance because TestComplete hands this same
            ' object to RestoreParamUser; skipping PreInit leaves it Nothing there.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is, so the error number it already
            ' carries is kept; any other exception is wrapped below with the PreInit number.
            Throw
        Catch ex As Exception
            Dim objExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objExcept.ErrorNumber = enuExceptionNumber.AU1x5404_PreInit_Error
            Trace.TraceError("Error : " & objExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after every step above has succeeded.
        Return MyBase.PreInit
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copie du fichier de travail dans le dossier de l'utilisateur
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Builds one copy job with a single file pair, the source name and the destination name
        ' from resources, from the source path to the user's personal folder.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(MyBase.Resources)
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Opens the copy, not the original, as Access's current database, so the learner's
            ' edits land in the personal folder. The full path built here matches the one PreTest
            ' checks with IsDatabaseOpened.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(MyBase.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objExcept.ErrorNumber = enuExceptionNumber.AU1x5404_Init_Error
            Trace.TraceError("Error : " & objExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objExcept
        Finally
            ' Runs on success and on failure, so both locals are cleared either way.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' enregestrement des paramètres du table de la base de données
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim oDb As Database
        Try
            ' ouverture Form-Table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, MyBase.Resources.GetStringValue("Var_Form"), True)
            ' Selects the configured form and then opens it in design view, before the table's
            ' field names are read below.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(MyBase.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)

            Dim i As Integer

            ' declaration DAO
            oDb = My.Component.ApplicationManager.Application.CurrentDb()

            ' The table is looked up by name on every pass. For a table with 4 fields, i runs from
            ' 0 to 3, adding the four names in collection order. A missing table throws, which is
            ' wrapped with the InitComplete number.
            For i = 0 To CInt(oDb.TableDefs(MyBase.Resources.GetStringValue("Var_Table")).Fields.Count - 1)
                tInitFieldTable.Add((oDb.TableDefs(MyBase.Resources.GetStringValue("Var_Table")).Fields(i).Name))
            Next i

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objExcept.ErrorNumber = enuExceptionNumber.AU1x5404_InitComplete_Error
            Trace.TraceError("Error : " & objExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objExcept
        Finally
            oDb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Contrôles préliminaires en vue du test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check below either returns its non-Ok state at once or passes to the next, so
            ' the first failing check decides the outcome and the later checks are skipped.
            Dim oStateReady As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            My.Component.ApplicationManager.Activate()

            ' The path is the same full path Init opened, combining the personal folder and the
            ' destination file name.
            oStateReady = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle existence  table
            oStateReady = My.Component.PreTest.isObjectExist(MyBase.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, MyBase.Resources)
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle existence Form
            oStateReady = My.Component.PreTest.isObjectExist(MyBase.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, MyBase.Resources)
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle ouverture Form
            oStateReady = My.Component.PreTest.isObjectOpened(MyBase.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, MyBase.Resources)
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle activation Form
            oStateReady = My.Component.PreTest.isObjectActivated(MyBase.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, MyBase.Resources)
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle activation Mode édition
            oStateReady = My.Component.PreTest.IsInEditMode(MyBase.Resources, False)
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle activation Mode Form est ouverte
            oStateReady = My.Component.PreTest.IsValidMode(MyBase.Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm, MyBase.Resources)
            ' The form is checked before the table; both use the same IsValidMode call, differing
            ' only in object name and type.
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle activation Table est fermée
            oStateReady = My.Component.PreTest.IsValidMode(MyBase.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, MyBase.Resources)
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle existence Form-Table
            oStateReady = My.Component.PreTest.SourceFormOK(MyBase.Resources.GetStringValue("Var_Form"), MyBase.Resources.GetStringValue("Var_Table"), CType(MyBase.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))
            ' The resource manager is cast to the V1 ResourceManager that SourceFormOK takes; a
            ' different concrete type throws InvalidCastException, which is wrapped with the
            ' PreTest number.
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

            ' contrôle existence Field 
            oStateReady = My.Component.PreTest.FieldTableOK(MyBase.Resources.GetStringValue("Var_Table"), tInitFieldTable, MyBase.Resources, "")
            ' Compares the table against the field names captured in InitComplete, so InitComplete
            ' must have run on this instance first or the list is empty.
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oStateReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objExcept.ErrorNumber = enuExceptionNumber.AU1x5404_PreTest_Error
            Trace.TraceError("Error : " & objExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' test sur les TOG 
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' A failing check still returns Ok with only Message set; only the full pass sets Score to
        ' 100. An exception is the only way this method does not return Ok.
        Dim oForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim oOptionGroup As Microsoft.Office.Interop.Access.OptionGroup = Nothing
        Dim oOptionButton As Microsoft.Office.Interop.Access.OptionButton
        Dim i, iValue As Integer
        iValue = 0
        Dim oCommon As Tools.Common
        Dim sProperty As String = ""
        Dim sValue As String = ""
        Dim iNumbrOptionGroup As Integer = 0
        Dim tValue As Collections.Hashtable = New Collections.Hashtable
        Dim tLabel As New Generic.List(Of String)
        oOptionButton = Nothing
        oCommon = New Tools.Common
        iNumbrOptionGroup = 0
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' ouverture de la form
            oForm = My.Component.ApplicationManager.Application.Forms(MyBase.Resources.GetStringValue("Var_Form"))
            ' countOptionGroup returns the number of option groups and sets oOptionGroup to the
            ' last one found; it returns 0 when enumeration throws.
            iNumbrOptionGroup = countOptionGroup(oForm, oOptionGroup)

            ' No group gives response A and more than one gives response B. Only the case of
            ' exactly one group goes on to inspect oOptionGroup.
            If iNumbrOptionGroup = 0 Then
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                If iNumbrOptionGroup > 1 Then
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' One pass over the group's controls. Label captions are lowercased into tLabel,
                ' and each option button adds one entry to tValue, keyed by its label caption and
                ' holding its OptionValue as text.
                For i = 0 To CInt(oOptionGroup.Controls.Count - 1)
                    If oCommon.getControlType(CType(oOptionGroup.Controls(i), Microsoft.Office.Interop.Access.Control)) = Microsoft.Office.Interop.Access.AcControlType.acLabel _
                    Then tLabel.Add(CType(oOptionGroup.Controls(i), Microsoft.Office.Interop.Access.Label).Caption.ToLower())
                    If oCommon.getControlType(CType(oOptionGroup.Controls(i), Microsoft.Office.Interop.Access.Control)) = Microsoft.Office.Interop.Access.AcControlType.acOptionButton Then
                        iValue = iValue + 1
                        oOptionButton = CType(oOptionGroup.Controls(i), Microsoft.Office.Interop.Access.OptionButton)
                        sValue = CType(oOptionGroup.Controls(i), Microsoft.Office.Interop.Access.OptionButton).OptionValue.ToString()
                        ' Keeps the caption of the last Label among the button's child controls. A
                        ' button without one reuses sProperty from the previous button, or the
                        ' empty string for the first button.
                        For j As Integer = 0 To CInt(oOptionButton.Controls.Count - 1)
                            If TypeOf (oOptionButton.Controls(j)) Is Microsoft.Office.Interop.Access.Label Then
                                sProperty = CType(oOptionButton.Controls(j), Microsoft.Office.Interop.Access.Label).Caption.ToLower()
                            End If
                        Next
                        ' Hashtable.Add throws on a repeated key, so two buttons with the same
                        ' lowercased caption raise an ArgumentException, which is wrapped with the
                        ' Test number.
                        tValue.Add(sProperty, sValue)
                    End If
                Next  ' fin for contrôle

                ' Exactly three option buttons are needed; two or four both give response C,
                ' whatever the labels say.
                If iValue <> 3 Then
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Label checks are case-insensitive, because both tLabel and the expected captions
                ' are lowercased. The Or operator evaluates all three lookups, and any one missing
                ' gives response D.
                If Not tLabel.Contains(MyBase.Resources.GetStringValue("Var_Option1Label").ToLower()) Or _
                    Not tLabel.Contains(MyBase.Resources.GetStringValue("Var_Option2Label").ToLower()) Or _
                    Not tLabel.Contains(MyBase.Resources.GetStringValue("Var_Option3Label").ToLower()) Then
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Each expected caption must map to its expected value, compared as strings. For
                ' example, a button captioned "Oui" with OptionValue 1 is stored as "oui" → "1"
                ' and must equal the Option1Value resource text exactly. A caption found among the
                ' labels but not on a button yields Nothing here, and calling ToString on it
                ' throws.
                If tValue(MyBase.Resources.GetStringValue("Var_Option1Label").ToLower()).ToString() <> MyBase.Resources.GetStringValue("Var_Option1Value") Or _
                     tValue(MyBase.Resources.GetStringValue("Var_Option2Label").ToLower()).ToString() <> MyBase.Resources.GetStringValue("Var_Option2Value") Or _
                     tValue(MyBase.Resources.GetStringValue("Var_Option3Label").ToLower()).ToString() <> MyBase.Resources.GetStringValue("Var_Option3Value") Then
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


                ' The group's default must equal the first option's value. This runs after the
                ' value check, so a wrong value reports F before a wrong default can report E.
                If oOptionGroup.DefaultValue <> MyBase.Resources.GetStringValue("Var_Option1Value") Then
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


                ' The bound field is compared case-insensitively with the configured stored field;
                ' a mismatch gives response G.
                If oOptionGroup.ControlSource.ToLower() <> MyBase.Resources.GetStringValue("Var_StoredField").ToLower() Then
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_G")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


                ' The group's own caption must appear among the labels collected from the group's
                ' controls, or response H is given.
                If Not tLabel.Contains(MyBase.Resources.GetStringValue("Var_OptionGroupLabel").ToLower()) Then
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            End If

            ' Reached only when exactly one group passed every check above.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objExcept.ErrorNumber = enuExceptionNumber.AU1x5404_Test_Error
            Trace.TraceError("Error : " & objExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objExcept
        Finally
            oForm = Nothing
            oOptionButton = Nothing
            oOptionGroup = Nothing
            oCommon = Nothing
            tLabel = Nothing
            tValue = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Supprime la copy du fichier de travail, restaure le paramétrage utilisateur et écriture en base
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' A non-Ok state from the common tasks returns at once, leaving the working file open
            ' and the user settings unrestored.
            Dim oStateReady As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oStateReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oStateReady
            End If

            ' Closes the personal copy before the settings are restored and before finalTasks runs
            ' with the same destination file name.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1")))

            ' Restores whatever PreInit saved on this instance.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

            My.Component.TestComplete.finalTasks(Me.Paths, MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objExcept.ErrorNumber = enuExceptionNumber.AU1x5404_TestComplete_Error
            Trace.TraceError("Error : " & objExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region " methode privée "
    ''' <summary>
    ''' comptage des groupe d'option de la Form
    ''' </summary>
    Public Function countOptionGroup(ByVal oForm As Microsoft.Office.Interop.Access.Form, ByRef oOptionGroup As Microsoft.Office.Interop.Access.OptionGroup) As Integer
        ' Public despite its region, because Test calls it to find the form's option group.
        Dim iCount As Integer = 0
        Dim oCommon As New Tools.Common
        Try
            Dim i As Integer
            TraceHelp.DebutTrace(Me.GetType.ToString, "countOptionGroup")
            ' For a form holding a text box and two option groups, iCount ends at 2 and
            ' oOptionGroup holds the second group, in collection order.
            For i = 0 To CInt(oForm.Controls.Count - 1)
                If oCommon.getControlType(CType(oForm.Controls(i), Microsoft.Office.Interop.Access.Control)) = Microsoft.Office.Interop.Access.AcControlType.acOptionGroup Then
                    oOptionGroup = CType(oForm.Controls(i), Microsoft.Office.Interop.Access.OptionGroup)
                    iCount = iCount + 1
                End If
            Next i

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countOptionGroup", "0")
            ' Any error while enumerating reports zero groups, which Test turns into response A. A
            ' group already assigned to oOptionGroup before the error stays set.
            Return 0
        Finally
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "countOptionGroup", iCount.ToString)
        Return iCount
    End Function

#End Region
#End Region

End Class
