Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Microsoft.Win32
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' This is the assigned unit for the Outlook 2007 template exercise. PreInit saves the user
''' settings and registry values, InitComplete opens the prepared draft, Test scores checks A to D,
''' and TestComplete restores the settings and deletes the draft and the template.
''' </summary>
Friend Class AU7x4117
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>ENumération des exceptions liées à l'API des unités affectées.</summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>Une erreur est survenue durant la préparation du test.</summary>
        AU7x4117_PreInit_Error = 2043838
        ''' <summary>Une erreur est survenue durant la préparation du test.</summary>
        AU7x4117_Init_Error = 2043839
        ''' <summary>Une erreur est survenue lors de la finalisation de la préparation du test.</summary>
        AU7x4117_InitComplete_Error = 2043840
        ''' <summary>Une erreur est survenue lors du pré test.</summary>
        AU7x4117_PreTest_Error = 2043841
        ''' <summary>Une erreur est survenue durant l'exécution du test.</summary>
        AU7x4117_Test_Error = 2043842
        ''' <summary>Une erreur est survenue lors de la finalisation du test.</summary>
        AU7x4117_TestComplete_Error = 2043843
        ''' <summary>Une erreur est survenue lors de l'execution de la fonction isCorrectTemplate.</summary>
        AU7x4117_isCorrectTemplate_Error = 2043844
        ''' <summary>Une erreur est survenue lors de l'execution de la fonction isMailFromTemplate.</summary>
        AU7x4117_isMailFromTemplate_Error = 2043845
        ''' <summary>Une erreur est survenue lors de l'execution de la fonction getMailsOpened.</summary>
        AU7x4117_getMailsOpened_Error = 2043846
        ''' <summary>Une erreur est survenue lors de l'execution de la fonction isMailClosed.</summary>
        AU7x4117_isMailClosed_Error = 2043847
        ''' <summary>Une erreur est survenue lors de l'execution de la fonction getHtmlBody.</summary>
        AU7x4117_getHtmlBody_Error = 2043848

    End Enum

    'Paramètres: propriétés de configuration au niveau utilisateur qui peuvent, au besoin, être modifiées par un autre programme
    Private pioUserParameters As New Tools.UserParameters

    'Gestionnaire d'JALRALOR_DATA
    Private pioJalralorManager As New Tools.JalralorFolderManager

    'Common tool
    Private pioCommon As New Tools.Common

    ''' <summary>
    ''' This is the Entry ID of the draft saved in InitComplete. It stays empty until that save and
    ''' is read by TestComplete to delete the draft.
    ''' </summary>
    Private sentryid As String = ""

    'date d'initialisation
    Private dDateInit As Date

    'Dialog box
    Private piodialogBox As New Tools.DialogBox

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>Obtient ou définie certains chemin d'accès aux fichiers propres à l'unité affectée [Surchage de la propriété Paths de la class de base]</summary>
    ''' <value>Instance de type Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths.</value>
    ''' <returns>Différents chemins d'accès aux fichiers de l'unité affectée.</returns>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object of another Paths type.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Interface"
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try
            Dim State As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérification de l'application cible !
            State = My.Component.PreInit.IsValidApplication(Me.Resources)
            If State.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return State

            ' This clears the folder returned by FullTemplatePath. The exercise template itself
            ' sits in that folder's parent and is deleted separately in InitComplete and
            ' TestComplete.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

            State = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return State

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            'Traitements Communs
            State = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return State

            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' The saved value goes into pioUserParameters.namespaces, and restoreRegistryKey reads
            ' it back in TestComplete. If the value is absent, only the move-folder MRU values are
            ' cleared and nothing is restored later.
            saveRegistryKey()

            'Affichage de la boîte de réception
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)


            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_PreInit_Error}
            Trace.TraceError("Error : " & AppEx.ToString)
            Throw AppEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        ' The base PreInit is reached only when every check returned Ready. An early Return skips
        ' it, but the Finally block still unindents the trace.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MapiFolder As OutlookInterop.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Dim source As Client.Plugin.Base.Component.FileInfos
        Dim destination As Client.Plugin.Base.Component.FolderInfos
        Try

            Try
                destination = New Client.Plugin.Base.Component.FolderInfos

                'Définition des répertoiers sources et de destination du déploiement de fichiers
                destination.SourceFolder = Paths.SourceFilePath
                destination.DestinationFolder = Me.Paths(Resources)

                'Suppression des MRU via Fonctionnalités communes
                pioCommon.deleteMruValues(pioCommon.getMruRegKey(), Tools.Common.eMruType.moveFolderMRU)

                'Affiche le répertoire courant de l'explorateur actif
                pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

                My.Component.Init.FinalTasks(Me.Resources)

            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_Init_Error}
                Trace.TraceError("Error : " & AppEx.ToString)
                Throw AppEx

            End Try

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            destination = Nothing
            source = Nothing
        End Try
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oListeMails As New List(Of OutlookInterop.MailItem)
        Dim omail As OutlookInterop.MailItem = Nothing


        Dim sPathTemplate As String = ""


        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Try
            Try

                'Retrouve toutes les fenetre de message NON enregistree ouvert outlook
                'On suppose que c'est les 0utils JALRALOR
                oListeMails = getMailsOpened()

                ' Every open mail window whose body contains "enibookmark" is saved and closed
                ' before the new draft is created. This keeps a marked window left from earlier
                ' from being counted by isMailFromTemplate in Test.
                For iCpt As Integer = 0 To oListeMails.Count - 1

                    If oListeMails(iCpt).HTMLBody.ToLower.ToLower.Contains("enibookmark") Then
                        oListeMails(iCpt).Close(OutlookInterop.OlInspectorClose.olSave)
                    End If
                Next

                omail = DirectCast(My.Component.ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olMailItem), OutlookInterop.MailItem)

                'Recupere le code body html envoye en parametre.
                omail.HTMLBody = Me.getHtmlBody(Resources.GetStringValue("var_newmail_htmlbody"))

                ' Save must come before reading EntryID, because an unsaved item has no Entry ID.
                ' TestComplete uses this ID to find and delete the draft.
                omail.Save()
                sentryid = omail.EntryID

                'on recupère la date de creation 
                dDateInit = omail.CreationTime

                ' dDateInit, read just above from the saved draft, is the reference for both
                ' findInitMail and the template age check in isCorrectTemplate.
                omail.Display()
                omail.GetInspector.Activate()
                omail.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized

                'Recupere un DirectoryInfo du template Folder
                Dim oDirectoryInfo As New IO.DirectoryInfo(Me.Paths.FullTemplatePath(Resources))

                'Definie l'emplacement du template
                sPathTemplate = IO.Path.Combine(oDirectoryInfo.Parent.FullName, Resources.GetStringValue("var_templatefilename"))

                'Supression du Template
                If IO.File.Exists(sPathTemplate) Then
                    ' The template is deleted after dDateInit is set. A file found at this path
                    ' during Test must have a creation time at or after that point to pass
                    ' isCorrectTemplate.
                    System.IO.File.Delete(sPathTemplate)
                End If

            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_InitComplete_Error}
                Trace.TraceError("Error : " & AppEx.ToString)
                Throw AppEx

            End Try

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")

        End Try

        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MapiFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oListeMails As New List(Of OutlookInterop.MailItem)
        Dim omail As OutlookInterop.MailItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Try
            Dim State As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Traitements Communs
            State = My.Component.PreTest.CommonTasks(Me.Resources)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return State

            State = My.Component.PreTest.hasExplorer(Resources)
            If State.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return State

            ' Outlook is activated only after both checks returned Ready.
            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_PreTest_Error}

            Trace.TraceError("Error : " & AppEx.ToString)
            Throw AppEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim sPathTemplate As String = ""
        Dim omail As OutlookInterop.MailItem = Nothing
        Dim oListeMails As New List(Of OutlookInterop.MailItem)

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        ' Any result passed in is replaced, so the caller never sees values from an earlier run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            'Recupere un DirectoryInfo du template Folder
            Dim oDirectoryInfo As New IO.DirectoryInfo(Me.Paths.FullTemplatePath(Resources))

            'Definie l'emplacement du template
            sPathTemplate = IO.Path.Combine(oDirectoryInfo.Parent.FullName, Resources.GetStringValue("var_templatefilename"))

            'TEST A : Verifie que le modele a bien ete cree
            If Not IO.File.Exists(sPathTemplate) Then
                ' A failed check still returns Ready. The outcome is carried only by Score and
                ' Message, and the checks stop at the first failure in the order A, B, C, D.
                result.Score = CInt(Client.Plugin.Interfaces.AssignedUnit.Result.eScoreResult.Failed)
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'TEST B: Verifie que le modèle contient bien un enibookmark
            If Not isCorrectTemplate(sPathTemplate) Then
                result.Score = CInt(Client.Plugin.Interfaces.AssignedUnit.Result.eScoreResult.Failed)
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'TEST C: Verifie que l'utilisateur a bien enregistre le mail avec le template ouvert
            If Not isMailClosed() Then
                ' C fails while the draft created in InitComplete is still open in a window. It is
                ' matched by creation time, not by Entry ID.
                result.Score = CInt(Client.Plugin.Interfaces.AssignedUnit.Result.eScoreResult.Failed)
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'TEST D: Verifie que le mail a bien ete cree a partir du template
            If Not isMailFromTemplate() Then
                result.Score = CInt(Client.Plugin.Interfaces.AssignedUnit.Result.eScoreResult.Failed)
                result.Message = Resources.GetStringValue("Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Successful is set only when all four checks passed.
            result.Score = CInt(Client.Plugin.Interfaces.AssignedUnit.Result.eScoreResult.Successful)
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_Test_Error}
            Trace.TraceError("Error : " & AppEx.ToString)
            Throw AppEx
        Finally
            omail = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oListeMails As New List(Of OutlookInterop.MailItem)
        Dim omail As OutlookInterop.MailItem = Nothing
        Dim sPathTemplate As String = ""

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        ' If the Outlook.Application.12 ProgID is not registered, the whole cleanup is skipped,
        ' including the registry and user-settings restore, and only the base TestComplete runs.
        Try
            Dim state As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Verifique que Outlook est une dependance de l'exercice
            'Verifie que la version 2007 d'outlook est installée
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                'Traitements Communs
                state = My.Component.TestComplete.CommonTasks(Me.Resources)
                If state.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

                ' Restoring happens only after CommonTasks returned Ready. An early Return leaves
                ' the settings and the Namespaces value as PreInit changed them.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                'restaure la value namespace
                restoreRegistryKey()

                oListeMails = getMailsOpened()

                ' As in InitComplete, marked mail windows are saved and closed before the template
                ' and the init draft are deleted.
                For iCpt As Integer = 0 To oListeMails.Count - 1
                    If oListeMails(iCpt).HTMLBody.ToLower.ToLower.Contains("enibookmark") Then
                        oListeMails(iCpt).Close(OutlookInterop.OlInspectorClose.olSave)
                    End If
                Next

                'Recupere un DirectoryInfo du template Folder
                Dim oDirectoryInfo As New IO.DirectoryInfo(Me.Paths.FullTemplatePath(Resources))

                'Definie l'emplacement du template
                sPathTemplate = IO.Path.Combine(oDirectoryInfo.Parent.FullName, Resources.GetStringValue("var_templatefilename"))

                'Supression du Template
                If IO.File.Exists(sPathTemplate) Then
                    System.IO.File.Delete(sPathTemplate)
                End If

                ' The draft from InitComplete is looked up by the Entry ID kept in sentryid, in
                ' the store that holds the default Drafts folder. Only a non-Nothing result is
                ' deleted.
                omail = CType(pioCommon.getItemFromId(sentryid, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID), OutlookInterop.MailItem)
                If omail IsNot Nothing Then
                    pioJalralorManager.deleteJalralorItem(omail, Resources)
                End If

                My.Component.TestComplete.FinalTasks(Me.Resources)
            End If
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_TestComplete_Error}
            Trace.TraceError("Error : " & AppEx.ToString)
            Throw AppEx

        Finally
            omail = Nothing
            oListeMails = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")

        End Try
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Fonction qui verifie si le template cree est correct
    ''' </summary>
    ''' <param name="sPathFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isCorrectTemplate(ByVal sPathFile As String) As Boolean
        Dim obj As Object = Nothing
        Dim omail As OutlookInterop.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".isCorrectTemplate")
        Trace.Indent()

        Try

            'si le template a ete cree avant le init (qui supprime le template) , alors on retourne false
            If System.IO.File.GetCreationTime(sPathFile) < dDateInit Then
                ' dDateInit holds the creation time of the draft saved in InitComplete, and the
                ' template file is deleted after that. A file dated earlier was therefore not
                ' saved by the learner during this run. If InitComplete never ran, dDateInit is
                ' still the default Date, so this check rejects nothing.
                Return False
            End If

            ' CreateItemFromTemplate opens the .oft as a new unsaved item. The Finally block
            ' closes it with olDiscard, so this check leaves no extra draft behind.
            obj = My.Component.ApplicationManager.Application.CreateItemFromTemplate(sPathFile)


            'On vérifie qu'il ne s'agit pas d'un autre message (autre ID Template)
            If Not TypeOf obj Is OutlookInterop.MailItem Then

                'On ferme l'explorateur associe au template
                pioCommon.closeObject(obj)
                ' On this path omail stays Nothing and the Finally block closes nothing, so the
                ' object has to be closed here instead.
                Return False
            Else
                omail = DirectCast(obj, OutlookInterop.MailItem)
            End If

            'Teste la présence de "enibookmark" sur le message
            If Not omail.HTMLBody.ToLower.Contains("enibookmark") Then
                ' Returning from inside Try still runs the Finally block, which discards the item
                ' opened from the template.
                Return False
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectTemplate de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_isCorrectTemplate_Error}
            Trace.TraceError("Error : " & AppEx.ToString)
            Throw AppEx

        Finally
            obj = Nothing
            If omail IsNot Nothing Then
                omail.Close(OutlookInterop.OlInspectorClose.olDiscard)
            End If
            omail = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".isCorrectTemplate")
        End Try

        ' True only when the file is newer than dDateInit, opens as a MailItem, and contains the
        ' marker in any letter case.
        Return True
    End Function

    ''' <summary>
    ''' Verifie que le mail a bien ete cree a partir du template
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isMailFromTemplate() As Boolean

        Dim oListeMails As New List(Of OutlookInterop.MailItem)

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".isMailFromTemplate")
        Trace.Indent()

        Try

            oListeMails = getMailsOpened()

            ' Exists on an empty list would also return False. This only returns earlier.
            If oListeMails.Count = 0 Then
                Return False
            End If

            'Verifie que l'un des mails contient un enibookmark
            If Not oListeMails.Exists(AddressOf findBookmark) Then
                Return False
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du isMailFromTemplate de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_isMailFromTemplate_Error}
            Trace.TraceError("Error : " & AppEx.ToString)

            Throw AppEx

        Finally
            oListeMails = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".isMailFromTemplate")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' récupère tous les mails ouverts
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getMailsOpened() As List(Of OutlookInterop.MailItem)
        Dim olListeMailOuverts As New List(Of OutlookInterop.MailItem)
        Dim OlListeMail As OutlookInterop.Inspector = Nothing
        Dim Omail As OutlookInterop.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".getMailsOpened")
        Trace.Indent()

        Try
            'On parcourt tous les mails ouverts sur outlook
            For Each OlListeMail In My.Component.ApplicationManager.Application.Inspectors

                'Vérifier si c'est un mail-inspector
                If pioCommon.isInspectorOpened(OlListeMail) Then

                    ' Inspectors can show items that are not mail, such as appointments or
                    ' contacts, and only MailItem entries are kept. The list holds the windows'
                    ' current items themselves, so calling Close on an entry closes its window.
                    If TypeOf OlListeMail.CurrentItem Is OutlookInterop.MailItem Then
                        'Récupérer le mail-item
                        Omail = DirectCast(OlListeMail.CurrentItem, OutlookInterop.MailItem)
                        olListeMailOuverts.Add(Omail)
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getMailsOpened de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_getMailsOpened_Error}
            Trace.TraceError("Error : " & AppEx.ToString)
            Throw AppEx

        Finally
            OlListeMail = Nothing
            Omail = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getMailsOpened")
        End Try

        ' The list is never Nothing. It is empty when no mail window is open.
        Return olListeMailOuverts

    End Function
#End Region

#Region "Private Functions"

    Private Function getHtmlBody(ByVal sHtmlbody As String) As String

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".getHtmlBody")
        Trace.Indent()

        Try

            ' RegionInfo.Name is the current region's code, for example "FR", which replaces every
            ' "#coderegion#".
            sHtmlbody = sHtmlbody.Replace("#coderegion#", Globalization.RegionInfo.CurrentRegion.Name)
            ' Only #var_text1# to #var_text12# are filled in from the resources of the same name,
            ' and a higher number stays as written. The closing "#" keeps "#var_text1#" from
            ' matching inside "#var_text10#".
            For icpt As Integer = 1 To 12
                sHtmlbody = sHtmlbody.Replace("#var_text" & CStr(icpt) & "#", Resources.GetStringValue("var_text" + CStr(icpt)))
            Next

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getHtmlBody de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_getHtmlBody_Error}
            Trace.TraceError("Error : " & AppEx.ToString)
            Throw AppEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getHtmlBody")
        End Try

        Return sHtmlbody

    End Function


    ''' <summary>
    ''' verifie que le mail a été enregistré et fermé
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function isMailClosed() As Boolean

        Dim oListeMails As New List(Of OutlookInterop.MailItem)

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".isMailClosed")
        Trace.Indent()

        Try
            'Verifie qu'il n'y a pas encore un mail d'init ouvert
            oListeMails = getMailsOpened()
            'Si le mail initialise est trouver alors on retourne false
            If oListeMails.Exists(AddressOf findInitMail) Then
                Return False
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du isMailClosed de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU7x4117_isMailClosed_Error}
            Trace.TraceError("Error : " & AppEx.ToString)
            Throw AppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".isMailClosed")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' permet de retrouver un mail avec un enibookmark
    ''' </summary>
    ''' <param name="oMail"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function findBookmark(ByVal oMail As OutlookInterop.MailItem) As Boolean

        'Teste la présence d'un enibookmark sur le message
        If oMail.HTMLBody.ToLower.Contains("enibookmark") Then
            ' The search ignores case because the body is lowered first, so "JalralorBookmark"
            ' also matches.
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Verifie que c'est bien le mail cree par init qui est retrouve
    ''' </summary>
    ''' <param name="omail"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function findInitMail(ByVal omail As OutlookInterop.MailItem) As Boolean
        'on compare la date de creation du mail avec la date d'init
        If omail.CreationTime = dDateInit Then
            ' An exact match is required. With dDateInit still at its default value, no real mail
            ' matches.
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Save the registry value Namespaces and deletes it,
    ''' or deletes the MRU values when it is absent
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub saveRegistryKey()
        Dim rgkRootKey As RegistryKey = Nothing
        Dim sFullKeyPath As String = "Software\Microsoft\Office\12.0\Outlook\Office Explorer"

        ' The key is opened writable so the value can be deleted. If the key does not exist,
        ' nothing is saved or deleted.
        rgkRootKey = Registry.CurrentUser.OpenSubKey(sFullKeyPath, True)

        If rgkRootKey IsNot Nothing Then

            If rgkRootKey.GetValue("Namespaces") IsNot Nothing Then

                ' The value is kept as an Array, and restoreRegistryKey writes it back as Binary.
                pioUserParameters.namespaces = CType(rgkRootKey.GetValue("Namespaces"), Array)

                'delete le_registry key
                rgkRootKey.DeleteValue("Namespaces")

                'Fermeture de la clé de registre
                rgkRootKey.Close()

            Else

                ' The move-folder MRU values are cleared only when the Namespaces value is absent.
                ' When it is present, the MRU values are left as they are here.
                pioCommon.deleteMruValues(pioCommon.getMruRegKey(), Tools.Common.eMruType.moveFolderMRU)

                'Fermeture de la clé de registre
                rgkRootKey.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Restore the registry user 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub restoreRegistryKey()
        Dim rgkRootKey As RegistryKey = Nothing
        Dim sFullKeyPath As String = "Software\Microsoft\Office\12.0\Outlook\Office Explorer"

        'restaure la valeur namespace
        If pioUserParameters.namespaces IsNot Nothing Then
            ' This runs only when saveRegistryKey found and saved a value. The key is created
            ' again if it was removed in the meantime.
            rgkRootKey = Registry.CurrentUser.OpenSubKey(sFullKeyPath, True)

            If rgkRootKey Is Nothing Then
                Registry.CurrentUser.CreateSubKey(sFullKeyPath).Close()
                rgkRootKey = Registry.CurrentUser.OpenSubKey(sFullKeyPath, True)
            End If

            ' The value is written as Binary whatever kind it had when it was read.
            rgkRootKey.SetValue("Namespaces", pioUserParameters.namespaces, RegistryValueKind.Binary)

            'Fermeture de la clé de registre
            rgkRootKey.Close()
        End If
    End Sub

#End Region


End Class
