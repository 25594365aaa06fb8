' Holds shared helpers for the test cycle of an Access assigned unit. Test encodes non-ASCII text
' as HTML numeric references and builds list messages from items separated by '*'. TestComplete
' provides the closing steps: CommonTasks checks whether Access can be acted on, and
' RestoreParamUser puts saved registry settings back. CloseWorkingFile closes the open database
' and waits for its lock file to disappear, and finalTasks deletes the database copy from the
' personal folder with retries. Every Friend method of TestComplete rethrows a
' WindowsApplicationException as it is and wraps any other exception in one carrying that method's
' own ErrorNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Namespace My.Component
    ''' <summary>
    ''' Has only shared members; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class Test

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Characters whose Asc value is above 127 become &amp;#n;, where n is the UTF-16 code; all
        ''' others are copied. Under a Western code page, "café" gives "caf&amp;#233;".
        ''' </summary>
        Friend Shared Function HtmlEncode(ByVal text As String) As String

            Dim sb As New System.Text.StringBuilder

            TraceHelp.DebutTrace("Test", "HtmlEncode")

            ' text must not be Nothing, since For Each over a null string throws
            ' NullReferenceException.
            For Each ch As Char In text
                If Asc(ch) > 127 Then
                    sb.Append(String.Format("&#{0};", Convert.ToInt32(ch)))
                Else
                    sb.Append(ch)
                End If
            Next

            TraceHelp.FinTrace("Test", "HtmlEncode")
            Return sb.ToString()
        End Function

        'Format le message d'erreur de la méthode WindowsApplicationException
        Friend Shared Function CreateMESItems(ByVal Message As String, ByVal List As String) As String
            Dim sMES As String = ""
            TraceHelp.DebutTrace("Test", "CreateMESItems")
            ' Items are split on '*', rejoined with ", " and placed at {0} in Message. For
            ' example, Message "Missing: {0}" with List "a*b" gives "Missing: a, b". An empty List
            ' yields one empty item, so {0} becomes empty.
            Dim arrItems As String() = List.Split(New Char() {"*"c})
            Dim i As Integer

            For i = 0 To arrItems.Length - 1
                If i = 0 Then
                    sMES += arrItems(i)
                Else
                    sMES += ", " + arrItems(i)
                End If
            Next
            TraceHelp.FinTrace("Test", "CreateMESItems")
            ' String.Format throws FormatException if Message holds braces that do not form a
            ' valid placeholder.
            Return String.Format(Message, sMES)
        End Function

    End Class

    Friend NotInheritable Class TestComplete

        ''' <summary>
        ''' Error numbers placed in WindowsApplicationException.ErrorNumber, one per method, so a
        ''' logged failure identifies the step that raised it.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            TestComplete_RestoreParamUser_Error = 2247558
            TestComplete_CloseWorkingFile_Error = 2247559
            TestComplete_CloseNewFiles_Error = 2247560
            TestComplete_CloseOtherFiles_Error = 2247561
            TestComplete_CloseFileName_Error = 2247562
            TestComplete_CommonTasks_Error = 2247563
            TestComplete_finalTasks_Error = 2247052
        End Enum

        ''' <summary>
        ''' Does nothing when userParameters is Nothing. Otherwise the tooltip setting is written
        ''' back only if ShowToolTips is set, the toolbar key opens for writing and ScreenTipScheme
        ''' already exists there, so the value is never created. The Trust Center key is restored in
        ''' either case.
        ''' </summary>
        Friend Shared Sub RestoreParamUser(ByVal resources As AssignedUnit.ResourceManager, ByVal userParameters As UserParameters)
            Dim common As New Tools.Common
            Dim currentUser As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace("TestComplete", "RestoreParamUser")

            Try
                If Not userParameters Is Nothing Then

                    If Not userParameters.ShowToolTips Is Nothing Then
                        'ToolBox
                        currentUser = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_CommonToolbars"), True)
                        ' The key was opened with write access (True) so SetValue can update it;
                        ' it is closed as soon as the value is handled.
                        If Not currentUser Is Nothing Then
                            If Not currentUser.GetValue("ScreenTipScheme") Is Nothing Then
                                currentUser.SetValue("ScreenTipScheme", userParameters.ShowToolTips, Microsoft.Win32.RegistryValueKind.DWord)
                            End If
                            currentUser.Close()
                        End If
                    End If

                    'restauration de la clé de registre TrustCenter
                    common.restoreTrustCenterRegKey(userParameters.regTrustedBar_Value, resources)
                End If

            Catch ex As WindowsApplicationException
                ' A WindowsApplicationException already carries its number, so it is rethrown
                ' unchanged after the trace is closed.
                TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw
            Catch ex As Exception
                Dim expt As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                expt.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamUser_Error
                Trace.TraceError("Error : " & expt.ToString)
                TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw expt
            End Try
            TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
        End Sub

        ''' <summary>
        ''' Returns True whenever no exception escapes, including when workspace 0 holds no
        ''' database, because Exit Try jumps straight to the end. With a current database, every
        ''' open object is closed without saving, the database is closed, and the method waits for
        ''' the lock file to go. Without one, ApplicationManager is disposed.
        ''' </summary>
        Friend Shared Function CloseWorkingFile(ByVal resources As ResourceManager, Optional ByVal sPathWorkingFile As String = "") As Boolean
            TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")
            Try
                If Not ApplicationManager.Application.CurrentDb Is Nothing Then
                    If ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Count = 0 Then
                        Exit Try
                    End If
                    ' Closes the current object until SysCmd reports nothing open. UserControl is
                    ' set to False around each close and set back to True afterwards.
                    While isCurrentObjectOpened()
                        If ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acDataAccessPage Then
                            ApplicationManager.Application.UserControl = False
                            ' acDefault with no object name closes the active object, and acSaveNo
                            ' discards unsaved changes.
                            ApplicationManager.Application.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acDefault, , Microsoft.Office.Interop.Access.AcCloseSave.acSaveNo)
                            ApplicationManager.Application.UserControl = True
                        End If
                    End While
                    ' UserControl is cleared again only for the duration of CloseCurrentDatabase.
                    ApplicationManager.Application.UserControl = False
                    ApplicationManager.Application.CloseCurrentDatabase()
                    ApplicationManager.Application.UserControl = True
                    ' Two collect-and-finalize rounds let released COM wrappers be finalized
                    ' before the lock file is checked.
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    'Attente que le fichier soit fermé
                    Dim Existe As Boolean = False
                    If sPathWorkingFile <> "" Then
                    For i As Integer = 0 To 200
                        ' The lock file path replaces ".accdb" with ".laccdb", so base.accdb gives
                        ' base.laccdb. There are up to 201 checks, and each failed one adds two
                        ' more GC rounds and a 10 ms sleep, so a lock that never goes costs at
                        ' least about 2 seconds. Existe becomes True only when the lock file is
                        ' gone.
                        Dim oFIleLaccdb As New IO.FileInfo(sPathWorkingFile.Replace(".accdb", ".laccdb"))
                        If Not oFIleLaccdb.Exists Then
                            Existe = True
                            Exit For
                        Else
                            System.GC.Collect()
                            System.GC.WaitForPendingFinalizers()
                            System.GC.Collect()
                            System.GC.WaitForPendingFinalizers()
                            System.Threading.Thread.Sleep(10)
                        End If
                    Next
                    End If
                    ' If the lock file is still there after every check, or no path was given, the
                    ' whole application is disposed instead.
                    If Not Existe AndAlso Not ApplicationManager.Application Is Nothing Then
                        ApplicationManager.Dispose()
                    End If
                Else
                    ' With no current database, the Access application is disposed outright.
                    If Not ApplicationManager.Application Is Nothing Then
                        ApplicationManager.Dispose()
                    End If
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw
            Catch ex As Exception
                Dim expt As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
                expt.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
                Trace.TraceError("Error : " & expt.ToString)
                TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                Throw expt
            Finally
            End Try
            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
            Return True
        End Function

        'Fermeture des nouveaux fichiers
        Friend Shared Sub CloseNewFiles()
            TraceHelp.DebutTrace("TestComplete", "CloseNewFiles")
            Try

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                Throw
            Catch ex As Exception
                Dim expt As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail", ex)
                expt.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles_Error
                Trace.TraceError("Error : " & expt.ToString)
                TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                Throw expt
            Finally
            End Try
            TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
        End Sub

        'Fermeture des autres fichiers lié à l'AU  présents dans le répertoire personnel de l'utilisateur : personnalsation, palette ...
        Friend Shared Function CloseOtherFiles(ByVal resources As ResourceManager) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Dim msgB As New MessageBoxContent
            TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")
            Try
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "OK")
                ' Returns an Ok ReadyState on every call.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw
            Catch ex As Exception
                Dim expt As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                expt.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error
                Trace.TraceError("Error : " & expt.ToString)
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw expt
            Finally
            End Try
        End Function

        Friend Shared Sub CloseFileName(ByVal sFileName As String)
            TraceHelp.DebutTrace("TestComplete", "CloseFileName")
            Try

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseFileName")
                Throw
            Catch ex As Exception
                Dim expt As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail", ex)
                expt.ErrorNumber = enuExceptionNumber.TestComplete_CloseFileName_Error
                Trace.TraceError("Error : " & expt.ToString)
                TraceHelp.FinTrace("TestComplete", "CloseFileName")
                Throw expt
            Finally
            End Try
            TraceHelp.FinTrace("TestComplete", "CloseFileName")
        End Sub

        Friend Shared Function CommonTasks(ByVal resources As ResourceManager) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = Nothing
            TraceHelp.DebutTrace("TestComplete", "CommonTasks")
            Try

                ' Maps the ApplicationManager state to a ReadyState. Ok leaves the Select and
                ' returns Ok. IsBusy returns ShowDialogAndWaitForManualAction with an OK box and
                ' exclamation icon built from General_Message_AL and MessageBox_Title_Warning.
                ' NotVisible closes the application and returns None, and any other state returns
                ' None.
                Select Case My.Component.ApplicationManager.IsApplicationAlive
                    Case ApplicationManager.EnuApplicationSate.Ok
                        'rien
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        oMsgBox = New MessageBoxContent With {
                        .Message = resources.GetStringValue("General_Message_AL"),
                        .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK,
                        .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                        }
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsgBox)
                    Case ApplicationManager.EnuApplicationSate.NotVisible
                        My.Component.ApplicationManager.CloseApplication()
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None)
                    Case Else
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None)
                End Select
                TraceHelp.FinTrace("TestComplete", "CommonTasks", "OK")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim expt As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                expt.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                Trace.TraceError("Error : " & expt.ToString)
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw expt
            End Try
        End Function

        ''' <summary>
        ''' Does nothing when sNameDatabase is empty. Otherwise the file of that name in the
        ''' personal folder is deleted with up to 100 attempts 50 ms apart, about 5 seconds at most.
        ''' Ok is returned even if every attempt fails.
        ''' </summary>
        Friend Shared Function finalTasks(ByVal paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths, ByVal resources As AssignedUnit.ResourceManager, Optional ByVal sNameDatabase As String = "") As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Dim oMsgBox As MessageBoxContent = Nothing
            TraceHelp.DebutTrace("TestComplete", "finalTasks")
            Try
                If sNameDatabase <> "" Then
                    For iBcl As Integer = 1 To 100
                        If DeleteFile(IO.Path.Combine(paths.FullPersonalPath(resources), sNameDatabase)) Then
                            Exit For
                        End If
                        Threading.Thread.Sleep(50)
                    Next

                End If
                TraceHelp.FinTrace("TestComplete", "finalTasks", "OK")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "finalTasks")
                Throw
            Catch ex As Exception
                Dim expt As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode finalTasks du TestComplete d'une AU", ex)
                expt.ErrorNumber = enuExceptionNumber.TestComplete_finalTasks_Error
                Trace.TraceError("Error : " & expt.ToString)
                TraceHelp.FinTrace("TestComplete", "finalTasks")
                Throw expt
            End Try
        End Function

        ''' <summary>
        ''' Empties the folder through FileSystem.EmptyTheFolder and reports success as True; any
        ''' exception is logged as a warning and gives False.
        ''' </summary>
        Private Shared Function DeleteComplete(ByVal sPathFile As String) As Boolean
            TraceHelp.DebutTrace("TestComplete", "DeleteComplete")
            Try
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(sPathFile)
            Catch ex As Exception
                Trace.TraceWarning("Error EmptyTheFolder")
                TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
                Return False
            End Try
            TraceHelp.FinTrace("TestComplete", "DeleteComplete", "True")
            Return True
        End Function

        ''' <summary>
        ''' True when the file is deleted or was already absent. False when File.Exists or
        ''' File.Delete throws, for example while the file is still locked, which lets finalTasks
        ''' retry.
        ''' </summary>
        Private Shared Function DeleteFile(ByVal sPathFile As String) As Boolean
            TraceHelp.DebutTrace("TestComplete", "DeleteFile")
            Try
                If System.IO.File.Exists(sPathFile) Then
                    System.IO.File.Delete(sPathFile)
                End If
            Catch ex As Exception
                Trace.TraceWarning("Error DeleteFile")
                TraceHelp.FinTrace("TestComplete", "DeleteFile", "False")
                Return False
            End Try
            TraceHelp.FinTrace("TestComplete", "DeleteFile", "True")
            Return True
        End Function

        ''' <summary>
        ''' SysCmd with acSysCmdGetObjectState returns 0 when the current object is not open and a
        ''' nonzero state otherwise, which keeps the closing loop in CloseWorkingFile going.
        ''' </summary>
        Private Shared Function isCurrentObjectOpened() As Boolean
            TraceHelp.DebutTrace("TestComplete", "isCurrentObjectOpened")
            If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, ApplicationManager.Application.CurrentObjectType, ApplicationManager.Application.CurrentObjectName)) = 0 Then
                TraceHelp.FinTrace("TestComplete", "isCurrentObjectOpened", "False")
                Return False
            Else
                TraceHelp.FinTrace("TestComplete", "isCurrentObjectOpened", "True")
                Return True
            End If
        End Function
    End Class
End Namespace
