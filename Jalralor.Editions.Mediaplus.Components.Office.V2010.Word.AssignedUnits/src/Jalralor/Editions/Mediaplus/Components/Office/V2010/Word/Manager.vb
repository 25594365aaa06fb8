Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits
Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Word

#Region "Class Manager"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gestion standard des applications
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class Manager
        Inherits Client.Plugin.Base.V1.Component.Manager

#Region "Membres privées"

        ''' <summary>
        ''' Numéros d'erreurs de la Class Manager
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' Erreur durant l'appel aux traitements à la fermeture de l'application
            ''' </summary>
            Manager_BeforeQuit_Error = 2204629
        End Enum

#End Region

#Region "Membres protégés"

        ''' <summary>
        ''' Propriété
        ''' </summary>
        Protected Shadows Property Paths() As Component.Paths
            Get
                Return pioPaths
            End Get
            Set(ByVal value As Component.Paths)
                pioPaths = value
            End Set
        End Property

        ''' <summary>
        ''' Changement des répertoires par défaut
        ''' </summary>
        Protected Overrides Sub SetPaths()
            ' The new Paths object is assigned before the base call, so it is already in place
            ' when MyBase.SetPaths runs.
            Paths = New Component.Paths()
            MyBase.SetPaths()
        End Sub

        ''' <summary>
        ''' Désallocator
        ''' </summary>
        ''' <param name="disposing">Dispose ?</param>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The application manager is disposed after the base, whatever the value of disposing.
            MyBase.Dispose(disposing)

            'Manager de l'application
            My.Component.ApplicationManager.Dispose()
        End Sub

        ''' <summary>
        ''' Cache l'application
        ''' </summary>
        Protected Overrides Sub HideApplication()
            Me.CurrentAU.HideApplication()
        End Sub

        ''' <summary>
        ''' Montre l'application
        ''' </summary>
        Protected Overrides Sub ShowApplication()
            Me.CurrentAU.ShowApplication()
        End Sub

        ''' <summary>
        ''' Focus de l'application
        ''' </summary>
        Protected Overrides Sub SetFocusApplication()

            My.Component.ApplicationManager.Activate()

        End Sub

        ''' <summary>
        ''' Traitements avant la fermeture de l'application
        ''' </summary>
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent) As Boolean
            AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "BeforeQuit")

            ' Web-page units return True before the dialog and busy checks, so they can always
            ' close. The cast sits outside the Try, so a failure here is not wrapped with this
            ' class's error number.
            If CType(Me.CurrentAU, AssignedUnits.AssignedUnitModel).Type = AssignedUnits.AssignedUnitModel.enuAuType.Html Then
                ' Every exit path calls FinTrace so that it pairs with the DebutTrace call at
                ' entry.
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BeforeQuit")
                Return True
            End If

            Dim oDialogBox As AssignedUnits.Tools.DialogBox = Nothing
            Try
                Try

                    'if comments are in open , word application crashes in close mode . ( It's an word application crash , not VPPM Plugin )  
                    If (CurrentAU.Id = "3x5306" Or CurrentAU.Id = "3x5307") AndAlso My.Component.ApplicationManager.getProcess IsNot Nothing Then
                        ' The find/replace dialog is closed only for these two unit ids and only
                        ' when the process exists. It runs before the busy test, so the dialog is
                        ' closed even if quitting is then refused.
                        oDialogBox = New AssignedUnits.Tools.DialogBox()
                        oDialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
                    End If

                    'Test si l'application est occupée
                    If My.Component.ApplicationManager.IsApplicationAlive() = My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then

                        'Création du message box
                        msgboxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                        ' msgboxContent is ByRef, so this warning goes back to the caller, and
                        ' returning False blocks the quit.
                        With msgboxContent
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                            .Message = Resources.GetStringValue("General_Message_AL")
                            .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                        End With

                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BeforeQuit")
                        Return False
                    End If

                Catch e As Editions.Common.Exceptions.WindowsApplicationException
                    ' Exceptions that are already WindowsApplicationException are rethrown
                    ' unchanged, so they are not wrapped a second time.
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BeforeQuit")
                    Throw
                Catch ex As Exception
                    ' Any other exception is wrapped and tagged with Manager_BeforeQuit_Error
                    ' before it is rethrown.
                    Dim ex2 As New Editions.Common.Exceptions.WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                        & Me.GetType().ToString, ex)
                    ex2.ErrorNumber = enuExceptionNumber.Manager_BeforeQuit_Error

                    Trace.TraceError("Error : " & ex2.ToString())
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BeforeQuit")
                    Throw ex2
                End Try

            Finally

                oDialogBox = Nothing
            End Try

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "BeforeQuit")
            Return True
        End Function

        ''' <summary>
        ''' Reprise de l'affichage dans l'Office.
        ''' </summary>
        Protected Overrides Sub ResumeApplicationLayout()
            Try
                ' Failures are swallowed, so a lost or unreachable Word instance never stops
                ' screen updates from resuming.
                If My.Component.ApplicationManager.Application IsNot Nothing Then
                    DirectCast(My.Component.ApplicationManager.Application, Global.Microsoft.Office.Interop.Word._Application).ScreenUpdating = True
                End If

            Catch ex As Exception
                'Erreur lors de l'activation de l'application
            End Try
        End Sub

        ''' <summary>
        ''' Suspension de l'affichage de l'Office.
        ''' </summary>
        Protected Overrides Sub SuspendApplicationLayout()
            Try
                ' Suspend and resume are meant to be paired. A failure here is ignored, and screen
                ' updating keeps its current state.
                If My.Component.ApplicationManager.Application IsNot Nothing Then
                    DirectCast(My.Component.ApplicationManager.Application, Global.Microsoft.Office.Interop.Word._Application).ScreenUpdating = False
                End If

            Catch ex As Exception
                'Erreur lors de la désactivation de l'application
            End Try
        End Sub

#End Region

    End Class

#End Region

End Namespace
