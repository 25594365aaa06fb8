' Adapts the base plugin manager to this component. Paths is narrowed to Component.Paths. Focus,
' the quit check and disposal go to My.Component.ApplicationManager. Hide and show go to
' CurrentAU. BeforeQuit refuses to quit while the application is busy, showing the same warning as
' TestComplete.CommonTasks.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits
Imports Jalralor.Editions.Common.Exceptions

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
    ''' <summary>
    ''' Classe de management du composant
    ''' </summary>
    Public Class Manager
        Inherits Client.Plugin.Base.V1.Component.Manager

        ''' <summary>
        ''' Shadows the base Paths so code here sees Component.Paths, while both accessors still go
        ''' through the inherited pioPaths field.
        ''' </summary>
        Protected Shadows Property Paths() As Component.Paths
            Set(ByVal value As Component.Paths)
                pioPaths = value
            End Set
            Get
                ' CType throws InvalidCastException if pioPaths holds an object that is not a
                ' Component.Paths.
                Return CType(pioPaths, Component.Paths)
            End Get
        End Property

        Protected Overrides Sub SetPaths()
            ' Assigned before MyBase.SetPaths, so the field already holds the component's paths
            ' object when the base method runs.
            Me.Paths = New Component.Paths()
            MyBase.SetPaths()
        End Sub

        Protected Overrides Sub SetFocusApplication()
            My.Component.ApplicationManager.Activate(True)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
            ' The base dispose runs first, and the application manager is released after it.
            My.Component.ApplicationManager.Dispose()
        End Sub

        Protected Overrides Sub HideApplication()
            CurrentAU.HideApplication()
        End Sub

        Protected Overrides Sub ShowApplication()
            CurrentAU.ShowApplication()
        End Sub

        Protected Overrides Function BeforeQuit(ByRef msgboxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent) As Boolean
            ' Only the IsBusy state blocks quitting. Any other state returns True and leaves
            ' msgboxContent as it was passed in.
            If (My.Component.ApplicationManager.IsApplicationAlive() = My.Component.ApplicationManager.EnuApplicationSate.IsBusy) Then
                msgboxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                With msgboxContent
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                    .Message = Resources.GetStringValue("General_Message_AL")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                End With
                Return False
            End If
            Return True
        End Function

        Protected Overrides Sub ResumeApplicationLayout()
            Try
            Catch ex As Exception
            End Try
        End Sub

        Protected Overrides Sub SuspendApplicationLayout()
            Try
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
