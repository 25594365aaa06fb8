' Shared checks and setup steps run before an Excel-based assigned unit starts: verifying that
' Excel is installed, getting a running Excel instance with no workbooks open, reading a few user
' settings, making sure the Solver add-in is loaded, and confirming that a local HTML resource
' exists. The check methods return a ReadyState, either Ok or a ShowDialog variant carrying a
' warning MessageBoxContent whose text comes from the supplied ResourceManager. SaveParamUser and
' HasSolverPlugin work on ApplicationManager.Application, which CommonTasks creates when the
' existing instance is not usable. Each Friend method opens and closes a trace. Each one rethrows
' a WindowsApplicationException unchanged and wraps any other exception in one that carries its
' own number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.IO
Imports System.Net

Namespace My.Component

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Class PreInit
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend NotInheritable Class PreInit

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Enumerant de référence des exceptions.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Enum enuExceptionNumber

            ''' <summary>PreInit_CommonTasks_Error</summary>
            PreInit_CommonTasks_Error = 2180409
            ''' <summary>PreInit_SaveParamUser_Error</summary>
            PreInit_SaveParamUser_Error = 2180410
            ''' <summary>PreInit_IsValidApplication_Error</summary>
            PreInit_IsValidApplication_Error = 2180411
            ''' <summary>PreInit_ReduceAndMaximize_Error</summary>
            PreInit_ReduceAndMaximize_Error = 2180412

            ''' <summary>
            ''' Error number set on the wrapped exception when HasSolverPlugin fails unexpectedly.
            ''' </summary>
            PreInit_HasSolverPlugin_Error = 2180254

            ''' <summary>PreInit_IsHtmlFileExist_Error</summary>
            PreInit_IsHtmlFileExist_Error = 2180682
        End Enum

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Démarrage de l'application
        ''' </summary>
        ''' <param name="processName">The process name.</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Sub CommonTasks(ByVal processName As String)
            Dim _ApplicationEtat As ApplicationManager.EnuApplicationSate
            Dim _Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            ' Every exit path, normal or exceptional, ends with exactly one matching FinTrace
            ' call.
            TraceHelp.DebutTrace(NameOf(PreInit), "CommonTasks")
            Try
                ' Est-ce qu'une fenêtre Excel est ouverte ...
                ApplicationManager.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
                ' The current culture must be saved into ApplicationManager.CultureInfo before
                ' this line overwrites it; in the reverse order the saved value would already be
                ' the UI culture.
                System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CurrentUICulture
                _ApplicationEtat = ApplicationManager.IsApplicationAlive
                ' Only states other than Ok and NotVisible create a new instance, so a running but
                ' hidden Excel is reused as it is.
                If _ApplicationEtat <> ApplicationManager.EnuApplicationSate.Ok _
                   And _ApplicationEtat <> ApplicationManager.EnuApplicationSate.NotVisible Then

                    ApplicationManager.CreateNewApplication(processName)

                End If
                ' Fermer tous les documents ouverts
                For Each _Workbook In ApplicationManager.Application.Workbooks
                    _Workbook.Close()
                    _Workbook = Nothing
                Next
            Catch exc As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreInit), "CommonTasks")
                Throw
            Catch ex As Exception
                Dim MonExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
                MonExc.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
                Trace.TraceError("Error : " & MonExc.ToString)
                TraceHelp.FinTrace(NameOf(PreInit), "CommonTasks")
                Throw MonExc
            End Try
            TraceHelp.FinTrace(NameOf(PreInit), "CommonTasks")
        End Sub


        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Saves the param users.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function SaveParamUser(resources As Client.Plugin.Base.V1.ResourceManager, sPathFileMacro As String) As UserParameters
            Dim _Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim _RegistryKey As RegistryKey = Nothing
            TraceHelp.DebutTrace(NameOf(PreInit), "SaveParamUser")
            Dim theUserParam As UserParameters
            Try
                ' The returned object collects three settings: the default directory reported by
                ' the macro, the tooltip scheme and the comment indicator mode.
                theUserParam = New UserParameters
                ' GetFullPath resolves relative segments in the combined path. For example,
                ' sPathFileMacro "C:\Units\..\Macros" with File_Macro "Tools.xlsm" opens
                ' "C:\Macros\Tools.xlsm".
                _Workbook = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(sPathFileMacro, resources.GetStringValue("File_Macro"))))
                ApplicationManager.Application.Visible = True
                ' Sauvegarde le répertoire par défaut
                theUserParam.OldFilePath = ApplicationManager.Application.Run(resources.GetStringValue("File_Macro") _
                    & "!" & resources.GetStringValue("ModuleName_Macro") & ".GetRep").ToString
                ' The call above runs the macro named "<File_Macro>!<ModuleName_Macro>.GetRep" and
                ' stores its result as text. Resetting _Workbook to Nothing after closing keeps
                ' the Finally block from closing the same workbook a second time.
                _Workbook.Close()
                _Workbook = Nothing


                ' Verifie s'il existe des infobulles
                _RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars")
                ' If the Toolbars key or its ScreenTipScheme value is missing, ShowToolTips keeps
                ' whatever default UserParameters gives it. The "0" fallback is never used because
                ' the value was checked first.
                If Not _RegistryKey Is Nothing Then
                    If Not _RegistryKey.GetValue("ScreenTipScheme") Is Nothing Then theUserParam.ShowToolTips = _RegistryKey.GetValue("ScreenTipScheme", "0").ToString
                    _RegistryKey.Close()
                End If

                ' commentaires
                theUserParam.CommentStatus = ApplicationManager.Application.DisplayCommentIndicator

                TraceHelp.FinTrace(NameOf(PreInit), "SaveParamUsers", "OK")
                Return theUserParam
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreInit), "SaveParamUsers")
                Throw
            Catch ex As Exception
                Dim MonExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur", ex)
                MonExc.ErrorNumber = enuExceptionNumber.PreInit_SaveParamUser_Error
                Trace.TraceError("Error : " & MonExc.ToString)
                TraceHelp.FinTrace(NameOf(PreInit), "SaveParamUsers")
                Throw MonExc
            Finally
                ' _Workbook is still set here only if an exception occurred between Open and the
                ' normal Close, and in that case the macro workbook is closed without saving.
                If Not _Workbook Is Nothing Then _Workbook.Close(False)
                _Workbook = Nothing
                _RegistryKey = Nothing
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retourne le fait que l'application est présente.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsValidApplication(resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Created up front for the first failure branch. The registry branch builds a new
            ' instance of its own.
            Dim _MessageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim _RegistryKey As RegistryKey = Nothing
            TraceHelp.DebutTrace(NameOf(PreInit), "IsValidApplication")
            Try
                ' Verification que l'application existe bien 
                If ProgIdType.Get("Excel.Application.14") Is Nothing Then
                    ' If the Excel.Application.14 ProgID resolves to no type, the caller gets the
                    ' General_Message_E warning and ShowDialogAndImmediateExit, and the registry
                    ' is not read.
                    With _MessageBoxContent
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace(NameOf(PreInit), "IsValidApplication", "ShowDialogAndImmediateExit")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, _MessageBoxContent)
                Else
                    ' Verification que l'application est bien installée (test base de registre)
                    _RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0")
                    ' Second check: the Office 14.0 key under HKEY_CURRENT_USER. If it is missing,
                    ' the General_Message_H warning is returned with the same immediate-exit
                    ' state.
                    If _RegistryKey Is Nothing Then
                        _MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                        With _MessageBoxContent
                            .Message = resources.GetStringValue("General_Message_H")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        End With
                        TraceHelp.FinTrace(NameOf(PreInit), "IsValidApplication", "ShowDialogAndImmediateExit")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, _MessageBoxContent)
                    End If
                    ' The key is closed only on the path where it was found, since the other path
                    ' has already returned.
                    _RegistryKey.Close()
                End If
                TraceHelp.FinTrace(NameOf(PreInit), "IsValidApplication", "Ok")
                ' Ok is returned only when both the ProgID and the registry key were found, and
                ' they are checked in that order.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch exc As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreInit), "IsValidApplication")
                Throw
            Catch ex As Exception
                Dim MonExc As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                MonExc.ErrorNumber = enuExceptionNumber.PreInit_IsValidApplication_Error
                Trace.TraceError("Error : " & MonExc.ToString)
                TraceHelp.FinTrace(NameOf(PreInit), "IsValidApplication")
                Throw MonExc
            End Try
        End Function

        Friend Shared Function HasSolverPlugin(resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim _MessageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
            Dim _i As Integer
            Dim _AddIn As Microsoft.Office.Interop.Excel.AddIn = Nothing
            Dim _Wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
            TraceHelp.DebutTrace(NameOf(PreInit), "HasSolverPlugin")
            Try

                ' Excel's AddIns collection is 1-based, so the loop runs from 1 to Count. When
                ' Count is 0 the body never runs and _AddIn stays Nothing. The name is compared in
                ' lower case, so "SOLVER.xlam" also matches, and the search stops at the first
                ' match.
                For _i = CType(1, Integer) To CType(ApplicationManager.Application.AddIns.Count(), Integer)
                    If (ApplicationManager.Application.AddIns(_i).Name.ToLower = "solver.xlam") Then
                        _AddIn = ApplicationManager.Application.AddIns(_i)
                        Exit For
                    End If
                Next _i
                ' Unlike the other checks, a missing Solver add-in returns ShowDialogAndExit
                ' instead of ShowDialogAndImmediateExit, using the General_Message_Q text.
                If (_AddIn Is Nothing) Then

                    _MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    With _MessageBoxContent
                        .Message = resources.GetStringValue("General_Message_Q")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With

                    TraceHelp.FinTrace(NameOf(PreInit), "HasSolverPlugin", "ShowDialogAndExit")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit, _MessageBoxContent)
                Else
                    ' An add-in that is listed but not loaded is opened as a workbook from its
                    ' FullName, and the application is made visible. If it is already open,
                    ' nothing is done and Ok is returned.
                    If (_AddIn.IsOpen = False) Then
                        ' --- ON OUVRE LE PLUGIN POUR ETRE CERTAIN DE NE PAS LE VOIR DANS LES ADDINS OU COMPLEMENTS
                        _Wb = ApplicationManager.Application.Workbooks.Open(_AddIn.FullName)
                        ApplicationManager.Application.Visible = True
                    End If

                    TraceHelp.FinTrace(NameOf(PreInit), "HasSolverPlugin", "Ok")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch exc As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreInit), "HasSolverPlugin")
                Throw
            Catch ex As Exception
                Dim MonExc As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence du solveur", ex)
                MonExc.ErrorNumber = enuExceptionNumber.PreInit_HasSolverPlugin_Error
                Trace.TraceError("Error : " & MonExc.ToString)
                TraceHelp.FinTrace(NameOf(PreInit), "HasSolverPlugin")
                Throw MonExc
            Finally
                ' Only the local references are released. A Solver workbook opened above stays
                ' open in Excel.
                _AddIn = Nothing
                _Wb = Nothing
            End Try
        End Function

        Private Shared Function urlExist(ByVal sUrlPath As String) As Boolean

            Dim oURI As Uri = New Uri(sUrlPath)
            Dim oREQ As Net.WebRequest = Net.WebRequest.Create(oURI)
            Dim oRESP As Net.WebResponse
            Try
                oREQ.Timeout = 100000 ' valeur par defaut = 100000 soit 1 minute et 40 secondes
                oRESP = oREQ.GetResponse()
            Catch ex As Exception
                Return False
            Finally
                oURI = Nothing
                oREQ = Nothing
                oRESP = Nothing
            End Try
            Return True
        End Function

        Friend Shared Function IsHtmlFileExist(sPathResource As String, resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace(NameOf(PreInit), "IsHtmlFileExist")
            Try

                ' The Uri constructor throws for a relative or malformed path, and that error
                ' reaches the general Catch, which raises PreInit_IsHtmlFileExist_Error.
                Dim oUri As New Uri(sPathResource)
                If oUri.Scheme = System.Uri.UriSchemeFile AndAlso Not (New FileInfo(oUri.LocalPath).Exists) Then
                    With oMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_AZ")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace(NameOf(PreInit), "IsHtmlFileExist", "ShowDialogAndImmediateExit")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, oMessageBoxContent)

                End If

                TraceHelp.FinTrace(NameOf(PreInit), "IsHtmlFileExist", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch exc As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreInit), "IsHtmlFileExist")
                Throw
            Catch ex As Exception
                Dim MonExc As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
                MonExc.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
                ' Unlike the other methods, this one writes the error text through FinTrace as the
                ' trace result rather than through Trace.TraceError.
                TraceHelp.FinTrace(NameOf(PreInit), "IsHtmlFileExist", "Error : " & MonExc.ToString)
                Throw MonExc
            End Try
        End Function

    End Class

End Namespace
