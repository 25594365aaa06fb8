' Drives one Outlook exercise through the base manager's lifecycle. PreInit saves the user's
' settings and the registry ConfirmAddress value and shows the Inbox, and InitComplete stamps the
' start time. Test then scores whether a contact created after that time, held in an open window
' or in the default Contacts folder, has the business street, city and postal code given in the
' resources. The start time in dDateInit is what separates new contacts from existing ones, so
' InitComplete must run before Test or TestComplete. TestComplete restores the saved settings and
' registry value, then deletes the new contacts and closes their windows.
Imports MSOutlook = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Win32

Friend Class AU7x4120
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations"
    ''' <summary>
    ''' Holds the user's settings between phases: PreInit fills it, including confirmAddress through
    ''' saveRegistryKey, and TestComplete reads it back, so the same instance must last for the
    ''' whole run.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used only in TestComplete, to delete each new contact found there.
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Shared helper for showing an explorer or folder and for telling whether an inspector is
    ''' open.
    ''' </summary>
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox
#End Region

#Region "Friend Attribute"
    ''' <summary>
    ''' Re-types the base pioPaths as the Outlook paths class; DirectCast throws
    ''' InvalidCastException if pioPaths holds another type, and the setter stores straight into the
    ''' base field.
    ''' </summary>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            Return DirectCast(pioPaths, Outlook.Component.Paths)
        End Get
        Set(ByVal Value As Outlook.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Private Members"

    ' VARIABLES
    Dim oListContact As New List(Of MSOutlook.ContactItem)
    ''' <summary>
    ''' Start time stamped by InitComplete; a contact counts as new only when its CreationTime is
    ''' strictly later. Until InitComplete runs it keeps the Date default (1 January 0001), so every
    ''' contact would count as new.
    ''' </summary>
    Dim dDateInit As Date
    ''' <summary>
    ''' Cursor read by equalItem: callers set it to the contact being examined before passing
    ''' equalItem to List.Exists, and getListOfNewContact overwrites it as it walks the folder.
    ''' </summary>
    Dim oCurrentContact As MSOutlook.ContactItem


#End Region

#Region "Public Overrides Properties"
    ''' <summary>
    ''' Returns a Guid local that is never assigned, so each call yields the structure's default
    ''' value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property

#End Region

#Region "Public Overrides Methods"

    ''' <summary>
    ''' Runs the checks in order and stops at the first one that isn't Ok, returning that check's
    ''' state. Only when all of them pass does it save the settings, record ConfirmAddress, show the
    ''' Inbox maximised and return the base PreInit result. Example: if IsDialogBoxClosed fails,
    ''' SaveParamUser and saveRegistryKey never run.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Const sEtape As String = "Error : "
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreInit")
        Trace.Indent()
        Try
            PreInit = My.Component.PreInit.IsValidApplication(Me.Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)
            PreInit = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' Captures ConfirmAddress before findContact overwrites it during Test, so that
            ' restoreRegistryKey can put the user's value back.
            saveRegistryKey()

            pioCommon.displayExplorer(MSOutlook.OlDefaultFolders.olFolderInbox, MSOutlook.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Me.Resources)
        Catch eXcept As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim eAppEx As WindowsApplicationException
            eAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            eAppEx.ErrorNumber = CType(enuExceptionNumber.AU7x4120_PreInit_Error, Integer)
            Trace.TraceError(sEtape & eAppEx.ToString)
            Throw eAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreInit")
        End Try
        Return MyBase.PreInit

    End Function


    ''' <summary>
    ''' Fills a FolderInfos with the source path and the resource-dependent destination path,
    ''' redisplays the active explorer's current folder, runs the shared final tasks and returns the
    ''' base Init result. If no explorer is active, the property access throws and the error is
    ''' wrapped with the Init number.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim oDefaultFolder As MSOutlook.MAPIFolder
        Const sEtape As String = "Error : "
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Init")
        Trace.Indent()
        Dim oBasic As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oIn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            oInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oInfo.SourceFolder = Me.Paths.SourceFilePath
            oInfo.DestinationFolder = Me.Paths(Me.Resources)
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            My.Component.Init.FinalTasks(Me.Resources)
        Catch eXcept As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim eAppEx As WindowsApplicationException
            eAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            eAppEx.ErrorNumber = CType(enuExceptionNumber.AU7x4120_Init_Error, Integer)
            Trace.TraceError(sEtape & eAppEx.ToString)
            Throw eAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Init")
            oInfo = Nothing
            oBasic = Nothing
            oIn = Nothing
        End Try
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Stamps dDateInit with the current time; contacts whose CreationTime equals or precedes it
    ''' are treated as existing ones from then on.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As ReadyState
        Const sEtape As String = "Error : "
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".InitComplete")
        Trace.Indent()
        Try
            dDateInit = Now
        Catch eXcept As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim eAppEx As WindowsApplicationException
            eAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            eAppEx.ErrorNumber = CType(enuExceptionNumber.AU7x4120_InitComplete_Error, Integer)
            Trace.TraceError(sEtape & eAppEx.ToString)
            Throw eAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".InitComplete")
        End Try
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Stops at the first failing check (the common tasks, then an explorer must exist) and returns
    ''' its state; otherwise it brings Outlook to the foreground and returns the base result.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As ReadyState
        Dim oDefaultFolder As MSOutlook.MAPIFolder = Nothing
        Dim oMailItem As MSOutlook.MailItem = Nothing
        Const sEtape As String = "Error : "
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreTest")
        Trace.Indent()
        Try
            PreTest = My.Component.PreTest.CommonTasks(Me.Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function
            PreTest = My.Component.PreTest.hasExplorer(Me.Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function
            My.Component.ApplicationManager.Activate()

        Catch eXcept As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim eAppEx As WindowsApplicationException
            eAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            eAppEx.ErrorNumber = CType(enuExceptionNumber.AU7x4120_PreTest_Error, Integer)
            Trace.TraceError(sEtape & eAppEx.ToString)
            Throw eAppEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreTest")
        End Try
        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' Gives score 0 with one of three messages, or 100 with the well-done message. A means the
    ''' active folder isn't the default Contacts folder or there is none, B means no new contact
    ''' exists, and C means no new contact has the expected address. Every non-exception path
    ''' returns Ok. result is assigned before the Try, so the caller's variable holds a fresh Result
    ''' even when an exception is wrapped.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oDefaultFolder As MSOutlook.MAPIFolder = Nothing

        Dim contact As MSOutlook.ContactItem = Nothing

        Const sEtape As String = "Error : "
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Test")
        Trace.Indent()
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'positionnement sur l'emplacement des nouveaux contacts
            oDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderContacts)
            ' Folder paths are compared case-insensitively through ToLower, so the user must be
            ' viewing the default Contacts folder itself, not a subfolder.
            If Not (My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder Is Nothing) Then
                If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower <> oDefaultFolder.FolderPath.ToLower Then
                    'le dossier actif n'est pas le dossier des contacts
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Else
                'aucun dossier actif
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Rebuilt on each Test call so that contacts created since the last attempt are
            ' included.
            oListContact = getListOfNewContact()

            If oListContact.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Find stops at the first new contact whose inspector is open and brings that window
            ' forward before the address check.
            contact = oListContact.Find(AddressOf Me.inspectorOpenened)
            If contact IsNot Nothing Then
                contact.GetInspector.Activate()
            End If

            'recherche du bon contact
            contact = oListContact.Find(AddressOf Me.findContact)

            ' The Find above saves each contact that findContact examines and stops at the first
            ' match, so contacts listed after the match are not saved.
            If contact Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Activates the matching contact's window so it ends up in front, even if another new
            ' contact's window was activated above.
            If pioCommon.isInspectorOpened(contact.GetInspector) Then contact.GetInspector.Activate()

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch eXcept As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim eAppEx As WindowsApplicationException
            eAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            eAppEx.ErrorNumber = CType(enuExceptionNumber.AU7x4120_Test_Error, Integer)
            Trace.TraceError(sEtape & eAppEx.ToString)
            Throw eAppEx
        Finally
            oDefaultFolder = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Test")
        End Try
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overloads Overrides Function TestComplete() As ReadyState
        Dim oDefaultFolder As MSOutlook.MAPIFolder = Nothing
        Dim oInspector As MSOutlook.Inspector = Nothing
        Dim oContactItem As MSOutlook.ContactItem = Nothing
        Dim oObject As Object = Nothing
        Const sEtape As String = "Error : "
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".TestComplete")
        Trace.Indent()
        Try
            'Si le script est exécuté depuis l'automatisation le test ne doit pas être effectué cars les fonctions de suppression de contact ne sont pas programmées dans Outlook via automatisation.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then

                ' Reached only when the ProgIdType lookup returns a value; otherwise the whole
                ' cleanup, including restoring the settings and the registry value, is skipped and
                ' the base result is returned.
                TestComplete = My.Component.TestComplete.CommonTasks(Me.Resources)
                If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

                ' Puts back the user settings saved in PreInit.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)



                ' Restores or removes ConfirmAddress according to the value captured by
                ' saveRegistryKey.
                restoreRegistryKey()

                'Suppression des contacts créés et cleanage du folder
                oDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderContacts)

                ' Recomputed so the cleanup covers every contact created since InitComplete, not
                ' only those seen by the last Test.
                oListContact = getListOfNewContact()

                'closing des fenetres folder
                Dim oItems As MSOutlook.Items = oDefaultFolder.Items
                ' Walks from Count down to 1 so that, if an item leaves the collection, the
                ' indices still to visit are unaffected. oCurrentContact is set first so that
                ' equalItem can match by CreationTime.
                For iIndex As Integer = oItems.Count To 1 Step -1
                    oObject = oItems.Item(iIndex)
                    If TypeOf oObject Is MSOutlook.ContactItem Then
                        oCurrentContact = DirectCast(oObject, MSOutlook.ContactItem)
                        If oListContact.Exists(AddressOf equalItem) Then
                            ' Any window open on the contact is closed, discarding unsaved
                            ' changes, before the item is deleted.
                            If oCurrentContact.GetInspector IsNot Nothing Then oCurrentContact.GetInspector.Close(MSOutlook.OlInspectorClose.olDiscard)
                            pioJalralorManager.deleteJalralorItem(oCurrentContact, Me.Resources)
                        End If
                    End If
                Next

                ' This second pass closes, without saving, any remaining window that shows a new
                ' contact, such as one not stored in the Contacts folder; it runs backwards for
                ' the same reason as the loop above.
                For iInsp As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInsp)
                    If TypeOf oInspector.CurrentItem Is MSOutlook.ContactItem Then
                        oCurrentContact = DirectCast(oInspector.CurrentItem, MSOutlook.ContactItem)
                        If oListContact.Exists(AddressOf equalItem) Then
                            oInspector.Close(MSOutlook.OlInspectorClose.olDiscard)
                        End If
                    End If
                Next

                'fin du cleanage
                My.Component.TestComplete.FinalTasks(Me.Resources)
            End If

        Catch eXcept As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim eAppEx As WindowsApplicationException
            eAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            eAppEx.ErrorNumber = CType(enuExceptionNumber.AU7x4120_TestComplete_Error, Integer)
            Trace.TraceError(sEtape & eAppEx.ToString)
            Throw eAppEx
        Finally
            oDefaultFolder = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".TestComplete")
        End Try
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Collects contacts whose CreationTime is later than dDateInit, first from every open
    ''' inspector, whatever folder the item lives in, then from the default Contacts folder. A
    ''' folder contact whose CreationTime equals one already listed is skipped, so an item that is
    ''' both open and stored appears once; two different contacts sharing a CreationTime also
    ''' collapse to one. Returns an empty list when nothing is new, and it overwrites
    ''' oCurrentContact along the way.
    ''' </summary>
    Private Function getListOfNewContact() As List(Of MSOutlook.ContactItem)
        Dim oInspector As MSOutlook.Inspector = Nothing
        Dim oContactItem As MSOutlook.ContactItem = Nothing
        Dim oObject As Object = Nothing
        Dim oDefaultFolder As MSOutlook.MAPIFolder = Nothing
        Dim oListItem As New List(Of MSOutlook.ContactItem)
        Const sEtape As String = "Error : "
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".getListOfNewContact")
        Trace.Indent()
        Try
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf oInspector.CurrentItem Is MSOutlook.ContactItem Then
                    oContactItem = DirectCast(oInspector.CurrentItem, MSOutlook.ContactItem)

                    If oContactItem.CreationTime > dDateInit Then
                        oListItem.Add(DirectCast(oInspector.CurrentItem, MSOutlook.ContactItem))
                    End If
                End If
            Next

            oDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderContacts)

            For Each oObject In oDefaultFolder.Items
                If TypeOf oObject Is MSOutlook.ContactItem Then
                    oCurrentContact = DirectCast(oObject, MSOutlook.ContactItem)
                    ' equalItem reads oCurrentContact, set just above, so this asks whether any
                    ' listed contact has the same CreationTime.
                    If Not oListItem.Exists(AddressOf equalItem) Then
                        If oCurrentContact.CreationTime > dDateInit Then
                            oListItem.Add(oCurrentContact)
                        End If
                    End If
                End If
            Next
        Catch eXcept As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim eAppEx As WindowsApplicationException
            eAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " & Me.GetType().ToString, ex)
            eAppEx.ErrorNumber = CType(enuExceptionNumber.AU7x4120_getListOfNewContact_Error, Integer)
            Trace.TraceError(sEtape & eAppEx.ToString)
            Throw eAppEx
        Finally
            oDefaultFolder = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".getListOfNewContact")
        End Try
        Return oListItem
    End Function

    ''' <summary>
    ''' Predicate for List.Find. It sets ConfirmAddress to 0 under the Office 12.0 Outlook Contact
    ''' key when that key exists, saves the item, then returns True only if street, city and postal
    ''' code all match the resource strings, ignoring case. It returns False when the business
    ''' address or any of its three parts is Nothing. Example: a street of 'MAIN ST' matches a
    ''' resource value of 'main st'.
    ''' </summary>
    Private Function findContact(ByVal item As MSOutlook.ContactItem) As Boolean
        Dim oKey As RegistryKey = Nothing
        Dim sKeyPath As String = "Software\Microsoft\Office\12.0\Outlook\Contact"

        ' The key is opened writable; if it doesn't exist, nothing is written and no key is
        ' created, unlike in restoreRegistryKey.
        oKey = Registry.CurrentUser.OpenSubKey(sKeyPath, True)
        If oKey IsNot Nothing Then
            oKey.SetValue("ConfirmAddress", 0, RegistryValueKind.DWord)
            oKey.Close()
        End If

        ' The item is saved before the checks, so every contact that Find examines is saved even
        ' when it doesn't match.
        item.Save()


        If item.BusinessAddress IsNot Nothing Then
            ' Or evaluates all three tests, but each only compares with Nothing, so nothing is
            ' raised; the check keeps ToLower from being called on Nothing below.
            If (item.BusinessAddressStreet Is Nothing) Or _
                (item.BusinessAddressCity Is Nothing) Or _
                (item.BusinessAddressPostalCode Is Nothing) Then
                Return False
            End If

            If item.BusinessAddressStreet.ToLower = Resources.GetStringValue("contact-9_property_address").ToLower And _
                item.BusinessAddressCity.ToLower = Resources.GetStringValue("contact-9_property_city").ToLower And _
                item.BusinessAddressPostalCode.ToLower = Resources.GetStringValue("contact-9_property_zipcode").ToLower Then
                Return True
            End If
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Matches on CreationTime alone, against the oCurrentContact field, so the result is
    ''' meaningful only when the caller has set that field first.
    ''' </summary>
    Private Function equalItem(ByVal item As MSOutlook.ContactItem) As Boolean
        If item.CreationTime = oCurrentContact.CreationTime Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Predicate for List.Find that defers to the shared helper to tell whether the contact's
    ''' inspector is open.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As MSOutlook.ContactItem) As Boolean
        If pioCommon.isInspectorOpened(item.GetInspector) Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Copies the ConfirmAddress value, converted to Integer, into pioUserParameters.confirmAddress
    ''' when both the key and the value exist. Otherwise confirmAddress keeps what it already held;
    ''' if that is -1, restoreRegistryKey deletes the value.
    ''' </summary>
    Private Sub saveRegistryKey()
        Dim oKey As RegistryKey = Nothing
        Dim sKeyPath As String = "Software\Microsoft\Office\12.0\Outlook\Contact"

        oKey = Registry.CurrentUser.OpenSubKey(sKeyPath, True)
        If oKey IsNot Nothing AndAlso oKey.GetValue("ConfirmAddress") IsNot Nothing Then
            pioUserParameters.confirmAddress = CType(oKey.GetValue("ConfirmAddress"), Integer)
        End If
        If oKey IsNot Nothing Then oKey.Close()
    End Sub

    ''' <summary>
    ''' A saved value of -1 means there is nothing to restore, so the ConfirmAddress value is
    ''' deleted if present. Any other number is written back as a DWORD, creating the key first when
    ''' it is missing. Example: a saved 1 writes 1 back, while a saved -1 removes the 0 that
    ''' findContact wrote.
    ''' </summary>
    Private Sub restoreRegistryKey()
        Dim oKey As RegistryKey = Nothing
        Dim sKeyPath As String = "Software\Microsoft\Office\12.0\Outlook\Contact"

        If pioUserParameters.confirmAddress <> -1 Then
            oKey = Registry.CurrentUser.OpenSubKey(sKeyPath, True)
            If oKey Is Nothing Then
                ' CreateSubKey's returned key is closed at once and the key is reopened writable
                ' for SetValue.
                Registry.CurrentUser.CreateSubKey(sKeyPath).Close()
                oKey = Registry.CurrentUser.OpenSubKey(sKeyPath, True)
            End If
            oKey.SetValue("ConfirmAddress", pioUserParameters.confirmAddress, RegistryValueKind.DWord)
            oKey.Close()
        Else
            oKey = Registry.CurrentUser.OpenSubKey(sKeyPath, True)
            If oKey IsNot Nothing AndAlso oKey.GetValue("ConfirmAddress") IsNot Nothing Then
                oKey.DeleteValue("ConfirmAddress")
            End If
            If oKey IsNot Nothing Then oKey.Close()

        End If
    End Sub

#End Region

#Region "Private Members"

    ''' <summary>
    ''' One number per phase, consecutive from PreInit to getListOfNewContact, stored in ErrorNumber
    ''' so that a logged failure shows where it arose.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4120_PreInit_Error = 2043863
        AU7x4120_Init_Error = 2043864
        AU7x4120_InitComplete_Error = 2043865
        AU7x4120_PreTest_Error = 2043866
        AU7x4120_Test_Error = 2043867
        AU7x4120_TestComplete_Error = 2043868
        AU7x4120_getListOfNewContact_Error = 2043869
    End Enum

#End Region


End Class
