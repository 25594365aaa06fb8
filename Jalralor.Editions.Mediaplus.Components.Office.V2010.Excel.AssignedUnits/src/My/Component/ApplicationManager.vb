Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports MsExcel = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Diag = System.Diagnostics

Namespace My.Component

    ''' <summary>
    ''' Classe de gestion de l'objet global Excel (Application) et de son processus,
    ''' de leur instanciation et leur libération
    ''' </summary>
    Friend NotInheritable Class ApplicationManager

        Private Shared pioApplication As MsExcel.Application
        Private Shared pioProcess As Diag.Process
        Private Shared pioDialogBox As New DialogBox
        ''' <summary>
        ''' True when an Excel process already ran in this session before CreateNewApplication, so
        ''' Dispose leaves that instance open.
        ''' </summary>
        Private Shared bAppliExist As Boolean = False

        ''' <summary>
        ''' The caller's culture, kept by PreInit.CommonTasks before the thread switches to the UI
        ''' culture for the Office calls.
        ''' </summary>
        Friend Shared Property CultureInfo() As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture

        ''' <summary>
        ''' Accesseur en lecture de l'objet Application
        ''' </summary>
        Friend Shared ReadOnly Property Application() As MsExcel.Application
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
            ApplicationManager_IsApplicationAlive_Error = 2180460
            ApplicationManager_IsApplicationBusy_Error = 2180461
            ApplicationManager_CreateNewApplication_Error = 2180462
            ApplicationManager_IsPrinterExist_Error = 2180463
        End Enum

        ''' <summary>
        ''' Enumération des états de l'application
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

        ''' <summary>
        ''' Savoir si l'application Excel est active
        ''' </summary>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")
            Try
                If pioApplication Is Nothing Or pioProcess Is Nothing Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotCreated")
                    Return EnuApplicationSate.NotCreated
                End If

                ' The exit check comes first, so no call is made to a process already gone.
                If pioProcess.HasExited OrElse Not isStillApplication() Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                    Return EnuApplicationSate.HasExited
                End If

                'Excel occupé par une fenêtre modale
                If IsApplicationBusy() Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsBusy")
                    Return EnuApplicationSate.IsBusy
                End If

                If Not pioApplication.Visible Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotVisible")
                    Return EnuApplicationSate.NotVisible
                End If

                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "Ok")
                Return EnuApplicationSate.Ok

            Catch ex As System.Exception
                Dim objEx As New WindowsApplicationException("Une erreur est survenue lors de la vérification de l'état de l'application interactive", ex)
                objEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
                Trace.TraceError("Error : " & objEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive")
                Throw objEx
            End Try
        End Function

        ''' <summary>
        ''' Savoir si Excel est occupé : une boîte de dialogue modale est ouverte, ou Excel ne
        ''' répond pas (cellule en cours d'édition)
        ''' </summary>
        Friend Shared Function IsApplicationBusy() As Boolean
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationBusy")
            Try
                pioProcess.Refresh()
                Dim busy As Boolean = Not pioProcess.HasExited AndAlso (Not pioApplication.Ready OrElse pioDialogBox.hasChildWindowsOpened(pioProcess.MainWindowHandle))
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", busy.ToString())
                Return busy
            Catch ex As COMException
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "True")
                Return True
            Catch ex As System.Exception
                Dim objEx As New WindowsApplicationException("Une erreur est survenue lors de la vérification de l'occupation de l'application interactive", ex)
                objEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
                Trace.TraceError("Error : " & objEx.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy")
                Throw objEx
            End Try
        End Function

        ''' <summary>
        ''' Excel answers as long as its workbooks can be read.
        ''' </summary>
        Private Shared Function isStillApplication() As Boolean
            Try
                Return pioApplication.Workbooks.Count >= 0
            Catch ex As System.Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Créer une nouvelle instance de l'objet application, et retrouver son processus
        ''' </summary>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplication")
            Try
                Dim before As New List(Of Integer)
                For Each prc As Diag.Process In Diag.Process.GetProcessesByName(processName)
                    before.Add(prc.Id)
                Next
                bAppliExist = before.Count > 0

                pioApplication = New MsExcel.Application
                pioApplication.Visible = True

                ' The new process is the one that was not there before; when none is new, the
                ' running one is taken.
                pioProcess = Nothing
                For Each prc As Diag.Process In Diag.Process.GetProcessesByName(processName)
                    If pioProcess Is Nothing OrElse Not before.Contains(prc.Id) Then pioProcess = prc
                Next
                If pioProcess Is Nothing Then Throw New InvalidOperationException("No process named " & processName)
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
        ''' Mise au premier plan d'Excel
        ''' </summary>
        Friend Shared Sub Activate()
            TraceHelp.DebutTrace("ApplicationManager", "Activate")
            Try
                If pioApplication IsNot Nothing AndAlso pioProcess IsNot Nothing Then
                    If Not pioApplication.Visible Then pioApplication.Visible = True
                    pioProcess.Refresh()
                    pioDialogBox.setForeGroundHwnd(pioProcess.MainWindowHandle)
                End If
            Catch ex As System.Exception
                ' Excel reste où il est.
            End Try
            TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub

        ''' <summary>
        ''' Afficher Excel
        ''' </summary>
        Friend Shared Sub ShowApplication()
            TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")
            Activate()
            TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        ''' <summary>
        ''' Masquer Excel
        ''' </summary>
        Friend Shared Sub HideApplication()
            TraceHelp.DebutTrace("ApplicationManager", "HideApplication")
            Try
                If pioApplication IsNot Nothing Then pioApplication.Visible = False
            Catch ex As System.Exception
            End Try
            TraceHelp.FinTrace("ApplicationManager", "HideApplication")
        End Sub

        ''' <summary>
        ''' Fermer Excel sans enregistrer
        ''' </summary>
        Friend Shared Sub CloseApplication()
            TraceHelp.DebutTrace("ApplicationManager", "CloseApplication")
            Try
                If pioApplication IsNot Nothing Then
                    pioApplication.DisplayAlerts = False
                    pioApplication.Quit()
                End If
            Catch ex As System.Exception
                Trace.TraceWarning("Error : " & ex.Message)
            Finally
                ' Clearing the fields makes a later IsApplicationAlive report NotCreated.
                pioApplication = Nothing
                pioProcess = Nothing
            End Try
            TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
        End Sub

        ''' <summary>
        ''' libère l'objet Application : Excel n'est fermé que si le composant l'a lancé
        ''' </summary>
        Friend Shared Sub Dispose()
            TraceHelp.DebutTrace("ApplicationManager", "Dispose")
            If bAppliExist = False Then
                CloseApplication()
            End If
            TraceHelp.FinTrace("ApplicationManager", "Dispose")
        End Sub

        ''' <summary>
        ''' Permet de vérifier la présence d'une imprimante. S'il n'y en a pas,
        ''' on renvoie un message d'avertissement et l'on passe à l'AU suivante
        ''' </summary>
        Friend Shared Function IsPrinterExist(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim oMsgBoxContent As New MessageBoxContent
            TraceHelp.DebutTrace("ApplicationManager", "IsPrinterExist")
            Try
                If PrinterSettings.InstalledPrinters.Count = 0 Then
                    ' message : aucune imprimante disponible
                    With oMsgBoxContent
                        .Message = resources.GetStringValue("General_Message_BA")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist", "ShowDialogAndGoToNextAU")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, oMsgBoxContent)
                End If
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As System.Exception
                Dim mle As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                mle.ErrorNumber = enuExceptionNumber.ApplicationManager_IsPrinterExist_Error
                Trace.TraceError("Error : " & mle.ToString())
                TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Throw mle
            End Try
        End Function

    End Class

End Namespace
