' Adapts the plugin base component manager's lifecycle hooks to an Excel application held by
' ApplicationManager. Focus, disposal and screen updating go through ApplicationManager, while
' showing and hiding go through CurrentAU. BeforeQuit decides whether the host may quit: HTML
' units pass at once, two specific unit ids first run dialog cleanup, and quitting is refused with
' a warning when the application is busy or not in an Ok edit state.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Component

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel
    Public Class Manager
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component.Manager


        ''' <summary>
        ''' Overloads the base Paths with this component's Paths type and stores it in pioPaths.
        ''' </summary>
        Protected Overloads Property Paths() As Paths
            Get
                Return pioPaths
            End Get
            Set(ByVal value As Paths)
                pioPaths = value
            End Set
        End Property

        Protected Overrides Sub SetPaths()
            ' The new Paths is assigned before MyBase.SetPaths runs, so it is already in place
            ' during base setup.
            Paths = New Paths()
            MyBase.SetPaths()
        End Sub

        Protected Overrides Sub SetFocusApplication()
            My.Component.ApplicationManager.Activate()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Base disposal runs first, then the application manager is disposed.
            MyBase.Dispose(disposing)
            My.Component.ApplicationManager.Dispose()
        End Sub

        Protected Overrides Sub HideApplication()
            CurrentAU.HideApplication()
        End Sub

        Protected Overrides Sub ShowApplication()
            CurrentAU.ShowApplication()
        End Sub

        ''' <summary>
        ''' Returns True to let quitting proceed; every False return first sets msgboxContent to a
        ''' warning with an OK button and an empty title.
        ''' </summary>
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent) As Boolean
            Tools.TraceHelp.DebutTrace("Manager", "BeforeQuit")

            'Pour l'UA HTML pas de fenêtre "Application Busy" car l'hôte s'arrête avec la ressource.
            If CType(CurrentAU, AssignedUnitModel).Type = AssignedUnitModel.enuAuType.Html Then
                Tools.TraceHelp.FinTrace("Manager", "BeforeQuit")
                Return True
            End If

            'On teste si application busy
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Unit-specific cleanup runs before the busy and edit-mode checks, so it happens even
            ' when quitting is then refused.
            If CurrentAU.Id = "4x5508" Then
                Dim dialog As Tools.AccessibleDialog = New Tools.AccessibleDialog(CurrentAU.Resources)
                dialog.CloseEvaluateBdd()
                dialog = Nothing

            ElseIf CurrentAU.Id = "4x5713" Then
                Dim dialog As Tools.AccessibleDialog = New Tools.AccessibleDialog(CurrentAU.Resources)
                Dim common As Tools.Common = New Tools.Common()

                dialog.solverParam = New Tools.AccessibleDialog.SolverParameters()
                Dim listBddText As List(Of String) = New List(Of String)

                ' The five keys differ only by their two-letter suffix, which is also passed on to
                ' SetSolverParameters.
                listBddText.Add("Var_BddTitle_De")
                listBddText.Add("Var_BddTitle_En")
                listBddText.Add("Var_BddTitle_Es")
                listBddText.Add("Var_BddTitle_Fr")
                listBddText.Add("Var_BddTitle_Nl")

                ' Each pass reads the title from CurrentAU.Resources, sets parameters using the
                ' suffix and this manager's Resources, then calls CloseSolverBdd. For example,
                ' "Var_BddTitle_Fr" gives the suffix "Fr", so CloseSolverBdd runs five times.
                For index As Integer = 0 To listBddText.Count - 1
                    dialog.solverParam.BddTitle = CType(CurrentAU.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue(listBddText(index))
                    common.SetSolverParameters(dialog.solverParam, Right(listBddText(index), 2), Resources)
                    dialog.CloseSolverBdd()
                Next

                dialog.solverParam = Nothing

                dialog = Nothing
                common = Nothing
            End If

            ' A busy application blocks quitting before the edit-mode test is reached.
            If My.Component.ApplicationManager.IsApplicationAlive() = My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then
                msgboxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                With msgboxContent
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                    .Message = Resources.GetStringValue("General_Message_AL")
                    .Title = ""
                End With
                Tools.TraceHelp.FinTrace("Manager", "BeforeQuit")
                Return False
            End If

            'On teste le mode edition
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Any state other than Ok refuses the quit with the same message as the busy case.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                msgboxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                With msgboxContent
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                    .Message = Resources.GetStringValue("General_Message_AL")
                    .Title = ""
                End With
                Tools.TraceHelp.FinTrace("Manager", "BeforeQuit")
                Return False
            End If
            ' FinTrace is called on each return path, so every DebutTrace has a matching end.
            Tools.TraceHelp.FinTrace("Manager", "BeforeQuit")
            Return True
        End Function

        Protected Overrides Sub ResumeApplicationLayout()
            ' Screen updating is only changed when an application exists, and any exception is
            ' swallowed so that resuming never fails.
            Try
                If My.Component.ApplicationManager.Application IsNot Nothing Then
                    My.Component.ApplicationManager.Application.ScreenUpdating = True
                End If
            Catch ex As Exception
                ' eat all exception
            End Try
        End Sub

        Protected Overrides Sub SuspendApplicationLayout()
            ' This mirrors ResumeApplicationLayout, turning screen updating off under the same
            ' guard.
            Try
                If My.Component.ApplicationManager.Application IsNot Nothing Then
                    My.Component.ApplicationManager.Application.ScreenUpdating = False
                End If
            Catch ex As Exception
                ' eat all exception
            End Try
        End Sub

    End Class
End Namespace
