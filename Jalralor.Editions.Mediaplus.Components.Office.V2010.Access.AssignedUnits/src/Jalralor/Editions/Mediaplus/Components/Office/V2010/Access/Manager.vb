' Adapts the generic V1 component manager to Microsoft Access. It keeps an Access-specific Paths
' object in the base class's path field. Hide and show requests go to the current assigned unit,
' and focus requests go to the shared My.Component.ApplicationManager. It also decides whether the
' unit may quit: quitting is refused while ApplicationManager reports Access as busy, and a
' message is handed back for the caller to show. On disposal the base manager is torn down first
' and the shared ApplicationManager afterwards.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Access
    ''' <summary>Manager Class</summary>
    Public Class Manager
        Inherits V1.Component.Manager

#Region "Propriétés"
        ''' <summary>
        ''' Shadows the base Paths so callers get the Access-specific type. The value lives in the
        ''' base field pioPaths, so reading it throws InvalidCastException if that field holds a
        ''' Paths object of another type.
        ''' </summary>
        Protected Shadows Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
            Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
                MyBase.pioPaths = value
            End Set
            Get
                Return CType(MyBase.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            End Get
        End Property
#End Region

#Region "Initialisation"

        'Positionnement des paths fonctionnels (utilise Path de base)
        Protected Overrides Sub SetPaths()
            ' The Access Paths object is placed in pioPaths before MyBase.SetPaths runs, so the
            ' base setup finds this instance already in place.
            Me.Paths = New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
            MyBase.SetPaths()
        End Sub
#End Region

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            ' Runs after the base disposal, so the shared Access application is released last.
            My.Component.ApplicationManager.Dispose()
        End Sub

#Region "Méthodes surchargées"

        'Permet de caché l'application lançant l'AU
        Protected Overrides Sub HideApplication()
            CurrentAU.HideApplication()
        End Sub

        'Permer de rendre visible l'application contenant l'AU
        Protected Overrides Sub ShowApplication()
            CurrentAU.ShowApplication()
        End Sub

        'Permet de donner le focus à l'application contenant l'AU
        Protected Overrides Sub SetFocusApplication()
            My.Component.ApplicationManager.Activate()
        End Sub

        'Traitement effectué avant la fermeture de l'Au
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent) As Boolean
            Dim oDialogBox As New AssignedUnits.Tools.DialogBox
            TraceHelp.DebutTrace("Manager", "BeforeQuit")
            ' HTML units skip every check below and may always quit.
            If CType(Me.CurrentAU, AssignedUnits.AssignedUnitModel).Type = AssignedUnits.AssignedUnitModel.enuAuType.Html Then
                TraceHelp.FinTrace("Manager", "BeforeQuit")
                Return True
            Else
                ' For this one unit, an open Find/Replace dialog on the Access main window is
                ' closed before the busy check.
                If Me.CurrentAU.Id = "1x5109" Then
                    oDialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
                    oDialogBox = Nothing
                End If
                ' While Access is busy the quit is refused: msgboxContent is filled through ByRef
                ' with an OK box and exclamation icon using General_Message_AL and an empty title,
                ' for the caller to show, and False is returned.
                If My.Component.ApplicationManager.IsApplicationAlive = My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then
                    msgboxContent = New V1.Forms.MessageBoxContent() With {.Buttons = System.Windows.Forms.MessageBoxButtons.OK, .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation, .Message = Me.Resources.GetStringValue("General_Message_AL"), .Title = ""}
                    TraceHelp.FinTrace("Manager", "BeforeQuit")
                    Return False
                Else
                    TraceHelp.FinTrace("Manager", "BeforeQuit")
                    Return True
                End If
            End If
        End Function

        'Conctournement de bug empêchant la libération de la Database.
        Protected Overrides Sub ResumeApplicationLayout()
            Try
                ' Only the Application property is read; the value is dropped and any exception is
                ' ignored.
                Dim oApplication As Microsoft.Office.Interop.Access._Application = My.Component.ApplicationManager.Application
            Catch ex As Exception
                'rien
            End Try
        End Sub

        'Conctournement de bug empêchant la libération de la Database.
        Protected Overrides Sub SuspendApplicationLayout()
            Try
                Dim oApplication As Microsoft.Office.Interop.Access._Application = My.Component.ApplicationManager.Application
            Catch ex As Exception
                'rien
            End Try
        End Sub

#End Region

    End Class
End Namespace
