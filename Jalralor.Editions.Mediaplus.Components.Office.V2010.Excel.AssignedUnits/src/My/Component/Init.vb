Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Microsoft.Win32
Imports System.IO
Imports ResourceManager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports MsExcel = Microsoft.Office.Interop.Excel

Namespace My.Component

    ''' <summary>
    ''' Les opérations communes de la phase d'initialisation des AU Excel.
    ''' </summary>
    Friend NotInheritable Class Init

        ''' <summary>
        ''' Error numbers given to the WindowsApplicationException that wraps any other exception
        ''' raised in FinalTasks or OpenExcelWorkBook.
        ''' </summary>
        Private Enum enuExceptionNumber
            Init_FinalTasks_Error = 2180452
            Init_OpenExcelWorkBook_Error = 2180453
        End Enum

        ''' <summary>
        ''' Every member is Shared, and the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Opérations finales de l'initialisation : le dossier par défaut d'Excel devient le
        ''' dossier de l'apprenant (macro SetRep du classeur File_Macro, pendant de GetRep que
        ''' PreInit.SaveParamUser a lu), et les infobulles sont remises à leur affichage complet.
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal Resource As ResourceManager, ByVal SourceFilePath As String, ByVal StudentFolderPath As String)
            ' Starts as Nothing and is reset right after Close, so the Finally block closes the
            ' macro workbook only when a step failed while it was still open.
            Dim oMacro As MsExcel.Workbook = Nothing
            Dim oActive As MsExcel.Workbook = Nothing
            Dim oRegistryCU As RegistryKey = Nothing
            TraceHelp.DebutTrace("Init", "FinalTasks")
            Try
                ' Captured before Open, because opening the macro workbook makes it the active
                ' one.
                oActive = ApplicationManager.Application.ActiveWorkbook
                ' Needs ApplicationManager.Application to hold an instance; when it is Nothing,
                ' the resulting exception is wrapped with Init_FinalTasks_Error.
                oMacro = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(SourceFilePath, Resource.GetStringValue("File_Macro"))))
                ' The macro is addressed as File!Module.SetRep in the workbook just opened, with
                ' StudentFolderPath as its single argument, so it must run before that workbook is
                ' closed.
                ApplicationManager.Application.Run(Resource.GetStringValue("File_Macro") & "!" & Resource.GetStringValue("ModuleName_Macro") & ".SetRep", StudentFolderPath)
                oMacro.Close(False)
                oMacro = Nothing
                ' The exercise workbook opened before stays the active one.
                If oActive IsNot Nothing Then oActive.Activate()

                ' Opened writable; when the Office 14.0 Toolbars key is absent, OpenSubKey returns
                ' Nothing and the ScreenTip step is skipped.
                oRegistryCU = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars", True)
                If oRegistryCU IsNot Nothing Then
                    ' The value is overwritten with DWORD 0 only when it already exists, so no new
                    ' value is created in the user's registry.
                    If oRegistryCU.GetValue("ScreenTipScheme") IsNot Nothing Then
                        oRegistryCU.SetValue("ScreenTipScheme", 0, RegistryValueKind.DWord)
                    End If
                    oRegistryCU.Close()
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Init", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim LocalEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
                LocalEx.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
                Trace.TraceError("Error : " & LocalEx.ToString())
                TraceHelp.FinTrace("Init", "FinalTasks")
                Throw LocalEx
            Finally
                ' Closes without saving if an exception came between Open and the earlier Close.
                If oMacro IsNot Nothing Then oMacro.Close(False)
                oMacro = Nothing
                oActive = Nothing
                oRegistryCU = Nothing
            End Try
            ' Reached only on success; each exception path writes its own FinTrace before
            ' rethrowing.
            TraceHelp.FinTrace("Init", "FinalTasks")
        End Sub

        ''' <summary>
        ''' Ouvre le classeur de travail (File_DestinationName_1) du dossier donné, l'active et
        ''' agrandit sa fenêtre.
        ''' </summary>
        Friend Shared Function OpenExcelWorkBook(ByVal resources As ResourceManager, ByVal sFolderPath As String) As MsExcel.Workbook
            Dim oWorkbook As MsExcel.Workbook
            TraceHelp.DebutTrace("Init", "OpenExcelWorkBook")
            Try
                oWorkbook = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(sFolderPath, resources.GetStringValue("File_DestinationName_1"))))
                oWorkbook.Activate()
                ' ActiveWindow is the window of the workbook activated just before, so that is the
                ' one maximized.
                ApplicationManager.Application.ActiveWindow.WindowState = MsExcel.XlWindowState.xlMaximized
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Init", "OpenExcelWorkBook")
                Throw
            Catch ex As Exception
                Dim LocalEx As New WindowsApplicationException("Une erreur est survenue durant l'ouverture du classeur de travail", ex)
                LocalEx.ErrorNumber = enuExceptionNumber.Init_OpenExcelWorkBook_Error
                Trace.TraceError("Error : " & LocalEx.ToString())
                TraceHelp.FinTrace("Init", "OpenExcelWorkBook")
                Throw LocalEx
            End Try
            ' The workbook stays open and is handed to the caller, which holds the only reference
            ' kept from here.
            TraceHelp.FinTrace("Init", "OpenExcelWorkBook")
            Return oWorkbook
        End Function

    End Class

End Namespace
