' Adapts the base V1.Component.Manager lifecycle hooks to the PowerPoint component. Hide and show
' calls go to the current assigned unit, while focus and shutdown go to
' My.Component.ApplicationManager. Path lookups go through a Component.Paths object that SetPaths
' installs. BeforeQuit and Dispose both delete temporary files at a resource path and at its full
' template path, and Dispose also removes those folders. BeforeQuit can refuse the quit while the
' application reports itself busy.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.Windows.Forms

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint

    Public Class Manager
        Inherits V1.Component.Manager

#Region "Properties"

        ''' <summary>
        ''' Exposes the pioPaths field typed as Component.Paths, so code here can reach
        ''' FullTemplatePath and the object's default member; Paths(x) indexes the returned object,
        ''' since the property itself takes no argument.
        ''' </summary>
        Protected Overloads Property Paths() As Component.Paths
            Get
                Return pioPaths
            End Get
            Set(ByVal value As Component.Paths)
                pioPaths = value
            End Set
        End Property

#End Region

#Region "Functions"

        Protected Overrides Sub SetPaths()

            ' The object is created before MyBase.SetPaths, so the field already holds this
            ' component's Paths instance when the base call runs.
            Paths = New Component.Paths()
            MyBase.SetPaths()

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            Dim oFileHelper As New AssignedUnits.Tools.Common

            ' Base disposal and the application manager's disposal both finish before any file is
            ' touched. The files are then deleted by name, and afterwards the folders themselves,
            ' for the AuResources path and for its template path.
            MyBase.Dispose(disposing)

            My.Component.ApplicationManager.Dispose()

            ' suppression des fichiers temporaires.
            My.Component.ApplicationManager.deleteJALRALORTempFile(Paths(My.Component.Resources.AuResources))
            My.Component.ApplicationManager.deleteJALRALORTempFile(Paths.FullTemplatePath(My.Component.Resources.AuResources))

            ' delete folders
            oFileHelper.DeleteComplete(Paths(My.Component.Resources.AuResources))
            oFileHelper.DeleteComplete(Paths.FullTemplatePath(My.Component.Resources.AuResources))

        End Sub

        Protected Overrides Sub HideApplication()

            CurrentAU.HideApplication()

        End Sub

        Protected Overrides Sub ShowApplication()

            CurrentAU.ShowApplication()

        End Sub

        Protected Overrides Sub SetFocusApplication()

            My.Component.ApplicationManager.Activate(False)

        End Sub

        Protected Overrides Function BeforeQuit(ByRef msgboxContent As V1.Forms.MessageBoxContent) As Boolean

            Dim oDialogBox As AssignedUnits.Tools.DialogBox
            AssignedUnits.Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "BeforeQuit")

            ' These two checks are independent and run before the busy test, so for either Id the
            ' DialogBox close call has already happened even if the quit is then refused.
            If CurrentAU.Id = "2x5603" Then
                oDialogBox = New AssignedUnits.Tools.DialogBox
                oDialogBox.ClosePackageCDROMBdd(CurrentAU.Resources)
                oDialogBox = Nothing
            End If
            If CurrentAU.Id = "2x5604" Then
                oDialogBox = New AssignedUnits.Tools.DialogBox
                oDialogBox.CloseWordBdd(CurrentAU.Resources)
                oDialogBox = Nothing
            End If
            ' A busy application refuses the quit: msgboxContent is filled only on this path, the
            ' temporary files are kept, and the end trace records False.
            If My.Component.ApplicationManager.IsApplicationAlive() = My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then
                msgboxContent = New V1.Forms.MessageBoxContent() With {
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation,
                    .Message = Resources.GetStringValue("General_Message_AL"),
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                }
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "BeforeQuit", "False")
                Return False
            End If

            ' suppression des fichiers temporaires.
            My.Component.ApplicationManager.deleteJALRALORTempFile(Paths(CurrentAU.Resources))
            My.Component.ApplicationManager.deleteJALRALORTempFile(Paths.FullTemplatePath(CurrentAU.Resources))

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "BeforeQuit", "True")
            Return True

        End Function

        Protected Overrides Sub ResumeApplicationLayout()

            AssignedUnits.Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "ResumeApplicationLayout")

            ' The Try block holds no work; the Finally still pairs the end trace with DebutTrace
            ' so trace indentation returns to its earlier level.
            Try

            Finally
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "ResumeApplicationLayout")
            End Try

        End Sub

        Protected Overrides Sub SuspendApplicationLayout()

            AssignedUnits.Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "SuspendApplicationLayout")

            Try

            Finally
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "SuspendApplicationLayout")
            End Try

        End Sub

#End Region

    End Class

End Namespace
