' Shared helpers that put a PowerPoint session back in order: they save and close working
' presentations, close unsaved ones, restore the user's PowerPoint registry settings and clean
' temporary files. The checks return a ReadyState that either lets the caller go on, returns None,
' or asks it to show a message and wait for manual action. CommonTasks sets the shared flag bQuit
' when it removes a slide-library history entry for a windowless presentation, and FinalTasks
' later calls QuitAppForHiddenPresentation, which disposes ApplicationManager only when that flag
' is set, so CommonTasks must run earlier in the same cycle for the dispose to happen. The methods
' with a Try block rethrow a WindowsApplicationException unchanged and wrap any other exception
' with one of the numbers below, logging the end of the trace on each exit path.
Option Explicit On 
Option Strict On
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common
Imports Microsoft.Win32
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Namespace My.Component

Friend NotInheritable Class TestComplete


#Region " Les exceptions liées à cette classe "
    ''' <summary>
    ''' Codes put into ErrorNumber of the wrapped WindowsApplicationException, one per method, so a
    ''' caller can tell which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Génère l'exception cod : 2214650
        ''' </summary>
        TestComplete_RestoreParamApplication_Error = 2214650

        ''' <summary>
        ''' Génère l'exception cod : 2214651
        ''' </summary>
        TestComplete_RestoreParamPresentation_Error = 2214651

        ''' <summary>
        ''' Génère l'exception cod : 2214652
        ''' </summary>
        TestComplete_CloseWorkingFile_Error = 2214652

        ''' <summary>
        ''' Génère l'exception cod : 2214653
        ''' </summary>
        TestComplete_CloseOtherFiles_Error = 2214653

        ''' <summary>
        ''' Génère l'exception cod : 2214654
        ''' </summary>
        TestComplete_CommonTasks_Error = 2214654

        ''' <summary>
        ''' Génère l'exception cod : 2214655
        ''' </summary>
        TestComplete_CloseNewFiles_Error = 2214655

        ''' <summary>
        ''' Génère l'exception cod : 2214656
        ''' </summary>
        TestComplete_CloseAllFilesInJalralorFolders_Error = 2214656

        ''' <summary>
        ''' Génère l'exception cod : 2214657
        ''' </summary>
        TestComplete_CloseNewFilesCreated_Error = 2214657

        ''' <summary>
        ''' Génère l'exception cod : 2214917
        ''' </summary>
        TestComplete_FinalTasks_Error = 2214917

    End Enum

#End Region
    ''' <summary>
    ''' Shared by every call in the process: set to True only in CommonTasks and back to False only
    ''' in QuitAppForHiddenPresentation.
    ''' </summary>
    Private Shared bQuit As Boolean = False

    ''' <summary>
    ''' Every member is Shared, and the private constructor keeps other code from creating
    ''' instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Rétablit tous les paramètres utilisateurs liés à l'application PowerPoint
    ''' </summary>
    Friend Shared Sub RestoreParamApplication(ByVal userParameters As UserParameters)
        Dim key As RegistryKey = Nothing
        TraceHelp.DebutTrace("TestComplete", "RestoreParamApplication")
        Try

            ' OpenSubKey returns Nothing when the key is absent, and then none of the five folder
            ' values are touched. The key is opened writable because values are set and deleted.
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Powerpoint\RecentFolderList", True)
            If Not key Is Nothing Then
                ' Each saved folder follows the same rule: a non-empty old value is written back
                ' and an empty one removes the value. Passing False to DeleteValue means a value
                ' that is already gone raises no error.
                If userParameters.OldDefaultPath <> "" Then
                    key.SetValue("Default", userParameters.OldDefaultPath)
                Else
                    key.DeleteValue("Default", False)
                End If

                If userParameters.OldSoundPath <> "" Then
                    ' SoundDir is written as ExpandString, while the other folders take the kind
                    ' .NET picks for a String, which is a plain string value.
                    key.SetValue("SoundDir", userParameters.OldSoundPath, Microsoft.Win32.RegistryValueKind.ExpandString)
                Else
                    key.DeleteValue("SoundDir", False)
                End If

                If userParameters.OldMultimediaPath <> "" Then
                    key.SetValue("MultimediaDir", userParameters.OldMultimediaPath)
                Else
                    key.DeleteValue("MultimediaDir", False)
                End If

                If userParameters.OldPicturePath <> "" Then
                    key.SetValue("PictureDir", userParameters.OldPicturePath)
                Else
                    key.DeleteValue("PictureDir", False)
                End If
                If userParameters.OldTemplatePath <> "" Then
                    key.SetValue("TemplateDir", userParameters.OldTemplatePath)
                Else
                    key.DeleteValue("TemplateDir", False)
                End If
                key.Close()
            End If
            ' The variable is reused for a second key. The Finally block closes whichever key was
            ' opened last, so it also covers this one when an error happens before its own Close.
            key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars", True)
            If Not key Is Nothing Then
                ' ScreenTipScheme is restored only if a value already exists, so the setting is
                ' never created here. DisplayToolTips is stored as a DWord.
                If Not key.GetValue("ScreenTipScheme") Is Nothing Then
                    key.SetValue("ScreenTipScheme", userParameters.DisplayToolTips, Microsoft.Win32.RegistryValueKind.DWord)
                    key.Close()
                End If
            End If

        Catch ex As WindowsApplicationException
            ' Exceptions already wrapped by a lower call are passed on unchanged, so their
            ' original ErrorNumber is kept.
            TraceHelp.FinTrace("TestComplete", "RestoreParamApplication")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés à l'application", ex)
            appEx.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamApplication_Error

            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace("TestComplete", "RestoreParamApplication")
            Throw appEx
        Finally
            If Not key Is Nothing Then key.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Rétablit tous les paramètres utilisateurs liés à la présentation PowerPoint
    ''' </summary>
    Friend Shared Sub RestoreParamPresentation(ByVal userParameters As UserParameters)

        TraceHelp.DebutTrace("TestComplete", "RestoreParamPresentation")

        Try
            ' Rien pour l'instant
            TraceHelp.FinTrace("TestComplete", "RestoreParamPresentation")

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "RestoreParamPresentation")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur la restauration des paramètres utilisateurs liés au Presentation", ex)
            Trace.TraceError("Error : " & appEx.ToString)
            appEx.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamPresentation_Error
            TraceHelp.FinTrace("TestComplete", "RestoreParamPresentation")
            Throw appEx
        End Try
    End Sub

    ''' <summary>
    ''' Ferme tous les fichiers ouverts par l'AU
    ''' </summary>
    Friend Shared Sub CloseWorkingFile(ByVal resources As Client.Plugin.Base.V1.ResourceManager, Optional ByVal iNbFile As Integer = 1)
        Dim prsFile As Presentation = Nothing
        Dim sName As String = ""
        Dim boolSignature As Boolean

        TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")
        Try
            ' Sets SignatureUISettings to 2 while the working files are saved. The return value is
            ' True only if this call created the key or value, or changed the stored value. Only
            ' in that case does the end of the method set it to 0 again.
            boolSignature = visibleWarningSignatures(False)
            ' Resource names are built from k. With iNbFile = 2 the names looked up are
            ' File_DestinationName_1 and File_DestinationName_2. Names are compared without regard
            ' to case.
            For k As Integer = 1 To iNbFile

                For Each prsFile In ApplicationManager.Application.Presentations
                    If prsFile.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & k)).ToLower Then
                        ' A presentation with no window gets one. That makes the Windows.Count
                        ' check below true, so the normal-view command also runs for it.
                        If prsFile.Windows.Count = 0 Then
                            Dim docWindow As DocumentWindow = prsFile.NewWindow
                            docWindow.Activate()
                            docWindow.WindowState = PpWindowState.ppWindowMaximized
                            docWindow.ViewType = PpViewType.ppViewNormal
                        End If
                        ' Every running slide show is ended, not just one for this presentation.
                        For Each window As SlideShowWindow In ApplicationManager.Application.SlideShowWindows
                            window.View.Exit()
                        Next
                        If prsFile.Windows.Count <> 0 Then
                            ApplicationManager.Application.CommandBars.ExecuteMso("ViewNormalViewPowerPoint")
                        End If
                        ' The Final flag and every signature are removed before saving.
                        If prsFile.Final Then
                            prsFile.Final = False
                        End If
                        For Each Signature As Signature In prsFile.Signatures
                            Signature.Delete()
                        Next
                        ' SaveAs writes the presentation under a new enitmp_ name in its own
                        ' folder, so the file at its original name is not written by this step.
                        ' randomNumber picks a number that no existing enitmp file in that folder
                        ' uses.
                        prsFile.SaveAs(Path.Combine(prsFile.Path, "enitmp_" & randomNumber(prsFile).ToString & ".pptx"), PpSaveAsFileType.ppSaveAsDefault)
                        prsFile.Close()

                    End If
                Next
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
            appEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
            Throw appEx
        Finally
            prsFile = Nothing
            If boolSignature Then visibleWarningSignatures(True)
        End Try
    End Sub

    ''' <summary>
    ''' Ferme, de façon explicite, tous les fichiers ouverts par l'AU
    ''' </summary>
    Friend Shared Function CloseOtherFiles(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        Dim msg As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim prs As Presentation = Nothing

        TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")
        Try
            Try
                ' This method closes nothing. It only checks that no other presentation still
                ' needs the user.
                For Each prs In ApplicationManager.Application.Presentations
                    ' A presentation passes only if it has no window and has no unsaved changes.
                    ' For example, a hidden presentation with unsaved edits, or any visible one,
                    ' stops the loop and returns the message. An empty collection returns Ok.
                    If Not ((prs.Windows.Count = 0) And (prs.Saved = MsoTriState.msoTrue)) Then
                        With msg
                            .Message = resources.GetStringValue("General_Message_AO").Replace("%crlf%", vbCrLf)
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                        End With
                        TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
                    End If
                Next
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                appEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                Throw appEx
            End Try
        Finally
            prs = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks that PowerPoint can take commands, then removes slide-library history entries that
    ''' point to presentations open without a window. It records such a removal in bQuit.
    ''' </summary>
    Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        Dim msg As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
        Dim applicationState As ApplicationManager.EnuApplicationSate
        Dim box As New DialogBox
        Dim key As RegistryKey
        Dim sKey As String = ""
        key = Nothing
        Dim strDico As New System.Collections.Specialized.StringDictionary

        TraceHelp.DebutTrace("TestComplete", "CommonTasks")
        Try
            Try
                ' Teste si l'application est OK sinon on attend
                applicationState = ApplicationManager.IsApplicationAlive()
                ' Ok falls through to the registry clean-up. IsBusy returns a message for the user
                ' to act on, and any other state returns None with no message.
                Select Case applicationState
                    Case ApplicationManager.EnuApplicationSate.Ok
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        msg = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                        With msg
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                        End With
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
                    Case Else
                        TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New ReadyState(ReadyState.EnuReadyState.None)
                End Select

                sKey = "Software\Microsoft\Office\14.0\Powerpoint\Slide Libraries\Taskpane MRU"
                key = Registry.CurrentUser.OpenSubKey(sKey, True)
                If Not key Is Nothing Then
                    ' Builds a map from each lowered value to its value name so a matched entry
                    ' can be deleted by name. Two values with the same lowered text make Add
                    ' throw, which surfaces as the CommonTasks error.
                    For Each subValueName As String In key.GetValueNames
                        strDico.Add(CType(key.GetValue(subValueName), String).ToLower, subValueName)
                    Next
                    For Each str As String In strDico.Keys
                        For k As Integer = 1 To ApplicationManager.Application.Presentations.Count
                            ' The test is whether the entry's text contains the presentation's
                            ' lowered FullName. For example, an entry holding c:\work\a.pptx
                            ' matches an open, windowless C:\Work\A.pptx, and that entry is
                            ' deleted.
                            If str.IndexOf(ApplicationManager.Application.Presentations(k).FullName.ToLower) <> -1 And ApplicationManager.Application.Presentations(k).Windows.Count = 0 Then
                                ' The flag asks FinalTasks, through QuitAppForHiddenPresentation,
                                ' to dispose ApplicationManager.
                                bQuit = True
                                key.DeleteValue(strDico.Item(str))
                            End If
                        Next
                    Next
                    key.Close()
                End If
                TraceHelp.FinTrace("TestComplete", "CommonTasks", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                appEx.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                Trace.TraceError("Error : " & appEx.ToString)
                TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw appEx
            End Try
        Finally
            box = Nothing
            If Not key Is Nothing Then key.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ferme tous les nouveaux fichiers ouverts par l'AU
    ''' </summary>
    Friend Shared Sub CloseNewFiles()
        Dim prs As Presentation = Nothing

        TraceHelp.DebutTrace("TestComplete", "CloseNewFiles")
        Try
            ' The loop runs backwards because closing a presentation removes it from the
            ' collection and shifts the indexes of later items.
            For k As Integer = ApplicationManager.Application.Presentations.Count To 1 Step -1
                ' An empty Path marks a presentation that has never been saved to disk. Each such
                ' presentation is closed, including any with unsaved content.
                If ApplicationManager.Application.Presentations.Item(k).Path = "" Then
                    ApplicationManager.Application.Presentations.Item(k).Close()
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail", ex)
            Trace.TraceError("Error : " & appEx.ToString)
            appEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles_Error
            TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
            Throw appEx
        Finally
            prs = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Ferme tous les fichiers ouverts se trouvant dans le dossier de travail
    ''' </summary>
    Friend Shared Function CloseAllFilesInJalralorFolders(ByVal sPathWorkingfile As String, ByVal sPathTemplateFile As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        Dim msg As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim tc As New Tools.Common

        TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")
        Try
            ' Or does not short-circuit, so DeleteComplete runs for both paths even when the first
            ' one reports False. Either False returns the message.
            If (Not tc.DeleteComplete(sPathWorkingfile)) Or (Not tc.DeleteComplete(sPathTemplateFile)) Then
                With msg
                    .Message = resources.GetStringValue("General_Message_AO").Replace("%crlf%", vbCrLf)
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
            Else
                TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR", ex)
            appEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseAllFilesInJalralorFolders_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
            Throw appEx
        End Try
    End Function

    ''' <summary>
    ''' Ferme tous les nouveaux fichiers ouverts par l'AU et créés durant le point
    ''' </summary>
    Friend Shared Sub CloseNewFilesCreated(ByVal oList As List(Of String))

        TraceHelp.DebutTrace("TestComplete", "CloseNewFilesCreated")
        Try
            ' The loop runs backwards for the same reason as in CloseNewFiles.
            For k As Integer = ApplicationManager.Application.Presentations.Count To 1 Step -1
                ' Unsaved presentations whose FullName is in oList are kept. If oList holds
                ' Presentation1 while Presentation1 and Presentation2 are open and unsaved, only
                ' Presentation2 is closed. oList is read only after an unsaved presentation is
                ' found.
                If ApplicationManager.Application.Presentations.Item(k).Path = "" AndAlso Not oList.Contains(ApplicationManager.Application.Presentations.Item(k).FullName) Then
                    ApplicationManager.Application.Presentations.Item(k).Close()
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "CloseNewFilesCreated")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail créés dans le point", ex)
            Trace.TraceError("Error : " & appEx.ToString)
            appEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFilesCreated_Error
            TraceHelp.FinTrace("TestComplete", "CloseNewFilesCreated")
            Throw appEx
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the temporary working file and template file, then disposes ApplicationManager if
    ''' CommonTasks asked for it. Returns Ok unless an error is raised.
    ''' </summary>
    Friend Shared Function FinalTasks(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths) As ReadyState
        Dim key As RegistryKey = Nothing
        TraceHelp.DebutTrace("TestComplete", "FinalTasks")
        Try
            ' The first path is the one that paths yields when indexed by resources, and the
            ' second is its template path.
            ApplicationManager.deleteJALRALORTempFile(paths(resources))
            ApplicationManager.deleteJALRALORTempFile(paths.FullTemplatePath(resources))
            QuitAppForHiddenPresentation()
            TraceHelp.FinTrace("TestComplete", "FinalTasks", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "FinalTasks")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation du testcomplete de la question", ex)
            appEx.ErrorNumber = enuExceptionNumber.TestComplete_FinalTasks_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace("TestComplete", "FinalTasks")
            Throw appEx
        End Try
    End Function

    ''' <summary>
    ''' Disposes ApplicationManager only when CommonTasks has set bQuit. Clearing the flag
    ''' afterwards keeps later calls from disposing again until CommonTasks sets it once more.
    ''' </summary>
    Friend Shared Sub QuitAppForHiddenPresentation()
        If bQuit Then
            ApplicationManager.Dispose()
            bQuit = False
        End If
    End Sub
    ''' <summary>
    ''' Gère les messages de visualisation de signatures lors de l'ouverture d'un fichier
    ''' </summary>
    Friend Shared Function visibleWarningSignatures(ByVal isVisible As Boolean) As Boolean
        ' Has no Try block, so registry errors reach the caller unwrapped. Inside CloseWorkingFile
        ' they are still wrapped by that method's handler.
        Dim key As RegistryKey = Nothing
        Dim iValue As Integer
        visibleWarningSignatures = False
        TraceHelp.DebutTrace("TestComplete", "getVisibleWarningSignatures")
        key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Common\Signatures", True)
        If key Is Nothing Then
            visibleWarningSignatures = True
            ' CreateSubKey's result is closed at once; the key is opened again with write access so the
            ' value can be set.
            Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\14.0\Common\Signatures").Close()
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Common\Signatures", True)
        End If

        ' False stores 2 and True stores 0. CloseWorkingFile calls this first with False and calls
        ' it again with True only when the first call returned True.
        If isVisible Then iValue = 0 Else iValue = 2
        If key.GetValue("SignatureUISettings") Is Nothing Then
            visibleWarningSignatures = True
            key.SetValue("SignatureUISettings", iValue, Microsoft.Win32.RegistryValueKind.DWord)
        Else
            ' The value is read as text and converted before the compare. If 0 is stored and
            ' iValue is 2, the result is True. If 2 is already stored, the result stays False,
            ' although the value is written again anyway.
            If CInt(key.GetValue("SignatureUISettings").ToString) <> iValue Then visibleWarningSignatures = True
            key.SetValue("SignatureUISettings", iValue, Microsoft.Win32.RegistryValueKind.DWord)
        End If
        key.Close()
        TraceHelp.FinTrace("TestComplete", "getVisibleWarningSignatures")
    End Function

    ''' <summary>
    ''' Returns a number from 0 to 999 for which enitmp_&lt;number&gt;.pptx does not yet exist in
    ''' the presentation's folder. If all 1000 names exist, the loop keeps drawing.
    ''' </summary>
    Friend Shared Function randomNumber(ByVal presentation As Presentation) As Integer
        Dim isUnused As Boolean = False

        While Not isUnused
            ' we want to generate a random number between zero and 999
            Dim rd As New Random() ' we create "rd" that is random
            Dim i As Integer = rd.Next(1000) ' we create i that is a random number between 0 and 999
            ' The check uses presentation.Path, the same folder where CloseWorkingFile saves the
            ' copy.
            If (IO.File.Exists(Path.Combine(presentation.Path, "enitmp_" & i.ToString & ".pptx"))) = False Then ' we check if the name of the file exists
                isUnused = True
                Return (i) ' if the name of the file doesn't exist, we set the name of the file as the random number generated
            End If
        End While
    End Function

End Class

End Namespace
