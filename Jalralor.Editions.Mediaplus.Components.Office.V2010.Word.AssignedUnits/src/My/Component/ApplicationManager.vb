Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Runtime.InteropServices
Imports MsWord = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Diag = System.Diagnostics

Namespace My.Component

    ''' <summary>
    ''' Classe de gestion de l'objet global Word (Application) et de son processus,
    ''' de leur instanciation et leur libération, et de la fenêtre Html des AU animées
    ''' </summary>
    Friend NotInheritable Class ApplicationManager

        Private Shared pioApplication As MsWord.Application
        Private Shared pioHtmlContainerManager As HtmlContainerManager
        Private Shared pioProcess As Diag.Process
        Private Shared pioDialogBox As New DialogBox
        ''' <summary>
        ''' True when a Word process already ran in this session before CreateNewApplication, so
        ''' Dispose leaves that instance open.
        ''' </summary>
        Private Shared bAppliExist As Boolean = False

        ''' <summary>
        ''' Accesseur en lecture de l'objet Application
        ''' </summary>
        Friend Shared ReadOnly Property Application() As MsWord.Application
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
            ApplicationManager_IsApplicationAlive_Error = 2204640
            ApplicationManager_IsApplicationBusy_Error = 2204641
            ApplicationManager_CreateNewApplication_Error = 2204642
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
        ''' Savoir si l'application Word est active
        ''' </summary>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")
            Try
                'Word n'est pas installé
                If Type.GetType("Microsoft.Office.Interop.Word.ApplicationClass, Microsoft.Office.Interop.Word", False) Is Nothing Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsNotInstalled")
                    Return EnuApplicationSate.IsNotInstalled
                End If

                If pioApplication Is Nothing Or pioProcess Is Nothing Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotCreated")
                    Return EnuApplicationSate.NotCreated
                End If

                ' The exit check comes first, so no call is made to a process already gone.
                If pioProcess.HasExited OrElse Not isStillApplication() Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                    Return EnuApplicationSate.HasExited
                End If

                'Word occupé par une fenêtre modale
                If IsApplicationBusy() Then
                    TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsBusy")
                    Return EnuApplicationSate.IsBusy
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
        ''' Savoir si Word est occupé par une boîte de dialogue modale
        ''' </summary>
        Friend Shared Function IsApplicationBusy() As Boolean
            TraceHelp.DebutTrace("ApplicationManager", "IsApplicationBusy")
            Try
                pioProcess.Refresh()
                Dim busy As Boolean = Not pioProcess.HasExited AndAlso pioDialogBox.hasChildWindowsOpened(pioProcess.MainWindowHandle)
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
        ''' Word answers as long as its documents can be read.
        ''' </summary>
        Private Shared Function isStillApplication() As Boolean
            Try
                Return pioApplication.Documents.Count >= 0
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

                pioApplication = New MsWord.ApplicationClass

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
        ''' Mise au premier plan de Word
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
                ' Word reste où il est.
            End Try
            TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub

        ''' <summary>
        ''' Afficher Word
        ''' </summary>
        Friend Shared Sub ShowApplication()
            TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")
            Activate()
            TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        ''' <summary>
        ''' Masquer Word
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
        ''' Fermer Word sans enregistrer
        ''' </summary>
        Friend Shared Sub CloseApplication()
            TraceHelp.DebutTrace("ApplicationManager", "CloseApplication")
            Try
                If pioApplication IsNot Nothing Then
                    pioApplication.Quit(SaveChanges:=MsWord.WdSaveOptions.wdDoNotSaveChanges)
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
        ''' libère l'objet Application : Word n'est fermé que si le composant l'a lancé
        ''' </summary>
        Friend Shared Sub Dispose()
            TraceHelp.DebutTrace("ApplicationManager", "Dispose")
            CloseHtmlContainer()
            If bAppliExist = False Then
                CloseApplication()
            End If
            TraceHelp.FinTrace("ApplicationManager", "Dispose")
        End Sub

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
        ''' Initialiser la fenêtre Html avec le titre écran de l'AU traitée
        ''' </summary>
        Friend Shared Sub InitHtmlContainer(ByVal formCaption As String)
            If pioHtmlContainerManager Is Nothing Then
                pioHtmlContainerManager = New HtmlContainerManager
            End If
            pioHtmlContainerManager.SetCaption(formCaption)
        End Sub

        ''' <summary>
        ''' Afficher la fenêtre Html (Word masqué)
        ''' </summary>
        Friend Shared Sub ShowHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "ShowHtmlContainer")
            HideApplication()
            If pioHtmlContainerManager IsNot Nothing Then
                pioHtmlContainerManager.Show()
                If pioHtmlContainerManager.Form IsNot Nothing AndAlso Not pioHtmlContainerManager.Form.IsDisposed Then
                    pioHtmlContainerManager.Form.Activate()
                End If
            End If
            TraceHelp.FinTrace("ApplicationManager", "ShowHtmlContainer")
        End Sub

        ''' <summary>
        ''' Masquer la fenêtre Html
        ''' </summary>
        Friend Shared Sub HideHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "HideHtmlContainer")
            If pioHtmlContainerManager IsNot Nothing Then
                pioHtmlContainerManager.Hide()
            End If
            TraceHelp.FinTrace("ApplicationManager", "HideHtmlContainer")
        End Sub

        ''' <summary>
        ''' Fermer la fenêtre Html; la suivante sera recréée par InitHtmlContainer
        ''' </summary>
        Friend Shared Sub CloseHtmlContainer()
            TraceHelp.DebutTrace("ApplicationManager", "CloseHtmlContainer")
            If pioHtmlContainerManager IsNot Nothing Then
                If pioHtmlContainerManager.Form IsNot Nothing AndAlso Not pioHtmlContainerManager.Form.IsDisposed Then
                    pioHtmlContainerManager.Close()
                End If
                pioHtmlContainerManager.Dispose()
            End If
            pioHtmlContainerManager = Nothing
            TraceHelp.FinTrace("ApplicationManager", "CloseHtmlContainer")
        End Sub
#End Region

    End Class

End Namespace
