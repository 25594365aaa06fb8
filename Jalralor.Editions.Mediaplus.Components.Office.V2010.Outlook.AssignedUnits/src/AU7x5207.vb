' Drives one assigned unit inside Outlook through its lifecycle phases. PreInit checks the
' environment and records whether the session is online. Init copies files and builds Inbox
' folders, and InitComplete adds a named receive rule that moves mail to the new folder. PreTest
' confirms that the folder and the rule exist, Test scores the rule's Enabled state, and
' TestComplete removes the rule and the folder and restores user parameters. The phases share
' instance fields, so they rely on running in that order after SetResource has installed the
' nested ResourceManager.
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component
Imports System.Reflection
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports MsOutlook = Microsoft.Office.Interop.Outlook
Imports Drawing = System.Drawing

Friend Class AU7x5207

    Inherits AssignedUnitModel

#Region "Declarations des attributs"

    ''' <summary>
    ''' Passed to QuickSearchDialogBox and SaveParamUser in PreInit and to RestoreParamUser in
    ''' TestComplete, so this one instance must live across all phases between them.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters

    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Set in Init from getJalralorFolder; it receives the created items and is the folder
    ''' displayed at the end of Init.
    ''' </summary>
    Private oJalralorFolder As MsOutlook.MAPIFolder = Nothing
    ''' <summary>
    ''' EntryID of the folder created in Init. TestComplete reopens that folder by this ID rather
    ''' than by name, so the lookup still works if the folder has been renamed since.
    ''' </summary>
    Private pisFolderId As String
    ''' <summary>
    ''' Folder added under the Inbox in Init; InitComplete passes it to createJALRALORRule as the
    ''' move destination, so Init must have run first.
    ''' </summary>
    Private oFolderTarget As MsOutlook.MAPIFolder = Nothing
    ''' <summary>
    ''' Written in PreInit and read only by InitComplete. PreTest, Test and TestComplete re-read the
    ''' live session mode instead of this field.
    ''' </summary>
    Private pieStateConnection As enuConnectionType

    ''' <summary>
    ''' OnLine is the first member and so has value zero, which makes it the value of any field or
    ''' property of this type that was never assigned.
    ''' </summary>
    Friend Enum enuConnectionType
        OnLine
        Offline
    End Enum

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Only the first value is given, so the rest count up by one: Init_Error is 2224316 and
    ''' TestComplete_Error is 2224320. Each phase puts its own number on the exceptions it wraps.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5207_PreInit_Error = 2224315
        AU7x5207_Init_Error
        AU7x5207_InitComplete_Error
        AU7x5207_PreTest_Error
        AU7x5207_Test_Error
        AU7x5207_TestComplete_Error
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid

        Get


        End Get

    End Property

#End Region

#Region "Member of AssignedUnitModel"
    ''' <summary>
    ''' Shadows hides the base Paths member, so Paths used inside this class reads and writes the
    ''' base field pioPaths through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Méthode de pré-initialisation qui test:
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' The checks run in sequence, and the first state that is not ok is returned straight
            ' to the caller. For example, if the dialog-box check fails, CommonTasks never runs
            ' and MyBase.PreInit is not reached.
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(resources)
            If (ReadyState.ReadyState <> ReadyState.enuReadyState.ok) Then Return ReadyState

            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (ReadyState.ReadyState <> ReadyState.enuReadyState.ok) Then Return ReadyState


            ' No ready state is returned here, so nothing this call reports can stop PreInit.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, resources)

            ReadyState = My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources)
            If (ReadyState.ReadyState <> ReadyState.enuReadyState.ok) Then Return ReadyState

            ' ### Test de la connectivité (online / offline)
            If _
                (ApplicationManager.Application.Session.ExchangeConnectionMode = MsOutlook.OlExchangeConnectionMode.olOffline) _
                Or (ApplicationManager.Application.Session.ExchangeConnectionMode = MsOutlook.OlExchangeConnectionMode.olCachedOffline) _
                Or (ApplicationManager.Application.Session.Accounts.Count = 0) Then
                ' The session counts as offline in three cases: the mode is olOffline, the mode is
                ' olCachedOffline, or there are no accounts. Any other mode with at least one
                ' account counts as online. The CType only succeeds if SetResource has already
                ' replaced pioResources with the nested ResourceManager.
                CType(pioResources, ResourceManager).ConnectionType = enuConnectionType.Offline
                pieStateConnection = enuConnectionType.Offline
            Else
                CType(pioResources, ResourceManager).ConnectionType = enuConnectionType.OnLine
                pieStateConnection = enuConnectionType.OnLine
            End If

            ' Runs after the connection test, so the user parameters are saved only once the
            ' environment checks have passed.
            My.Component.PreInit.SaveParamUser(pioUserParameters, resources)

            ' Opens an explorer on the Inbox, maximized. PreTest later requires an explorer
            ' through hasExplorer.
            pioCommon.displayExplorer(MsOutlook.OlDefaultFolders.olFolderInbox, MsOutlook.OlWindowState.olMaximized, resources)

            My.Component.PreInit.FinalTasks(resources)


        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch Exception As Exception
            Dim objNewException As New WindowsApplicationException( _
                                                                  "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), _
                                                                  Exception)
            objNewException.ErrorNumber = enuExceptionNumber.AU7x5207_PreInit_Error
            Trace.TraceError("Error : " + objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw objNewException
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check returned ok and no exception was raised.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim objFolderInfos As FolderInfos
        Dim objFileInfos As FileInfos

        Try
            '1- Le stagiaire copie le dossier Jalralor (avec tous les sous dossiers et fichier) dans un autre répertoire «arbitraire»
            objFolderInfos = New FolderInfos
            ' The copy goes from the unit's source path to the personal path. One file mapping is
            ' registered, pairing the File_SourceName_1 and File_DestinationName_1 resource
            ' strings.
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths.FullPersonalPath(resources)

            objFileInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            FileSystem.FileCopy(objFolderInfos)

            '2- Le stagiaire copie le dossier Jalralor (avec tous les sous dossiers et fichier) Vers la boite de réception d'outlook
            pioJalralorManager.createJalralorFolder(MsOutlook.OlDefaultFolders.olFolderInbox, resources)
            ' The folder is created first and then fetched; the fetched reference is the one
            ' stored and reused below.
            oJalralorFolder = pioJalralorManager.getJalralorFolder(MsOutlook.OlDefaultFolders.olFolderInbox, resources)

            pioJalralorManager.createJalralorItems(oJalralorFolder, resources, Paths)


            ' Any Inbox subfolder whose name matches var_folder_name, ignoring case, is handed to
            ' deleteJalralorItem. The Add below therefore starts from a folder left over from
            ' nothing, rather than meeting one with the same name.
            For Each TargetFolder As MsOutlook.MAPIFolder In ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox).Folders
                If TargetFolder.Name.ToLower = resources.GetStringValue("var_folder_name").ToLower Then
                    pioJalralorManager.deleteJalralorItem(TargetFolder, resources)
                End If
            Next


            ' Folders.Add both creates the folder and returns it. Both the reference and its
            ' EntryID are kept for the later phases.
            oFolderTarget = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox).Folders.Add(resources.GetStringValue("var_folder_name"))
            pisFolderId = oFolderTarget.EntryID

            ' Displays the folder that holds the created items, not the empty target folder.
            pioCommon.displayFolder(oJalralorFolder)

            '---Fin
            My.Component.Init.FinalTasks(resources)

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch Exception As Exception
            Dim objNewException As New WindowsApplicationException( _
                                                                  "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
                                                                  Exception)
            objNewException.ErrorNumber = enuExceptionNumber.AU7x5207_Init_Error
            Trace.TraceError("Error : " + objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw objNewException
        Finally
            ' Runs on success and on failure alike, releasing the local references before the
            ' exception, if any, leaves the method.
            objFolderInfos = Nothing
            objFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim tool As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim rules As New List(Of MsOutlook.Rule)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' On vide le dossier contenant la copie annuaire...
            pioCommon.emptyTheFolder(resources, Paths)

            ' The choice uses the connection state recorded in PreInit. If PreInit never set the
            ' field, it still holds OnLine, its default.
            If (pieStateConnection = enuConnectionType.OnLine) Then
                '2-Le stagiaire crée une règle dans la liste des règles d’Outlook pour que les éléments contenant
                '    le texte « Workgroup identifier » soient déplacés dans le dossier « JALRALOR ».
                '    (il ne doit pas garder de copie dans la boite de réception)

                deleteJALRALORRule(resources.GetStringValue("var_rule_name"))
                ' The rule of the same name is removed first because createJALRALORRule calls
                ' Rules.Create without looking for an existing rule.
                createJALRALORRule(resources.GetStringValue("var_rule_name"), oFolderTarget, resources.GetStringValue("var_body_target"))
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw
        Catch Exception As Exception
            Dim objNewException As New WindowsApplicationException( _
                                                                  "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
                                                                  Exception)
            objNewException.ErrorNumber = enuExceptionNumber.AU7x5207_InitComplete_Error
            Trace.TraceError("Error : " + objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw objNewException
        Finally
            tool = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim OutlookTempJalralor As MsOutlook.MAPIFolder = Nothing
        Dim enifolder As MsOutlook.MAPIFolder = Nothing
        enifolder = Nothing


        Try
            '1016.01---Digue
            Dim objReadyState As AssignedUnit.ReadyState

            objReadyState = My.Component.PreTest.CommonTasks(resources)
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.ok) Then Return objReadyState

            objReadyState = My.Component.PreTest.hasExplorer(resources)
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.ok) Then Return objReadyState

            ApplicationManager.Activate()


            ' The target folder is looked up by its resource name under the Inbox, not through the
            ' EntryID stored in Init.
            enifolder = pioCommon.getFolderByName(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox), resources.GetStringValue("var_folder_name"))


            objReadyState = My.Component.PreTest.JalralorFolderExists(enifolder, resources)
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.ok) Then Return objReadyState

            ' The offline test from PreInit turned around with Not and And, checked against the
            ' live session. The rule is required only online, matching InitComplete, which creates
            ' it only online.
            If Not (ApplicationManager.Application.Session.ExchangeConnectionMode = MsOutlook.OlExchangeConnectionMode.olOffline) And Not (ApplicationManager.Application.Session.ExchangeConnectionMode = MsOutlook.OlExchangeConnectionMode.olCachedOffline) And Not (ApplicationManager.Application.Session.Accounts.Count = 0) Then

                ' getJALRALORRule returns Nothing when no rule of that name exists, and that
                ' is what hasRule receives.
                objReadyState = My.Component.PreTest.hasRule(getJALRALORRule(resources.GetStringValue("var_rule_name")), resources)
                If (objReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.ok) Then Return objReadyState
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch Exception As Exception
            Dim objNewException As New WindowsApplicationException( _
                                                                  "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), _
                                                                  Exception)
            objNewException.ErrorNumber = enuExceptionNumber.AU7x5207_PreTest_Error
            Trace.TraceError("Error : " + objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw objNewException
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A new Result replaces whatever the caller passed in, so every path below fills a fresh
        ' object.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Offline sessions score 0 with the not-connected message, yet the ready state is
            ' still ok, so the caller gets a normal result rather than a failure.
            If _
                (ApplicationManager.Application.Session.ExchangeConnectionMode = MsOutlook.OlExchangeConnectionMode.olOffline) _
                Or (ApplicationManager.Application.Session.ExchangeConnectionMode = MsOutlook.OlExchangeConnectionMode.olCachedOffline) _
                Or (ApplicationManager.Application.Session.Accounts.Count = 0) Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotConnection")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.ok)
            End If

            Dim ItemTarget As MsOutlook.Rule
            ItemTarget = getJALRALORRule(resources.GetStringValue("var_rule_name"))

            ' A rule that is still enabled scores 0 with Html_Response_A. Only a rule that exists
            ' and is disabled falls through to a score of 100 with HtmlWellDone.
            If (ItemTarget.Enabled = True) Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.ok)
            End If

            result.Score = 100
            result.Message = resources.HtmlWellDone
        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch Exception As Exception
            Dim objNewException As New WindowsApplicationException( _
                                                                  "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), _
                                                                  Exception)
            objNewException.ErrorNumber = enuExceptionNumber.AU7x5207_Test_Error
            Trace.TraceError("Error : " + objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw objNewException

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        ' Every path that does not throw returns an ok ready state, so the outcome is carried only
        ' by result.Score and result.Message. The base Test is never called.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.ok)

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim objReadyState As AssignedUnit.ReadyState
            objReadyState = My.Component.TestComplete.CommonTasks(resources)
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.ok) Then Return objReadyState

            ' Cleanup of the rule repeats the live online test, so a session that has gone offline
            ' since InitComplete leaves the rule in place.
            If Not (ApplicationManager.Application.Session.ExchangeConnectionMode = MsOutlook.OlExchangeConnectionMode.olOffline) And Not (ApplicationManager.Application.Session.ExchangeConnectionMode = MsOutlook.OlExchangeConnectionMode.olCachedOffline) And Not (ApplicationManager.Application.Session.Accounts.Count = 0) Then
                deleteJALRALORRule(resources.GetStringValue("var_rule_name"))
            End If

            Dim TempFolder As MsOutlook.MAPIFolder
            ' The folder is found by the EntryID captured in Init, so a user rename of the folder
            ' does not stop the cleanup.
            TempFolder = ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(pisFolderId)

            If Not (TempFolder Is Nothing) Then
                ' The folder is renamed before it goes to deleteJalralorItem, so the call
                ' always gets it under this fixed name rather than whatever name it had.
                TempFolder.Name = "JALRALOR"
                pioJalralorManager.deleteJalralorItem(TempFolder, resources)
            End If

            ' Hands back the same UserParameters instance that PreInit saved, after the rule and
            ' the folder have been removed.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, resources)

            My.Component.TestComplete.FinalTasks(resources)

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch Exception As Exception
            Dim objNewException As New WindowsApplicationException( _
                                                                  "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), _
                                                                  Exception)
            objNewException.ErrorNumber = enuExceptionNumber.AU7x5207_TestComplete_Error
            Trace.TraceError("Error : " + objNewException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw objNewException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Looks the rule up through getJALRALORRule, which ignores case, and removes only the first
    ''' match. Rules.Save runs only when a rule was removed, so a missing rule leaves the store
    ''' untouched.
    ''' </summary>
    Private Sub deleteJALRALORRule(ByVal sNameRule As String)

        TraceHelp.DebutTrace(Me.GetType().ToString, "deleteJALRALORRule")

        Dim objRulk As MsOutlook.Rules
        Dim xRule As MsOutlook.Rule

        objRulk = ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules()
        xRule = getJALRALORRule(sNameRule)

        If Not (xRule Is Nothing) Then
            ' The removal uses the found rule's own Name, because that is the exact spelling
            ' stored in the collection even when sNameRule differs in case.
            objRulk.Remove(xRule.Name)
            objRulk.Save()
        End If

        TraceHelp.FinTrace(Me.GetType().ToString, "deleteJALRALORRule")
    End Sub

    ''' <summary>
    ''' Walks the default store's rules and compares names in lower case, so "Rule A" matches "rule
    ''' a". The first match is returned, and Nothing when no rule matches; the callers in this class
    ''' rely on that Nothing.
    ''' </summary>
    Private Function getJALRALORRule(ByVal sNameRule As String) As MsOutlook.Rule

        TraceHelp.DebutTrace(Me.GetType().ToString, "getJALRALORRule")

        Dim objRulk As MsOutlook.Rules
        Dim xRule As MsOutlook.Rule

        objRulk = ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules()
        For Each xRule In objRulk
            If xRule.Name.ToLower = sNameRule.ToLower Then
                TraceHelp.FinTrace(Me.GetType().ToString, "getJALRALORRule")
                Return xRule
            End If
        Next

        TraceHelp.FinTrace(Me.GetType().ToString, "getJALRALORRule")
        Return Nothing
    End Function


    ''' <summary>
    ''' The parameter oFolderTarget hides the field of the same name, so the rule points at
    ''' whichever folder the caller passes. Nothing is stored until objRulk.Save runs at the end.
    ''' </summary>
    Private Sub createJALRALORRule(ByVal sNameRule As String, ByVal oFolderTarget As MsOutlook.MAPIFolder, ByVal sBodyText As String)

        TraceHelp.DebutTrace(Me.GetType().ToString, "createJALRALORRule")

        Dim objRulk As MsOutlook.Rules
        Dim oRule As MsOutlook.Rule

        objRulk = ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules()
        ' The rule is a receive rule, so it acts on incoming mail.
        oRule = objRulk.Create(sNameRule, MsOutlook.OlRuleType.olRuleReceive)

        ' Turns on the move-to-folder action and sets its destination, so a matching message is
        ' moved into the target folder.
        With oRule.Actions.MoveToFolder
            .Enabled = True
            .Folder = oFolderTarget
        End With

        ' The body-text entry of the rule's Exceptions is enabled and given an array holding only
        ' sBodyText.
        oRule.Exceptions.Body().Enabled = True
        oRule.Exceptions.Body().Text = New String() {sBodyText}
        objRulk.Save()

        TraceHelp.FinTrace(Me.GetType().ToString, "createJALRALORRule")
    End Sub

#Region "ResourceManager "

    ''' <summary>
    ''' The manager is keyed by the short type name. It must be installed before PreInit, because
    ''' PreInit casts pioResources to this nested type.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As Assembly)
        pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Extends the base resource manager with a connection type, which PreInit sets and which
    ''' decides the query text shown to the user.
    ''' </summary>
    Public Class ResourceManager
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager
        ''' <summary>
        ''' A separate field from the outer class's pieStateConnection. PreInit writes both so that
        ''' they agree.
        ''' </summary>
        Private pieStateConnection As enuConnectionType

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Permet selon la connectivité de présenter des messages d'information differents
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' With the Offline state the Html_Query_NotConnection string is returned. Any
                ' other state, including the default OnLine before PreInit has run, gives
                ' Html_Query.
                If ConnectionType = enuConnectionType.Offline Then
                    Return GetStringValue("Html_Query_NotConnection")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Set only from PreInit in this class; until then it reads OnLine.
        ''' </summary>
        Public Property ConnectionType() As enuConnectionType
            Get
                Return pieStateConnection
            End Get
            Set(ByVal value As enuConnectionType)
                pieStateConnection = value
            End Set
        End Property
    End Class

#End Region

End Class
