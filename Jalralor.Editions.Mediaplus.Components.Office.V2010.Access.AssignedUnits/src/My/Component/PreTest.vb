' Runs the readiness checks an assigned unit needs before it works on the Access database the
' plugin drives. Each check returns a ReadyState that either lets the unit go on or carries a
' prepared warning dialog for the caller to show. All checks are shared functions that read the
' live Access session through ApplicationManager.Application, its CurrentDb DAO objects and the
' helpers MyForm, MyQuery, MyPivotTable and Tools.Common, and they keep no state between calls. A
' failed check returns ShowDialogAndStartAgain or ShowDialogAndWaitForManualAction with a
' MessageBoxContent filled from resource keys, while an unexpected error becomes a
' WindowsApplicationException numbered from enuExceptionNumber. CommonTasks checks that Access
' responds, so it fits first in a sequence; the checks that go through the Forms or Reports
' collections need the object already open.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Namespace My.Component
''' <summary>
''' Holds no instance state and exposes only shared functions, so callers invoke each check directly
''' on the class. Every check opens a TraceHelp trace with DebutTrace and closes it with FinTrace on
''' each exit path, passing the outcome name as the third argument on the normal paths.
''' </summary>
Friend NotInheritable Class PreTest

#Region "Enumerations des codes erreurs"

    ''' <summary>
    ''' Values stored in WindowsApplicationException.ErrorNumber when a check wraps an unexpected
    ''' failure. Each value is distinct, so a logged number points to the check that raised it. The
    ''' overloads of SourceFormOK, ControlFormOK, isControlExist and countSectionsReportOK share one
    ''' number per name, so the number alone does not tell which overload failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        PreTest_CommonTasks_Error = 2247073
        PreTest_IsDatabaseOpened_Error = 2247507
        PreTest_CountRecord_Error = 2247075
        PreTest_IsInEditMode_Error = 2247076
        PreTest_IsValidPrimaryKey_Error = 2247508
        PreTest_isObjectExist_Error = 2247077
        PreTest_isObjectOpened_Error = 2247072
        PreTest_isTableViewOk_Error = 2247509
        PreTest_isQueryViewOk_Error = 2247510
        PreTest_isPivotTableQueryOk620_Error = 2247511
        PreTest_isPivotTableQueryOk621_Error = 2247512
        PreTest_isPivotTableQueryOk622_Error = 2247513
        PreTest_FieldTableOK_Error = 2247078
        PreTest_hasQueryField_Error = 2247514
        PreTest_SourceQueryOK_Error = 2247515
        PreTest_TypeQueryOK_Error = 2247516
        PreTest_isObjectActivated_Error = 2247517
        PreTest_SourceFormOK_Error = 2247518
        PreTest_ControlFormOK_Error = 2247519
        PreTest_isControlExist_Error = 2247520
        PreTest_isSectionFormExist_Error = 2247521
        PreTest_SourceReportOK_Error = 2247522
        PreTest_isLabelReportOK_Error = 2247523
        PreTest_countSectionsReportOK_Error = 2247524
        PreTest_isSectionReportExist_Error = 2247526
        PreTest_TextLabelOK_Error = 2247527
        PreTest_SQLQueryOK_Error = 2247528

    End Enum
#End Region

    ''' <summary>
    ''' return a ready state of type AssignedUnit.ReadyState
    ''' </summary>
    Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Stays Nothing on the Ok path, because an Ok ReadyState is built without a dialog.
        Dim messageBoxContentReturnedComputeAppAlive As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
        TraceHelp.DebutTrace("PreTest", "CommonTasks")

        Try
            ' The liveness answer decides the outcome. Ok falls through to the database list
            ' refresh below, IsBusy asks the user to wait and act manually, and any other value of
            ' EnuApplicationSate asks the caller to restart the whole sequence. Both failing
            ' branches return from inside the Select, so the refresh only runs against an Access
            ' instance that answered Ok.
            Select Case ApplicationManager.IsApplicationAlive
                Case ApplicationManager.EnuApplicationSate.Ok 'L'appli Access répond on continue le traitement habituel
                ' A busy Access instance is not touched through DBEngine at all; the user gets
                ' General_Message_AL and the caller waits for a manual action instead of
                ' restarting.
                Case ApplicationManager.EnuApplicationSate.IsBusy 'L'appli Access ne répond pas et est occupée par un traitement.
                    messageBoxContentReturnedComputeAppAlive = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    With messageBoxContentReturnedComputeAppAlive
                        .Message = resources.GetStringValue("General_Message_AL")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContentReturnedComputeAppAlive)

                ' Covers every state other than Ok and IsBusy, and the result is
                ' ShowDialogAndStartAgain with General_Message_AM, so the caller starts the checks
                ' over rather than waiting.
                Case Else 'Cas Inconnu : on lui dit de recommencer Depuis le début
                    messageBoxContentReturnedComputeAppAlive = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    With messageBoxContentReturnedComputeAppAlive
                        .Message = resources.GetStringValue("General_Message_AM")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedComputeAppAlive)
            End Select

            'permet de rafraichir la liste des bases de données connectées à la Db dans le cadre
            'des multithreads.
            ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Refresh()

            ' Reached only when Access answered Ok and the refresh of the first workspace's
            ' database list went through; if that refresh fails, the generic catch below turns it
            ' into PreTest_CommonTasks_Error.
            TraceHelp.FinTrace("PreTest", "CommonTasks", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            'on relance l'exception
            Throw
        Catch ex As System.Exception
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune CommonTasks de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
            Trace.TraceError("Error : " + eTemp.ToString)
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' Compares the name of the database Access has open, as DAO reports it, with sName ignoring
    ''' case, and asks the caller to restart when no database is open or the names differ. For
    ''' example, a current name and an sName that differ only in letter case pass, while any other
    ''' difference fails. The result is never WaitForManualAction, because the user cannot fix a
    ''' wrong database from inside the running sequence.
    ''' </summary>
    Friend Shared Function IsDatabaseOpened(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal sName As String) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim messageBoxContentReturned As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' Holds the matched database only so that the Nothing test below decides the result; it is
        ' cleared in the outer Finally on every path.
        Dim d As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        TraceHelp.DebutTrace("PreTest", "IsDatabaseOpened")

        Try
            ' The inner Try holds the catches and the outer Try only the Finally, so d is released
            ' even when an exception is rethrown.
            Try
                'on prend la base de données ouverte, on la met en variable
                '     de sorte à bien tester le résultat suivant ...
                If (ApplicationManager.Application.CurrentDb IsNot Nothing) AndAlso _
                    (ApplicationManager.Application.CurrentDb.Name.ToLower = sName.ToLower) Then
                    ' Assigned only when both conditions hold; AndAlso keeps Name from being read
                    ' when CurrentDb is Nothing.
                    d = ApplicationManager.Application.CurrentDb
                Else
                    d = Nothing
                End If

                ' Nothing here means either no database is open or a different one is, and both
                ' cases produce the same restart dialog.
                If d Is Nothing Then
                    With messageBoxContentReturned
                        ' The #1 placeholder receives File_DestinationName_1 minus its last six
                        ' characters. For a 20 character resource value that leaves the first 14.
                        ' If the value is shorter than six characters, Substring throws
                        ' ArgumentOutOfRangeException, which the generic catch turns into
                        ' PreTest_IsDatabaseOpened_Error.
                        .Message = resources.GetStringValue("General_Message_C").Replace("#1", resources.GetStringValue("File_DestinationName_1").Substring(0, resources.GetStringValue("File_DestinationName_1").Length - 6))
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "IsDatabaseOpened", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturned)
                End If

                TraceHelp.FinTrace("PreTest", "IsDatabaseOpened", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsDatabaseOpened")
                'on relance l'exception
                Throw
            Catch ex As System.Exception
                ' A failure reading CurrentDb or its Name ends here and is numbered and logged
                ' rather than reported as a dialog.
                Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune IsDatabaseOpened de pré-test d'une AU", ex)
                eTemp.ErrorNumber = enuExceptionNumber.PreTest_IsDatabaseOpened_Error
                Trace.TraceError("Error : " + eTemp.ToString)
                TraceHelp.FinTrace("PreTest", "IsDatabaseOpened")
                Throw eTemp
            End Try
        Finally
            d = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Detects unsaved edits in whatever table datasheet or form has focus, and with bSubForm also
    ''' in the forms hosted by its subform controls. A pending edit returns
    ''' ShowDialogAndWaitForManualAction with General_Message_AK so the user can save or cancel
    ''' before the unit continues. When no datasheet or form is active, the check passes.
    ''' </summary>
    Friend Shared Function IsInEditMode(ByVal resources As Client.Plugin.Base.V1.ResourceManager, Optional ByVal bSubForm As Boolean = False) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim activeForm As Microsoft.Office.Interop.Access.Form
        Dim messageBoxContentReturnedIsInEditMode As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "IsInEditMode")

        Try
            ' getActiveObject swallows its own errors and returns Nothing, so the lack of an
            ' active table or form leads to Ok here rather than to an exception.
            activeForm = getActiveObject()
            If activeForm IsNot Nothing Then
                ' Design view has no record that can be pending, so the Dirty tests
                ' run only in the other views.
                If activeForm.CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDesign Then
                    ' Dirty is true while the current record holds changes not yet saved; the main
                    ' form is tested before any subform, so its edit is the one reported when both
                    ' are dirty.
                    If activeForm.Dirty = True Then
                        With messageBoxContentReturnedIsInEditMode
                            .Message = resources.GetStringValue("General_Message_AK")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        TraceHelp.FinTrace("PreTest", "IsInEditMode", "ShowDialogAndWaitForManualAction")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContentReturnedIsInEditMode)
                    End If
                    ' Runs only when the caller asks for subforms. Every control is visited by
                    ' index, and for each SubForm control the Dirty flag of the form it hosts is
                    ' read; the first dirty one returns at once. For example, with controls 0 to 4
                    ' where control 3 is a subform holding an edit, the loop returns at i = 3 and
                    ' never looks at control 4.
                    If bSubForm = True Then
                        Dim i As Integer
                        For i = 0 To activeForm.Controls.Count - 1
                            If TypeOf activeForm.Controls.Item(i) Is Microsoft.Office.Interop.Access.SubForm Then
                                ' If reading the hosted form fails, the generic catch turns that
                                ' failure into PreTest_IsInEditMode_Error instead of a dialog.
                                If CType(activeForm.Controls.Item(i), Microsoft.Office.Interop.Access.SubForm).Form.Dirty = True Then
                                    With messageBoxContentReturnedIsInEditMode
                                        .Message = resources.GetStringValue("General_Message_AK")
                                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                                        .Buttons = MessageBoxButtons.OK
                                        .Icon = MessageBoxIcon.Exclamation
                                    End With
                                    TraceHelp.FinTrace("PreTest", "IsInEditMode", "ShowDialogAndWaitForManualAction")
                                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContentReturnedIsInEditMode)
                                End If
                            End If
                        Next i
                    End If
                End If
            End If
            ' Reached when there is no active datasheet or form, when the view is design view, or
            ' when every Dirty test came back false.
            TraceHelp.FinTrace("PreTest", "IsInEditMode", "OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsInEditMode")
            'on relance l'exception
            Throw
        Catch ex As System.Exception
            ' Wraps failures such as an error reading CurrentView or Dirty, numbers them
            ' PreTest_IsInEditMode_Error and logs them before throwing.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isInEditMode de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_IsInEditMode_Error
            Trace.TraceError("Error : " + eTemp.ToString)
            TraceHelp.FinTrace("PreTest", "IsInEditMode")
            Throw eTemp
        Finally
            ' Drops the reference to the Access form on every exit path, including the rethrows.
            activeForm = Nothing
        End Try

    End Function

    ''' <summary>
    ''' contrôle que l'objet (table, requête, formulaire, état ou Macro) ne soit pas en mode SQL ou Conception
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState definit suivant le test adéquat</returns>
    Friend Shared Function IsValidMode(ByVal sNameObject As String, ByVal eObjectType As Microsoft.Office.Interop.Access.AcObjectType, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only on the failure path in the generic catch; on success the ReadyState carries
        ' no dialog.
        Dim messageBoxContentReturnedIsValidMode As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "IsValidMode")

        Try
            ' SysCmd with acSysCmdGetObjectState returns 0 when the object is not open and a
            ' nonzero state otherwise. Any nonzero state triggers DoCmd.Save for that object, so
            ' an open object is saved before the unit goes on, and a closed one is left untouched.
            ' For example, a state of 0 skips the save, while any other value calls Save with the
            ' same type and name.
            If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, eObjectType, sNameObject)) <> 0 Then
                ApplicationManager.Application.DoCmd.Save(eObjectType, sNameObject)
            End If
            ' Ok is returned both when the object was closed and when the save succeeded.
            TraceHelp.FinTrace("PreTest", "IsValidMode", "OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsValidMode")
            'on relance l'exception
            Throw
        Catch ex As Exception
            With messageBoxContentReturnedIsValidMode
                .Message = resources.GetStringValue("General_Message_AA")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With
            TraceHelp.FinTrace("PreTest", "IsValidMode", "ShowDialogAndWaitForManualAction")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContentReturnedIsValidMode)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Looks the object up with ApplicationManager.getObjectInCurrentDb for the given name and
    ''' type; Nothing yields ShowDialogAndStartAgain with General_Message_D, and any found object
    ''' yields Ok. The object is not inspected beyond that lookup, so its view or open state plays
    ''' no part here.
    ''' </summary>
    Friend Shared Function isObjectExist(ByVal sNameObject As String, ByVal eObjectType As Microsoft.Office.Interop.Access.AcObjectType, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim p As Microsoft.Office.Interop.Access.AccessObject
        Dim messageBoxContentReturnedIsObjectExist As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "isObjectExist")

        Try
            ' The lookup uses both name and type, so an object of the right name but another type
            ' counts as missing.
            p = ApplicationManager.getObjectInCurrentDb(sNameObject, eObjectType)
            If p Is Nothing Then
                With messageBoxContentReturnedIsObjectExist
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isObjectExist", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsObjectExist)
            End If
            TraceHelp.FinTrace("PreTest", "isObjectExist", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isObjectExist")
            'on relance l'exception
            Throw
        Catch ex As System.Exception
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isObjectExist de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isObjectExist_Error
            TraceHelp.FinTrace("PreTest", "isObjectExist")
            Throw eTemp
        Finally

        End Try
    End Function

    ''' <summary>
    ''' isObjectOpened
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState suivant le test adéquat</returns>
    Friend Shared Function isObjectOpened(ByVal sNameObject As String, ByVal eObjectType As Microsoft.Office.Interop.Access.AcObjectType, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim p As Microsoft.Office.Interop.Access.AccessObject
        Dim messageBoxContentReturnedIsObjectOpened As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "isObjectOpened")

        Try
            p = ApplicationManager.getObjectInCurrentDb(sNameObject, eObjectType)

            ' A state of 0 from acSysCmdGetObjectState means the object is not open, which is the
            ' failing case here. The message key follows the type: tables use General_Message_B,
            ' forms J, reports Q and queries U, each with #1 replaced by the object name. For
            ' example, a closed form named Orders gets General_Message_J with Orders in place of
            ' #1. For any other type the Message stays unset and only the shared title, buttons
            ' and icon are filled.
            If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, eObjectType, sNameObject)) = 0 Then
                Select Case eObjectType
                    Case Microsoft.Office.Interop.Access.AcObjectType.acTable
                        With messageBoxContentReturnedIsObjectOpened
                            .Message = resources.GetStringValue("General_Message_B").Replace("#1", sNameObject)
                        End With
                    Case Microsoft.Office.Interop.Access.AcObjectType.acForm
                        With messageBoxContentReturnedIsObjectOpened
                            .Message = resources.GetStringValue("General_Message_J").Replace("#1", sNameObject)
                        End With
                    Case Microsoft.Office.Interop.Access.AcObjectType.acReport
                        With messageBoxContentReturnedIsObjectOpened
                            .Message = resources.GetStringValue("General_Message_Q").Replace("#1", sNameObject)
                        End With
                    Case Microsoft.Office.Interop.Access.AcObjectType.acQuery
                        With messageBoxContentReturnedIsObjectOpened
                            .Message = resources.GetStringValue("General_Message_U").Replace("#1", sNameObject)
                        End With
                End Select
                ' Title, buttons and icon are set after the Select so every object type shares
                ' them.
                With messageBoxContentReturnedIsObjectOpened
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isObjectOpened", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsObjectOpened)
            Else
                TraceHelp.FinTrace("PreTest", "isObjectOpened", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isObjectOpened")
            'on relance l'exception
            Throw
        Catch ex As System.Exception
            ' Failures in the lookup or in SysCmd end here as PreTest_isObjectOpened_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isObjectOpened de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isObjectOpened_Error
            TraceHelp.FinTrace("PreTest", "isObjectOpened")
            Throw eTemp
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Checks that the object with focus in Access is the expected one by comparing
    ''' Application.CurrentObjectType and CurrentObjectName with the arguments. The type must match
    ''' exactly and the name ignoring case. A mismatch returns ShowDialogAndWaitForManualAction, so
    ''' the user activates the right object before the unit retries, rather than restarting.
    ''' </summary>
    Friend Shared Function isObjectActivated(ByVal sNameObject As String, ByVal eObjectType As Microsoft.Office.Interop.Access.AcObjectType, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContentReturnedIsObjectActivated As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "isObjectActivated")

        Try
            ' AndAlso stops before the name is read when the type already differs; a table and a
            ' query with the same name are thus told apart.
            If ApplicationManager.Application.CurrentObjectType = eObjectType AndAlso ApplicationManager.Application.CurrentObjectName.ToLower = sNameObject.ToLower Then
                TraceHelp.FinTrace("PreTest", "isObjectActivated", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The message key follows the expected type: tables R, forms K, reports S and
                ' queries T, with #1 replaced by the expected name. Other types get only the
                ' shared title, buttons and icon set below.
                Select Case eObjectType
                    Case Microsoft.Office.Interop.Access.AcObjectType.acTable
                        With messageBoxContentReturnedIsObjectActivated
                            .Message = resources.GetStringValue("General_Message_R").Replace("#1", sNameObject)
                        End With
                    Case Microsoft.Office.Interop.Access.AcObjectType.acForm
                        With messageBoxContentReturnedIsObjectActivated
                            .Message = resources.GetStringValue("General_Message_K").Replace("#1", sNameObject)
                        End With
                    Case Microsoft.Office.Interop.Access.AcObjectType.acReport
                        With messageBoxContentReturnedIsObjectActivated
                            .Message = resources.GetStringValue("General_Message_S").Replace("#1", sNameObject)
                        End With
                    Case Microsoft.Office.Interop.Access.AcObjectType.acQuery
                        With messageBoxContentReturnedIsObjectActivated
                            .Message = resources.GetStringValue("General_Message_T").Replace("#1", sNameObject)
                        End With
                End Select

                With messageBoxContentReturnedIsObjectActivated
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isObjectActivated", "ShowDialogAndWaitForManualAction")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContentReturnedIsObjectActivated)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isObjectActivated")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isObjectActivated de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isObjectActivated_Error
            TraceHelp.FinTrace("PreTest", "isObjectActivated")
            Throw eTemp
        Finally

        End Try
    End Function

    ''' <summary>
    ''' contrôle l'intégrité des champs de la table passée en paramètre suivant une liste 
    ''' définie par le concepteur de l'AU
    ''' </summary>
    ''' <param name="sNameTable">String contenant le nom de la table </param>
    ''' <param name="tInitFieldTable">les champs attendus dans la table</param>
    ''' <param name="sNameField">un champ en particulier</param>
    ''' <returns>AssignedUnit.Readystate suivant le test adéquat</returns>
    Friend Shared Function FieldTableOK(ByVal sNameTable As String, ByVal tInitFieldTable As MyListOfString, ByVal resources As Client.Plugin.Base.V1.ResourceManager, Optional ByVal sNameField As String = "") As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only on the two failure paths below.
        Dim messageBoxContentReturnedFieldTableOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' Receives the field names of the table in the order the TableDef lists them, so an
        ' ordered comparison below sees that order.
        Dim tField As New MyListOfString

        TraceHelp.DebutTrace("PreTest", "FieldTableOK")

        Try
            Dim i As Integer
            ' TableDefs(sNameTable) raises when the table is unknown, and the generic catch turns
            ' that into PreTest_FieldTableOK_Error. A table with no fields leaves tField empty.
            For i = 0 To ApplicationManager.Application.CurrentDb.TableDefs(sNameTable).Fields.Count - 1
                tField.Add(ApplicationManager.Application.CurrentDb.TableDefs(sNameTable).Fields(i).Name)
            Next i

            ' An empty sNameField selects the whole-list test through MyListOfString.Equals with
            ' False as its second argument, using General_Message_F. A non-empty name only checks
            ' that this one field exists, with General_Message_F1, whose #2 becomes the field name
            ' and #1 the table name. For example, with sNameField Price and table fields Id and
            ' Label, Contains fails and the restart dialog is returned.
            If sNameField = "" Then
                If tInitFieldTable.Equals(tField, False) = False Then
                    With messageBoxContentReturnedFieldTableOK
                        .Message = resources.GetStringValue("General_Message_F").Replace("#1", sNameTable)
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "FieldTableOK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedFieldTableOK)
                End If
            Else
                ' Contains is the MyListOfString lookup, so whether letter case matters follows
                ' that class.
                If tField.Contains(sNameField) = False Then
                    With messageBoxContentReturnedFieldTableOK
                        .Message = resources.GetStringValue("General_Message_F1").Replace("#2", sNameField).Replace("#1", sNameTable)
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "FieldTableOK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedFieldTableOK)
                End If
            End If
            TraceHelp.FinTrace("PreTest", "FieldTableOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "FieldTableOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Wraps lookup failures, most often an unknown table name, as
            ' PreTest_FieldTableOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune FieldTableOk de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_FieldTableOK_Error
            TraceHelp.FinTrace("PreTest", "FieldTableOK")
            Throw eTemp
        Finally
            ' Drops the list on every exit path.
            tField = Nothing
        End Try
    End Function

    ''' <summary>
    ''' isTableViewOk
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState défini suivant le test adéquat</returns>
    Friend Shared Function isTableViewOk(ByVal sNameTable As String, ByVal eStateView As Microsoft.Office.Interop.Access.AcCurrentView, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the table is not in the expected view.
        Dim messageBoxContentReturnedIsTableViewOk As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim t As Microsoft.Office.Interop.Access.AccessObject

        TraceHelp.DebutTrace("PreTest", "isTableViewOk")

        Try
            ' getObjectInCurrentDb returns Nothing for an unknown table, and reading CurrentView
            ' on Nothing raises NullReferenceException, which the generic catch turns into
            ' PreTest_isTableViewOk_Error rather than a dialog.
            t = ApplicationManager.getObjectInCurrentDb(sNameTable, Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' CurrentView must equal eStateView exactly. A different view returns
            ' ShowDialogAndWaitForManualAction with General_Message_E, so the user switches the
            ' view by hand instead of restarting.
            If t.CurrentView <> eStateView Then
                With messageBoxContentReturnedIsTableViewOk
                    .Message = resources.GetStringValue("General_Message_E").Replace("#1", sNameTable)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace("PreTest", "isTableViewOk", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContentReturnedIsTableViewOk)
            End If

            TraceHelp.FinTrace("PreTest", "isTableViewOk", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isTableViewOk")
            'relance de l'exception
            Throw
        Catch ex As System.Exception
            ' Failures reading the table or its view are wrapped as PreTest_isTableViewOk_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isTableViewOk de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isTableViewOk_Error
            TraceHelp.FinTrace("PreTest", "isTableViewOk")
            Throw eTemp
        End Try
    End Function


    ''' <summary>
    ''' IsValidPrimaryKey
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState défini suivant le test adéquat</returns>
    Friend Shared Function IsValidPrimaryKey(ByVal sNameTable As String, ByVal olistinit As MyListOfString, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the key fields differ from the expected list.
        Dim messageBoxContentReturnedPrimaryKey As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' Replaced by the list returned from getListOfPrimaryFields before it is compared.
        Dim Other As New MyListOfString
        Dim testTableDef As Microsoft.Office.Interop.Access.Dao.TableDef
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace("PreTest", "IsValidPrimaryKey")

        Try
            ' The TableDef lookup raises for an unknown table name, and that becomes
            ' PreTest_IsValidPrimaryKey_Error.
            Dim oDb As Microsoft.Office.Interop.Access.Dao.Database = ApplicationManager.Application.CurrentDb
            testTableDef = oDb.TableDefs(sNameTable)

            ' Tools.Common.getListOfPrimaryFields builds the list of primary key fields of the
            ' table; it is compared with olistinit through the one-argument Equals of
            ' MyListOfString, the overload that FieldTableOK does not use.
            Other = oCommon.getListOfPrimaryFields(testTableDef)
            ' Any difference returns ShowDialogAndStartAgain with General_Message_O naming the
            ' table.
            If Other.Equals(olistinit) = False Then
                With messageBoxContentReturnedPrimaryKey
                    .Message = resources.GetStringValue("General_Message_O").Replace("#1", sNameTable)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "IsValidPrimaryKey", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedPrimaryKey)
            End If

            TraceHelp.FinTrace("PreTest", "IsValidPrimaryKey", "OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsValidPrimaryKey")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune IsValidPrimaryKey de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_IsValidPrimaryKey_Error
            TraceHelp.FinTrace("PreTest", "IsValidPrimaryKey")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' countRecord
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState suivant le test adéquat</returns>
    Friend Shared Function CountRecord(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal sNameTable As String, ByVal iNumber As Integer) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the record count differs from iNumber.
        Dim messageBoxContentReturnedCountRecord As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "CountRecord")
        Dim t As Microsoft.Office.Interop.Access.Dao.TableDef

        Try
            Dim oDb As Microsoft.Office.Interop.Access.Dao.Database = ApplicationManager.Application.CurrentDb
            ' An unknown table name raises here and ends as PreTest_CountRecord_Error, logged
            ' through Trace.TraceError.
            t = oDb.TableDefs(sNameTable)
            ' RecordCount of the TableDef is converted with CInt and must equal iNumber exactly.
            ' For example, with iNumber 10 a table holding 10 records passes, while 9 or 11
            ' returns the restart dialog. General_Message_I takes no placeholder, so the message
            ' does not name the table.
            If CInt(t.RecordCount) <> iNumber Then
                With messageBoxContentReturnedCountRecord
                    .Message = resources.GetStringValue("General_Message_I")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "CountRecord", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedCountRecord)
            End If
            TraceHelp.FinTrace("PreTest", "CountRecord", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "CountRecord")
            'on relance l'exception
            Throw
        Catch ex As System.Exception
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune CountRecord de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_CountRecord_Error
            Trace.TraceError("Error : " + eTemp.ToString)
            TraceHelp.FinTrace("PreTest", "CountRecord")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' Reads the source of the named form through MyForm.GetControlSource and compares it with
    ''' InitSourceForm ignoring case. For example, an expected value of SELECT * FROM T passes
    ''' against select * from t. Any other difference returns ShowDialogAndStartAgain with
    ''' General_Message_M naming the form.
    ''' </summary>
    Friend Shared Function SourceFormOK(ByVal sNameForm As String, ByVal InitSourceForm As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContentReturnedSourceFormOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim myf As New MyForm
        Dim sSourceForm As String = ""

        TraceHelp.DebutTrace("PreTest", "SourceFormOK")

        Try
            ' The MyForm instance lives only for this call and is released in Finally.
            sSourceForm = myf.GetControlSource(sNameForm)
            If InitSourceForm.ToLower <> sSourceForm.ToLower Then
                With messageBoxContentReturnedSourceFormOK
                    .Message = resources.GetStringValue("General_Message_M").Replace("#1", sNameForm)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "SourceFormOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedSourceFormOK)
            End If
            TraceHelp.FinTrace("PreTest", "SourceFormOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "SourceFormOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Failures inside GetControlSource, such as an unknown form, end as
            ' PreTest_SourceFormOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceFormOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_SourceFormOK_Error
            TraceHelp.FinTrace("PreTest", "SourceFormOK")
            Throw eTemp
        Finally
            myf = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same test for a subform: the form name, subform name and expected source all go to the
    ''' three-argument GetControlSource, and the result is compared with InitSourceSubForm ignoring
    ''' case. The failure message names the subform rather than the main form.
    ''' </summary>
    Friend Shared Function SourceFormOK(ByVal sNameForm As String, ByVal sNameSubForm As String, ByVal InitSourceSubForm As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContentReturnedSourceFormOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim myf As New MyForm
        Dim sSourceForm As String = ""

        TraceHelp.DebutTrace("PreTest", "SourceFormOK")

        Try
            ' InitSourceSubForm is passed to GetControlSource as well as used in the comparison
            ' below.
            sSourceForm = myf.GetControlSource(sNameForm, sNameSubForm, InitSourceSubForm)
            If InitSourceSubForm.ToLower <> sSourceForm.ToLower Then
                With messageBoxContentReturnedSourceFormOK
                    .Message = resources.GetStringValue("General_Message_M").Replace("#1", sNameSubForm)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "SourceFormOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedSourceFormOK)
            End If
            TraceHelp.FinTrace("PreTest", "SourceFormOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "SourceFormOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Shares PreTest_SourceFormOK_Error with the one-form overload.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceFormOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_SourceFormOK_Error
            TraceHelp.FinTrace("PreTest", "SourceFormOK")
            Throw eTemp
        Finally
            myf = Nothing
        End Try
    End Function

    ''' <summary>
    ''' ControlFormOK
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState défini suivant le test adéquat</returns>
    Friend Shared Function ControlFormOK(ByVal sNameForm As String, ByVal tInitControlForm As List(Of String()), ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the control lists differ.
        Dim messageBoxContentReturnedControlFormOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim tSource As New List(Of String())
        Dim c As New Tools.Common
        Dim m As New MyForm

        TraceHelp.DebutTrace("PreTest", "ControlFormOK")

        Try
            ' MyForm.GetControlNameType returns the controls of the form as a list of string
            ' arrays, and Tools.Common.CompareList decides whether it matches the expected list. A
            ' mismatch returns ShowDialogAndStartAgain with General_Message_L naming the form.
            tSource = m.GetControlNameType(sNameForm)
            If c.CompareList(tInitControlForm, tSource) = False Then
                With messageBoxContentReturnedControlFormOK
                    .Message = resources.GetStringValue("General_Message_L").Replace("#1", sNameForm)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "ControlFormOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedControlFormOK)
            End If
            TraceHelp.FinTrace("PreTest", "ControlFormOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "ControlFormOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' An unknown form or a failure inside the helpers ends as PreTest_ControlFormOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune ControlFormOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_ControlFormOK_Error
            TraceHelp.FinTrace("PreTest", "ControlFormOK")
            Throw eTemp
        Finally
            tSource = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Subform version of the control test: the form, subform and subform source names go to the
    ''' three-argument GetControlNameType, and the result is compared with tInitControlSubForm. The
    ''' failure message names the subform.
    ''' </summary>
    Friend Shared Function ControlFormOK(ByVal sNameForm As String, ByVal sNameSubForm As String, ByVal sNameSourceSubForm As String, ByVal tInitControlSubForm As List(Of String()), ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContentReturnedControlFormOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim tSource As New List(Of String())
        Dim c As New Tools.Common
        Dim m As New MyForm

        TraceHelp.DebutTrace("PreTest", "ControlFormOK")

        Try
            tSource = m.GetControlNameType(sNameForm, sNameSubForm, sNameSourceSubForm)
            If c.CompareList(tInitControlSubForm, tSource) = False Then
                With messageBoxContentReturnedControlFormOK
                    .Message = resources.GetStringValue("General_Message_L").Replace("#1", sNameSubForm)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "ControlFormOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedControlFormOK)
            End If
            TraceHelp.FinTrace("PreTest", "ControlFormOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "ControlFormOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Shares PreTest_ControlFormOK_Error with the one-form overload.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune ControlFormOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_ControlFormOK_Error
            TraceHelp.FinTrace("PreTest", "ControlFormOK")
            Throw eTemp
        Finally
            tSource = Nothing
        End Try
    End Function

    ''' <summary>
    ''' isControlExist
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState suivant le test adéquat</returns>
    Friend Shared Function isControlExist(ByVal sNameForm As String, ByVal sNameControl As String, ByVal eTypeControl As Microsoft.Office.Interop.Access.AcControlType, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when no control matches both name and type.
        Dim messageBoxContentReturnedIsControlExist As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim f As Microsoft.Office.Interop.Access.Form = Nothing
        Dim oCommon As New Tools.Common
        Dim bExist As Boolean = False

        TraceHelp.DebutTrace("PreTest", "isControlExist")

        Try
            ' Forms.Item reaches only open forms, so a closed or unknown form raises here and
            ' becomes PreTest_isControlExist_Error rather than a dialog.
            f = ApplicationManager.Application.Forms.Item(sNameForm)
            ' Every control is visited with no early exit. bExist latches to True once a control
            ' matches sNameControl ignoring case and Tools.Common.getControlType equals
            ' eTypeControl. For example, a control named txtTotal that is a text box does not
            ' satisfy a request for that name as a label, so the result stays False and the
            ' restart dialog is returned.
            For i As Integer = 0 To f.Controls.Count - 1
                If f.Controls.Item(i).Name.ToLower = sNameControl.ToLower Then
                    If oCommon.getControlType(f.Controls.Item(i)) = eTypeControl Then
                        bExist = True
                    End If
                End If
            Next i
            If bExist = False Then
                With messageBoxContentReturnedIsControlExist
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isControlExist", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsControlExist)
            End If
            TraceHelp.FinTrace("PreTest", "isControlExist", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isControlExist")
            Throw
        Catch ex As System.Exception
            ' Failures reading the form, its controls or their types end as
            ' PreTest_isControlExist_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isControlExist de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isControlExist_Error
            TraceHelp.FinTrace("PreTest", "isControlExist")
            Throw eTemp
        Finally
            ' Both references are dropped on every exit path.
            oCommon = Nothing
            f = Nothing
        End Try
    End Function

    ''' <summary>
    ''' isSectionFormExist
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState suivant le test adéquat</returns>
    Friend Shared Function isSectionFormExist(ByVal sNameForm As String, ByVal iSection As Microsoft.Office.Interop.Access.AcSection, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the section lookup fails.
        Dim messageBoxContentReturnedIsSectionFormExist As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim s As Microsoft.Office.Interop.Access.Section = Nothing

        TraceHelp.DebutTrace("PreTest", "isSectionFormExist")

        Try
            Try
                ' The inner catch turns every failure of this lookup into the restart dialog,
                ' whether the form is not open, unknown, or has no such section. So this method
                ' throws only for failures outside this line.
                s = CType(ApplicationManager.Application.Forms.Item(sNameForm), Microsoft.Office.Interop.Access.Form).Section(iSection)
            Catch ex As Exception
                With messageBoxContentReturnedIsSectionFormExist
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isSectionFormExist", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsSectionFormExist)
            End Try
            TraceHelp.FinTrace("PreTest", "isSectionFormExist", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isSectionFormExist")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Reached only for failures outside the section lookup, which the inner catch already
            ' handles.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isSectionFormExist de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isSectionFormExist_Error
            TraceHelp.FinTrace("PreTest", "isSectionFormExist")
            Throw eTemp
        Finally
            s = Nothing
        End Try
    End Function

    ''' <summary>
    ''' SQLQueryOK : contrôle que la requête de type SQL a la syntaxe attendu
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState défini suivant le test adéquat</returns>
    Friend Shared Function SQLQueryOK(ByVal sNameQuery As String, ByVal sSQLQueryString As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the stored SQL differs from the expected text.
        Dim messageBoxContentReturnedSqlQueryOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim is_findstr As New MyListOfString

        TraceHelp.DebutTrace("PreTest", "SQLQueryOK")

        Try
            ' QueryDefs(sNameQuery).SQL must equal sSQLQueryString character for character, with
            ' case, spaces and line breaks all counting, since this is the only comparison here
            ' that does not lower-case both sides. An unknown query name raises and ends as
            ' PreTest_SQLQueryOK_Error.
            If ApplicationManager.Application.CurrentDb.QueryDefs(sNameQuery).SQL <> sSQLQueryString Then
                With messageBoxContentReturnedSqlQueryOK
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "SQLQueryOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedSqlQueryOK)
            End If
            TraceHelp.FinTrace("PreTest", "SQLQueryOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "SQLQueryOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Wraps failures reading the query, such as an unknown name, as
            ' PreTest_SQLQueryOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SQLQueryOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_SQLQueryOK_Error
            TraceHelp.FinTrace("PreTest", "SQLQueryOK")
            Throw eTemp
        Finally
            is_findstr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' hasQueryField
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState défini suivant le test adéquat</returns>
    Friend Shared Function hasQueryField(ByVal sNameQuery As String, ByVal sNameField As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the field is not found.
        Dim messageBoxContentReturnedHasQueryField As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim myq As New MyQuery

        TraceHelp.DebutTrace("PreTest", "hasQueryField")

        Try
            ' MyQuery.findField searches the QueryDef for sNameField; False returns
            ' ShowDialogAndStartAgain with General_Message_D. An unknown query name fails in the
            ' QueryDefs lookup and becomes PreTest_hasQueryField_Error.
            If myq.findField(ApplicationManager.Application.CurrentDb.QueryDefs(sNameQuery), sNameField) = False Then
                With messageBoxContentReturnedHasQueryField
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "hasQueryField", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedHasQueryField)
            End If
            TraceHelp.FinTrace("PreTest", "hasQueryField", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "hasQueryField")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune hasQueryField de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_hasQueryField_Error
            TraceHelp.FinTrace("PreTest", "hasQueryField")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' SourceQueryOK
    ''' </summary>
    ''' <param name="sNameQuery">la requête à tester</param>
    ''' <param name="sNameTable">la source attendue sur la requête</param>
    ''' <param name="resources">ressources de AU</param>
    ''' <returns>AssignedUnit.ReadyState suivant la condition initiale</returns>
    Friend Shared Function SourceQueryOK(ByVal sNameQuery As String, ByVal sNameTable As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the source tables do not match.
        Dim messageBoxContentReturnedSourceQueryOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim myq As New MyQuery

        TraceHelp.DebutTrace("PreTest", "sourceQueryOK")

        Try
            ' MyQuery.getTables lists the tables the QueryDef reads from.
            Dim t_Tables As List(Of String) = myq.getTables(ApplicationManager.Application.CurrentDb.QueryDefs(sNameQuery))
            ' The query must read from exactly one table, and that table must be sNameTable
            ' ignoring case. OrElse keeps t_Tables(0) from being read when the list is empty. For
            ' example, a list holding only Clients passes for sNameTable clients, while a list of
            ' two tables fails on the count alone.
            If t_Tables.Count <> 1 OrElse t_Tables(0).ToLower <> sNameTable.ToLower Then
                With messageBoxContentReturnedSourceQueryOK
                    .Message = resources.GetStringValue("General_Message_W").Replace("#1", sNameQuery)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "sourceQueryOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedSourceQueryOK)
            End If
            TraceHelp.FinTrace("PreTest", "sourceQueryOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "sourceQueryOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Failures in the QueryDefs lookup or in getTables end as PreTest_SourceQueryOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceQueryOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_SourceQueryOK_Error
            TraceHelp.FinTrace("PreTest", "sourceQueryOK")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' TypeQueryOK
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState suivant le test adéquat</returns>
    Friend Shared Function TypeQueryOK(ByVal sNameQuery As String, ByVal eQueryType As Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the query type differs.
        Dim messageBoxContentReturnedTypeQueryOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "TypeQueryOK")

        Try
            ' The DAO Type of the QueryDef must equal eQueryType. A mismatch returns
            ' ShowDialogAndWaitForManualAction with General_Message_V naming the query, so the
            ' user changes the type by hand instead of restarting.
            If ApplicationManager.Application.CurrentDb.QueryDefs(sNameQuery).Type <> eQueryType Then
                With messageBoxContentReturnedTypeQueryOK
                    .Message = resources.GetStringValue("General_Message_V").Replace("#1", sNameQuery)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "TypeQueryOK", "ShowDialogAndWaitForManualAction")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContentReturnedTypeQueryOK)
            End If
            TraceHelp.FinTrace("PreTest", "TypeQueryOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "TypeQueryOK")
            Throw
        Catch ex As System.Exception
            ' An unknown query name ends here as PreTest_TypeQueryOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune TypeQueryOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_TypeQueryOK_Error
            TraceHelp.FinTrace("PreTest", "TypeQueryOK")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' isQueryViewOK
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState defini selon le test adéquat</returns>
    Friend Shared Function isQueryViewOk(ByVal sNameQuery As String, ByVal eStateView As Microsoft.Office.Interop.Access.AcCurrentView, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the query is not in the expected view.
        Dim messageBoxContentReturnedIsQueryViewOk As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim q As Microsoft.Office.Interop.Access.AccessObject

        TraceHelp.DebutTrace("PreTest", "isQueryViewOk")

        Try
            ' getObjectInCurrentDb returns Nothing for an unknown query, and reading CurrentView
            ' on Nothing then raises, which the generic catch numbers PreTest_isQueryViewOk_Error.
            q = ApplicationManager.getObjectInCurrentDb(sNameQuery, Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            ' CurrentView must equal eStateView exactly; otherwise the user is asked to switch the
            ' view with General_Message_X and the caller waits for that manual action.
            If q.CurrentView <> eStateView Then
                With messageBoxContentReturnedIsQueryViewOk
                    .Message = resources.GetStringValue("General_Message_X").Replace("#1", sNameQuery)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace("PreTest", "isQueryViewOk", "ShowDialogAndWaitForManualAction")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContentReturnedIsQueryViewOk)
            End If

            TraceHelp.FinTrace("PreTest", "isQueryViewOk", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isQueryViewOk")
            Throw
        Catch ex As System.Exception
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isQueryViewOk de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isQueryViewOk_Error
            TraceHelp.FinTrace("PreTest", "isQueryViewOk")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' isPivotTableQueryOk620 : contrôle les attendus 
    ''' </summary>
    Friend Shared Function isPivotTableQueryOk620(ByVal sNameQuery As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled on any of the failing levels below, all of which use General_Message_D.
        Dim messageBoxContentReturnedIsPivotTableQueryOk620 As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' MyPivotTable is built with no arguments and supplies the axis counts and field names
        ' read below.
        Dim mypivot As New MyPivotTable

        TraceHelp.DebutTrace("PreTest", "isPivotTableQueryOk620")

        Try
            ' Or evaluates all four counts, and each axis must hold exactly one field. For
            ' example, counts of 1, 1, 2 and 1 for column, row, data and filter fail here before
            ' any name is read.
            If mypivot.countColumnAxisFields <> 1 Or _
                mypivot.countRowAxisFields <> 1 Or _
                mypivot.countDataAxisFields <> 1 Or _
                mypivot.countFilterAxisFields <> 1 Then
                With messageBoxContentReturnedIsPivotTableQueryOk620
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk620", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk620)
            Else
                ' Reading index 0 of each axis is safe only because the counts above are each 1.
                ' Each field name is compared ignoring case with its resource value: row with
                ' var_fieldDesign_Name, column with var_fieldDateCom_Name, data with
                ' var_fieldPrix_Name and filter with var_fieldVendeur_Name. Any one mismatch
                ' fails.
                If mypivot.rowAxisName(0).ToLower <> resources.GetStringValue("var_fieldDesign_Name").ToLower Or _
                    mypivot.columnAxisName(0).ToLower <> resources.GetStringValue("var_fieldDateCom_Name").ToLower OrElse _
                    mypivot.dataAxisName(0).ToLower <> resources.GetStringValue("var_fieldPrix_Name").ToLower OrElse _
                    mypivot.filterAxisName(0).ToLower <> resources.GetStringValue("var_fieldVendeur_Name").ToLower Then
                    With messageBoxContentReturnedIsPivotTableQueryOk620
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk620", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk620)
                Else
                    ' Reached only when every axis holds exactly the expected field.
                    TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk620", "Ok")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk620")
            ' on relance l'exception
            Throw
        Catch ex As System.Exception
            ' Failures inside MyPivotTable or the resource lookups end as
            ' PreTest_isPivotTableQueryOk620_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isPivotTableQueryOk620 de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isPivotTableQueryOk620_Error
            TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk620")
            Throw eTemp
        Finally
            mypivot = Nothing
        End Try
    End Function

    ''' <summary>
    ''' isPivotTableQueryOk621
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState suivant le test adéquat</returns>
    Friend Shared Function isPivotTableQueryOk621(ByVal sNameQuery As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled on any of the three failing levels below.
        Dim messageBoxContentReturnedIsPivotTableQueryOk621 As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim mypivot As New MyPivotTable

        TraceHelp.DebutTrace("PreTest", "isPivotTableQueryOk621")

        Try
            ' Same four-axis count test as isPivotTableQueryOk620: each axis must hold exactly one
            ' field.
            If mypivot.countColumnAxisFields <> 1 Or _
                mypivot.countRowAxisFields <> 1 Or _
                mypivot.countDataAxisFields <> 1 Or _
                mypivot.countFilterAxisFields <> 1 Then
                With messageBoxContentReturnedIsPivotTableQueryOk621
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk621", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk621)
            Else
                ' Same name test as isPivotTableQueryOk620, reading index 0 of each axis, which is
                ' safe after the count test.
                If mypivot.rowAxisName(0).ToLower <> resources.GetStringValue("var_fieldDesign_Name").ToLower Or _
                    mypivot.columnAxisName(0).ToLower <> resources.GetStringValue("var_fieldDateCom_Name").ToLower OrElse _
                    mypivot.dataAxisName(0).ToLower <> resources.GetStringValue("var_fieldPrix_Name").ToLower OrElse _
                    mypivot.filterAxisName(0).ToLower <> resources.GetStringValue("var_fieldVendeur_Name").ToLower Then
                    With messageBoxContentReturnedIsPivotTableQueryOk621
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk621", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk621)
                Else
                    ' On top of the checks shared with isPivotTableQueryOk620, the single column
                    ' field must be grouped by weeks; any other grouping returns the restart
                    ' dialog.
                    If mypivot.groupByColumnAxis(0) <> MyPivotTable.eGroupBy.groupBy_Weeks Then
                        With messageBoxContentReturnedIsPivotTableQueryOk621
                            .Message = resources.GetStringValue("General_Message_D")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk621", "ShowDialogAndStartAgain")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk621)
                    Else
                        TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk621", "Ok")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk621")
            ' on relance l'exception
            Throw
        Catch ex As System.Exception
            ' Failures inside MyPivotTable end as PreTest_isPivotTableQueryOk621_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isPivotTableQueryOk621 de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isPivotTableQueryOk621_Error
            TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk621")
            Throw eTemp
        Finally
            mypivot = Nothing
        End Try
    End Function

    ''' <summary>
    ''' isPivotTableQueryOk622
    ''' </summary>
    Friend Shared Function isPivotTableQueryOk622(ByVal sNameQuery As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled on any of the four failing levels below.
        Dim messageBoxContentReturnedIsPivotTableQueryOk622 As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "isPivotTableQueryOk622")

        Try
            ' The pivot is only examined when the query is shown as a pivot chart or a pivot
            ' table; in any other view the method falls through to Ok with no checks. The query is
            ' looked up through CurrentData.AllQueries, so an unknown name raises and ends as
            ' PreTest_isPivotTableQueryOk622_Error.
            If ApplicationManager.Application.CurrentData.AllQueries.Item(sNameQuery).CurrentView = Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotChart Or _
                ApplicationManager.Application.CurrentData.AllQueries.Item(sNameQuery).CurrentView = Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotTable Then
                Dim mypivot As New MyPivotTable
                ' Unlike the two other pivot checks, the row axis is not counted: only column,
                ' data and filter must each hold exactly one field.
                If mypivot.countColumnAxisFields <> 1 Or mypivot.countDataAxisFields <> 1 Or mypivot.countFilterAxisFields <> 1 Then
                    With messageBoxContentReturnedIsPivotTableQueryOk622
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk622", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk622)
                Else
                    ' The row name is likewise skipped; column, data and filter field names are
                    ' compared ignoring case with their resource values.
                    If mypivot.columnAxisName(0).ToLower <> resources.GetStringValue("var_fieldDateCom_Name").ToLower OrElse _
                        mypivot.dataAxisName(0).ToLower <> resources.GetStringValue("var_fieldPrix_Name").ToLower OrElse _
                        mypivot.filterAxisName(0).ToLower <> resources.GetStringValue("var_fieldVendeur_Name").ToLower Then
                        With messageBoxContentReturnedIsPivotTableQueryOk622
                            .Message = resources.GetStringValue("General_Message_D")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk622", "ShowDialogAndStartAgain")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk622)
                    Else
                        ' The single column field must be grouped by weeks, as in
                        ' isPivotTableQueryOk621.
                        If mypivot.groupByColumnAxis(0) <> MyPivotTable.eGroupBy.groupBy_Weeks Then
                            With messageBoxContentReturnedIsPivotTableQueryOk622
                                .Message = resources.GetStringValue("General_Message_D")
                                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                                .Buttons = MessageBoxButtons.OK
                                .Icon = MessageBoxIcon.Exclamation
                            End With

                            TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk622", "ShowDialogAndStartAgain")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk622)
                        Else
                            ' Last level: the total of the data field must use the Sum function
                            ' and its caption must equal var_totalPivotTable_Name ignoring case.
                            ' Or evaluates both sides, so the caption is read even when the
                            ' function already differs.
                            If mypivot.dataTotalFunction(0) <> MyPivotTable.eFunction.function_Sum Or mypivot.dataTotalCaption(0).ToLower <> resources.GetStringValue("var_totalPivotTable_Name").ToLower Then
                                With messageBoxContentReturnedIsPivotTableQueryOk622
                                    .Message = resources.GetStringValue("General_Message_D")
                                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                                    .Buttons = MessageBoxButtons.OK
                                    .Icon = MessageBoxIcon.Exclamation
                                End With

                                TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk622", "ShowDialogAndStartAgain")
                                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsPivotTableQueryOk622)
                            End If
                        End If
                    End If
                End If
            End If
            ' Reached when the query is not in a pivot view or when all four levels passed.
            TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk622", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk622")
            ' on relance l'exception
            Throw
        Catch ex As System.Exception
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isPivotTableQueryOk622 de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isPivotTableQueryOk622_Error
            TraceHelp.FinTrace("PreTest", "isPivotTableQueryOk622")
            Throw eTemp
        End Try
    End Function

    Friend Shared Function SourceReportOK(ByVal sNameReport As String, ByVal sSourceReport As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the source of an open report differs.
        Dim messageBoxContentReturnedSourceReportOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "SourceReportOK")

        Try
            ' The source is compared only while the report is open, since acSysCmdGetObjectState
            ' returns 0 for a closed report and the Reports collection holds only open reports. A
            ' closed report therefore passes without any comparison.
            If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, Microsoft.Office.Interop.Access.AcObjectType.acReport, sNameReport)) <> 0 Then
                ' RecordSource is compared with sSourceReport ignoring case; a mismatch returns
                ' ShowDialogAndStartAgain with General_Message_P naming the report.
                If ApplicationManager.Application.Reports.Item(sNameReport).RecordSource.ToLower <> sSourceReport.ToLower Then
                    With messageBoxContentReturnedSourceReportOK
                        .Message = resources.GetStringValue("General_Message_P").Replace("#1", sNameReport)
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "SourceReportOK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedSourceReportOK)
                End If
            End If

            TraceHelp.FinTrace("PreTest", "SourceReportOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "SourceReportOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Failures in SysCmd or in reading RecordSource end as PreTest_SourceReportOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceReportOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_SourceReportOK_Error
            TraceHelp.FinTrace("PreTest", "SourceReportOK")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' isLabelReportOK : vérifie que les deux étiquettes sont soient vide,ou alors qu'elles ne sont pas identiques.
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState suivant l'évalulation des deux noms d'état</returns>
    Friend Shared Function isLabelReportOK(ByVal sName1Report As String, ByVal sName2Report As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when both differently named reports exist.
        Dim messageBoxContentReturnedIsLabelReportOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "isLabelReportOK")

        Try
            ' Names equal ignoring case pass straight away. Different names fail only when both
            ' reports are found by getObjectInCurrentDb. For example, RptA and RptB both present
            ' return the restart dialog, while RptA with a missing RptC passes.
            If sName1Report.ToLower <> sName2Report.ToLower Then
                ' Declared without a type, so both hold Object.
                Dim r1, r2
                r1 = ApplicationManager.getObjectInCurrentDb(sName1Report, Microsoft.Office.Interop.Access.AcObjectType.acReport)
                r2 = ApplicationManager.getObjectInCurrentDb(sName2Report, Microsoft.Office.Interop.Access.AcObjectType.acReport)
                ' And evaluates both Nothing tests; the result is the same as with AndAlso because
                ' both lookups have already run.
                If Not (r1 Is Nothing) And Not (r2 Is Nothing) Then
                    With messageBoxContentReturnedIsLabelReportOK
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace("PreTest", "isLabelReportOK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsLabelReportOK)
                End If
            End If
            TraceHelp.FinTrace("PreTest", "isLabelReportOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isLabelReportOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Failures in the lookups end as PreTest_isLabelReportOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isLabelReportOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isLabelReportOK_Error
            TraceHelp.FinTrace("PreTest", "isLabelReportOK")
            Throw eTemp
        End Try
    End Function


    ''' <summary>
    ''' Reads nothing from Access: the caller supplies the section count and the method only
    ''' compares it with 7. A count below 7 returns ShowDialogAndStartAgain with General_Message_D,
    ''' and 7 or more passes. For example, 6 fails and 7 or 9 pass.
    ''' </summary>
    Friend Shared Function countSectionsReportOK(ByVal lCountSections As Integer, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContentReturnedCountSectionsReportOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace("PreTest", "countSectionsReportOK")

        Try
            If lCountSections < 7 Then
                With messageBoxContentReturnedCountSectionsReportOK
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "countSectionsReportOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedCountSectionsReportOK)
            End If

            TraceHelp.FinTrace("PreTest", "countSectionsReportOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "countSectionsReportOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Only failures in the resource lookups can reach this catch.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune countSectionsReportOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_countSectionsReportOK_Error
            TraceHelp.FinTrace("PreTest", "countSectionsReportOK")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' countSectionsReportOK
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState suivant le test adéquat</returns>
    Friend Shared Function countSectionsReportOK(ByVal sNameReport As String, ByVal iInitCountSections As Integer, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when the counted sections differ from iInitCountSections.
        Dim messageBoxContentReturnedCountSectionsReportOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' Counts the section indexes that resolve on the report.
        Dim iCountSections As Integer = 0

        TraceHelp.DebutTrace("PreTest", "countSectionsReportOK")

        Try
            ' Tries indexes 0 through 8, nine in all, and counts each one that resolves; the inner
            ' catch swallows every failure, so a missing section is simply not counted. A report
            ' that is not open makes every attempt fail and yields 0 rather than an exception. For
            ' example, if indexes 0 to 4 resolve and 5 to 8 raise, the count is 5.
            For i As Integer = 0 To 8
                Dim s As Microsoft.Office.Interop.Access.Section
                Try
                    ' The report is looked up again on each pass, so every index depends on the
                    ' report still being open.
                    s = CType(ApplicationManager.Application.Reports.Item(sNameReport), Microsoft.Office.Interop.Access.Report).Section(i)
                    iCountSections += 1
                Catch ex As System.Exception

                End Try
            Next i
            ' The count must equal iInitCountSections exactly. With 5 sections found, an expected
            ' 5 passes and an expected 7 returns the restart dialog.
            If iCountSections <> iInitCountSections Then
                With messageBoxContentReturnedCountSectionsReportOK
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "countSectionsReportOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedCountSectionsReportOK)
            End If

            TraceHelp.FinTrace("PreTest", "countSectionsReportOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "countSectionsReportOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' The inner catch absorbs the section lookups, so only failures after the loop reach
            ' this handler.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune countSectionsReportOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_countSectionsReportOK_Error
            TraceHelp.FinTrace("PreTest", "countSectionsReportOK")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' Checks that a section exists on a report by fetching it; any failure of the fetch returns
    ''' the restart dialog with General_Message_D instead of an exception.
    ''' </summary>
    Friend Shared Function isSectionReportExist(ByVal sNameReport As String, ByVal iSection As Microsoft.Office.Interop.Access.AcSection, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContentReturnedIsSectionReportExist As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim s As Microsoft.Office.Interop.Access.Section = Nothing

        TraceHelp.DebutTrace("PreTest", "isSectionReportExist")
        Try
            Try
                ' The Reports collection holds only open reports, so a closed report also fails
                ' here and is reported as a missing section.
                s = CType(ApplicationManager.Application.Reports.Item(sNameReport), Microsoft.Office.Interop.Access.Report).Section(iSection)
            Catch ex As Exception
                With messageBoxContentReturnedIsSectionReportExist
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isSectionReportExist", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsSectionReportExist)
            End Try
            TraceHelp.FinTrace("PreTest", "isSectionReportExist", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isSectionReportExist")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Reached only for failures outside the section lookup, which the inner catch already
            ' turns into a dialog.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isSectionReportExist de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isSectionReportExist_Error
            TraceHelp.FinTrace("PreTest", "isSectionReportExist")
            Throw eTemp
        Finally
            s = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Report version of isControlExist: it searches the controls of one section of an open report
    ''' for a control with the given name, ignoring case, and the given control type.
    ''' </summary>
    Friend Shared Function isControlExist(ByVal sNameReport As String, ByVal iSection As Microsoft.Office.Interop.Access.AcSection, ByVal sNameControl As String, ByVal eTypeControl As Microsoft.Office.Interop.Access.AcControlType, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContentReturnedIsControlExist As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim s As Microsoft.Office.Interop.Access.Section = Nothing
        Dim oCommon As New Tools.Common
        Dim bExist As Boolean = False

        TraceHelp.DebutTrace("PreTest", "isControlExist")

        Try
            ' This lookup is not guarded by an inner Try, so a closed report or a missing section
            ' raises and becomes PreTest_isControlExist_Error instead of a dialog, unlike
            ' isSectionReportExist.
            s = CType(ApplicationManager.Application.Reports.Item(sNameReport), Microsoft.Office.Interop.Access.Report).Section(iSection)
            ' Every control of the section is visited with no early exit; bExist latches to True
            ' once one matches both name and getControlType.
            For i As Integer = 0 To s.Controls.Count - 1
                If s.Controls.Item(i).Name.ToLower = sNameControl.ToLower Then
                    If oCommon.getControlType(s.Controls.Item(i)) = eTypeControl Then
                        bExist = True
                    End If
                End If
            Next i
            If bExist = False Then
                With messageBoxContentReturnedIsControlExist
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "isControlExist", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedIsControlExist)
            End If

            TraceHelp.FinTrace("PreTest", "isControlExist", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isControlExist")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Shares PreTest_isControlExist_Error with the form overload.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isControlExist de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_isControlExist_Error
            TraceHelp.FinTrace("PreTest", "isControlExist")
            Throw eTemp
        Finally
            ' Both references are dropped on every exit path.
            oCommon = Nothing
            s = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks the caption of a label in a section of an open report against sText. A closed report,
    ''' a missing section or a missing control raises and ends as PreTest_TextLabelOK_Error instead
    ''' of a dialog.
    ''' </summary>
    Friend Shared Function TextLabelOK(ByVal sNameReport As String, ByVal iSection As Integer, ByVal sNameLabel As String, ByVal sText As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContentReturnedTextLabelOK As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim s As Microsoft.Office.Interop.Access.Section = Nothing
        Dim l As Microsoft.Office.Interop.Access.Label = Nothing

        TraceHelp.DebutTrace("PreTest", "TextLabelOK")
        Try
            ' iSection is a plain Integer here, while the other section checks take an AcSection
            ' value.
            s = CType(ApplicationManager.Application.Reports.Item(sNameReport), Microsoft.Office.Interop.Access.Report).Section(iSection)
            ' The control found under sNameLabel is assigned to a Label variable, so a control of
            ' another type fails the conversion and is wrapped like any other error.
            l = s.Controls(sNameLabel)

            ' The caption is lower-cased and trimmed, while sText is only lower-cased. For
            ' example, a caption of "  Total " passes against total, but an sText with its own
            ' leading or trailing spaces never matches a trimmed caption.
            If l.Caption.ToLower.Trim <> sText.ToLower Then
                With messageBoxContentReturnedTextLabelOK
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("PreTest", "TextLabelOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContentReturnedTextLabelOK)
            End If

            TraceHelp.FinTrace("PreTest", "TextLabelOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "TextLabelOK")
            ' On relance l'exception
            Throw
        Catch ex As System.Exception
            ' Wraps failures in the report, section or label lookup as PreTest_TextLabelOK_Error.
            Dim eTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune TextLabelOK de pré-test d'une AU", ex)
            eTemp.ErrorNumber = enuExceptionNumber.PreTest_TextLabelOK_Error
            TraceHelp.FinTrace("PreTest", "TextLabelOK")
            Throw eTemp
        End Try
    End Function

    ''' <summary>
    ''' getActiveObject : renvoi la feuille de données active de l'application Access, qu'importe l'objet
    ''' </summary>
    ''' <returns>nothing si pas de feuille de données ouverte
    ''' , sinon la feuille de données active ou nothing en cas d'erreur</returns>
    Private Shared Function getActiveObject() As Microsoft.Office.Interop.Access.Form

        ' Used by IsInEditMode to find the object whose unsaved edits are tested.
        TraceHelp.DebutTrace("PreTest", "getActiveObject")
        Try
            ' The object type that has focus selects which screen property to read: the active
            ' datasheet for a table and the active form for a form. Queries, reports and every
            ' other type return Nothing, so IsInEditMode treats them as having no pending edit.
            Select Case ApplicationManager.Application.CurrentObjectType
                Case Microsoft.Office.Interop.Access.AcObjectType.acTable
                    TraceHelp.FinTrace("PreTest", "getActiveObject")
                    Return ApplicationManager.Application.Screen.ActiveDatasheet
                Case Microsoft.Office.Interop.Access.AcObjectType.acForm
                    TraceHelp.FinTrace("PreTest", "getActiveObject")
                    Return ApplicationManager.Application.Screen.ActiveForm
                Case Else
                    TraceHelp.FinTrace("PreTest", "getActiveObject")
                    Return Nothing
            End Select
        Catch ex As Exception
            TraceHelp.FinTrace("PreTest", "getActiveObject")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the Primary flag of a DAO index, a shape that fits use as a predicate when searching
    ''' a table's indexes for its primary key.
    ''' </summary>
    Private Shared Function findPrimaryIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        Return index.Primary
    End Function
End Class
End Namespace
