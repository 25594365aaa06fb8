' Runs one Outlook exercise through the base manager's phases, in the order the phases are named.
' PreInit checks Outlook and records what kind of default store the session has. Init builds and
' shows a working folder under Contacts. InitComplete stamps the start time. PreTest checks that
' folder. Test scores the mails opened since the start, and TestComplete restores the user
' settings and closes those mail windows. dDateInit is shared by every mail lookup, and
' sFileAttachmentName and oCurrentMail are fields read by the predicates given to List.Find and
' List.Exists, so each must be set just before its search. The nested ResourceManager installed by
' SetResource carries the store type from PreInit to Test.
Option Strict On
Option Explicit On

#Region "Namespace"
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Outlook
Imports System.Reflection
#End Region

Friend Class AU7x4121
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region "Variables"
    ''' <summary>
    ''' Filled by QuickSearchDialogBox and saved in PreInit, then handed back to RestoreParamUser in
    ''' TestComplete.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Stays at DateTime.MinValue until InitComplete runs; until then every open mail counts as new
    ''' in getListOfNewMails.
    ''' </summary>
    Private dDateInit As DateTime
    ''' <summary>
    ''' Rebuilt from the open inspectors at each use in Test and TestComplete rather than kept
    ''' between phases.
    ''' </summary>
    Private oListMail As New List(Of Microsoft.Office.Interop.Outlook.MailItem)
    ''' <summary>
    ''' Read by attachmentFileName, so Test assigns it before each Find that uses that predicate.
    ''' </summary>
    Private sFileAttachmentName As String = ""
    ''' <summary>
    ''' Read by equalItem; TestComplete sets it to each inspector's mail before calling Exists.
    ''' </summary>
    Private oCurrentMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
    Private pieStateStore As enuStoreType
#End Region

#Region "Declarations Enumerations"
    ''' <summary>
    ''' One number per phase, stored on ErrorNumber of the exception wrapped in that phase's catch
    ''' block.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4121_PreInit_Error = 2043870
        AU7x4121_Init_Error = 2043871
        AU7x4121_InitComplete_Error = 2043872
        AU7x4121_PreTest_Error = 2043873
        AU7x4121_Test_Error = 2043874
        AU7x4121_TestComplete_Error = 2043875
        AU7x4121_getListOfNewMails_Error = 2043876
    End Enum
    ''' <summary>
    ''' PreInit derives the value: None when the default store is not Exchange and no account
    ''' exists, OtherAccount when the store is not Exchange but accounts exist.
    ''' </summary>
    Friend Enum enuStoreType
        None = 0
        Exchange = 1
        OtherAccount = 2
    End Enum
#End Region

#Region "Declaration "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' SetResource installs this subclass as the unit's resources, which is what makes the casts in
    ''' PreInit and Test succeed.
    ''' </summary>
    Public Class ResourceManager
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager
        ''' <summary>
        ''' Starts as Exchange; only PreInit changes it, so an Exchange default store keeps this
        ''' value.
        ''' </summary>
        Private pieStateStore As enuStoreType = enuStoreType.Exchange

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' Only None switches to the non-Exchange query; OtherAccount still gets
                ' Html_Query.
                If DefaultStoreType = enuStoreType.None Then
                    Return MyBase.GetStringValue("Html_Query_NotExchange")
                Else
                    Return MyBase.GetStringValue("Html_Query")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Get or Set the type of the default store value
        ''' </summary>
        Public Property DefaultStoreType() As enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(ByVal value As enuStoreType)
                pieStateStore = value
            End Set
        End Property
    End Class

    Protected Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base field holds an object that is not a
            ' Component.Paths.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Phases"
    Public Overrides Function PreInit() As ReadyState
        Const sFctName As String = "PreInit"

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & "." & sFctName)
        ' Paired with Unindent in the Finally block, which also runs on the early returns, so
        ' trace indentation stays balanced.
        System.Diagnostics.Trace.Indent()

        Try
            ' ETAPE 1 - CONTROLES NECESSAIRES POUR VALIDER LA PRESENCE DE L'APPLICATION
            Dim nResult As ReadyState
            ' Each check hands its non-Ok ReadyState straight back to the caller, so later steps
            ' run only after every earlier check passed.
            nResult = My.Component.PreInit.IsValidApplication(Resources)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

            ' ETAPE 2 - CONTROLES NECESSAIRES POUR VALIDER LA PRESENCE D'UNE BOITE DE DIALOGUE OUVERTE 
            nResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

            ' ETAPE 3 - RECHERCHE ET MODIFICATION DU PARAMETRAGE POUR LA BOITE DE RECHERCHE RAPIDE
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' ETAPE 4 - REALISE LES TACHES COMMUNES (RECHERCHE DE LA PRESENCE DE L'APPLICATION, DEFINIT LE SESSIONID)
            nResult = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

            'ETAPE 5 -  DEFINI LE TYPE DE MAIL PAR DEFAUT 
            If (My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = OlExchangeStoreType.olNotExchange) _
                And (My.Component.ApplicationManager.Application.Session.Accounts.Count = 0) Then
                ' The cast depends on SetResource having created the nested ResourceManager.
                CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If
            If (My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = OlExchangeStoreType.olNotExchange) _
                And (My.Component.ApplicationManager.Application.Session.Accounts.Count > 0) Then
                CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If

            'ETAPE 6 -  SAUVEGARDE LE PARAMETRAGE 
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'ETAPE 7 - AFFICHE L'EXPLORATEUR SUR LE DOSSIER DES CONTACTS
            pioCommon.displayExplorer(OlDefaultFolders.olFolderContacts, OlWindowState.olMaximized)

            ' ETAPE 8 - REALISE LES TACHES FINALES (AFFICHAGE LE CAS ECHEANT DES MESSAGES D'ALERTES PREVUES -> sequence et serialisation)
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged so they are not wrapped a
            ' second time.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's number and traced before it is
            ' thrown.
            Dim cEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            cEx.ErrorNumber = enuExceptionNumber.AU7x4121_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & cEx.ToString)
            Throw cEx
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString() & "." & sFctName)
        End Try

        ' Reached only when every check returned Ok and no exception occurred.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Const sFctName As String = "Init"
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & "." & sFctName)
        System.Diagnostics.Trace.Indent()

        Dim oJalralorFolder As MAPIFolder = Nothing
        Dim jalralorFile As FileInfos
        Dim jalralorFolder As FolderInfos
        Dim jalralorFolderDestination As FolderInfos

        Try
            'ETAPE 1 - DEFINIT LE FICHIER SOURCE ET DESTINATION DES DOSSIERS JALRALOR
            jalralorFolder = New FolderInfos
            jalralorFolder.SourceFolder = Me.Paths.SourceFilePath()
            jalralorFolder.DestinationFolder = Me.Paths(Resources)

            'ETAPE 2 - CREER LE DOSSIER DE TRAVAIL JALRALOR
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            'ETAPE 3 - CREER ET REMPLIR LE DOSSIER DE TRAVAIL JALRALOR DANS LE DOSSIER DES CONTACTS
            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)
            ' getJalralorFolder is called after createJalralorFolder, so the folder exists
            ' before it is filled.
            pioJalralorManager.createJalralorItems(oJalralorFolder, Resources, Me.Paths)
            ' Showing the folder here is what PreTest later checks through
            ' isJalralorFolderActive.
            pioCommon.displayFolder(oJalralorFolder)

            'ETAPE 4 - REALISE LES TACHES FINALES 
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim cEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            cEx.ErrorNumber = enuExceptionNumber.AU7x4121_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & cEx.ToString)
            Throw cEx
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString() & "." & sFctName)
            ' Only the locals are cleared; the folder, its items and the displayed view stay in
            ' Outlook for the later phases.
            jalralorFolder = Nothing
            jalralorFile = Nothing
            jalralorFolderDestination = Nothing
        End Try
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Const sFctName As String = "InitComplete"
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & "." & sFctName)
        System.Diagnostics.Trace.Indent()
        Try
            'ETAPE 1 - INITIALISE LA DATE RELATIVE DU DÉBUT DE L'EXERCICE
            dDateInit = Now()
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim cEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            cEx.ErrorNumber = enuExceptionNumber.AU7x4121_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & cEx.ToString)
            Throw cEx
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString() & "." & sFctName)
        End Try
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Const sFctName As String = "PreTest"
        Dim oMapiFolder As MAPIFolder = Nothing
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & "." & sFctName)
        System.Diagnostics.Trace.Indent()

        Try
            ' ETAPE 1 - REALISE LES TACHES COMMUNES
            Dim nResult As ReadyState
            ' Each check returns the first non-Ok result, so later checks assume the earlier ones
            ' passed.
            nResult = My.Component.PreTest.CommonTasks(Resources)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

            ' ETAPE 2 - VERIFIE Q, A CE STADE, UN SEUL EXPLORATEUR EST PRESENT
            nResult = My.Component.PreTest.hasExplorer(Resources)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

            ' ETAPE 3 - ACTIVE LA FENETRE QUI APPARTIENT A LA SESSION JALRALOR
            My.Component.ApplicationManager.Activate()

            ' ETAPE 4 - RECUPERE LE DOSSIER DE TRAVAIL JALRALOR
            oMapiFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            ' ETAPE 5- VERIFIE QUE LE DOSSIER DE TRAVAIL JALRALOR A ETE CORRECTEMENT ACTIVE 
            nResult = My.Component.PreTest.JalralorFolderExists(oMapiFolder, Resources)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

            'ETAPE 6 - VERIFIE QUE LE DOSSIER DE TRAVAIL JALRALOR EST BIEN CELUI AFFICHE DANS LA VUE 
            nResult = My.Component.PreTest.isJalralorFolderActive(oMapiFolder, Resources)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

            ' ETAPE 7 - VERIFIE LE NOMBRE D'ITEMS PREVU DANS LE DOSSIER
            nResult = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oMapiFolder, Resources)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

            'ETAPE 8 - VERIFIE QUE LE DOSSIER DE TRAVAIL JALRALOR CONTIENT BIEN LE CONTACT 
            nResult = My.Component.PreTest.hasCorrectItemInFolder("contact-9", oMapiFolder, Resources, True)
            If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return nResult
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim cEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            cEx.ErrorNumber = enuExceptionNumber.AU7x4121_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & cEx.ToString)
            Throw cEx
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString() & "." & sFctName)
        End Try
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Const sFctName As String = "Test"
        Dim oMailCurrent As MailItem = Nothing
        Dim oMailToVcf As MailItem = Nothing
        Dim oMailToMsg As MailItem = Nothing
        Dim strNameOfContact As String = ""
        Dim strKey As String = ""
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & "." & sFctName)
        System.Diagnostics.Trace.Indent()

        ' The caller's Result is always replaced, so each call starts with a fresh score and
        ' message.
        result = New Result()
        Try
            'ETAPE 1 - TESTE SI LA VERSION D'EXCHANGE EST PRESENTE
            If CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotExchange")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'ETAPE 2 -  RECUPERE LA LISTE DES NOUVEAUX MAİLS
            oListMail = getListOfNewMails()
            ' No mail window created after dDateInit is open, so nothing can be scored.
            If oListMail.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'ETAPE 3 -  RECUPERE UNE REFERENCE SUR LE NOUVEAU MAIL OUVERT
            oMailCurrent = oListMail.Find(AddressOf Me.inspectorOpenened)
            If oMailCurrent IsNot Nothing Then oMailCurrent.GetInspector.Activate()

            'ETAPE 4 - RECUPERE LE NOM DU DESTINAIRE DU MAIL
            strKey = Resources.GetStringValue("item-1")
            ' Only the first name is lowercased; this does not affect matching because
            ' attachmentFileName compares both names in lowercase.
            strNameOfContact = Resources.GetStringValue(strKey & "_property_firstname").ToLower() & " " & Resources.GetStringValue(strKey & "_property_lastname")

            'ETAPE 5 - RECUPERE LE NOM DU CONTACT
            sFileAttachmentName = Resources.GetStringValue(strKey & "_property_title").Replace(".", " ") & " " & strNameOfContact & ".vcf"
            ' Find runs the predicate at once, so reassigning sFileAttachmentName afterwards does
            ' not change this result.
            oMailToVcf = oListMail.Find(AddressOf Me.attachmentFileName)

            'ETAPE 6 - RECUPERE LE NOM DU CONTACT VERSION 2
            sFileAttachmentName = strNameOfContact & ".vcf"
            oMailToMsg = oListMail.Find(AddressOf Me.attachmentFileName)

            'ETAPE 7 - RECUPERE LE NOM DU CONTACT VERSION 3
            sFileAttachmentName = strNameOfContact & ".msg"
            oMailCurrent = oListMail.Find(AddressOf Me.attachmentFileName)

            'ETAPE 8 - TESTE SI AUCUN MAIL NE CONTIENT LE CONTACT
            If oMailToMsg Is Nothing And oMailCurrent Is Nothing And oMailToVcf Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'ETAPE 9 - TESTE SI LE MAIL CONTIENT UN CONTACT SOUS FORME VCF (VERSION 2) SANS CONTACT SOUS FORME MSG
            If oMailToMsg IsNot Nothing And oMailCurrent Is Nothing Then
                oMailToMsg.GetInspector.Activate()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'ETAPE 10 - TESTE SI LE MAIL CONTIENT UN CONTACT SOUS FORME VCF SANS CONTACT SOUS FORME MSG
            If oMailToVcf IsNot Nothing And oMailCurrent Is Nothing Then
                oMailToVcf.GetInspector.Activate()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'ETAPE 11 - LE MAIL CONTIENT UN CONTACT SOUS FORME MSG
            oMailCurrent.GetInspector.Activate()
            ' Full score requires a new open mail whose attachment is named "<first name> <last
            ' name>.msg", compared without regard to case.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim cEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            cEx.ErrorNumber = enuExceptionNumber.AU7x4121_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & cEx.ToString)
            Throw cEx
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString() & "." & sFctName)
        End Try
        ' Reached only after step 11; every other path returns or throws earlier.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Const sFctName As String = "TestComplete"
        Dim oInspector As Inspector = Nothing
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & "." & sFctName)
        System.Diagnostics.Trace.Indent()

        Try
            'ETAPE 0 -  VERIFIE QUE L'OUTLOOK 2007 EST CELLUI UTILISE
            If (Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing) Then

                'ETAPE 1 - EXECUTE UN CERTAIN NOMBRE DE FONCTIONS COMMUNES 
                Dim nResult As ReadyState
                nResult = My.Component.TestComplete.CommonTasks(Resources)
                If nResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Return nResult
                End If

                'ETAPE 2 - RESTORE LE PREMIER PARAMETRAGE MODIFIE 
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                'ETAPE 3 - FERME LES FENETRES DES NOUVEAUX MAILS
                oListMail = getListOfNewMails()
                Dim oInspectors As Inspectors = CType(CType(My.Component.ApplicationManager.Application, Application).Inspectors, Inspectors)
                ' Walks the 1-based Inspectors collection backwards, because closing an inspector
                ' removes it and would shift the indexes of the ones after it.
                For nIndex As Integer = oInspectors.Count To 1 Step -1
                    oInspector = oInspectors.Item(nIndex)
                    If (TypeOf oInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem) Then
                        ' Only mail inspectors that pioCommon reports as open are compared against
                        ' the new-mail list.
                        If pioCommon.isInspectorOpened(oInspector) Then
                            oCurrentMail = CType(oInspector.CurrentItem, MailItem)
                            ' Matches on CreationTime through equalItem, not on object identity;
                            ' matching windows close with olDiscard, which drops unsaved changes
                            ' without asking.
                            If oListMail.Exists(AddressOf equalItem) Then oCurrentMail.GetInspector.Close(OlInspectorClose.olDiscard)
                        End If
                    End If
                Next

                'ETAPE 4 - REALISE LES TACHES FINALES
                My.Component.TestComplete.FinalTasks(Resources)
            End If
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim cEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            cEx.ErrorNumber = enuExceptionNumber.AU7x4121_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & cEx.ToString)
            Throw cEx
        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString() & "." & sFctName)
        End Try
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Get the mails opened in an inspector and created since the beginning of the assigned unit
    ''' </summary>
    Private Function getListOfNewMails() As List(Of Microsoft.Office.Interop.Outlook.MailItem)
        Const sFctName As String = "getListOfNewContact"
        Dim objList As New List(Of Microsoft.Office.Interop.Outlook.MailItem)
        Dim oMailInspector As Inspector = Nothing
        Dim oItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim oMapiFolder As MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & "." & sFctName)
        Trace.Indent()

        Try
            ' Every open inspector is scanned; other items, such as contacts, are skipped by the
            ' type test.
            For Each oMailInspector In CType(My.Component.ApplicationManager.Application, Application).Inspectors
                If TypeOf oMailInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem Then
                    oItem = CType(oMailInspector.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                    ' Strict comparison: a mail created at exactly dDateInit is not counted.
                    If oItem.CreationTime > dDateInit Then
                        objList.Add(CType(oMailInspector.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem))
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim cEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " & Me.GetType.ToString(), ex)
            cEx.ErrorNumber = enuExceptionNumber.AU7x4121_getListOfNewMails_Error
            Trace.TraceError("Error : " & cEx.ToString)
            Throw cEx
        Finally
            oMapiFolder = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & "." & sFctName)
        End Try
        Return objList
    End Function

    ''' <summary>
    ''' Predicate for List.Find: true when pioCommon reports the mail's inspector as open.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As Microsoft.Office.Interop.Outlook.MailItem) As Boolean
        If pioCommon.isInspectorOpened(item.GetInspector) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Find: true when any attachment's FileName equals sFileAttachmentName
    ''' without regard to case; a mail with no attachments returns False.
    ''' </summary>
    Private Function attachmentFileName(ByVal item As MailItem) As Boolean
        Dim i As Integer
        ' Outlook's Attachments collection is 1-based, hence the loop from 1 to Count.
        For i = 1 To CInt(CType(item.Attachments, Attachments).Count)
            If CType(item.Attachments, Attachments).Item(i).FileName.ToLower = sFileAttachmentName.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Exists: compares each listed mail's CreationTime with oCurrentMail, which
    ''' must be set before the call.
    ''' </summary>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.MailItem) As Boolean
        If item.CreationTime = oCurrentMail.CreationTime Then Return True
        Return False
    End Function

    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        ' Replaces the base resources with the nested ResourceManager, keyed by this class's type
        ' name, so the DefaultStoreType casts in PreInit and Test hold.
        MyBase.pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub
#End Region

End Class
