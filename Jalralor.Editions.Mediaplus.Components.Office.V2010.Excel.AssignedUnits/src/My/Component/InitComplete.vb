' Applies start-up settings to the active Excel workbook from tables whose rows hold a worksheet
' index in column 0 and a range address in column 1. CreateComment attaches a hidden comment with
' a resource text to every cell of each listed range. ActiveCell activates each listed sheet and
' selects its range. Both use the active workbook rather than the workbook argument. Both let a
' WindowsApplicationException pass unchanged and wrap any other error in one carrying a
' method-specific number.
Imports System
Imports System.Diagnostics
Imports Jalralor.Editions.Common.Exceptions
Imports Office_S = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Namespace My.Component
    Friend NotInheritable Class InitComplete

        Private Enum enuExceptionNumber
            InitComplete_CreateComment_Error = 2179399
            InitComplete_ActiveCell_Error = 2179400
        End Enum

        Friend Shared Sub CreateComment(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As Office_S.Workbook, ByVal tCells As Object(,))

            Dim oRange As Office_S.Range = Nothing
            Dim oSheet As Office_S.Worksheet = Nothing
            Dim i As Integer = Nothing
            Dim oc As Office_S.Range = Nothing

            TraceHelp.DebutTrace("InitComplete", "CreateComment")

            Try

                ' The oWorkbook argument is replaced here, so the caller's workbook is never read.
                oWorkbook = ApplicationManager.Application.ActiveWorkbook

                ' UBound gives the upper bound of the first dimension, so i walks the rows. For a
                ' row {2, "B2:B4"}, the three cells B2, B3 and B4 of the second worksheet each get
                ' the comment.
                For i = 0 To UBound(tCells)
                    oSheet = oWorkbook.Worksheets(CInt(tCells(i, 0)))

                    oRange = oSheet.Range(CStr(tCells(i, 1)))

                    For Each oc In oRange
                        ' NoteText sets the cell's comment text and creates the comment where
                        ' there is none. Hiding it afterwards leaves it shown only when the cell
                        ' is hovered.
                        oc.NoteText(resources.GetStringValue("Comment_General"))
                        oc.Comment.Visible = False
                    Next

                Next
                TraceHelp.FinTrace("InitComplete", "CreateComment")

            Catch oEx As WindowsApplicationException
                TraceHelp.FinTrace("InitComplete", "CreateComment")
                ' Rethrown as is, so the error number set deeper is kept.
                Throw

            Catch oEx As Exception

                Dim oex_windowsapplicationException As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", oEx)
                oex_windowsapplicationException.ErrorNumber = enuExceptionNumber.InitComplete_CreateComment_Error
                Trace.TraceError("Error : " + oex_windowsapplicationException.ToString())
                TraceHelp.FinTrace("InitComplete", "CreateComment")
                Throw oex_windowsapplicationException

            Finally

                ' Clearing the COM references here runs on success and on failure alike.
                oWorkbook = Nothing
                oSheet = Nothing
                oRange = Nothing
                oc = Nothing

            End Try

        End Sub

        Friend Shared Sub ActiveCell(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As Office_S.Workbook, ByVal tActiveCells As Object(,))

            Dim oRange As Office_S.Range = Nothing
            Dim oSheet As Office_S.Worksheet = Nothing
            Dim i As Integer = Nothing
            Dim oc As Office_S.Range = Nothing

            TraceHelp.DebutTrace("InitComplete", "ActiveCell")

            Try

                oWorkbook = ApplicationManager.Application.ActiveWorkbook

                ' Rows are handled in order, so the sheet and range of the last row stay active
                ' and selected.
                For i = 0 To UBound(tActiveCells)
                    oSheet = oWorkbook.Worksheets(CInt(tActiveCells(i, 0)))
                    ' The sheet must be active before its range can be selected, which is why
                    ' Activate comes first.
                    oSheet.Activate()
                    oRange = oSheet.Range(CStr(tActiveCells(i, 1)))
                    oRange.Select()
                Next
                TraceHelp.FinTrace("InitComplete", "ActiveCell")

            Catch oEx As WindowsApplicationException
                TraceHelp.FinTrace("InitComplete", "ActiveCell")
                Throw

            Catch oEx As Exception

                Dim oex_windowsapplicationException As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", oEx)
                oex_windowsapplicationException.ErrorNumber = enuExceptionNumber.InitComplete_ActiveCell_Error
                Trace.TraceError("Error : " + oex_windowsapplicationException.ToString())
                TraceHelp.FinTrace("InitComplete", "ActiveCell")
                Throw oex_windowsapplicationException

            Finally

                oWorkbook = Nothing
                oSheet = Nothing
                oRange = Nothing
                oc = Nothing

            End Try

        End Sub

    End Class
End Namespace
