' Runs one Outlook 2007 exercise through the lifecycle the base Manager defines, in the order
' PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit checks and saves the user's
' Outlook settings, Init builds an exercise folder under the Inbox with its items and purges the
' marker mail from Deleted Items, and Test scores the result by looking for items tagged "mail-3".
' TestComplete removes what the exercise left behind and restores the saved settings and folder
' MRU entries. Every phase uses the same trace and exception-wrapping pattern, and the four tool
' fields hold state shared across phases.
Option Explicit On
Option Strict On
Option Infer Off

Imports Jalralor.Editions.Common.Exceptions
Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component


'''<summary>
''' Assigned unit for Outlook 2007.
'''</summary>
Friend Class AU7x4303

    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' One instance lives as long as this unit, so whatever PreInit saves into it is what
    ''' TestComplete later hands to RestoreParamUser and restoreMruValues; a new unit object would
    ''' start with an empty copy.
    ''' </summary>
    Private pioUserParameters As New AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Creates, finds and deletes the exercise folder and its items, and finds items by tag in
    ''' Init, Test and TestComplete.
    ''' </summary>
    Private pioJalralorManager As New AssignedUnits.Tools.JalralorFolderManager
    Private pioCommon As New AssignedUnits.Tools.Common
    Private pioDialogBox As New AssignedUnits.Tools.DialogBox

    Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the stored pioPaths value; the getter's CType throws
    ''' InvalidCastException if a different Paths type was stored there.
    ''' </summary>
    Protected Property Paths() As Components.Office.V2007.Outlook.Component.Paths
        Get
            Return CType(pioPaths, Components.Office.V2007.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Components.Office.V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Init"

    ''' <summary>
    ''' Each check returns its non-Ok state at once and skips the remaining steps; MyBase.PreInit
    ''' runs only when every check passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try
            ' Vérifie la validité pour Outlook 
            Dim loState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A Return inside Try still runs the Finally block, so the "FIN" trace line and the
            ' Unindent happen on early exits too.
            If loState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loState

            ' Test la présence d'une boite de dialogue.
            loState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If loState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loState

            ' On vérifie la présence d'une fenêtre de recherche et on la ferme 
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' On effectue les taches communes aux assigned units 
            loState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If loState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loState

            ' Sauvegarde les paramètres applicatifs de l'utilisateur 
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' On affiche l'explorer 
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            ' On effectue des taches finales 
            My.Component.PreInit.FinalTasks(Resources)
        Catch pioBaseExcept As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException pass through unchanged, so
            ' their original ErrorNumber is kept rather than overwritten.
            Throw
        Catch pioEx As Exception
            ' Any other exception is wrapped, given this phase's enuExceptionNumber and traced as
            ' an error; the caller only ever sees WindowsApplicationException from this method.
            Dim pioNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), pioEx)
            pioNewEx.ErrorNumber = enuExceptionNumber.AU7x4303_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", CType(pioNewEx, BaseException).ToString))
            Throw pioNewEx
        Finally
            ' Unindent balances the Indent done before the Try, whether the method returns,
            ' returns early or throws.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds the starting state: creates the exercise folder and its items, removes leftovers,
    ''' clears the move-folder MRU list and purges the marker mail from Deleted Items.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioFolder As OutlookInterop.MAPIFolder = Nothing
        Dim pioFileFolder As Client.Plugin.Base.Component.FileInfos
        Dim pioSourceFolder As OutlookInterop.MAPIFolder
        Dim pioDirFolder As Client.Plugin.Base.Component.FolderInfos
        Dim pioDirFolder_bis As Client.Plugin.Base.Component.FolderInfos
        Dim pioNewMail As OutlookInterop.MailItem = Nothing
        pioSourceFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Try
            pioDirFolder = New Client.Plugin.Base.Component.FolderInfos
            pioDirFolder.SourceFolder = Paths.SourceFilePath
            ' The destination comes from the Paths object indexed with Resources, while the source
            ' is read straight from its SourceFilePath.
            pioDirFolder.DestinationFolder = Paths(Resources)

            ' Créer les dossiers nécessaires au stockage des différents fichiers 

            pioJalralorManager.createJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)
            ' On ajoute la boîte de réception 
            pioFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)
            pioJalralorManager.createJalralorItems(pioFolder, Resources, Paths)
            ' Outlook item collections are 1-based, so Item(1) is the folder's first item; the
            ' CType throws if that item is not a MailItem.
            pioNewMail = CType(pioFolder.Items.Item(1), OutlookInterop.MailItem)
            pioNewMail.Delete()
            ' On s'assure de la population des sous - dossiers à supprimer s'ils existent déjà dans la boîte de réception. 
            For Each pioSourceFolder In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox).Folders
                If pioSourceFolder.Name.ToLower = Resources.GetStringValue("var_foldername").ToLower Then pioJalralorManager.deleteJalralorItem(pioSourceFolder, Resources)
            Next
            ' The rename comes after the sweep; if it came first and the new folder sat in the
            ' Inbox, the sweep's name test would match the new folder as well.
            pioFolder.Name = Resources.GetStringValue("var_foldername")

            ' Supprime les entrées MRU pour déplacer un dossier. 
            pioCommon.deleteMruValues(pioCommon.getMruRegKey, AssignedUnits.Tools.Common.eMruType.moveFolderMRU)

            ' The fresh mail is tagged, moved into the exercise folder and then deleted from
            ' there, which sends it to Deleted Items where the scan below finds it.
            pioNewMail = CType(My.Component.ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olMailItem), OutlookInterop.MailItem)
            ' The JALRALOR user property marks this item so the Deleted Items scan below can
            ' recognise it.
            pioNewMail.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
            pioNewMail.Move(pioFolder)
            CType(pioFolder.Items(1), OutlookInterop.MailItem).Delete()
            ' Supprime les mails de conf 
            pioSourceFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)
            ' Deleting an item that is already in Deleted Items removes it for good. Only
            ' mails carrying the JALRALOR property are affected, so the user's own deleted
            ' mail stays untouched.
            For liIndex As Integer = pioSourceFolder.Items.Count To 1 Step -1
                ' Indexes run from Count down to 1 because each Delete shifts later items down;
                ' with 5 items, deleting item 3 moves items 4 and 5 to 3 and 4, which a forward
                ' loop would then skip.
                Dim pioMail As Object = pioSourceFolder.Items.Item(liIndex)
                ' Items that are not mail, such as meeting requests or tasks, are skipped instead
                ' of failing the cast.
                If TypeOf pioMail Is OutlookInterop.MailItem Then
                    pioNewMail = CType(pioMail, OutlookInterop.MailItem)
                    If Not pioNewMail.UserProperties("JALRALOR") Is Nothing Then
                        pioNewMail.Delete()
                    End If
                End If
            Next
            ' Runs after the Deleted Items purge so the folder cleanup does not see the marker
            ' mail.
            pioJalralorManager.deleteAllJalralorFolders(Resources)
            ' Refreshes the display on whatever folder the active explorer currently shows.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            My.Component.Init.FinalTasks(Resources)
        Catch pioBaseExcept As WindowsApplicationException
            Throw
        Catch pioEx As Exception
            Dim pioNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), pioEx)
            pioNewEx.ErrorNumber = enuExceptionNumber.AU7x4303_Init_Error
            Trace.TraceError(String.Concat("Error : ", CType(pioNewEx, BaseException).ToString))
            Throw pioNewEx
        Finally
            Trace.Unindent()
            Trace.WriteLine(String.Concat("FIN function ", Me.GetType.ToString, ".Init"))
            ' The Finally block clears the local references whether Init succeeded or threw.
            pioDirFolder = Nothing
            pioFileFolder = Nothing
            pioDirFolder_bis = Nothing
        End Try
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Puts the user in front of the exercise folder by selecting it, found by the resource name
    ''' under the Inbox, in the active explorer.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim poFolder As OutlookInterop.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Try
            ' On sélectionne le dossier de l'explorateur 
            poFolder = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_foldername"))
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(poFolder)

        Catch pioBaseExcept As WindowsApplicationException
            Throw
        Catch pioEx As Exception
            Dim pioNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), pioEx)
            pioNewEx.ErrorNumber = enuExceptionNumber.AU7x4303_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", CType(pioNewEx, BaseException).ToString))
            Throw pioNewEx
        Finally
            poFolder = Nothing
            Trace.Unindent()
            Trace.WriteLine(String.Concat("FIN function ", Me.GetType.ToString, ".InitComplete"))
        End Try
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Makes sure Outlook is running with an explorer and that the exercise folder still holds its
    ''' item before Test may run; any non-Ok state stops the checks there.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim poFolder As OutlookInterop.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Try
            ' On effectue les taches communes aux Tests
            Dim loState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If loState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loState

            ' On vérifie que Outlook est présent 
            loState = My.Component.PreTest.hasExplorer(Resources)
            If loState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loState

            ' On active Outlook 
            My.Component.ApplicationManager.Activate()

            ' The folder looked up by name may be absent. JalralorFolderExists decides whether
            ' the test can proceed.
            poFolder = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_foldername"))
            ' On test l'existence d'un item Jalralor dans un dossier unique Jalralor 
            loState = My.Component.PreTest.JalralorFolderExists(poFolder, Resources)
            ' poFolder may be Nothing when no folder of that name exists; JalralorFolderExists
            ' receives it as it is and decides the state.
            If loState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loState

        Catch pioBaseExcept As WindowsApplicationException
            Throw
        Catch pioEx As Exception
            Dim pioNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), pioEx)
            pioNewEx.ErrorNumber = enuExceptionNumber.AU7x4303_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", CType(pioNewEx, BaseException).ToString))
            Throw pioNewEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the exercise: the user passes only when the "mail-3" tagged item is gone from Deleted
    ''' Items and a "mail-3" tagged item sits in the exercise folder.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim pioFolder As OutlookInterop.MAPIFolder = Nothing
        Dim pioOutlookFolder As OutlookInterop.MAPIFolder
        Dim pioConfMail As OutlookInterop.MailItem = Nothing
        Dim pioAnswerMail As OutlookInterop.MailItem = Nothing
        pioOutlookFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        ' result is assigned before the Try, so through the ByRef parameter the caller holds a new
        ' Result even if a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            pioFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)
            pioOutlookFolder = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_foldername"))
            ' On récupère le mail de conf 
            pioConfMail = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-3", pioFolder), OutlookInterop.MailItem)
            ' On récupère le réponse 
            pioAnswerMail = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-3", pioOutlookFolder), OutlookInterop.MailItem)
            ' On teste la présence 
            If pioConfMail Is Nothing And Not pioAnswerMail Is Nothing Then
                ' Example: conf mail Nothing and answer mail found gives Score 100 with
                ' HtmlWellDone; conf mail still present, or answer missing, gives Score 0 with
                ' Html_Response_B.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            Else
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                ' Both outcomes return an Ok ready state; a failed exercise is shown only through
                ' Score and Message, never through the state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
        Catch pioBaseExcept As WindowsApplicationException
            Throw
        Catch pioEx As Exception
            Dim pioNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), pioEx)
            pioNewEx.ErrorNumber = enuExceptionNumber.AU7x4303_Test_Error
            Trace.TraceError(String.Concat("Error : ", CType(pioNewEx, BaseException).ToString))
            Throw pioNewEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the test and restores the user's settings, but only when the Outlook 2007
    ''' ProgID resolves; otherwise the whole cleanup is skipped and the base result is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioFolder As OutlookInterop.MAPIFolder = Nothing
        Dim pioOutlookFolder As OutlookInterop.MAPIFolder
        Dim pioConfMail As OutlookInterop.MailItem = Nothing
        Dim pioAnswerMail As OutlookInterop.MailItem = Nothing
        pioOutlookFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Try
            ' Vérifie la présence d'Outlook 2007
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then
                ' On effectue les taches communes aux tests. 
                Dim loState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
                ' If the common tasks fail, the parameters, items and MRU entries are left as they
                ' are.
                If loState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loState

                'Remet les parametres utilisateur
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                pioFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)
                ' On supprime le mail de conf s'il existe encore 
                pioConfMail = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-3", pioFolder), OutlookInterop.MailItem)
                ' On récupère le mail-3
                If Not pioConfMail Is Nothing Then
                    If Not pioConfMail.GetInspector Is Nothing Then
                        ' Any open window on the item is closed with olDiscard before the delete,
                        ' so unsaved edits are thrown away without a save prompt.
                        pioConfMail.GetInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                    End If
                    pioConfMail.Delete()
                End If
                pioOutlookFolder = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_foldername"))
                If Not pioOutlookFolder Is Nothing Then
                    ' On récupère le réponse 
                    pioAnswerMail = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-3", pioOutlookFolder), OutlookInterop.MailItem)
                    If Not pioAnswerMail Is Nothing Then
                        If Not pioAnswerMail.GetInspector Is Nothing Then
                            pioAnswerMail.GetInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                        End If
                        ' The answer mail is removed first, then the folder itself; both calls go
                        ' through deleteJalralorItem.
                        pioJalralorManager.deleteJalralorItem(pioAnswerMail, Resources)
                    End If
                End If
                If Not pioOutlookFolder Is Nothing Then
                    pioJalralorManager.deleteJalralorItem(pioOutlookFolder, Resources)
                End If
                'on restaure les entrées MRU des dossiers. 
                Dim MyNewRegKey As Microsoft.Win32.RegistryKey
                MyNewRegKey = pioCommon.getMruRegKey
                ' Puts back the MRU entries that Init cleared, using the values held in
                ' pioUserParameters.
                pioCommon.restoreMruValues(MyNewRegKey, pioUserParameters)
                My.Component.TestComplete.FinalTasks(Resources)
            End If
        Catch pioBaseExcept As WindowsApplicationException
            Throw
        Catch pioEx As Exception
            Dim pioNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), pioEx)
            pioNewEx.ErrorNumber = enuExceptionNumber.AU7x4303_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", CType(pioNewEx, BaseException).ToString))
            Throw pioNewEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Gives each lifecycle phase its own value, set on the wrapping WindowsApplicationException's
    ''' ErrorNumber, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        [AU7x4303_PreInit_Error] = 2043979
        [AU7x4303_Init_Error] = 2043980
        [AU7x4303_InitComplete_Error] = 2043981
        [AU7x4303_PreTest_Error] = 2043982
        [AU7x4303_Test_Error] = 2043983
        [AU7x4303_TestComplete_Error] = 2043984
    End Enum

#End Region

End Class
