' Init holds three shared routines for the Word component. FinalTasks points Word's file-open
' directory at the personal exercise folder and resets a toolbar registry value. SaveParamDocument
' copies settings from the active window and the active document into a UserParameters object.
' CreateBackupGalleries copies the galleries file into a backup subfolder. All folder names come
' from resource keys through Paths, and each routine wraps any exception that is not already a
' WindowsApplicationException into one carrying its number from the private enum.
Imports System
Imports Microsoft.Win32
Imports Jalralor.Editions
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component
Imports Word = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Namespace My.Component
''' <summary>
''' Classe permettant l'initialisation et la finalisation du composant Word
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class Init

    ''' <summary>
    ''' One error number per routine, set on the wrapping exception so a caller can tell which step
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        Init_FinalTasks_Error = 2204387
        Init_SaveParamDocument_Error = 2204388
        Init_CreateBackupGalleries_Error = 2204389
    End Enum


    ''' <summary>
    ''' Opérations finales avant déchargement
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub FinalTasks(ByVal resources As Base.V1.AssignedUnit.ResourceManager, ByVal oPath As Paths)

        Dim oRegistryCU As RegistryKey = Nothing

        TraceHelp.DebutTrace("Init", "FinalTasks")

        Try

            ' Word's open directory is changed only when the personal folder exists, so a missing
            ' exercise folder leaves Word's current directory as it was.
            If New System.IO.DirectoryInfo(oPath.FullPersonalPath(resources)).Exists() Then
                ApplicationManager.Application.ChangeFileOpenDirectory(oPath.FullPersonalPath(resources))
            End If

            ' The key is opened writable because SetValue follows; if the key is absent, nothing
            ' is written.
            oRegistryCU = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars", True)

            If oRegistryCU IsNot Nothing Then

                'Parametre de la valeur indispensable pour que l'outil soit bien affiche
                If oRegistryCU.GetValue("ScreenTipScheme") IsNot Nothing Then
                    ' Only an existing ScreenTipScheme value is overwritten, as the DWord 0; the
                    ' value is never created here.
                    oRegistryCU.SetValue("ScreenTipScheme", 0, RegistryValueKind.DWord)
                End If

                oRegistryCU.Close()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("Init", "FinalTasks")
            ' A bare Throw keeps the original stack trace and avoids wrapping an exception that
            ' already carries a number.
            Throw
        Catch ex As Exception
            Dim LocalEx As WindowsApplicationException
            ' The original exception is kept as the inner exception, and the error is traced
            ' before the new one is thrown.
            LocalEx = New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
            Trace.TraceError("Error : " + LocalEx.ToString())
            LocalEx.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
            TraceHelp.FinTrace("Init", "FinalTasks")
            Throw LocalEx
        Finally
            oRegistryCU = Nothing
        End Try

        ' Reached only on success; each catch branch closes the trace itself before throwing.
        TraceHelp.FinTrace("Init", "FinalTasks")

    End Sub


    ''' <summary>
    ''' Sauvegarde des paramètres de la question
    ''' ATTENTION l'enregistrement des paramètres de l'application se fait dans l'exemple
    ''' Cette fonction est dans la surcharge d'un appel de la fonction enregistement des paramètres utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub SaveParamDocument(ByVal userparameters As UserParameters)

        TraceHelp.DebutTrace("Init", "SaveParamDocument")

        Try
            'Parametre lie a la fenetre : idem pour chaque document
            If ApplicationManager.Application.Windows.Count > 0 Then
                ' The window count guard keeps ActiveWindow from being read while no window is
                ' open.
                userparameters.DisplayScreenTips = ApplicationManager.Application.ActiveWindow.DisplayScreenTips
                userparameters.ShowPicturePlaceHolder = ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders
            End If

            'Parametres lies au document
            If ApplicationManager.Application.Documents.Count > 0 Then
                ' Each value is read from ActiveDocument cast to Word.Document, and the count
                ' guard above keeps this from running with no open document.
                userparameters.ShowSpelling = CType(ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word.Document).ShowSpellingErrors
                userparameters.ShowGrammatical = CType(ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word.Document).ShowGrammaticalErrors
                userparameters.DefaultEnvelopeSize = CType(ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word.Document).Envelope.DefaultSize
                ' NumberParagraph stores the paragraph count of the active document.
                userparameters.NumberParagraph = CType(ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word.Document).Paragraphs.Count
                ' The mail merge main document type is stored as its Integer value.
                userparameters.MailMergeMainDocumentType = CType(CType(ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word.Document).MailMerge.MainDocumentType, Integer)
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("Init", "SaveParamDocument")
            Throw
        Catch ex As Exception
            Dim LocalEx As WindowsApplicationException
            LocalEx = New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés au document", ex)
            Trace.TraceError("Error : " + LocalEx.ToString())
            LocalEx.ErrorNumber = enuExceptionNumber.Init_SaveParamDocument_Error
            TraceHelp.FinTrace("Init", "SaveParamDocument")
            Throw LocalEx
        End Try

        TraceHelp.FinTrace("Init", "SaveParamDocument")

    End Sub

    ''' <summary>Copie du fichier des galleries dans le dossier de backup</summary>
    ''' <remarks></remarks>
    Friend Shared Sub CreateBackupGalleries(ByVal resources As Base.V1.AssignedUnit.ResourceManager, ByVal oPath As Paths)
        Dim StrPathSrc As String = ""
        Dim StrPathDest As String = ""
        Dim StrPathDestFolder As String = ""
        TraceHelp.DebutTrace("Init", "CreateBackupGalleries")
        Try
            ' If Galleries_File is G and Galleries_BackupFolder is B, the source is
            ' ApplicationData\Microsoft\Word\G and the destination is
            ' ApplicationData\Microsoft\Word\B\G.
            StrPathSrc = oPath.FullGalleriesFolder(resources) & "\" & resources.GetStringValue("Galleries_File")
            StrPathDest = oPath.FullGalleriesFolder(resources, True) & "\" & resources.GetStringValue("Galleries_File")
            StrPathDestFolder = oPath.FullGalleriesFolder(resources, True)
            ' The backup folder, including any missing parents, is created before the copy so that
            ' Copy does not fail on a missing directory.
            If IO.Directory.Exists(StrPathDestFolder) = False Then
                IO.Directory.CreateDirectory(StrPathDestFolder)
            End If
            ' A missing galleries file means no backup is made and no error is raised; the True
            ' argument lets Copy overwrite an earlier backup.
            If IO.File.Exists(StrPathSrc) Then
                IO.File.Copy(StrPathSrc, StrPathDest, True)
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("Init", "CreateBackupGalleries")
            Throw
        Catch ex As Exception
            ' Any other failure, such as an IO or access error, is wrapped with the
            ' CreateBackupGalleries error number.
            Dim LocalEx As WindowsApplicationException
            LocalEx = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction de création de backups pour les galleries", ex)
            Trace.TraceError("Error : " + LocalEx.ToString())
            LocalEx.ErrorNumber = enuExceptionNumber.Init_CreateBackupGalleries_Error
            TraceHelp.FinTrace("Init", "CreateBackupGalleries")
            Throw LocalEx
        End Try
        TraceHelp.FinTrace("Init", "CreateBackupGalleries")
    End Sub

End Class
End Namespace
