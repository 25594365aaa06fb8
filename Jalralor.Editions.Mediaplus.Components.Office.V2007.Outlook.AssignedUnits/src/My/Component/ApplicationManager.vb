' Keeps one shared Outlook automation session for the component. CreateNewApplication starts the
' COM Application, finds the matching Outlook process in the current Windows session and notes
' whether Outlook was already running. IsApplicationAlive and IsApplicationBusy inspect that
' shared Application and Process pair, while ShowApplication and Activate bring its Explorer
' window forward, partly through the shared DialogBox helper. CloseApplication, Dispose and
' QuitApplication release the COM object, and Dispose leaves open an Outlook that existed before
' creation. Unexpected failures in creation and the state checks are wrapped in
' WindowsApplicationException with an error number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1


Namespace My.Component
Friend NotInheritable Class ApplicationManager

    ''' <summary>
    ''' State reported by IsApplicationAlive. That method checks the states in its own order, not in
    ''' this declaration order.
    ''' </summary>
    Friend Enum EnuApplicationSate
        None
        NotCreated
        HasExited
        NotVisible
        IsBusy
        IsNotInstalled
        Ok
    End Enum

    ''' <summary>
    ''' Values assigned to WindowsApplicationException.ErrorNumber so a caller can tell which method
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ApplicationManager_IsApplicationAlive_Error = 2043737
        ApplicationManager_IsApplicationBusy_Error = 2043738
        ApplicationManager_CreateNewApplication_Error = 2043739
        ApplicationManager_IsPrinterExist_Error = 2043823
    End Enum

    ''' <summary>
    ''' Set by CreateNewApplication and cleared by CloseApplication; together with pioProcess it
    ''' defines the session the state checks inspect.
    ''' </summary>
    Private Shared pioApplication As Microsoft.Office.Interop.Outlook.Application
    ''' <summary>
    ''' Set by CreateNewApplication or GetExistingProcess. Neither CloseApplication nor
    ''' QuitApplication resets it.
    ''' </summary>
    Private Shared pioProcess As Process
    Private Shared pioDialogBox As DialogBox = New DialogBox()
    ''' <summary>
    ''' True when a process with the requested name already ran in this Windows session before
    ''' CreateNewApplication. It skips the Logon call and stops Dispose from closing that Outlook.
    ''' </summary>
    Private Shared bAppliExist As Boolean = False

    Friend Shared ReadOnly Property Application() As Microsoft.Office.Interop.Outlook.Application
        Get
            Return pioApplication
        End Get
    End Property

    Friend Shared ReadOnly Property getProcess() As Process
        Get
            Return pioProcess
        End Get
    End Property


    Friend Shared Function IsApplicationAlive() As EnuApplicationSate

        Trace.WriteLine("DEBUT function IsApplicationAlive")
        Trace.Indent()

        Try
            'recherche d'installation d'office
            If Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then
                Trace.TraceInformation("Retour : IsNotInstalled")
                Return EnuApplicationSate.IsNotInstalled
            End If

            ' The checks run in order: missing objects, exited process, a failing ActiveExplorer
            ' call, then open dialogs, and the first match decides the result. A
            ' WindowsApplicationException thrown by IsApplicationBusy lands in the Catch below and
            ' is wrapped a second time.
            If pioApplication Is Nothing Or pioProcess Is Nothing Then
                Return EnuApplicationSate.NotCreated

            ElseIf pioProcess.HasExited Then
                Trace.TraceInformation("Retour : HasExited")
                Return EnuApplicationSate.HasExited
            ElseIf Not isStillApplication() Then
                Trace.TraceInformation("Retour : HasExited")
                Return EnuApplicationSate.HasExited
            ElseIf IsApplicationBusy() Then
                Trace.TraceInformation("Retour : IsBusy")
                Return EnuApplicationSate.IsBusy
            Else
                Trace.TraceInformation("Retour : Ok")
                Return EnuApplicationSate.Ok
            End If

        Catch ex As Exception
            Dim woEx As WindowsApplicationException
            woEx = New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
            woEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Throw woEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function IsApplicationAlive")
        End Try


    End Function

    Friend Shared Function IsApplicationBusy() As Boolean

        Trace.WriteLine("DEBUT function IsApplicationBusy")
        Trace.Indent()

        ' A COMException from any of these checks is read as Outlook being occupied and returns
        ' True. Other exceptions are wrapped with the IsApplicationBusy error number. pioProcess
        ' must already be set, because it is dereferenced first.
        Try
            'si la boite de dialogue du sélection de imprimante est ouverte
            If Not pioProcess.HasExited AndAlso pioDialogBox.hasDialogBoxOpened(pioProcess.MainWindowHandle) Then
                Trace.TraceInformation("Retour : True")
                Return True

            ElseIf pioDialogBox.getHwndPrintViewWindow().ToInt32 <> 0 Then
                Trace.TraceInformation("Retour : True")
                Return True

            Else
                Trace.TraceInformation("Retour : False")
                Return False
            End If

        Catch ex As Runtime.InteropServices.COMException
            'l'interlocuteur est occupée?
            Return True

        Catch ex As Exception
            Dim woEx As WindowsApplicationException
            woEx = New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
            woEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Throw woEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function IsApplicationBusy")
        End Try

    End Function

    Friend Shared Sub ShowApplication()
        Dim oExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing

        Trace.WriteLine("DEBUT function ShowApplication")
        Trace.Indent()

        Try
            If Not pioApplication Is Nothing Then
                ' With no Explorer open, a new one is created on the default Inbox in normal
                ' display mode and shown; otherwise the active one is reused. Either way it is
                ' then maximized, and any error is swallowed.
                If pioApplication.Explorers.Count = 0 Then
                    oExplorer = pioApplication.Explorers.Add(pioApplication.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox), Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)
                    oExplorer.Display()

                Else
                    oExplorer = pioApplication.ActiveExplorer()

                End If

                oExplorer.WindowState = OlWindowState.olMaximized

            End If

        Catch ex As Exception
        Finally
            ' Only the local reference is dropped; the Explorer COM object is not passed to
            ' ReleaseObject.
            oExplorer = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function ShowApplication")
        End Try
    End Sub

    Friend Shared Sub HideApplication()
        Trace.WriteLine("DEBUT function HideApplication")

        If Not pioApplication Is Nothing Then


        End If

        Trace.WriteLine("FIN function HideApplication")
    End Sub

    Friend Shared Sub CloseApplication()

        Trace.WriteLine("DEBUT function CloseApplication")
        Trace.Indent()

        Try
            ' Collecting twice with finalizers in between lets wrappers held by unreachable
            ' objects release their COM references before Outlook is asked to quit. The same
            ' sequence runs again afterwards.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            If Not pioApplication Is Nothing Then
                Trace.TraceInformation("Quitte l'application si elle existe encore")
                ' The MAPI session is logged off before Quit. Clearing the field afterwards makes
                ' IsApplicationAlive report NotCreated.
                pioApplication.Session.Logoff()

                pioApplication.Quit()
                ReleaseObject(pioApplication)
                pioApplication = Nothing
            End If

        Catch WoEx As WindowsApplicationException
            ' A WindowsApplicationException, such as one thrown by ReleaseObject, propagates; any
            ' other failure during close is only logged as a warning.
            Throw

        Catch ex As Exception
            Trace.TraceWarning("Error : " & ex.Message)

        Finally

            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            Trace.Unindent()
            Trace.WriteLine("FIN function CloseApplication")
        End Try

    End Sub

    Friend Shared Sub ReleaseObject(ByVal o As Object)

        Trace.WriteLine("DEBUT function ReleaseObject")
        Trace.Indent()

        Try
            ' Nothing and non-COM objects are ignored. FinalReleaseComObject drops the wrapper's
            ' reference count to zero, so any other .NET variable holding the same wrapper can no
            ' longer use it.
            If Not o Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(o) Then
                Runtime.InteropServices.Marshal.FinalReleaseComObject(o)
            End If

        Catch ex As Exception
            Dim woEx As WindowsApplicationException
            woEx = New WindowsApplicationException("Une erreur est survenue durant le déchargement d'un objet Interop", ex)
            Trace.TraceError("Error : " & ex.Message)
            ' This wrapped exception carries no ErrorNumber.
            Throw woEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function ReleaseObject")
            o = Nothing
        End Try

    End Sub

    Friend Shared Sub Dispose()

        Trace.WriteLine("DEBUT function Dispose")

        ' Only CreateNewApplication sets bAppliExist. Before it has run, the flag is False and
        ' CloseApplication is called, which leaves Outlook untouched when pioApplication is
        ' Nothing.
        If bAppliExist = False Then
            CloseApplication()
        End If

        Trace.WriteLine("FIN function Dispose")

    End Sub

    Friend Shared Sub CreateNewApplication(ByVal processName As String)


        Trace.WriteLine("DEBUT function CreateNewApplication")
        Trace.Indent()

        Dim i As Integer

        'Ajout suite à qualification 06.02.013 du CR du 09.02.2015
        'récuperation de l'identifiant
        '=> On conserve l'identifiant du process d'outlook. ( Outlook.exe )
        Dim iiIDParentProcess As Integer = 0

        Try

            ' Snapshot taken before the COM object is created: a non-zero result means an Outlook
            ' process already runs in this session.
            iiIDParentProcess = GetTotalProcessID(processName)

            'Ajout suite à qualification 06.02.013 du CR du 09.02.2015
            bAppliExist = False
            If Not iiIDParentProcess = 0 Then
                'pour ne pas fermer l'application OUTLOOK ouvert par un utilisateur
                '  (pour une utilisation hors MEDIAPLUS)
                bAppliExist = True
            End If

            'création de l'application interactive

            pioApplication = New Microsoft.Office.Interop.Outlook.Application()

            'Ajout suite à qualification 06.02.013 du CR du 09.02.2015
            'recuperer l'identifiant de l'ésssai le plus récent avant de fermer
            i = GetTotalProcessID(processName)

            ' After creation the IDs are summed again. With one matching process the sum is its
            ' ID; with several it is not a real ID, and unless some process has that number,
            ' getProc returns Nothing and the earlier snapshot is used. For example, 3000 before
            ' and 3000 plus 5000 after give 8000, which falls back to 3000.
            If getProc(i) Is Nothing Then
                '   "i" contient l'identifiant du process OUTLOOK du "dernier essai"

                'l'application ouverte était un ESSAI.
                'Outlook n'ouvre pas toujours un ESSAI

                'processus initial
                i = iiIDParentProcess
            End If

            'recuperer l'objet process
            pioProcess = Process.GetProcessById(i)
            'Logons to the messaging system
            If Not bAppliExist Then
                ' Logon runs only for an Outlook this method started; an instance that was already
                ' running is not logged on again.
                pioApplication.Session.Logon()
            End If

        Catch ex As Exception
            ' Any failure, including GetProcessById on an ID that no longer exists, is wrapped
            ' with the CreateNewApplication error number. pioApplication may already be set when
            ' this happens.
            Dim woEx As WindowsApplicationException
            woEx = New WindowsApplicationException("Une erreur est survenue durant l'initialisation de l'application interactive", ex)
            woEx.ErrorNumber = enuExceptionNumber.ApplicationManager_CreateNewApplication_Error
            Trace.TraceError("Error : " & woEx.ToString())
            Throw woEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function CreateNewApplication")

        End Try

    End Sub

    ''' <summary>
    ''' Returns the sum of the IDs of processes with this name on the local machine that run in the
    ''' caller's Windows session: 0 when there are none, and the exact ID when there is one.
    ''' </summary>
    Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer

        Trace.WriteLine("DEBUT function GetTotalProcessID")

        Dim vaProcess() As Process
        Dim vaProcessCur() As Process
        Dim pProcessItem As Process
        Dim i As Integer = 0
        Dim iiIDProcess As Integer = 0

        'récupération de l'objet process
        vaProcess = Process.GetProcessesByName(processName, ".")

        'récupération de l'objet process selon le proceSessionId Courant
        vaProcessCur = Array.FindAll(vaProcess, New Predicate(Of Process)(AddressOf findProcess))

        'récupération de l'id processus
        For Each pProcessItem In vaProcessCur
            iiIDProcess = iiIDProcess + pProcessItem.Id
        Next

        Trace.WriteLine("FIN function GetTotalProcessID")
        Return iiIDProcess

    End Function

    ''' <summary>
    ''' Predicate for Array.FindAll that keeps processes in the same Windows session as this one, so
    ''' other logged-on users' instances are ignored.
    ''' </summary>
    Private Shared Function findProcess(ByVal pProcess As Process) As Boolean

        Return pProcess.SessionId = System.Diagnostics.Process.GetCurrentProcess.SessionId

    End Function

    ''' <summary>
    ''' The class exposes only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

#Region "Mediaplus V3"

    Friend Shared Sub Activate()

        Dim ptr As IntPtr

        Trace.WriteLine("DEBUT function Activate")
        ' Exceptions are swallowed and Activate returns normally, including when pioProcess is
        ' Nothing.
        Try
            If Not pioApplication Is Nothing Then

                'sauvegarde du handle de la fenêtre active du sous-programme
                ptr = pioProcess.MainWindowHandle

                ' The handle saved above is read before the Explorer is displayed and maximized,
                ' and is then handed to the dialog helper to return that window to the foreground.
                Application.ActiveExplorer().Display()
                pioApplication.ActiveExplorer.WindowState = OlWindowState.olMaximized


                'repositionne la fenêtre au premier plan
                pioDialogBox.setForeGroundHwnd(ptr)

            End If
        Catch ex As Exception
            'Gestion des exceptions
        End Try
        Trace.WriteLine("FIN function Activate")
    End Sub

    ''' <summary>
    ''' Libère l'ensemble des objets en fermant l'application
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub QuitApplication()

        Dim ex As Exception

        Trace.WriteLine("DEBUT function QuitApplication")
        Trace.Indent()

        Try
            ' CloseApplication runs first to release the COM object, and the process calls follow.
            ' An exception from either step, including a rethrown WindowsApplicationException, is
            ' logged as a warning and not rethrown.
            CloseApplication()

            If Not pioProcess Is Nothing Then
                pioProcess.CloseMainWindow()
                pioProcess.Close()
                pioProcess.Dispose()
                pioProcess.Kill()
            End If

        Catch ex
            Trace.TraceWarning("Warning: " & ex.Message)

        End Try

        Trace.Unindent()
        Trace.WriteLine("FIN function QuitApplication")

    End Sub

    Friend Shared Function GetExistingProcess(ByVal processName As String) As Process

        Dim iiIDProcess As Integer = 0

        Trace.WriteLine("DEBUT function GetExistingProcess")
        Trace.Indent()

        Try
            'recherche d'un process existant
            iiIDProcess = GetTotalProcessID(processName)

            ' A positive sum is used directly as a process ID and replaces the shared pioProcess,
            ' so later state checks use this process. With no match, pioProcess becomes Nothing
            ' and IsApplicationAlive reports NotCreated once installation is confirmed.
            If iiIDProcess > 0 Then
                pioProcess = Process.GetProcessById(iiIDProcess)

            Else
                pioProcess = Nothing

            End If

            Return pioProcess

        Catch ex As Exception
            'Gestion des exceptions
            Dim woEx As WindowsApplicationException
            woEx = New WindowsApplicationException("Une erreur est survenue durant la récupération d'un processus actif d'Outlook", ex)
            Trace.TraceError("Error : " & woEx.ToString())
            Throw woEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function GetExistingProcess")

        End Try

    End Function

    Friend Shared Function IsPrinterExist(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsgBoxContent As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent()

        Trace.WriteLine("DEBUT function IsPrinterExist")
        Trace.Indent()

        Try
            ' Only the installed printer count is checked. With none, the caller gets
            ' ShowDialogAndGoToNextAU plus a warning message built from the resources; otherwise
            ' it gets Ok.
            If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count = 0 Then

                With oMsgBoxContent
                    .Message = resources.GetStringValue("General_Message_BA")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation

                End With

                Trace.TraceInformation("Retour : ShowDialogAndGoToNextAU")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, oMsgBoxContent)

            Else
                Trace.TraceInformation("Retour : Ok")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

        Catch woEx As WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim woNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
            woNewEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsPrinterExist_Error
            Trace.TraceError("Error : " & woNewEx.ToString())
            Throw woNewEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function IsPrinterExist")

        End Try

    End Function

    Private Shared Function isStillApplication() As Boolean
        Dim oExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing

        Try
            ' Reading ActiveExplorer serves as a probe: any exception returns False, which
            ' IsApplicationAlive reports as HasExited, while a Nothing result still counts as
            ' alive.
            oExplorer = pioApplication.ActiveExplorer
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Shared Function getProc(ByVal procid As Integer) As Process


        Try
            ' GetProcessById throws for an ID with no running process; that error and any other
            ' become Nothing.
            Return Process.GetProcessById(procid)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#End Region

End Class

End Namespace
