' Runs one Outlook exercise through the base manager's phase overrides: it prepares Outlook, opens
' a new draft mail tagged with a JALRALOR user property, grades what the user typed into its
' Subject and To fields, and then closes and deletes that draft. State passes between phases
' through fields. The user parameters saved in PreInit are restored in TestComplete, and the
' EntryID and window handle captured in InitComplete are used by TestComplete and PreTest. The
' JALRALOR tag lets PreTest, Test and TestComplete find the open draft again. Checks return the
' first ReadyState that is not Ok, and any unexpected exception is wrapped in a
' WindowsApplicationException carrying that phase's number.
Option Strict On
Imports OutlookLib = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Overrides the six phase methods of the base AssignedUnit manager; they depend on one another
''' through the private fields below, so PreTest, Test and TestComplete can only find the draft
''' after InitComplete has created it.
''' </summary>
Friend Class AU7x4104
    Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Holds the user's Outlook settings: filled by QuickSearchDialogBox and SaveParamUser in
    ''' PreInit and handed to RestoreParamUser in TestComplete, so the same instance must live
    ''' across those phases.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    ''' <summary>
    ''' Used only in TestComplete, to delete the draft created in InitComplete.
    ''' </summary>
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Shared Outlook helpers used by every phase: showing explorer folders, finding the open item
    ''' tagged JALRALOR and fetching an item by its ID.
    ''' </summary>
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' EntryID of the draft saved in InitComplete; TestComplete uses it with the Drafts store ID to
    ''' fetch that draft for deletion.
    ''' </summary>
    Private sEntryId As String = ""
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Main window handle of the Outlook process, taken just after the draft is shown; PreTest
    ''' passes it to isActiveWindow.
    ''' </summary>
    Private hwndTopMost As IntPtr


    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase; later members have no
    ''' initializer, so they count up by one from the first, giving 2043713 for Init and 2043717 for
    ''' TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x4104_PreInit_Error = 2043712
        AU7x4104_Init_Error
        AU7x4104_InitComplete_Error
        AU7x4104_PreTest_Error
        AU7x4104_Test_Error
        AU7x4104_TestComplete_Error
    End Enum
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Objet qui nous donne les differents chemins auquels nous avons accés dans ce composant
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            ' Narrows the base class's pioPaths to the component's Paths type; CType throws
            ' InvalidCastException if the base holds some other type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the pre-initialisation checks in order and returns the first ReadyState that is not Ok,
    ''' which skips every later step, including the parameter save and the base PreInit; only when
    ''' every check passes does control reach MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        '-------------------------------------------------
        '21/01/2008 cette fonction a modifier en cas d'ajout d'un dialogue pouvant masquer l'application : ajout des exemples de code
        '-------------------------------------------------
        Trace.WriteLine("DEBUT function " & MyClass.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try
            Dim RestOfReadyState As AssignedUnit.ReadyState

            '-----------------------
            ' ETAPE 1 : on test si l'application à lancer est bien Outlook
            '-----------------------
            RestOfReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Stops before anything else if the running application is not the one this component
            ' targets.
            If RestOfReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return RestOfReadyState

            '-----------------------
            ' Internet : test si aucune boîte de dialogue n'est ouverte
            '-----------------------
            RestOfReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If RestOfReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return RestOfReadyState

            '-----------------------
            ' Outlook : partie test si une boîte de dialogue est ouverte  
            '-----------------------
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            '-----------------------
            ' Outlook : Test commun
            '-----------------------
            RestOfReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Past this check the user's settings are saved before the Inbox explorer is reset to
            ' maximized, so TestComplete restores what the user had rather than the reset view.
            If RestOfReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return RestOfReadyState

            '----------------------- 
            ' Common : sauvegarde des parametres utilisateur
            '-----------------------  
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            'remis en etat initial une fois le preinit fait
            pioCommon.displayExplorer(OutlookLib.OlDefaultFolders.olFolderInbox, OutlookLib.OlWindowState.olMaximized)

            '-----------------------  
            ' Common : derniere etape
            '-----------------------  
            My.Component.PreInit.FinalTasks(Resources)
        Catch Ex As WindowsApplicationException
            ' Exceptions already of the component's type pass through unchanged, keeping their own
            ' ErrorNumber; only other exceptions are wrapped below.
            Throw
        Catch Ex As Exception
            ' The cause becomes the inner exception and PreInit's number is set, so the failing
            ' phase can be told from the error alone.
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyClass.GetType.ToString, Ex)
            err.ErrorNumber = enuExceptionNumber.AU7x4104_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)
            Throw err
        Finally
            ' Runs even on the early Returns above, so the Indent at the start is always undone
            ' and the trace nesting stays balanced.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & MyClass.GetType.ToString & ".PreInit")

        End Try
        '-------------------------------------------------
        '21/01/2008 cette fonction ne doit pas etre modifie
        '-------------------------------------------------
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Points the active explorer at the folder it is already showing, then runs the common final
    ''' tasks before returning the base Init result; any other failure is wrapped with the Init
    ''' number.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        '-------------------------------------------------
        '21/01/2008 cette fonction a modifier en cas d'ajout d'un dialogue pouvant masquer l'application : ajout des exemples de code
        '-------------------------------------------------
        Dim ofdFolder As OutlookLib.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & MyClass.GetType.ToString & ".Init")
        Trace.Indent()
        Dim fiFileCollection As Base.Component.FileInfos
        Dim foiFolderInfos As Base.Component.FolderInfos
        Dim foiFolderCollection As Base.Component.FolderInfos
        Try
            foiFolderInfos = New Base.Component.FolderInfos
            foiFolderInfos.SourceFolder = Paths.SourceFilePath
            foiFolderInfos.DestinationFolder = Paths(Resources)

            ' ActiveExplorer is cast to _Explorer to reach CurrentFolder; when Outlook has no
            ' explorer window ActiveExplorer is Nothing, and the resulting exception is wrapped as
            ' an Init error.
            pioCommon.displayFolder(CType(CType(My.Component.ApplicationManager.Application, OutlookLib.Application).ActiveExplorer, OutlookLib._Explorer).CurrentFolder)

            '-----------------------  
            ' Common : derniere etape
            '-----------------------  
            My.Component.Init.FinalTasks(Resources)
        Catch Ex As WindowsApplicationException
            Throw
        Catch Ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType.ToString, Ex)
            err.ErrorNumber = enuExceptionNumber.AU7x4104_Init_Error
            Trace.TraceError("Error : " & err.ToString)
            Throw err
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & MyClass.GetType.ToString & ".Init")
            foiFolderInfos = Nothing
            fiFileCollection = Nothing
            foiFolderCollection = Nothing
        End Try
        '-------------------------------------------------
        '21/01/2008 cette fonction ne doit pas etre modifie
        '-------------------------------------------------
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Creates the draft the exercise is about, with its body from the mail-A_body resource and an
    ''' empty JALRALOR text user property that later phases use to recognise it, then shows it
    ''' maximized and active.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        '-------------------------------------------------
        '21/01/2008 cette fonction ne doit pas comprendre de boites de dialogue
        '-------------------------------------------------
        Trace.WriteLine("DEBUT function " & MyClass.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Dim oNewMail As OutlookLib.MailItem = Nothing
        Try
            'Créer un message mail
            oNewMail = CType(My.Component.ApplicationManager.Application.CreateItem(OutlookLib.OlItemType.olMailItem), OutlookLib.MailItem)
            'Remplir le corps du mail
            oNewMail.Body = Resources.GetStringValue("mail-A_body")
            'Affecter un UserProperties "JALRALOR"
            oNewMail.UserProperties.Add("JALRALOR", OutlookLib.OlUserPropertyType.olText)
            'Enregistre le message
            oNewMail.Save()
            ' Read after Save because Outlook assigns a new item its EntryID only once it is
            ' stored; a saved new mail goes to Drafts, which is where TestComplete looks it up.
            sEntryId = oNewMail.EntryID
            'Afficher le message
            oNewMail.Display()
            oNewMail.GetInspector.Activate()
            oNewMail.GetInspector.WindowState = OutlookLib.OlWindowState.olMaximized
            ' Taken after the inspector has been displayed, activated and maximized, so PreTest
            ' compares against the window state the draft was opened in.
            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle
        Catch Ex As WindowsApplicationException
            Throw
        Catch Ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType.ToString, Ex)
            err.ErrorNumber = enuExceptionNumber.AU7x4104_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            Throw err
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & MyClass.GetType.ToString & ".InitComplete")
        End Try
        '-------------------------------------------------
        '22/01/2008 cette fonction ne doit pas etre modifie
        '-------------------------------------------------
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks that Outlook is ready and that the tagged draft is still open and frontmost,
    ''' returning the first ReadyState that is not Ok; Outlook is activated before the draft lookup
    ''' so the window check can see it in front.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim ofdFolder As OutlookLib.MAPIFolder = Nothing
        Dim oMail As OutlookLib.MailItem = Nothing

        '-------------------------------------------------
        '22/01/2008 cette fonction a modifier en cas d'ajout d'un dialogue pouvant masquer l'application : ajout des exemples de code
        '-------------------------------------------------
        Trace.WriteLine("DEBUT function " & MyClass.GetType.ToString & ".PreTest")
        Trace.Indent()
        Try
            Dim RestOfReadyState As AssignedUnit.ReadyState

            '-----------------------
            ' Outlook : Test commun
            '-----------------------
            RestOfReadyState = My.Component.PreTest.CommonTasks(Resources)
            If RestOfReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return RestOfReadyState
            RestOfReadyState = My.Component.PreTest.hasExplorer(Resources)
            If RestOfReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return RestOfReadyState

            My.Component.ApplicationManager.Activate()

            '-----------------------
            ' Outlook : On vérifie si le mail est toujours ouvert
            '-----------------------
            oMail = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookLib.OlItemType.olMailItem), OutlookLib.MailItem)
            ' oMail may be Nothing if the user closed the draft; the maximize at the end runs only
            ' after isObjectOpened and isActiveWindow have both returned Ok.
            RestOfReadyState = My.Component.PreTest.isObjectOpened(oMail, Resources)
            If RestOfReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return RestOfReadyState
            RestOfReadyState = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            If RestOfReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return RestOfReadyState
            oMail.GetInspector.WindowState = OutlookLib.OlWindowState.olMaximized

        Catch Ex As WindowsApplicationException
            Throw
        Catch Ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyClass.GetType.ToString, Ex)
            err.ErrorNumber = enuExceptionNumber.AU7x4104_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)
            Throw err
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & MyClass.GetType.ToString & ".PreTest")
        End Try
        '-------------------------------------------------
        '22/01/2008 cette fonction ne doit pas etre modifie
        '-------------------------------------------------
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the draft: score 0 with message A if Subject or To is empty, score 0 with message B
    ''' if To differs from the mail-A_to resource ignoring case, otherwise 100 with the well-done
    ''' message. Every outcome returns Ok; the grade travels in the ByRef result, created before the
    ''' Try so the caller holds an object even when an exception is thrown.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oMail As OutlookLib.MailItem = Nothing

        '-------------------------------------------------
        '22/01/2008 cette fonction ne doit pas comprendre de boite de dialogues
        '-------------------------------------------------
        Trace.WriteLine("DEBUT function " & MyClass.GetType.ToString & ".Test")
        Trace.Indent()
        result = New Interfaces.AssignedUnit.Result
        Try
            '-----------------------
            ' Outlook : Ici on va tester la création d'un mail 
            '-----------------------
            oMail = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookLib.OlItemType.olMailItem), OutlookLib.MailItem)
            ' oMail is used without a Nothing check, so this phase relies on the draft still being
            ' open, as PreTest verified.
            oMail.Save()
            ' VB's = treats a Nothing string as equal to an empty one, so a missing Subject or To
            ' also lands here, which keeps the ToLower call below from running on Nothing; Or
            ' evaluates both sides, which only costs a second property read.
            If oMail.Subject = "" Or oMail.To = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Example: if the resource holds a recipient in upper case and the user types the same
            ' text in lower case, both sides lower to the same string and the test passes; a To
            ' holding that recipient plus a second one does not match and scores 0.
            If oMail.To.ToLower <> Resources.GetStringValue("mail-A_to").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch Ex As WindowsApplicationException
            Throw
        Catch Ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyClass.GetType.ToString, Ex)
            err.ErrorNumber = enuExceptionNumber.AU7x4104_Test_Error
            Trace.TraceError("Error : " & err.ToString)
            Throw err
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & MyClass.GetType.ToString & ".Test")
        End Try
        '-------------------------------------------------
        '22/01/2008 cette fonction ne doit pas etre modifie
        '-------------------------------------------------
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up only when Tools.ProgIdType.Get finds the ProgID; otherwise nothing is restored or
    ''' deleted and the base result is returned directly.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim ofdFolder As OutlookLib.MAPIFolder = Nothing
        Dim oMailItem As OutlookLib.MailItem = Nothing

        '-------------------------------------------------
        '22/01/2008 cette fonction a modifier en cas d'ajout d'un dialogue pouvant masquer l'application : ajout des exemples de code
        '-------------------------------------------------
        Trace.WriteLine("DEBUT function " & MyClass.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Try
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then
                Dim RestOfReadyState As AssignedUnit.ReadyState

                '-----------------------
                ' Outlook : Test commun
                '-----------------------
                RestOfReadyState = My.Component.TestComplete.CommonTasks(Resources)
                ' A non-Ok state here returns before the user's settings are restored and before
                ' the draft is closed or deleted.
                If RestOfReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return RestOfReadyState

                '-----------------------
                ' On remet les parametres  de la bar d'outlook 
                '-----------------------
                'parametre utilisateur
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)
                '-----------------------
                ' Outlook : On ferme le message
                '-----------------------
                oMailItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookLib.OlItemType.olMailItem), OutlookLib.MailItem)
                ' Closing with olDiscard drops unsaved edits without a save prompt, so no dialog
                ' is left over the application.
                If Not oMailItem Is Nothing Then oMailItem.Close(OutlookLib.OlInspectorClose.olDiscard)

                '-----------------------
                ' Outlook : On supprime le message
                '-----------------------
                oMailItem = CType(pioCommon.getItemFromId(sEntryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookLib.OlDefaultFolders.olFolderDrafts).StoreID), OutlookLib.MailItem)
                ' The draft is fetched again by the EntryID saved in InitComplete within the
                ' Drafts store and deleted only if found; its inspector was closed just before, so
                ' the item is no longer open when deleteJalralorItem runs.
                If Not oMailItem Is Nothing Then
                    pioJalralorManager.deleteJalralorItem(oMailItem, Resources)
                End If

                '-----------------------
                ' COMMON : derniere etape
                '-----------------------
                My.Component.TestComplete.FinalTasks(Resources)
            End If

        Catch Ex As WindowsApplicationException
            Throw
        Catch Ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyClass.GetType.ToString, Ex)
            err.ErrorNumber = enuExceptionNumber.AU7x4104_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            Throw err
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & MyClass.GetType.ToString & ".TestComplete")
        End Try
        '-------------------------------------------------
        '22/01/2008 cette fonction ne doit pas etre modifie
        '-------------------------------------------------
        Return MyBase.TestComplete()
    End Function
End Class
