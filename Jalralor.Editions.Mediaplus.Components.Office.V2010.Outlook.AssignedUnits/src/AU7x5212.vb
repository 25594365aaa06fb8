' Runs one Outlook exercise through the lifecycle overrides PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, and grades the learner on saving a mail as a template file and then
' opening a mail from it. PreInit checks the environment, empties the template folder and stashes
' the user parameters and the Explorer "Namespaces" registry value; TestComplete puts them back.
' InitComplete opens a prepared mail and records its EntryID and creation time in sentryid and
' dDateInit. Test and TestComplete depend on those two fields, so InitComplete must run before
' them. Mails are recognised throughout by the substring "enibookmark" in their lower-cased HTML
' body.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Partial Friend Class AU7x5212
    Inherits AssignedUnitModel

#Region " Variables membres "

    ''' <summary>
    ''' Filled by SaveParamUser and saveRegistryKey in PreInit and read back by RestoreParamUser and
    ''' restoreRegistryKey in TestComplete, so it must live on the instance across both phases.
    ''' </summary>
    Dim pioUserParameters As New Tools.UserParameters
    Dim pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Shared helper for the Outlook windows, the MRU registry values and item lookup by EntryID;
    ''' every phase goes through this one instance.
    ''' </summary>
    Dim pioCommon As New Tools.Common
    ''' <summary>
    ''' EntryID of the mail saved in InitComplete; TestComplete uses it to find that mail and delete
    ''' it.
    ''' </summary>
    Dim sentryid As String = ""
    ''' <summary>
    ''' Creation time of the mail made in InitComplete. A template file created before it fails
    ''' isCorrectTemplate, and findInitMail picks out that mail by exact equality with it. Until
    ''' InitComplete runs it keeps the Date default of 1/1/0001, so the date check would pass for
    ''' any file.
    ''' </summary>
    Dim dDateInit As Date

    Dim piodialogBox As New Tools.DialogBox

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            '!ECRAN : Identifiant de l'unité assignée.
            Return New System.Guid("{00000000-0000-0000-0000-000000000000}")
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base field pioPaths as Component.Paths; DirectCast throws InvalidCastException
    ''' if the field holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Procedures "

    ''' <summary>
    ''' The checks run in a fixed order, and any non-Ok state ends the phase early. When that
    ''' happens, the later steps (saving parameters and registry, showing the inbox) are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            '---------------------------------------------------
            ' Tests d'environnement 
            '---------------------------------------------------
            Dim oReadyState As AssignedUnit.ReadyState
            ' This is the first check, so if it fails nothing on disk or in the registry has been
            ' touched yet.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Any status other than Ok is returned at once, skipping the remaining
            ' steps and MyBase.PreInit.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            '---------------------------------------------------
            ' Vider le répertoire de template
            '---------------------------------------------------
            Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))


            '---------------------------------------------------
            ' Test de la fermeture de la dialogbox
            '---------------------------------------------------
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            ' The template folder has already been emptied by this point, so a non-Ok result here
            ' returns after that change.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            '-------------------------
            ' Fast Search Loaded
            '--------------------------
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            '-------------------------
            ' Common Tasks
            '-------------------------
            oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Returning here skips saveRegistryKey, so pioUserParameters.namespaces stays Nothing
            ' and restoreRegistryKey later writes nothing back.
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            '-------------------------
            ' Save the user parameters
            '-------------------------
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            '---------------------------------
            ' Save user registry Key
            '---------------------------------
            saveRegistryKey()

            ' The inbox is shown maximized only after the registry value has been removed.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            '---------------------------------------------------
            ' Libérer la mémoire des variables de module
            '---------------------------------------------------
            My.Component.PreInit.FinalTasks(Resources)


        Catch eWex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is already in the expected form, so it is rethrown
            ' unchanged with its stack trace kept. Any other exception is wrapped below with this
            ' phase's number; the other methods follow the same pattern.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            ' Enum members after the first take the next integer, so PreInit_Error is 2224346,
            ' Init_Error 2224347, and so on up to getHtmlBody_Error 2224356.
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_PreInit_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw eWex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit is reached only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Clears the move-folder MRU values and shows the active explorer's current folder before the
    ''' shared final tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim oFileInfos As Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            Try
                oFolderInfos = New Mediaplus.Client.Plugin.Base.Component.FolderInfos()

                '----------------------------------------------
                'Déplacer le dossier sur le poste de l'apprenant
                '----------------------------------------------
                oFolderInfos.SourceFolder = Paths.SourceFilePath
                oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

                pioCommon.deleteMruValues(pioCommon.getMruRegKey, Tools.Common.eMruType.moveFolderMRU)

                ' If Outlook has no active explorer, ActiveExplorer returns Nothing and this line
                ' throws; the throw surfaces as an exception carrying Init_Error.
                pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

                My.Component.Init.FinalTasks(Resources)

            Catch eWex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw

            Catch ex As Exception

                Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
                eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_Init_Error, Integer)
                Trace.TraceError("Error : " & eWex.ToString)

                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw eWex

            End Try

        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the exercise: closes leftover exercise mails, opens a new prepared mail, records
    ''' its identity for later phases and removes any template file left from earlier.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim olstMailFind As New List(Of Microsoft.Office.Interop.Outlook.MailItem)()
        Dim sTempFile As String = ""


        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            olstMailFind = getMailsOpened()

            ' Leftover mails carrying the marker are closed without saving. Any marker mail still
            ' open at Test time must therefore have been opened after this point.
            For i As Integer = 0 To olstMailFind.Count - 1
                If olstMailFind(i).HTMLBody.ToLower.ToLower().Contains("enibookmark") Then
                    olstMailFind(i).Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                End If
            Next

            oMailItem = My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)

            'Ecriture du corps de html
            oMailItem.HTMLBody = getHtmlBody(Resources.GetStringValue("var_newmail_htmlbody"))
            ' The item must be saved before its EntryID is read, because Outlook assigns an
            ' EntryID only when an item is saved.
            oMailItem.Save()
            sentryid = oMailItem.EntryID
            ' Must be captured from this same item, because isMailClosed compares open mails'
            ' CreationTime to it for exact equality.
            dDateInit = oMailItem.CreationTime
            oMailItem.Display()

            oMailItem.GetInspector.Activate()
            oMailItem.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
            oMailItem.GetInspector.Activate()

            Dim di As DirectoryInfo

            di = New DirectoryInfo(Paths.FullTemplatePath(Resources))

            ' The template file sits in the parent of FullTemplatePath, not in it. For a template
            ' path of C:\T\Sub, the file checked is C:\T\ followed by var_templatefilename. Test
            ' and TestComplete derive the same path, so all three must change together.
            sTempFile = System.IO.Path.Combine(di.Parent.FullName, Resources.GetStringValue("var_templatefilename"))

            ' Deleting an earlier file means Test's existence check can only pass for a file saved
            ' during this run.
            If File.Exists(sTempFile) = True Then
                File.Delete(sTempFile)
            End If

        Catch eWex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw eWex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()


    End Function

    ''' <summary>
    ''' Runs the shared pre-test checks and the check for an open Outlook explorer; each returns
    ''' early on non-Ok, and Outlook is activated only when both pass.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim olstMailFind As New List(Of Microsoft.Office.Interop.Outlook.MailItem)()

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim oReadyState As AssignedUnit.ReadyState

            '-------------------------
            ' Common Tasks
            '-------------------------
            oReadyState = My.Component.PreTest.CommonTasks(Resources)

            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            '-------------------------
            ' Has olk Active
            '-------------------------
            oReadyState = My.Component.PreTest.hasExplorer(Resources)

            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate(False)


        Catch eWex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_PreTest_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw eWex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the exercise as 0 or 100. A failed check is reported through result, and an exception
    ''' is raised only for a genuine error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim olstMailFind As New List(Of Microsoft.Office.Interop.Outlook.MailItem)()
        Dim sTempFile As String = ""

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' result is replaced before the Try, so the caller gets a fresh object even on an early
        ' return.
        result = New Interfaces.AssignedUnit.Result
        Try


            'Test si le template existe dans le répertoire template
            Dim di As DirectoryInfo
            ' Same derivation as in InitComplete: the file is looked for in the parent of the
            ' template folder.
            di = New DirectoryInfo(Paths.FullTemplatePath(Resources))
            sTempFile = System.IO.Path.Combine(di.Parent.FullName, Resources.GetStringValue("var_templatefilename"))
            ' The checks run in a fixed order and stop at the first failure, each with its own
            ' response message. A failed check is a score of 0, not an error, so the state
            ' returned is still Ok.
            If (Not File.Exists(sTempFile)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'test si template valide via date de création
            If (Not isCorrectTemplate(sTempFile)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'Test de la fermeture du mail qui à servi de modèle
            If (Not isMailClosed()) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Reached only when the original mail is closed, so passing needs some other open mail
            ' whose body carries the marker.
            If (Not isMailFromTemplate()) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' All four checks passed. Example: the file exists, was created after dDateInit, opens
            ' as a mail with the marker, the original mail is closed and a marker mail is open,
            ' giving a score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch eWex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_Test_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw eWex
        Finally
            oMailItem = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        ' Returns Ok directly instead of calling MyBase.Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the exercise. Parameters and the registry value are restored first, then marker mails
    ''' are closed, the template file is deleted and the mail saved in InitComplete is removed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim olstMailFind As New List(Of Microsoft.Office.Interop.Outlook.MailItem)()
        Dim sTempFile As String = ""

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState

            '-------------------------
            ' Common Tasks
            '-------------------------
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            '-------------------------
            ' Restore the user parameters
            '-------------------------
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            ' Writes back the Namespaces value stashed in PreInit; it does nothing if none was
            ' stashed.
            restoreRegistryKey()

            olstMailFind = getMailsOpened()

            ' Closes the learner's marker mails without saving, so nothing from the exercise stays
            ' open.
            For i As Integer = 0 To olstMailFind.Count - 1
                If olstMailFind(i).HTMLBody.ToLower.ToLower().Contains("enibookmark") Then
                    olstMailFind(i).Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                End If
            Next

            Dim di As DirectoryInfo

            'Suprimmer template dans répertoire modèles
            di = New DirectoryInfo(Paths.FullTemplatePath(Resources))
            sTempFile = System.IO.Path.Combine(di.Parent.FullName, Resources.GetStringValue("var_templatefilename"))
            If File.Exists(sTempFile) = True Then
                File.Delete(sTempFile)
            End If

            ' Looks up the mail saved in InitComplete by its EntryID, using the StoreID of the
            ' default Drafts folder, and deletes it only if found.
            oMailItem = pioCommon.getItemFromId(sentryid, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts).StoreID)
            If Not oMailItem Is Nothing Then
                pioJalralorManager.deleteJalralorItem(oMailItem, Resources)
            End If

            '---------------------------------------------------
            ' Libérer la mémoire des variables de module
            '---------------------------------------------------
            My.Component.TestComplete.FinalTasks(Resources)


        Catch eWex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw eWex
        Finally
            oMailItem = Nothing
            olstMailFind = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns True only if the file is not older than dDateInit, opens as a MailItem and carries
    ''' the marker in its HTML body. Example: mail created at 10:00:05 and file created at 10:00:03
    ''' gives False before the file is even opened.
    ''' </summary>
    Public Function isCorrectTemplate(ByVal sPathFile As String) As Boolean

        Dim ooMail As Object = Nothing
        Dim omail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "isCorrectTemplate")

        Try
            If (File.GetCreationTime(sPathFile) < dDateInit) Then
                Return False
            End If

            ' Opens the .oft file as a new Outlook item without displaying it.
            ooMail = My.Component.ApplicationManager.Application.CreateItemFromTemplate(sPathFile)
            If (Not TypeOf ooMail Is Microsoft.Office.Interop.Outlook.MailItem) Then
                ' omail is still Nothing here, so the Finally block would not close this item; it
                ' is closed explicitly before returning.
                pioCommon.closeObject(ooMail)
                Return False
            End If

            omail = CType(ooMail, Microsoft.Office.Interop.Outlook.MailItem)

            If (omail.HTMLBody.ToLower.Contains("enibookmark") = False) Then
                Return False
            End If


        Catch eWex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "isCorrectTemplate")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectTemplate de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_isCorrectTemplate_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "isCorrectTemplate")
            Throw eWex
        Finally

            ' Once cast, the item from the template is discarded without saving on every exit
            ' path, including the False return for a missing marker.
            ooMail = Nothing
            If (Not omail Is Nothing) Then
                omail.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            End If
            omail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "isCorrectTemplate")
        Return True

    End Function

    ''' <summary>
    ''' True when at least one open mail window holds the marker, and False when no mail windows are
    ''' open at all.
    ''' </summary>
    Public Function isMailFromTemplate() As Boolean

        Dim olstMailFind As New List(Of Microsoft.Office.Interop.Outlook.MailItem)()

        TraceHelp.DebutTrace(Me.GetType().ToString, "isMailFromTemplate")

        Try

            olstMailFind = getMailsOpened()

            'Vérif existence du Mail
            If olstMailFind.Count = 0 Then
                Return False
            End If

            'Vérif existence texte
            If olstMailFind.Exists(AddressOf findBookmark) = False Then
                Return False
            End If


        Catch eWex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "isMailFromTemplate")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du isMailFromTemplate de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_isMailFromTemplate_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "isMailFromTemplate")
            Throw eWex
        Finally

            olstMailFind = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "isMailFromTemplate")
        Return True

    End Function

    ''' <summary>
    ''' Walks Outlook's Inspectors collection in order and keeps the items whose window pioCommon
    ''' reports as open and which are mails. Other item types are skipped, and the list is empty
    ''' when nothing qualifies.
    ''' </summary>
    Public Function getMailsOpened() As List(Of Microsoft.Office.Interop.Outlook.MailItem)

        Dim olstMailUser As New List(Of Microsoft.Office.Interop.Outlook.MailItem)()
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim omail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "getMailsOpened")

        Try

            'Pour tout les inspecteurs dans outlook
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                'Test l'existence de la fenetre objet
                If pioCommon.isInspectorOpened(oInspector) Then
                    'Test si c'est un mail
                    If (TypeOf oInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem) Then
                        'Cast de l'objet
                        omail = CType(oInspector.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                        'ajout de la sélection
                        olstMailUser.Add(omail)
                    End If
                End If
            Next

        Catch eWex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "getMailsOpened")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getMailsOpened de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_getMailsOpened_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "getMailsOpened")
            Throw eWex
        Finally
            oInspector = Nothing
            omail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "getMailsOpened")
        Return olstMailUser

    End Function

    ''' <summary>
    ''' Fills the mail body placeholders. #coderegion# becomes the current region's name, such as
    ''' FR, and #var_text1# through #var_text12# take the resource values of the same name. The
    ''' closing # keeps #var_text1# from matching inside #var_text10#. Placeholders outside 1 to 12
    ''' are left untouched.
    ''' </summary>
    Private Function getHtmlBody(ByVal sHtmlbody As String) As String

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".getHtmlBody")
        Trace.Indent()

        Try

            sHtmlbody = sHtmlbody.Replace("#coderegion#", System.Globalization.RegionInfo.CurrentRegion.Name)
            For i As Integer = 1 To 12
                sHtmlbody = sHtmlbody.Replace("#var_text" & i & "#", Resources.GetStringValue("var_text" & i))
            Next

        Catch eWex As Common.Exceptions.WindowsApplicationException
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".getHtmlBody")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getHtmlBody de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_getHtmlBody_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)
            Throw eWex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".getHtmlBody")
        End Try

        Return sHtmlbody

    End Function

    ''' <summary>
    ''' False while any open mail has the creation time recorded in InitComplete, meaning the
    ''' prepared mail is still open.
    ''' </summary>
    Private Function isMailClosed() As Boolean

        Dim olstMailUser As New List(Of Microsoft.Office.Interop.Outlook.MailItem)()

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".isMailClosed")
        Trace.Indent()

        Try
            olstMailUser = getMailsOpened()

            'Recherche si c'est un mail existant différent
            If olstMailUser.Exists(AddressOf findInitMail) Then
                Return False
            End If

        Catch eWex As Common.Exceptions.WindowsApplicationException
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".isMailClosed")
            Throw

        Catch ex As Exception

            Dim eWex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du isMailClosed de la classe : " & Me.GetType().ToString, ex)
            eWex.ErrorNumber = CType(enuExceptionNumber.AU7x5212_isMailClosed_Error, Integer)
            Trace.TraceError("Error : " & eWex.ToString)
            Throw eWex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".isMailClosed")
        End Try

        Return True

    End Function

#Region " delegate function "

    ''' <summary>
    ''' Predicate for List.Exists; lower-casing the body makes the marker match case-insensitive.
    ''' </summary>
    Function findBookmark(ByVal oMail As Microsoft.Office.Interop.Outlook.MailItem) As Boolean

        If oMail.HTMLBody.ToLower.Contains("enibookmark") Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Predicate for List.Exists that matches only on exact equality of CreationTime with
    ''' dDateInit.
    ''' </summary>
    Function findInitMail(ByVal omail As Microsoft.Office.Interop.Outlook.MailItem) As Boolean

        If omail.CreationTime = dDateInit Then Return True
        Return False

    End Function

#End Region

    ''' <summary>
    ''' Opens the Explorer key under HKCU for writing. If a Namespaces value exists, it is stored in
    ''' pioUserParameters and then deleted; otherwise the move-folder MRU values are cleared. A
    ''' missing key leaves everything unchanged.
    ''' </summary>
    Private Sub saveRegistryKey()

        Dim regKeyError As Microsoft.Win32.RegistryKey = Nothing
        Dim OutlookPath As String = "Software\Microsoft\Office\12.0\Outlook\Office Explorer"

        TraceHelp.DebutTrace(Me.GetType().ToString, "saveRegistryKey")

        regKeyError = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(OutlookPath, True)

        If Not regKeyError Is Nothing Then

            'Sauvegarde des chemins d'accès au dossiers courants
            If regKeyError.GetValue("Namespaces") Is Nothing = False Then
                ' GetValue returns an Object that is kept as is; restoreRegistryKey writes it back
                ' as Binary.
                pioUserParameters.namespaces = regKeyError.GetValue("Namespaces")
                regKeyError.DeleteValue("Namespaces")
                regKeyError.Close()
            Else
                ' The MRU key is disposed by the Using block, while the Explorer key is closed
                ' explicitly in both branches.
                Using oMruKey As Microsoft.Win32.RegistryKey = pioCommon.getMruRegKey()
                    pioCommon.deleteMruValues(oMruKey, Tools.Common.eMruType.moveFolderMRU)
                End Using
                regKeyError.Close()
            End If
        End If

        TraceHelp.FinTrace(Me.GetType().ToString, "saveRegistryKey")

    End Sub

    ''' <summary>
    ''' Acts only when saveRegistryKey captured a value, so a PreInit that returned early leaves the
    ''' registry alone here.
    ''' </summary>
    Private Sub restoreRegistryKey()

        Dim regKeyError As Microsoft.Win32.RegistryKey = Nothing
        Dim OutlookPath As String = "Software\Microsoft\Office\12.0\Outlook\Office Explorer"

        TraceHelp.DebutTrace(Me.GetType().ToString, "restoreRegistryKey")


        'Restauration des chemins d'accès au dossier de base de l'utilisateur
        If (Not pioUserParameters.namespaces Is Nothing) Then
            regKeyError = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(OutlookPath, True)
            If (regKeyError Is Nothing) Then
                ' CreateSubKey is used only to make sure the key exists; it is closed and then
                ' reopened with write access for SetValue.
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(OutlookPath).Close()
                regKeyError = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(OutlookPath, True)
            End If
            regKeyError.SetValue("Namespaces", pioUserParameters.namespaces, Microsoft.Win32.RegistryValueKind.Binary)
            regKeyError.Close()
        End If


        TraceHelp.FinTrace(Me.GetType().ToString, "restoreRegistryKey")

    End Sub

#End Region

End Class
