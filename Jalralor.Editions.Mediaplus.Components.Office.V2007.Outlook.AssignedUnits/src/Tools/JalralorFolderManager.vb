' Manages the exercise folders and sample items that the add-in places inside Outlook's default
' folders. Folder lookups go through getJalralorFolder, which finds the child folder named by the
' "JalralorExercise_Folder" resource under a given default folder. deleteJalralorItem does not
' delete items directly. It first makes sure an exercise folder exists under Deleted Items and
' then moves the item or folder into it, and removeJalralorDeleteFolder later deletes that holding
' folder. createJalralorItems reads a numbered list of item descriptions from the resources and
' builds mails from .msg templates or contacts from field values. Most methods trace entry and
' exit with indentation and wrap unexpected errors in WindowsApplicationException.
Imports System.Globalization
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace Tools

    Friend Class JalralorFolderManager

        ''' <summary>
        ''' Helper shared by the methods here. It supplies the list of default folder types, the
        ''' by-name folder lookup, user-property access, item class names and item moves.
        ''' </summary>
        Private pioCommon As New Common

        Public Sub New()

        End Sub

#Region "Métodes Publiques"

        ''' <summary>
        ''' Clears the exercise folders from each default folder type listed by the helper. Each one
        ''' is moved into the exercise folder under Deleted Items, and that holding folder is
        ''' deleted last.
        ''' </summary>
        Public Sub deleteAllJalralorFolders(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Trace.WriteLine("DEBUT function JalralorFolderManager.deleteAllJalralorFolders")
            ' Trace.Indent here is paired with Trace.Unindent in Finally. Nested calls therefore
            ' show as indented blocks, and the depth returns to where it started even when an
            ' exception escapes.
            Trace.Indent()
            Try
                Dim eJalralorFolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders

                ' Deleted Items is skipped because its exercise folder is where the moves go, so
                ' it is never moved into itself and is removed separately below. When a default
                ' folder has no exercise folder, getJalralorFolder returns Nothing and
                ' deleteJalralorItem does nothing.
                For Each eJalralorFolderType In pioCommon.defaultFolderType
                    If eJalralorFolderType <> Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems Then
                        deleteJalralorItem(getJalralorFolder(eJalralorFolderType, resources), resources)
                    End If

                Next

                ' Must run after the loop. Each deleteJalralorItem call above recreates the
                ' holding folder when it is missing, so deleting it earlier would only see it come
                ' back.
                removeJalralorDeleteFolder(resources)
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.deleteAllJalralorFolders pour la suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut" _
                                                         , ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.deleteAllJalralorFolders")
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the exercise folder under Deleted Items, together with everything moved into it.
        ''' Any exception is swallowed, so callers carry on whether the folder is absent or the
        ''' delete fails.
        ''' </summary>
        Public Sub removeJalralorDeleteFolder(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Dim oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Trace.WriteLine("DEBUT function JalralorFolderManager.removeJalralorDeleteFolder")
            Trace.Indent()
            Try
                oJalralorFolder = getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems, resources)
                If oJalralorFolder IsNot Nothing Then
                    oJalralorFolder.Delete()
                End If
            Catch ex As Exception
            Finally
                oJalralorFolder = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.removeJalralorDeleteFolder")
            End Try
        End Sub

        ''' <summary>
        ''' Leaves a fresh, empty exercise folder under the given default folder. An existing one is
        ''' moved to the Deleted Items holding folder and a new one is added under the same resource
        ''' name. For Deleted Items itself, an existing folder is kept as it is and only a missing
        ''' one is created.
        ''' </summary>
        Public Sub createJalralorFolder(ByVal eJalralorFolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Dim oDeletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim oDefaultFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            Trace.WriteLine("DEBUT function JalralorFolderManager.createJalralorFolder")
            Trace.Indent()
            Try
                oDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)
                oDeletedFolder = getJalralorFolder(eJalralorFolderType, resources)
                ' No exercise folder exists yet, so one is added directly. Example: for an Inbox
                ' without an exercise child, a single Folders.Add creates it.
                If oDeletedFolder Is Nothing Then
                    oDefaultFolder.Folders.Add(resources.GetStringValue("JalralorExercise_Folder"))
                Else
                    If eJalralorFolderType <> Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems Then
                        ' The old folder is moved away first, so the Add that follows does not
                        ' collide with an existing child of the same name.
                        deleteJalralorItem(oDeletedFolder, resources)
                        oDefaultFolder.Folders.Add(resources.GetStringValue("JalralorExercise_Folder"))
                    End If
                End If
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorFolder pour la création du dossier JALRALOR exercice" _
                                                         , ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oDefaultFolder = Nothing
                oDeletedFolder = Nothing
                oJalralorFolder = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.createJalralorFolder")
            End Try
        End Sub

        ''' <summary>
        ''' Creates the holding folder under Deleted Items only when it is missing, so it is cheap
        ''' to call before every move. The folder is created as a notes-type folder, and
        ''' deleteJalralorItem later rewrites its folder class to suit what is moved into it.
        ''' </summary>
        Public Sub createJalralorDeleteFolder(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Dim eJalralorFolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders = Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems
            Dim oDeletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim oDefaultFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            Trace.WriteLine("DEBUT function JalralorFolderManager.createJalralorFolder")
            Trace.Indent()
            Try
                oDeletedFolder = getJalralorFolder(eJalralorFolderType, resources)
                If oDeletedFolder Is Nothing Then
                    oDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)
                    oDefaultFolder.Folders.Add(resources.GetStringValue("JalralorExercise_Folder"), Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderNotes)
                End If
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorFolder pour la création du dossier JALRALOR exercice" _
                                                         , ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oDefaultFolder = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.createJalralorFolder")
            End Try
        End Sub

        ''' <summary>
        ''' Builds the exercise items described by the resources into the given folder. "item-count"
        ''' gives N, and "item-1" through "item-N" give item names whose own prefixed keys hold the
        ''' details.
        ''' </summary>
        Public Sub createJalralorItems(ByVal oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            Dim sItemName As String = ""

            Trace.WriteLine("DEBUT function JalralorFolderManager.createJalralorItems")
            Trace.Indent()
            Try
                ' Counts down from N to 1. With item-count "3", the items are created in the order
                ' item-3, item-2, item-1. A non-numeric count makes Convert.ToInt32 throw, and
                ' that exception is wrapped below.
                For i As Integer = Convert.ToInt32(resources.GetStringValue("item-count")) To 1 Step -1
                    sItemName = resources.GetStringValue("item-" & i.ToString)
                    ' The "_property_idtype" value picks the builder: 0 makes a mail and 2 makes a
                    ' contact. Any other number is skipped without error.
                    Select Case Convert.ToInt32(resources.GetStringValue(sItemName & "_property_idtype"))
                        Case 0
                            createJalralorItemMail(resources, sItemName, paths, oJalralorFolder)
                        Case 2
                            createJalralorItemContact(resources, sItemName, oJalralorFolder)
                    End Select
                Next
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItems pour la création des éléments dans le dossier JALRALOR exercice" _
                                                         , ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.createJalralorItems")
            End Try
        End Sub

        ''' <summary>
        ''' Looks up the folder named by the "JalralorExercise_Folder" resource directly under the
        ''' given default folder. Callers treat Nothing as "no exercise folder here".
        ''' </summary>
        Public Function getJalralorFolder(ByVal eJalralorFolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Microsoft.Office.Interop.Outlook.MAPIFolder
            Dim oDeletedJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim oDefaultFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            Trace.WriteLine("DEBUT function JalralorFolderManager.getJalralorFolder")
            Trace.Indent()
            Try
                ' The default folder comes from the MAPI namespace of the running Outlook
                ' application, and the helper then searches it by the resource name. Only that
                ' default folder is the starting point, so an exercise folder elsewhere in the
                ' store is not found.
                oDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)
                oDeletedJalralorFolder = pioCommon.getFolderByName(oDefaultFolder, resources.GetStringValue("JalralorExercise_Folder"))

                Return oDeletedJalralorFolder
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getJalralorFolder pour la récupération du dossier JALRALOR exercice dans un dossier par défaut", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oDefaultFolder = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.getJalralorFolder")
            End Try
        End Function

        ''' <summary>
        ''' Turns a semicolon-separated list of resource keys into a "; "-separated list of their
        ''' resolved values. Example: "user1; user2" splits into "user1" and " user2". Both are
        ''' trimmed and looked up, giving value1, then "; ", then value2, with no trailing
        ''' separator.
        ''' </summary>
        Public Function getUserNames(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal sNameResource As String) As String
            Dim lNameContacts As New List(Of String)
            Dim i As Integer
            Dim sNames As String = ""

            Trace.WriteLine("DEBUT function JalralorFolderManager.getUserNames")
            Trace.Indent()
            Try
                lNameContacts.AddRange(sNameResource.Split(";"c))
                For i = 0 To lNameContacts.Count - 1
                    ' The separator follows every entry except the last, so a single key yields
                    ' just its value.
                    If i <> lNameContacts.Count - 1 Then
                        sNames &= resources.GetStringValue(lNameContacts(i).Trim) & "; "
                    Else
                        sNames &= resources.GetStringValue(lNameContacts(i).Trim)
                    End If
                Next
                Return sNames
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getUserNames pour la définition des noms des contacts dans les ressources", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.getUserNames")
            End Try
        End Function

        ''' <summary>
        ''' Joins an item's "_property_firstname" and "_property_lastname" resources with one space;
        ''' "Anne" and "Martin" give "Anne Martin".
        ''' </summary>
        Public Function getUserContactName(ByVal sNameResource As String, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As String
            Dim sUserName As String = ""

            Trace.WriteLine("DEBUT function JalralorFolderManager.getUserContactName")
            Trace.Indent()
            Try
                Return resources.GetStringValue(sNameResource & "_property_firstname") & " " & resources.GetStringValue(sNameResource & "_property_lastname")
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getUserContactName pour la définition des noms des contacts dans les ressources", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.getUserContactName")
            End Try
        End Function

        ''' <summary>
        ''' Closes each Outlook window showing exercise content. An inspector is closed, discarding
        ''' changes, when its item is tagged or lives in an exercise folder. An explorer is closed
        ''' when its current folder path contains the exercise folder name. Any error ends the pass
        ''' silently.
        ''' </summary>
        Public Sub closeAllJalralorWindows(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Dim oExpl As Microsoft.Office.Interop.Outlook.Explorer = Nothing
            Dim oInsp As Microsoft.Office.Interop.Outlook.Inspector = Nothing

            Dim msg As New MessageBoxContent

            Trace.WriteLine("DEBUT function JalralorFolderManager.CloseAllJalralorWindows")
            Trace.Indent()
            Try
                ' Walks the Inspectors collection from the end because closing an inspector
                ' removes it from the collection. Counting upward would shift later entries and
                ' skip some. Both tests run for every inspector, since Or does not short-circuit.
                For iInsp As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    oInsp = My.Component.ApplicationManager.Application.Inspectors.Item(iInsp)
                    If isInspectorJalralorTagged(oInsp) Or isInspectorFromJalralorFolder(oInsp, resources) Then
                        oInsp.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                    oInsp = Nothing
                Next
                For Each oExpl In My.Component.ApplicationManager.Application.Explorers
                    ' The match is a case-insensitive substring test on the full folder path, so
                    ' an explorer on a subfolder of an exercise folder is closed too.
                    If oExpl.CurrentFolder.FolderPath.ToLower.Contains(resources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                        oExpl.Close()
                    End If
                    oExpl = Nothing
                Next
            Catch ex As Exception
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.CloseAllJalralorWindows")
            End Try
        End Sub

        ''' <summary>
        ''' Returns True only when the inspector shows a mail item, its parent is a folder, and that
        ''' folder's path contains the exercise folder name, compared case-insensitively. Contacts,
        ''' posts and other item types give False.
        ''' </summary>
        Public Function isInspectorFromJalralorFolder(ByVal oInspector As Microsoft.Office.Interop.Outlook.Inspector, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Boolean
            Dim oItem As Object = Nothing
            Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
            Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            Trace.WriteLine("DEBUT function Common.isInspectorFromJalralorFolder")
            Trace.Indent()
            Try
                oItem = oInspector.CurrentItem
                If TypeOf oItem Is Microsoft.Office.Interop.Outlook.MailItem Then
                    oMail = DirectCast(oItem, Microsoft.Office.Interop.Outlook.MailItem)
                    If TypeOf oMail.Parent Is Microsoft.Office.Interop.Outlook.MAPIFolder Then
                        oFolder = DirectCast(oMail.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder)
                        If oFolder.FolderPath.ToLower.Contains(resources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorFromJalralorFolder pour la vérification qu'un inspector ouvert provient d'un dossier JALRALOR Exercice", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oItem = Nothing
                oMail = Nothing
                oFolder = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function Common.isInspectorFromJalralorFolder")
            End Try
            ' Reached when any of the nested tests above fails.
            Return False
        End Function

        ''' <summary>
        ''' Returns the first item in the folder that carries a user property named sTagName, or
        ''' Nothing when none does. createJalralorItemMail and createJalralorItemContact add the
        ''' item name as such a property, so passing an item name finds the item built from it.
        ''' </summary>
        Public Function getObjectTaggedFromFolder(ByVal sTagName As String, ByVal oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Object
            Dim oObject As Object = Nothing
            Dim oUserProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
            Dim oObjectWithoutTag As Object = Nothing

            Trace.WriteLine("DEBUT function Common.getObjectTaggedFromFolder")
            Trace.Indent()
            Try
                For Each oObject In oFolder.Items
                    ' An item without user properties gives Nothing from the helper and is skipped
                    ' rather than raising an error.
                    oUserProperties = pioCommon.getUserProperties(oObject)
                    If oUserProperties IsNot Nothing AndAlso oUserProperties.Item(sTagName) IsNot Nothing Then
                        Return oObject
                    End If
                Next
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getObjectTaggedFromFolder pour l'obtention d'un objet à partir de son tag dans un dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oObject = Nothing
                oUserProperties = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function Common.getObjectTaggedFromFolder")
            End Try
            Return Nothing
        End Function

#End Region

#Region "Métodes Privés"

        ''' <summary>
        ''' Tells whether the inspector's item carries a user property whose name starts with one of
        ''' the prefixes tested below. It returns on the first match, and an item without user
        ''' properties gives False.
        ''' </summary>
        Private Function isInspectorJalralorTagged(ByVal oInspector As Microsoft.Office.Interop.Outlook.Inspector) As Boolean
            Dim oUserProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
            Dim oUserProperty As Microsoft.Office.Interop.Outlook.UserProperty = Nothing

            Trace.WriteLine("DEBUT function Common.isInspectorTagged")
            Trace.Indent()
            Try
                oUserProperties = pioCommon.getUserProperties(oInspector.CurrentItem)
                If oUserProperties IsNot Nothing Then
                    For Each oUserProperty In oUserProperties
                        If oUserProperty.Name.Length >= 3 AndAlso oUserProperty.Name.Substring(0, 3) = "JALRALOR" Then
                            Return True
                        End If
                        If oUserProperty.Name.Length >= 4 AndAlso oUserProperty.Name.Substring(0, 4) = "mail" Then
                            Return True
                        End If
                        If oUserProperty.Name.Length >= 7 AndAlso oUserProperty.Name.Substring(0, 7) = "contact" Then
                            Return True
                        End If
                    Next
                End If
                Return False
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorTagged pour savoir si un inspector possède bien le tag recherché", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oUserProperty = Nothing
                oUserProperties = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function Common.isInspectorTagged")
            End Try
        End Function

        ''' <summary>
        ''' Exact-name variant: returns True when the inspector's item has a user property whose
        ''' name equals sTagName, case-sensitively. Called without a second argument, it compares
        ''' against the literal string "nothing".
        ''' </summary>
        Public Function isInspectorTagged(ByVal oInspector As Microsoft.Office.Interop.Outlook.Inspector, Optional ByVal sTagName As String = "nothing") As Boolean
            Dim oUserProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
            Dim oUserProperty As Microsoft.Office.Interop.Outlook.UserProperty = Nothing

            Trace.WriteLine("DEBUT function Common.isInspectorTagged")
            Trace.Indent()
            Try
                oUserProperties = pioCommon.getUserProperties(oInspector.CurrentItem)
                If oUserProperties IsNot Nothing Then
                    For Each oUserProperty In oUserProperties
                        If oUserProperty.Name = sTagName Then
                            Return True
                        End If
                    Next
                End If
                Return False
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorTagged pour savoir si un inspector possède bien le tag recherché", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oUserProperty = Nothing
                oUserProperties = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function Common.isInspectorTagged")
            End Try
        End Function

        ''' <summary>
        ''' Removes an item or folder by moving it into the exercise folder under Deleted Items,
        ''' creating that folder first if needed. A Nothing argument is ignored. Errors are traced
        ''' but not rethrown, so batch removals carry on past a failing item.
        ''' </summary>
        Public Sub deleteJalralorItem(ByVal oItem As Object, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Dim oDeletedJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim oDeletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim sClassName As String = ""

            Trace.WriteLine("DEBUT function JalralorFolderManager.deleteJalralorItem")
            Trace.Indent()
            Try
                If oItem IsNot Nothing Then
                    createJalralorDeleteFolder(resources)
                    oDeletedJalralorFolder = getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems, resources)
                    ' For a plain item, the holding folder's class property is rewritten from the
                    ' item's message class with IPM replaced by IPF. Example: an item of class
                    ' IPM.Contact sets it to IPF.Contact before the move. The property is written
                    ' only when the class differs from the folder's current default message class.
                    If Not (TypeOf (oItem) Is Microsoft.Office.Interop.Outlook.MAPIFolder) Then
                        sClassName = pioCommon.getClassName(oItem)
                        If sClassName <> oDeletedJalralorFolder.DefaultMessageClass Then
                            oDeletedJalralorFolder.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3613001E", sClassName.Replace("IPM", "IPF"))
                        End If
                    Else
                        ' For a folder being moved, a contact folder is first taken out of the
                        ' Outlook address book, and a note-class folder gets its class property
                        ' set to IPF.StickyNote.
                        If DirectCast(oItem, Microsoft.Office.Interop.Outlook.MAPIFolder).DefaultMessageClass = "IPM.Contact" Then
                            DirectCast(oItem, Microsoft.Office.Interop.Outlook.MAPIFolder).ShowAsOutlookAB = False
                        End If
                        If DirectCast(oItem, Microsoft.Office.Interop.Outlook.MAPIFolder).DefaultMessageClass = "IPM.Note" Then
                            DirectCast(oItem, Microsoft.Office.Interop.Outlook.MAPIFolder).PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3613001E", "IPF.StickyNote")
                        End If
                    End If
                    ' The move runs in both branches, after any class adjustment above.
                    pioCommon.moveItem(oItem, oDeletedJalralorFolder)
                End If
            Catch ex As Exception
                Trace.TraceError("Error : " & ex.ToString)
            Finally
                oDeletedJalralorFolder = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.deleteJalralorItem")
            End Try
        End Sub

        ''' <summary>
        ''' Builds one mail in the target folder from a .msg template. The template is opened as a
        ''' post item and given the IPM.Note class, a sender name and an icon value. It is then
        ''' copied to a MailItem, and the post itself is moved to Deleted Items. The copy receives
        ''' the recipients, subject, body and tag.
        ''' </summary>
        Private Sub createJalralorItemMail(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal sItemName As String, ByVal paths As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths, ByVal oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder)
            Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
            Dim oPostItem As Microsoft.Office.Interop.Outlook.PostItem = Nothing
            Dim sConversationId As String = ""
            Dim sMailPath As String = ""

            Trace.WriteLine("DEBUT function JalralorFolderManager.createJalralorItemMail")
            Trace.Indent()
            Try
                ' The template file is the item's "_templatefile" resource when that is non-empty.
                ' Otherwise it is named after the resolved sender: a "_property_from" resolving to
                ' "Anne Martin" gives "Anne Martin.msg" under SourceFilePath.
                If resources.GetStringValue(sItemName & "_templatefile") <> "" Then
                    sMailPath = Path.Combine(paths.SourceFilePath, resources.GetStringValue(sItemName & "_templatefile"))
                Else
                    sMailPath = Path.Combine(paths.SourceFilePath, getUserNames(resources, resources.GetStringValue(sItemName & "_property_from")) & ".msg")
                End If

                ' The template is created directly in the target folder and cast to PostItem, so a
                ' template producing any other item type makes DirectCast throw. The first Save
                ' stores the item before its class and properties change.
                oPostItem = DirectCast(My.Component.ApplicationManager.Application.CreateItemFromTemplate(sMailPath, oFolder), Microsoft.Office.Interop.Outlook.PostItem)
                oPostItem.Save()
                sConversationId = oPostItem.ConversationIndex
                oPostItem.MessageClass = "IPM.Note"
                oPostItem.PropertyAccessor.SetProperty("urn:schemas:httpmail:fromname", getUserNames(resources, resources.GetStringValue(sItemName & "_property_from")))

                If resources.GetStringValue(sItemName & "_icon") <> "" Then
                    ' When the "_icon" resource is present it must be an integer, and that value
                    ' is written to this property. Otherwise 256 is written.
                    oPostItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", Convert.ToInt32(resources.GetStringValue(sItemName & "_icon")))
                Else
                    oPostItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", 256)
                End If
                oPostItem.Save()
                ' The copy is taken after the second Save, so it carries the class, sender name
                ' and icon set above.
                oMail = DirectCast(oPostItem.Copy(), Microsoft.Office.Interop.Outlook.MailItem)
                ' The original post is moved to the Deleted Items holding folder, leaving only the
                ' copy beside the other exercise items.
                deleteJalralorItem(oPostItem, resources)

                editJalralorMailProperties(oMail, sItemName, resources, paths)
                ' The item name is stored as a user property. Tag lookups and
                ' closeAllJalralorWindows use it to recognise this mail later.
                oMail.UserProperties.Add(sItemName, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
                oMail.Save()
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice" _
                                                         , ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oPostItem = Nothing
                oMail = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.createJalralorItemMail")
            End Try
        End Sub

        ''' <summary>
        ''' Builds one contact from the item's resources and tags it with the item name. It is saved
        ''' where Outlook puts new contacts, then moved into the target folder.
        ''' </summary>
        Private Sub createJalralorItemContact(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal sItemName As String, ByVal oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder)
            Dim oContact As Microsoft.Office.Interop.Outlook.ContactItem = Nothing

            Trace.WriteLine("DEBUT function JalralorFolderManager.createJalralorItemMail")
            Trace.Indent()
            Try
                oContact = DirectCast(My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olContactItem), Microsoft.Office.Interop.Outlook.ContactItem)
                editJalralorContactProperties(oContact, sItemName, resources)

                ' The tag is added before Save and Move, so the contact that ends up in the target
                ' folder carries all its fields and the tag that getObjectTaggedFromFolder looks
                ' for.
                oContact.UserProperties.Add(sItemName, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
                oContact.Save()
                oContact.Move(oFolder)
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice" _
                                                         , ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                oContact = Nothing
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.createJalralorItemMail")
            End Try
        End Sub

        ''' <summary>
        ''' Fills the shared HTML skeleton from "mail_html_body_structure" by replacing its #...#
        ''' placeholders. The four field labels come from fixed keys shared by all mails. The rest
        ''' comes from keys prefixed with the item name.
        ''' </summary>
        Private Function getJalralorMailHtmlBody(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal sNameResource As String) As String
            Dim sHtmlBody As String = ""

            Trace.WriteLine("DEBUT function JalralorFolderManager.getJalralorMailHtmlBody")
            Trace.Indent()
            Try
                Dim nDate As Date

                sHtmlBody = resources.GetStringValue("mail_html_body_structure")
                sHtmlBody = sHtmlBody.Replace("#section2_fromfield#", resources.GetStringValue("mail_htmlbody_section2_fromfield"))
                sHtmlBody = sHtmlBody.Replace("#section2_sentfield#", resources.GetStringValue("mail_htmlbody_section2_sentfield"))
                sHtmlBody = sHtmlBody.Replace("#section2_tofield#", resources.GetStringValue("mail_htmlbody_section2_tofield"))
                sHtmlBody = sHtmlBody.Replace("#section2_objectfield#", resources.GetStringValue("mail_htmlbody_section2_objectfield"))

                ' #coderegion# receives the current region's name, for example "FR" when the
                ' system region is France.
                sHtmlBody = sHtmlBody.Replace("#coderegion#", RegionInfo.CurrentRegion.Name)
                sHtmlBody = sHtmlBody.Replace("#section1_body#", resources.GetStringValue(sNameResource & "_htmlbody_section1_body"))
                ' Sender and recipient names go through getUserNames, so these keys hold
                ' semicolon-separated lists of further keys.
                sHtmlBody = sHtmlBody.Replace("#section2_fromname#", getUserNames(resources, resources.GetStringValue(sNameResource & "_htmlbody_section2_fromname")))
                ' The sent date shown is placed 2 days, 1 hour, 15 minutes and 7 seconds before
                ' now. Run at 10:00 on a Friday, it shows that Wednesday at 08:44, in the local
                ' long-date and short-time formats.
                nDate = Now.AddDays(-2).AddHours(-1).AddMinutes(-15).AddSeconds(-7)
                sHtmlBody = sHtmlBody.Replace("#section2_sentdate#", nDate.ToLongDateString & " " & nDate.ToShortTimeString)
                sHtmlBody = sHtmlBody.Replace("#section2_toname#", getUserNames(resources, resources.GetStringValue(sNameResource & "_htmlbody_section2_toname")))
                sHtmlBody = sHtmlBody.Replace("#section2_objecttext#", resources.GetStringValue(sNameResource & "_htmlbody_section2_objecttext"))
                sHtmlBody = sHtmlBody.Replace("#section2_body#", resources.GetStringValue(sNameResource & "_htmlbody_section2_body"))

                Return sHtmlBody
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getJalralorMailHtmlBody pour la définition de la propriété Htmlbody dans un mail du dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.getJalralorMailHtmlBody")
            End Try
        End Function

        ''' <summary>
        ''' Fills a mail's recipients, subject, body, optional attachment and unread flag from keys
        ''' prefixed with the item name.
        ''' </summary>
        Private Sub editJalralorMailProperties(ByVal oMail As Microsoft.Office.Interop.Outlook.MailItem, ByVal sNameResource As String, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal paths As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            Trace.WriteLine("DEBUT function JalralorFolderManager.defineJalralorMail")
            Trace.Indent()
            Try
                oMail.To = getUserNames(resources, resources.GetStringValue(sNameResource & "_property_to"))
                oMail.CC = getUserNames(resources, resources.GetStringValue(sNameResource & "_property_cc"))
                oMail.Subject = resources.GetStringValue(sNameResource & "_property_subject")
                ' The body is HTML only when "_property_ishtmlbody" equals "true" in any letter
                ' case. Any other value, "yes" included, uses the plain "_property_body" text.
                If resources.GetStringValue(sNameResource & "_property_ishtmlbody").ToLower = "true" Then
                    oMail.HTMLBody = getJalralorMailHtmlBody(resources, sNameResource)
                Else
                    oMail.Body = resources.GetStringValue(sNameResource & "_property_body")
                End If

                If resources.GetStringValue(sNameResource & "_property_fileattachment") <> "" Then
                    ' The "_property_fileattachment" value is itself a key. It is looked up again
                    ' to get the file name, which is combined with the personal path from paths.
                    oMail.Attachments.Add(Path.Combine(paths.FullPersonalPath(resources), resources.GetStringValue(resources.GetStringValue(sNameResource & "_property_fileattachment"))))
                End If

                ' UnRead is only ever set to True here. When the value is not "true", the flag
                ' stays as the copy had it.
                If resources.GetStringValue(sNameResource & "_property_unread").ToLower = "true" Then
                    oMail.UnRead = True
                End If

            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.defineJalralorMail pour la définition d'un mail JALRALOR", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.defineJalralorMail")
            End Try
        End Sub

        ''' <summary>
        ''' Copies the contact fields from keys prefixed with the item name. The e-mail address is
        ''' derived from the first and last names instead of being read from a resource.
        ''' </summary>
        Private Sub editJalralorContactProperties(ByVal oContact As Microsoft.Office.Interop.Outlook.ContactItem, ByVal sNameResource As String, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Dim sCategory As String = ""

            Trace.WriteLine("DEBUT function JalralorFolderManager.editJalralorContactProperties")
            Trace.Indent()
            Try
                oContact.CompanyName = resources.GetStringValue(sNameResource & "_property_companyname")
                oContact.FirstName = resources.GetStringValue(sNameResource & "_property_firstname")
                oContact.LastName = resources.GetStringValue(sNameResource & "_property_lastname")
                oContact.Title = resources.GetStringValue(sNameResource & "_property_title")
                oContact.BusinessTelephoneNumber = resources.GetStringValue(sNameResource & "_property_phonenumber")
                oContact.BusinessAddressStreet = resources.GetStringValue(sNameResource & "_property_address")
                oContact.BusinessAddressCity = resources.GetStringValue(sNameResource & "_property_city")
                oContact.BusinessAddressPostalCode = resources.GetStringValue(sNameResource & "_property_zipcode")
                oContact.Email1Address = getUserContactEmail(sNameResource, resources)

                ' The category takes two lookups, like the attachment name, and Categories is
                ' assigned only when the result is non-empty.
                sCategory = resources.GetStringValue(resources.GetStringValue(sNameResource & "_property_category"))
                If sCategory <> "" Then
                    oContact.Categories = sCategory
                End If
            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim we As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.editJalralorContactProperties pour la définition d'un contact", ex)
                Trace.TraceError("Error : " & we.ToString)
                Throw we
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.editJalralorContactProperties")
            End Try
        End Sub

        ''' <summary>
        ''' Builds the address from the lowercased first letter of the first name and the lowercased
        ''' last name, followed by a fixed domain. "Anne" and "Martin" give "amartin" before the
        ''' domain. An empty first name makes Substring throw.
        ''' </summary>
        Private Function getUserContactEmail(ByVal sNameResource As String, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As String
            Return resources.GetStringValue(sNameResource & "_property_firstname").Substring(0, 1).ToLower & resources.GetStringValue(sNameResource & "_property_lastname").ToLower & "@company.example"
        End Function

        ''' <summary>
        ''' Produces the display form "First Last (address)": for "Anne" and "Martin", "Anne Martin"
        ''' followed by the derived address in parentheses.
        ''' </summary>
        Public Function getUserContactResolveName(ByVal sNameResource As String, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As String
            Return getUserContactName(sNameResource, resources) & " (" & getUserContactEmail(sNameResource, resources) & ")"
        End Function

#End Region

    End Class
End Namespace
