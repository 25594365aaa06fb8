' Keeps the Outlook Application COM object, its process and an HTML container window in shared
' fields, and offers shared methods to create, probe, bring forward and shut them down.
' CreateNewApplication must run first: it notes whether a same-named process already ran in the
' current session, creates Outlook through COM, then keeps the newest session process in
' pioProcess. IsApplicationAlive checks installation, presence, process exit, whether
' ActiveExplorer still answers and modal dialogs, in that order. Dispose closes Outlook only when
' no such process existed before creation, while QuitApplication also ends the tracked process.
' The HTML container is created on demand by InitHtmlContainer and discarded by
' CloseHtmlContainer.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Diag = System.Diagnostics
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Namespace My.Component

    ''' <summary>
    ''' Classe de gestion des objets globaux outlook (Application, Namespace..),
    ''' de leur instanciation et leur libération
    ''' </summary>
    Friend NotInheritable Class ApplicationManager


        ''' <summary>
        ''' Déclaration de l'instance appmgr de la classe ApplicationManager 
        ''' </summary>
        Private Shared pioApplication As OutlookInterop.Application
        ''' <summary>
        ''' Created on the first InitHtmlContainer call and reset to Nothing by CloseHtmlContainer;
        ''' the other HTML container methods check for Nothing before using it.
        ''' </summary>
        Private Shared pioHtmlContainerManager As HtmlContainerManager
        ''' <summary>
        ''' Set by CreateNewApplication or GetExistingProcess. IsApplicationBusy reads it without a
        ''' Nothing check, so it must be set before that call.
        ''' </summary>
        Private Shared pioProcess As Diag.Process
        Private Shared pilHwndWindow As IntPtr
        ''' <summary>
        ''' Set True by CreateNewApplication when a process with the given name already ran in this
        ''' session before the COM object was created; Dispose then leaves Outlook running. Nothing
        ''' in this class sets it back to False.
        ''' </summary>
        Private Shared bAppliExist As Boolean = False
        
        ''' <summary>
        ''' Accesseur en lecture de l'objet Application 
        ''' </summary>
        Friend Shared ReadOnly Property Application() As OutlookInterop.Application
            Get
                Return pioApplication
            End Get
        End Property

        ''' <summary>
        ''' Accesseur en lecture de l'objet processus
        ''' </summary>
        Friend Shared ReadOnly Property getProcess() As Diag.Process
            Get
                Return pioProcess
            End Get
        End Property

        ''' <summary>
        ''' Enumération des codes d'erreurs
        ''' </summary>
        Friend Enum enuExceptionNumber

            ''' <summary>
            ''' Une erreur est survenue durant la récupération du statut de l'application
            ''' </summary>
            ApplicationManager_IsApplicationAlive_Error = 2224453

            ''' <summary>
            ''' Une erreur est survenue durant la récupération du statut occupé de l'application
            ''' </summary>
            ApplicationManager_IsApplicationBusy_Error = 2224454

            ''' <summary>
            ''' Une erreur est survenue durant la création d'un objet application d'outlook
            ''' </summary>
            ApplicationManager_CreateNewApplication_Error = 2224455

            ''' <summary>
            ''' Une erreur est survenue durant la vérification de l'existence d'une imprimante
            ''' </summary>
            ApplicationManager_IsPrinterExist_Error = 2224456

        End Enum

        ''' <summary>
        ''' Enumération des états de l'application
        ''' </summary>
        Friend Enum EnuApplicationSate
            ''' <summary>
            ''' IsApplicationAlive returns only NotCreated, HasExited, IsBusy, IsNotInstalled and
            ''' Ok; None and NotVisible are not produced by this class.
            ''' </summary>
            None
            NotCreated
            HasExited
            NotVisible
            IsBusy
            IsNotInstalled
            Ok

        End Enum

        ''' <summary>
        ''' Savoir si l'application outlook est active
        ''' </summary>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate
            ' Returns the state of the first check that fails, in a fixed order: an exited process
            ' reports HasExited even if a dialog was open before. Ok comes back only when all five
            ' checks pass. Any exception is wrapped with code 2224453 and rethrown.
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")
            Try
                'Le processus outlook n'est pas istallé
                If Tools.ProgIdType.Get("Outlook.Application.14") Is Nothing Then
                    ' The ProgID lookup comes before any field is read, so a machine without that
                    ' registration reports IsNotInstalled even when the shared fields are set.
                    Trace.TraceInformation("Retour : IsNotInstalled")
                    Return EnuApplicationSate.IsNotInstalled
                End If


                'Le processus est terminé
                If pioApplication Is Nothing Or pioProcess Is Nothing Then
                    ' GetExistingProcess can set pioProcess without pioApplication, and that
                    ' combination still gives NotCreated.
                    Return EnuApplicationSate.NotCreated
                End If
                If pioProcess.HasExited = True Then
                    Trace.TraceInformation("Retour : HasExited")
                    Return EnuApplicationSate.HasExited
                End If

                ' A running process whose COM object no longer answers ActiveExplorer is reported
                ' the same way as an exited one.
                If isStillApplication() = False Then
                    Trace.TraceInformation("Retour : HasExited")
                    Return EnuApplicationSate.HasExited
                End If

                'regarder si l'application est occupée par une fenetre modale
                If IsApplicationBusy() Then
                    ' Busy is tested last, so it is reported only for a running Outlook that still
                    ' answers COM calls.
                    Trace.TraceInformation("Retour : IsBusy")

                    Return EnuApplicationSate.IsBusy
                End If

                Trace.TraceInformation("Retour : Ok")
                Return EnuApplicationSate.Ok

            Catch ex As System.Exception
                Dim objEx As New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
                objEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
                Trace.TraceError("Error : " & objEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive")
                Throw objEx
            End Try
        End Function

        ''' <summary>
        ''' Shared helper used for modal dialog detection (IsApplicationBusy) and for switching the
        ''' foreground window (Activate, ReduceAndMaximize).
        ''' </summary>
        Private Shared pioDialogBox As New DialogBox

        ''' <summary>
        ''' Savoir si l'application outlook est occupée par un message modal
        ''' </summary>
        Friend Shared Function IsApplicationBusy() As Boolean
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationBusy")
            Try


                ' Only a running process is inspected; for an exited process the method returns
                ' False.
                If pioProcess.HasExited = False Then
                    If pioDialogBox.hasDialogBoxOpened(pioProcess.MainWindowHandle) Then
                        Trace.TraceInformation("Retour : True")

                        Return True
                    End If
                End If

                Trace.TraceInformation("Retour : False")
                Return False

            Catch ex As COMException
                ' A COM failure during the check counts as busy and is not rethrown, unlike other
                ' exceptions, which are wrapped with code 2224454.
                Return True
            Catch ex As System.Exception
                Dim objEx As New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
                objEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
                Trace.TraceError("Error : " & objEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy")
                Throw objEx
            End Try
        End Function

        ''' <summary>
        ''' Masquer l'application Outlook
        ''' </summary>
        Friend Shared Sub HideApplication()

            TraceHelp.DebutTrace("ApplicationManager", "HideApplication")


            If pioApplication IsNot Nothing Then
                If pioApplication.Explorers.Count > 0 Then
                End If

            End If

            TraceHelp.FinTrace("ApplicationManager", "HideApplication")
        End Sub

        ''' <summary>
        ''' Fermer l'application
        ''' </summary>
        Friend Shared Sub CloseApplication()
            TraceHelp.DebutTrace("ApplicationManager", "CloseApplication")

            Try
                ' Ensure all Outlook objects are cleaned up.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                ' Two collect and finalize passes: the first runs finalizers of released COM
                ' wrappers, the second reclaims objects those finalizers freed, so Outlook
                ' references held in managed memory are dropped around Quit.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

                ' Logoff and Quit both go through the COM reference, so they must come before the
                ' release. Clearing the field afterwards makes IsApplicationAlive report
                ' NotCreated.
                If pioApplication IsNot Nothing Then
                    Trace.TraceInformation("Quitte l'application si elle existe encore")

                    'Fermeture d'Outlook
                    pioApplication.Session.Logoff()
                    pioApplication.Quit()
                    ReleaseObject(pioApplication)
                    pioApplication = Nothing
                End If

            Catch mle As WindowsApplicationException
                ' A WindowsApplicationException is rethrown, while any other failure is only
                ' logged as a warning, so this method does not fail for those.
                TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
                Throw

            Catch ex As System.Exception

                TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
                Trace.TraceWarning("Error : " & ex.Message)
            Finally
                ' Ensure all Outlook objects are cleaned up.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
        End Sub


        ''' <summary>
        ''' Libérer un objet Interop
        ''' </summary>
        ''' <param name="o">objet à libérer</param>
        Friend Shared Sub ReleaseObject(ByVal o As Object)
            TraceHelp.DebutTrace("ApplicationManager", "ReleaseObject")

            Try
                If (o IsNot Nothing) AndAlso Marshal.IsComObject(pioApplication) Then
                    Marshal.FinalReleaseComObject(pioApplication)
                End If

            Catch ex As System.Exception
                Dim interM As New WindowsApplicationException("Une erreur est survenue durant le déchargement d'un objet Interop", ex)
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace("ApplicationManager", "ReleaseObject")
                Throw interM
            Finally
                o = Nothing
            End Try

            TraceHelp.FinTrace("ApplicationManager", "ReleaseObject")
        End Sub

        ''' <summary>
        ''' libère l'objet Application et le dispose
        ''' </summary>
        Friend Shared Sub Dispose()
            TraceHelp.DebutTrace("ApplicationManager", "Dispose")

            ' Outlook is closed only when no session process was found before creation. An Outlook
            ' already running before this class created its object is left open.
            If bAppliExist = False Then
                CloseApplication()
            End If

            TraceHelp.FinTrace("ApplicationManager", "Dispose")


        End Sub

        ''' <summary>
        ''' Créer une nouvelle instance de l'objet application
        ''' </summary>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplication")
            Try
                Dim itotProcId As Integer = 0
                Dim itotProcId2 As Integer
                ' Snapshot before creation: a nonzero ID means a process of that name already ran
                ' in this session, which Dispose later relies on through bAppliExist.
                itotProcId = GetTotalProcessID(processName)
                If itotProcId <> 0 Then
                    bAppliExist = True
                End If
                pioApplication = New OutlookInterop.ApplicationClass
                ' Re-query after creation picks the newest session process. For example, an
                ' existing 4120 plus a newly started 5300 gives 5300. If that ID cannot be opened,
                ' getProc returns Nothing and the pre-creation ID is used instead.
                itotProcId2 = GetTotalProcessID(processName)
                If getProc(itotProcId2) Is Nothing Then
                    itotProcId2 = itotProcId
                End If
                ' GetProcessById throws if the chosen process is no longer running. That failure
                ' is wrapped with code 2224455 like every other failure in this method.
                pioProcess = Diag.Process.GetProcessById(itotProcId2)
                TraceHelp.FinTrace("ApplicationManager", "CreateNewApplication")
            Catch ex As System.Exception
                Dim interM As New WindowsApplicationException("Une erreur est survenue durant l'initialisation de l'application interactive", ex)
                interM.ErrorNumber = enuExceptionNumber.ApplicationManager_CreateNewApplication_Error
                Trace.TraceError("Error : " & interM.ToString())
                TraceHelp.FinTrace("ApplicationManager", "CreateNewApplication")
                Throw interM
            End Try
        End Sub

        ''' <summary>
        ''' Returns the ID of the most recently started process with this name in the current
        ''' session; 0 means none was found. With exactly one such process the result is its ID, e.g. a single process 4120
        ''' gives 4120.
        ''' </summary>
        Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer
            Diag.Trace.WriteLine("DEBUT function GetTotalProcessID")
            Dim itotalPid As Integer = 0
            ' "." means the local machine. The session filter below drops processes owned by other
            ' logged-on sessions.
            Dim tProcess As Diag.Process() = Diag.Process.GetProcessesByName(processName, ".")
            Dim tfoundedProcess As Diag.Process() = Array.FindAll(Of Diag.Process)(tProcess, AddressOf findProcess)
            Dim latestStart As DateTime = DateTime.MinValue
            For Each prc As Diag.Process In tfoundedProcess
                ' Strict comparison: with equal start times, the first process enumerated wins.
                ' With no matching process, the loop never runs and 0 is returned.
                If prc.StartTime > latestStart Then
                    latestStart = prc.StartTime
                    itotalPid = prc.Id
                End If
            Next
            Diag.Trace.WriteLine("FIN function GetTotalProcessID")
            Return itotalPid
        End Function

        Private Shared Function findProcess(ByVal pProcess As Diag.Process) As Boolean
            ' Compares each candidate with the session of the process running this code.
            Return (pProcess.SessionId = Diag.Process.GetCurrentProcess.SessionId)
        End Function

        ''' <summary>
        ''' Constructeur par défaut
        ''' </summary>
        Private Sub New()

        End Sub


        ''' <summary>
        ''' Librération de la fenêtre de 1er plan d'Outlook
        ''' </summary>
        Friend Shared Sub Activate(Optional ByVal bActiveInspector As Boolean = True)
            TraceHelp.DebutTrace("ApplicationManager", "Activate")
            Try
                If pioApplication IsNot Nothing Then
                    ' The main window handle is read before the explorer is displayed and reused
                    ' below for the foreground switch.
                    Dim h As IntPtr = getProcess.MainWindowHandle
                    
                    ' Needs an active explorer. If ActiveExplorer returns Nothing, the resulting
                    ' exception falls into the empty Catch, so Activate never throws and simply
                    ' stops partway.
                    pioApplication.ActiveExplorer().Display()
                    pioApplication.ActiveExplorer().Activate()
                    pioApplication.ActiveExplorer.WindowState = OutlookInterop.OlWindowState.olMaximized
                    ' AppActivate targets the process ID, then the helper forces the main window
                    ' captured above to the foreground.
                    AppActivate(pioProcess.Id)
                    pioDialogBox.setForeGroundHwnd(h)
                    If (bActiveInspector = True) Then

                        ' The first inspector is activated only when Outlook is not busy with a
                        ' modal dialog. Inspectors is 1-based, so Item(1) is the first open item
                        ' window.
                        If IsApplicationAlive() = EnuApplicationSate.Ok AndAlso pioApplication.Inspectors.Count > 0 Then
                            pioApplication.Inspectors.Item(1).Activate()
                        End If
                    End If

                End If


            Catch ex As System.Exception
            End Try
            TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub


        ''' <summary>
        ''' Quitter l'application outlook
        ''' </summary>
        Friend Shared Sub QuitApplication()
            TraceHelp.DebutTrace("ApplicationManager", "QuitApplication")
            Try
                ' The COM object is released first. Then CloseMainWindow asks the process to
                ' close, and Kill ends it. Kill throws if the process has already exited; that
                ' exception is caught and logged as a warning.
                CloseApplication()

                If pioProcess IsNot Nothing Then
                    pioProcess.CloseMainWindow()
                    pioProcess.Kill()
                    pioProcess.Close()
                    pioProcess.Dispose()
                End If

            Catch ex As System.Exception
                Trace.TraceWarning("Warning: " & ex.Message)
                TraceHelp.FinTrace("ApplicationManager", "QuitApplication")
            End Try

            TraceHelp.FinTrace("ApplicationManager", "QuitApplication")
        End Sub

        ''' <summary>
        ''' Retourne un process outlook existant en cours d'exécution
        ''' </summary>
        Friend Shared Function GetExistingProcess(ByVal processName As String) As Diag.Process
            Dim pid As Integer = 0
            TraceHelp.DebutTrace("ApplicationManager", "GetExistingProcess")
            Try
                ' Replaces the shared pioProcess. When no session process is found, the field
                ' becomes Nothing, and IsApplicationAlive then reports NotCreated.
                pid = GetTotalProcessID(processName)
                If pid > 0 Then
                    pioProcess = Diag.Process.GetProcessById(pid)
                Else
                    pioProcess = Nothing
                End If

                TraceHelp.FinTrace("ApplicationManager", "GetExistingProcess")
                Return pioProcess

            Catch ex As System.Exception
                Dim intEx As New WindowsApplicationException("Une erreur est survenue durant la récupération d'un processus actif d'Outlook", ex)
                Trace.TraceError("Error : " & intEx.ToString())
                TraceHelp.DebutTrace("ApplicationManager", "GetExistingProcess")
                Throw intEx
            End Try
        End Function

        ''' <summary>
        ''' Permet de vérifier la présence d’une imprimante. Si il n'y en a pas, 
        ''' on renvoie un message d'avertissement
        ''' </summary>
        Friend Shared Function IsPrinterExist(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState

            ' Filled in only when no printer is installed. It is returned inside the ReadyState
            ' for the caller to display.
            Dim oMsgBoxContent As New MessageBoxContent
            TraceHelp.DebutTrace("ApplicationManager", "IsPrinterExist")
            Try
                ' Vérifie qu'il existe une imprimante

                If PrinterSettings.InstalledPrinters.Count = 0 Then
                    ' message : aucune imprimante disponible
                    With oMsgBoxContent
                        ' Having no printer is not treated as an error. The caller receives
                        ' ShowDialogAndGoToNextAU together with a warning box built from the
                        ' resource strings.
                        .Message = resources.GetStringValue("General_Message_BA")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndGoToNextAU")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, oMsgBoxContent)
                Else
                    Trace.TraceInformation("Retour : Ok")
                    TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch mle As WindowsApplicationException
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Throw
            Catch ex As System.Exception
                Dim mle As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                mle.ErrorNumber = ApplicationManager.enuExceptionNumber.ApplicationManager_IsPrinterExist_Error
                Trace.TraceError("Error : " & mle.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Throw mle
            End Try
        End Function

        Private Shared Function isStillApplication() As Boolean

            Dim appliExplorer As OutlookInterop.Explorer = Nothing
            Try

                ' Any exception from the COM call counts as "no longer an application". The
                ' returned explorer itself is not used.
                appliExplorer = pioApplication.ActiveExplorer()
                Return True
            Catch ex As System.Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns Nothing instead of throwing when the ID is not a running process.
        ''' CreateNewApplication uses it to check the post-creation ID.
        ''' </summary>
        Private Shared Function getProc(ByVal procid As Integer) As Diag.Process
            Try
                Return Diag.Process.GetProcessById(procid)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Function


#Region "HtmlContainer"
        ''' <summary>
        ''' Récupération de la fenêtre Html
        ''' </summary>
        Friend Shared ReadOnly Property HtmlContainer() As HtmlContainerManager
            Get
                Return pioHtmlContainerManager
            End Get

        End Property

        ''' <summary>
        ''' Initialiser la fenêtre Html le titre écran correspondant à l'Item traité 
        ''' </summary>
        Friend Shared Sub InitHtmlContainer(ByVal formCaption As String)


            ' The manager is created once and reused; only its caption changes on later calls.
            If pioHtmlContainerManager Is Nothing Then
                pioHtmlContainerManager = New HtmlContainerManager
            End If
            pioHtmlContainerManager.SetCaption(formCaption)
        End Sub

        ''' <summary>
        ''' Afficher la fenêtre Html
        ''' </summary>
        Friend Shared Sub ShowHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "ShowHtmlContainer")

            'masquer outlook
            HideApplication()
            ' Nothing is shown if InitHtmlContainer was never called. After showing the form, it
            ' is activated so it takes focus.
            If pioHtmlContainerManager IsNot Nothing Then

                pioHtmlContainerManager.Show()
                SetFocusHtmlContainer()
            End If

            TraceHelp.FinTrace("ApplicationManager", "ShowHtmlContainer")
        End Sub


        Friend Shared Sub CloseHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "CloseHtmlContainer")

            ' Close is skipped when the form is already disposed, but Dispose always runs.
            ' Clearing the field makes the next InitHtmlContainer create a fresh manager.
            If pioHtmlContainerManager IsNot Nothing AndAlso
               Not pioHtmlContainerManager.Form.IsDisposed Then

                pioHtmlContainerManager.Close()
            End If
            If pioHtmlContainerManager IsNot Nothing Then
                pioHtmlContainerManager.Dispose()
            End If
            pioHtmlContainerManager = Nothing
            TraceHelp.FinTrace("ApplicationManager", "CloseHtmlContainer")
        End Sub

        ''' <summary>
        ''' Masquer l'interface du browser Html
        ''' </summary>
        Friend Shared Sub HideHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "HideHtmlContainer")

            If pioHtmlContainerManager IsNot Nothing Then

                pioHtmlContainerManager.Hide()

            End If

            TraceHelp.FinTrace("ApplicationManager", "HideHtmlContainer")
        End Sub

        ''' <summary>
        ''' Mise en premier plan de l'encart  qui contient le html.
        ''' </summary>
        Private Shared Sub SetFocusHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "SetFocusHtmlContainer")

            ' Each link of the chain is checked, because CloseHtmlContainer can dispose the form
            ' while the manager reference still exists.
            If HtmlContainer IsNot Nothing AndAlso
               HtmlContainer.Form IsNot Nothing AndAlso _
               Not HtmlContainer.Form.IsDisposed Then

                HtmlContainer.Form.Activate()
            End If

            TraceHelp.FinTrace("ApplicationManager", "SetFocusHtmlContainer")
        End Sub


#End Region

        Friend Shared Sub ShowApplication()
            Dim explorer As OutlookInterop.Explorer = Nothing
            TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")
            Try
                If pioApplication IsNot Nothing Then
                    
                    ' With no explorer window open, one is opened on the default Inbox of the MAPI
                    ' namespace, because Activate depends on ActiveExplorer.
                    If pioApplication.Explorers.Count = 0 Then
                        explorer = pioApplication.Explorers.Add(pioApplication.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))
                        explorer.Display()
                           
                    End If
                    Activate()
                    ReduceAndMaximize()
                End If

            Catch ex As System.Exception
                ' Errors are only logged through the trace and never rethrown, so callers cannot
                ' tell whether Outlook was actually shown.
                TraceHelp.FinTrace("ApplicationManager", "ShowApplication", "error : " & ex.ToString)
            Finally
                explorer = Nothing
            End Try
            TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        Private Shared Sub ReduceAndMaximize()
            TraceHelp.DebutTrace("ApplicationManager", "ReduceAndMaximize")
            Try
                ' Refresh drops the Process object's cached data, so MainWindowHandle is read
                ' fresh after the short wait.
                getProcess.Refresh()
                Thread.Sleep(100)
                Dim h As IntPtr = getProcess.MainWindowHandle
                Dim key As IntPtr = pioDialogBox.getForegroundHwnd
                ' The foreground is first set to whatever window currently holds it, then to
                ' Outlook's main window, in that order.
                pioDialogBox.setForeGroundHwnd(key)
                pioDialogBox.setForeGroundHwnd(h)
            Catch ex As System.Exception
                TraceHelp.FinTrace("ApplicationManager", "ReduceAndMaximize", "error : " & ex.ToString)
            End Try
            TraceHelp.FinTrace("ApplicationManager", "ReduceAndMaximize")
        End Sub


    End Class

End Namespace
