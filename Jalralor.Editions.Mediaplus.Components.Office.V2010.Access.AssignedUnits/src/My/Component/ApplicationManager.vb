Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Diag = System.Diagnostics
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Namespace My.Component

    ''' <summary>
    ''' Holds the Access application the units work in: its creation, its process, its state
    ''' (alive, busy, visible), its showing and hiding, and the HTML container of the HTML units.
    ''' </summary>
    Friend NotInheritable Class ApplicationManager

        Private Shared pioApplication As AccessInterop.Application
        Private Shared pioHtmlContainerManager As HtmlContainerManager
        Private Shared pioProcess As Diag.Process
        Private Shared pioDialogBox As New DialogBox
        ''' <summary>
        ''' True when a process with this name already ran before CreateNewApplication, so Dispose
        ''' leaves that instance open.
        ''' </summary>
        Private Shared bAppliExist As Boolean = False

        ''' <summary>The ProgID the installed application registers.</summary>
        Private Const ApplicationProgID As String = "Access.Application.14"

        Friend Enum enuExceptionNumber
            ApplicationManager_IsApplicationAlive_Error = 2224453
            ApplicationManager_IsApplicationBusy_Error = 2224454
            ApplicationManager_CreateNewApplication_Error = 2224455
            ApplicationManager_IsPrinterExist_Error = 2224456
        End Enum

        ''' <summary>
        ''' Etats de l'application. None is the first member, so an unset variable reads as None.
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

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property Application() As AccessInterop.Application
            Get
                Return pioApplication
            End Get
        End Property

        Friend Shared ReadOnly Property getProcess() As Diag.Process
            Get
                Return pioProcess
            End Get
        End Property

        ''' <summary>
        ''' The type registered under a ProgID. Where the platform has no COM registry
        ''' (GetTypeFromProgID not implemented), a class carrying that ProgId attribute in the
        ''' assemblies this component references stands for it.
        ''' </summary>
        Friend Shared Function GetTypeFromProgID(ByVal progID As String) As Type
            Try
                Return Type.GetTypeFromProgID(progID)
            Catch ex As NotImplementedException
                For Each name As Reflection.AssemblyName In GetType(ApplicationManager).Assembly.GetReferencedAssemblies()
                    For Each t As Type In Reflection.Assembly.Load(name).GetExportedTypes()
                        Dim attribute As ProgIdAttribute = CType(System.Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
                        If attribute IsNot Nothing AndAlso String.Equals(attribute.Value, progID, StringComparison.OrdinalIgnoreCase) Then Return t
                    Next
                Next
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' L'état de l'application Access : non installée, non créée, terminée, occupée par une
        ''' fenêtre modale, cachée ou prête.
        ''' </summary>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")
            Try
                If GetTypeFromProgID(ApplicationProgID) Is Nothing Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsNotInstalled")
                    Return EnuApplicationSate.IsNotInstalled
                End If
                If pioApplication Is Nothing OrElse pioProcess Is Nothing Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotCreated")
                    Return EnuApplicationSate.NotCreated
                End If
                ' The exit check comes first so no call is made to a process that is gone.
                If pioProcess.HasExited Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                    Return EnuApplicationSate.HasExited
                End If
                If IsApplicationBusy() Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsBusy")
                    Return EnuApplicationSate.IsBusy
                End If
                Dim bVisible As Boolean
                Try
                    bVisible = pioApplication.Visible
                Catch ex As Exception
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                    Return EnuApplicationSate.HasExited
                End Try
                If Not bVisible Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotVisible")
                    Return EnuApplicationSate.NotVisible
                End If
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "Ok")
                Return EnuApplicationSate.Ok
            Catch ex As System.Exception
                Dim objEx As New WindowsApplicationException("Une erreur est survenue lors de la récupération de l'état de l'application interactive", ex)
                objEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
                Trace.TraceError("Error : " & objEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive")
                Throw objEx
            End Try
        End Function

        ''' <summary>
        ''' True while a modal window holds the application: a dialog owned by its main window,
        ''' or a call refused by the application (COMException).
        ''' </summary>
        Friend Shared Function IsApplicationBusy() As Boolean
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationBusy")
            Try
                If Not pioProcess.HasExited AndAlso pioDialogBox.hasDialogBoxOpened(pioProcess.MainWindowHandle) Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "True")
                    Return True
                End If
                Dim bUserControl As Boolean = pioApplication.UserControl
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "False")
                Return False
            Catch ex As COMException
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "True")
                Return True
            Catch ex As System.Exception
                Dim objEx As New WindowsApplicationException("Une erreur est survenue lors de la vérification de l'activité de l'application interactive", ex)
                objEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
                Trace.TraceError("Error : " & objEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy")
                Throw objEx
            End Try
        End Function

        ''' <summary>
        ''' Crée une nouvelle instance de l'application (cachée) et retrouve son processus.
        ''' </summary>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplication")
            Try
                Dim before As Diag.Process() = Diag.Process.GetProcessesByName(processName)
                bAppliExist = before.Length <> 0
                pioApplication = New AccessInterop.Application
                ' The new process is the one that was not there before the creation.
                pioProcess = Nothing
                For Each candidate As Diag.Process In Diag.Process.GetProcessesByName(processName)
                    If Not Array.Exists(before, Function(p) p.Id = candidate.Id) Then pioProcess = candidate
                Next
                If pioProcess Is Nothing AndAlso before.Length <> 0 Then pioProcess = before(0)
                If pioProcess Is Nothing Then Throw New InvalidOperationException("Aucun processus " & processName & " après la création de l'application")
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
        ''' The object of that name and type in the current database (table, query, form, report,
        ''' macro, module), or Nothing when there is none.
        ''' </summary>
        Friend Shared Function getObjectInCurrentDb(ByVal sName As String, ByVal eObjectType As AccessInterop.AcObjectType) As AccessInterop.AccessObject
            TraceHelp.DebutTrace("ApplicationManager", "getObjectInCurrentDb")
            Dim oObjects As AccessInterop.AllObjects = Nothing
            Select Case eObjectType
                Case AccessInterop.AcObjectType.acTable
                    oObjects = pioApplication.CurrentData.AllTables
                Case AccessInterop.AcObjectType.acQuery
                    oObjects = pioApplication.CurrentData.AllQueries
                Case AccessInterop.AcObjectType.acForm
                    oObjects = pioApplication.CurrentProject.AllForms
                Case AccessInterop.AcObjectType.acReport
                    oObjects = pioApplication.CurrentProject.AllReports
                Case AccessInterop.AcObjectType.acMacro
                    oObjects = pioApplication.CurrentProject.AllMacros
                Case AccessInterop.AcObjectType.acModule
                    oObjects = pioApplication.CurrentProject.AllModules
            End Select
            If oObjects IsNot Nothing Then
                For Each oObject As AccessInterop.AccessObject In oObjects
                    If String.Equals(oObject.Name, sName, StringComparison.OrdinalIgnoreCase) Then
                        TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb", oObject.Name)
                        Return oObject
                    End If
                Next
            End If
            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb", "Nothing")
            Return Nothing
        End Function

        ''' <summary>Ferme la base de données courante et quitte l'application.</summary>
        Friend Shared Sub CloseApplication()
            TraceHelp.DebutTrace("ApplicationManager", "CloseApplication")
            Try
                If pioApplication IsNot Nothing Then
                    Try
                        pioApplication.CloseCurrentDatabase()
                    Catch ex As COMException
                        ' no database open
                    End Try
                    pioApplication.Quit()
                    If Marshal.IsComObject(pioApplication) Then Marshal.FinalReleaseComObject(pioApplication)
                End If
            Catch ex As System.Exception
                Trace.TraceWarning("Error : " & ex.Message)
            Finally
                ' Clearing the fields makes a later IsApplicationAlive report NotCreated.
                pioApplication = Nothing
                pioProcess = Nothing
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
        End Sub

        ''' <summary>
        ''' Closes the application when this component started it; an instance that was already
        ''' running stays open. The HTML container goes too.
        ''' </summary>
        Friend Shared Sub Dispose()
            TraceHelp.DebutTrace("ApplicationManager", "Dispose")
            CloseHtmlContainer()
            If bAppliExist = False Then CloseApplication()
            TraceHelp.FinTrace("ApplicationManager", "Dispose")
        End Sub

        ''' <summary>Met l'application au premier plan.</summary>
        Friend Shared Sub Activate()
            TraceHelp.DebutTrace("ApplicationManager", "Activate")
            Try
                If pioApplication IsNot Nothing AndAlso pioProcess IsNot Nothing Then
                    pioProcess.Refresh()
                    pioDialogBox.setForeGroundHwnd(pioProcess.MainWindowHandle)
                End If
            Catch ex As System.Exception
                Trace.TraceWarning("Warning: " & ex.Message)
            End Try
            TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub

        ''' <summary>Rend l'application visible et la laisse à l'utilisateur.</summary>
        Friend Shared Sub ShowApplication()
            TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")
            Try
                If pioApplication IsNot Nothing Then
                    pioApplication.Visible = True
                    pioApplication.UserControl = True
                    Activate()
                End If
            Catch ex As System.Exception
                TraceHelp.FinTrace("ApplicationManager", "ShowApplication", "error : " & ex.ToString)
                Return
            End Try
            TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        ''' <summary>
        ''' Masque l'application : the window stays as it is (a hidden Access reads as NotVisible,
        ''' which the next phases would take for a lost application).
        ''' </summary>
        Friend Shared Sub HideApplication()
            TraceHelp.DebutTrace("ApplicationManager", "HideApplication")
            TraceHelp.FinTrace("ApplicationManager", "HideApplication")
        End Sub

        ''' <summary>
        ''' Vérifie la présence d'une imprimante ; sans imprimante, un avertissement est donné et
        ''' l'unité passe à la suivante.
        ''' </summary>
        Friend Shared Function IsPrinterExist(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As AssignedUnit.ReadyState
            Dim oMsgBoxContent As New MessageBoxContent
            TraceHelp.DebutTrace("ApplicationManager", "IsPrinterExist")
            Try
                If PrinterSettings.InstalledPrinters.Count = 0 Then
                    With oMsgBoxContent
                        .Message = resources.GetStringValue("General_Message_BA")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist", "ShowDialogAndGoToNextAU")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, oMsgBoxContent)
                End If
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As System.Exception
                Dim newException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                newException.ErrorNumber = enuExceptionNumber.ApplicationManager_IsPrinterExist_Error
                Trace.TraceError("Error : " & newException.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Throw newException
            End Try
        End Function

#Region "HtmlContainer"
        Friend Shared ReadOnly Property HtmlContainer() As HtmlContainerManager
            Get
                Return pioHtmlContainerManager
            End Get
        End Property

        ''' <summary>Crée la fenêtre Html (une seule) avec le titre de l'unité.</summary>
        Friend Shared Sub InitHtmlContainer(ByVal formCaption As String)
            If pioHtmlContainerManager Is Nothing Then pioHtmlContainerManager = New HtmlContainerManager
            pioHtmlContainerManager.SetCaption(formCaption)
        End Sub

        Friend Shared Sub ShowHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "ShowHtmlContainer")
            If pioHtmlContainerManager IsNot Nothing Then
                pioHtmlContainerManager.Show()
                If pioHtmlContainerManager.Form IsNot Nothing AndAlso Not pioHtmlContainerManager.Form.IsDisposed Then pioHtmlContainerManager.Form.Activate()
            End If
            TraceHelp.FinTrace("ApplicationManager", "ShowHtmlContainer")
        End Sub

        Friend Shared Sub HideHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "HideHtmlContainer")
            If pioHtmlContainerManager IsNot Nothing Then pioHtmlContainerManager.Hide()
            TraceHelp.FinTrace("ApplicationManager", "HideHtmlContainer")
        End Sub

        ''' <summary>Ferme et libère la fenêtre Html; the next InitHtmlContainer builds a new one.</summary>
        Friend Shared Sub CloseHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "CloseHtmlContainer")
            If pioHtmlContainerManager IsNot Nothing Then
                If Not pioHtmlContainerManager.Form.IsDisposed Then pioHtmlContainerManager.Close()
                pioHtmlContainerManager.Dispose()
            End If
            pioHtmlContainerManager = Nothing
            TraceHelp.FinTrace("ApplicationManager", "CloseHtmlContainer")
        End Sub
#End Region

    End Class

End Namespace
