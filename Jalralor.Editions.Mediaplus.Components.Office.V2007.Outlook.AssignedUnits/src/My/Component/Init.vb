' Brings the active Outlook Explorer window forward at the end of initialisation. FinalTasks finds
' that window by its caption through a DialogBox helper, using the Application held by
' ApplicationManager, so CreateNewApplication must have run first. Errors other than
' WindowsApplicationException are wrapped with this class's error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools

Namespace My.Component
Friend NotInheritable Class Init

#Region "Enumerations"

    Friend Enum enuExceptionNumber
        Init_FinalTasks_Error = 2043745
    End Enum

#End Region

#Region "Private variables members"

    ''' <summary>
    ''' One shared helper instance serves every call for window lookup and show-state changes.
    ''' </summary>
    Private Shared piodialogBox As DialogBox = New DialogBox()

#End Region

    Friend Shared Sub FinalTasks(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager)

        Dim hwndActiveExplorer As IntPtr

        Trace.Indent()

        Try

            'récupération de la fenêtre active ( Explorer )
            hwndActiveExplorer = piodialogBox.getHwndWindow(ApplicationManager.Application.ActiveExplorer().Caption)

            ' --> permet de ramener à soi le menu ( F_Import  )
            piodialogBox.showHwndWindow(hwndActiveExplorer, DialogBox.enuWindowShowStyle.ShowMinimized)
            ' Both calls target the handle found by caption: the window is minimized first, then
            ' maximized.
            piodialogBox.showHwndWindow(hwndActiveExplorer, DialogBox.enuWindowShowStyle.ShowMaximized)

        Catch woEx As WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim oWoEx As WindowsApplicationException
            oWoEx = New WindowsApplicationException("Une erreur est survenue durant l'appel Init.FinalTasks pour la finalisation de l'init de chaque question", ex)
            Trace.TraceError("Error : " & oWoEx.ToString())
            oWoEx.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
            Throw oWoEx

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function Init.FinalTasks")
        End Try

    End Sub

End Class

''' <summary>
''' Has only a private constructor and no members, so it cannot be instantiated.
''' </summary>
Friend NotInheritable Class InitComplete

    Private Sub New()

    End Sub

End Class

End Namespace
