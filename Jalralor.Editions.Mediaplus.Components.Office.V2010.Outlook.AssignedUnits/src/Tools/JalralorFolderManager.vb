Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client
Imports System.IO

Namespace Tools

    ''' <summary>
    ''' Manages the exercise folders, the sample items and the practice-item windows for one course
    ''' unit. Every exercise folder has the same resource name under each default folder, and items
    ''' that are removed are moved into the exercise folder under Deleted Items rather than erased.
    ''' </summary>
    Friend Class JalralorFolderManager

        ''' <summary>
        ''' Shared helper for folder lookup, user properties, class names and moving items.
        ''' </summary>
        Private pioCommon As Common

        Public Sub New()
            pioCommon = New Common()
        End Sub

        ''' <summary>
        ''' fonction permettant de supprimer tous les dossiers JALRALOR de toutes les boites mail ouvertes
        ''' </summary>
        Public Sub deleteAllJalralorFolders(ByVal resources As Plugin.Base.V1.ResourceManager)
            TraceHelp.DebutTrace("JalralorFolderManager", "deleteAllJalralorFolders")

            Try
                ' The default folder types come from pioCommon, and each one is searched for a
                ' subfolder with the same exercise folder name.
                For Each defaultJalralorFolderType As OlDefaultFolders In pioCommon.defaultFolderType

                    ' The Deleted Items exercise folder is the destination of deleteJalralorItem,
                    ' so it is skipped here. It is removed only at the end by
                    ' removeJalralorDeleteFolder, after every other exercise folder has been moved
                    ' into it.
                    If Not defaultJalralorFolderType = OlDefaultFolders.olFolderDeletedItems Then
                        ' When a default folder has no exercise folder, getJalralorFolder gives
                        ' Nothing and deleteJalralorItem does nothing.
                        deleteJalralorItem(getJalralorFolder(defaultJalralorFolderType, resources), resources)
                    End If

                Next

                'supression du dossier JALRALOR delete s'il existe
                removeJalralorDeleteFolder(resources)


            Catch bex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "deleteAllJalralorFolders")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.deleteAllJalralorFolders pour la suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "deleteAllJalralorFolders")
                Throw BEx
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "deleteAllJalralorFolders")
        End Sub

        ''' <summary>
        ''' suppression du ssous dossier JALRALOR Delete
        ''' </summary>
        Public Sub removeJalralorDeleteFolder(ByVal resources As Plugin.Base.V1.ResourceManager)

            Dim oFolder As MAPIFolder = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "removeJalralorDeleteFolder")

            Try
                oFolder = getJalralorFolder(OlDefaultFolders.olFolderDeletedItems, resources)

                If oFolder IsNot Nothing Then
                    ' The trash folder is removed along with everything that has been moved into
                    ' it. Any error here is swallowed without being logged.
                    oFolder.Delete()
                End If

            Catch ex As Exception
                TraceHelp.FinTrace("JalralorFolderManager", "removeJalralorDeleteFolder")


            Finally
                oFolder = Nothing
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "removeJalralorDeleteFolder")
        End Sub
        ''' <summary>
        ''' création du/des dossier(s) JALRALOR
        ''' </summary>
        Public Sub createJalralorFolder(ByVal eJalralorFolderType As OlDefaultFolders, ByVal resources As Plugin.Base.V1.ResourceManager)
            Dim oFolder As MAPIFolder = Nothing
            Dim oDefaultFolder As MAPIFolder = Nothing
            'Liaison dossier par défaut dossier jalralor
            Dim oLink As MAPIFolder = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorFolder")

            Try
                oDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)

                'récupération du dossier jalralor s'il existe
                oFolder = getJalralorFolder(eJalralorFolderType, resources)

                'création  du dossier Jalralor s'il n'existe pas
                If oFolder Is Nothing Then

                    ' This path creates the folder with the default item type of its parent.
                    ' createJalralorDeleteFolder instead creates the Deleted Items folder as a
                    ' notes folder.
                    oDefaultFolder.Folders.Add(resources.GetStringValue("JalralorExercise_Folder"))

                Else
                    ' An existing exercise folder is moved to the trash and replaced by an empty
                    ' one with the same name. In Deleted Items, the existing folder is kept as it
                    ' is, since it is itself the trash.
                    If Not eJalralorFolderType = OlDefaultFolders.olFolderDeletedItems Then
                        deleteJalralorItem(oFolder, resources)
                        oDefaultFolder.Folders.Add(resources.GetStringValue("JalralorExercise_Folder"))
                    End If
                End If

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorFolder")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorFolder pour la création du dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorFolder")
                Throw BEx
            Finally
                oDefaultFolder = Nothing
                oFolder = Nothing
                oLink = Nothing
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorFolder")
        End Sub

        ''' <summary>
        ''' Création du dossier de travail de l'exercice sur le poste ; vrai s'il existe ensuite.
        ''' </summary>
        Public Function createJalralorFolders(ByVal sDestinationFolder As String) As Boolean
            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorFolders")
            Directory.CreateDirectory(sDestinationFolder)
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorFolders")
            Return Directory.Exists(sDestinationFolder)
        End Function

        ''' <summary>
        ''' création du sous dossier JALRALOR delete
        ''' </summary>
        Public Sub createJalralorDeleteFolder(ByVal resources As Plugin.Base.V1.ResourceManager)
            Dim ofolderJalralor As MAPIFolder = Nothing
            'Liaison dossier par défaut dossier jalralor
            Dim oLink As MAPIFolder = Nothing
            Dim oFolder As MAPIFolder = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorDeleteFolder")

            Try

                ' This does nothing when the folder already exists, so it can be called before
                ' every batch of items is created.
                ofolderJalralor = getJalralorFolder(OlDefaultFolders.olFolderDeletedItems, resources)

                'création  du dossier Jalralor s'il n'existe pas
                If ofolderJalralor Is Nothing Then

                    oFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)

                    ' The trash folder is created as a notes folder. deleteJalralorItem later
                    ' rewrites its class to match whatever it receives.
                    oFolder.Folders.Add(resources.GetStringValue("JalralorExercise_Folder"), OlDefaultFolders.olFolderNotes)

                End If

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorDeleteFolder")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorFolder pour la création du dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorDeleteFolder")
                Throw BEx
            Finally
                oFolder = Nothing

            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorDeleteFolder")
        End Sub
        ''' <summary>
        ''' création du (des) élément(s) JALRALOR-Contacts JALRALOR-Mails dans un dossier Jalralor
        ''' </summary>
        Public Sub createJalralorItems(ByVal oJalralorFolder As MAPIFolder, ByVal resources As Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Outlook.Component.Paths)
            Dim sItemName As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItems")

            ' The trash folder must exist before any item is created, because each mail creation
            ' moves its template post item into it.
            Try

                'création du sous dossier JALRALOR delete s'il n'existe pas
                createJalralorDeleteFolder(resources)

                'boucle sur tous les éléments de la ressource
                For iGo As Integer = Convert.ToInt32(resources.GetStringValue("item-count")) To 1 Step -1

                    ' Items are created from "item-N" down to "item-1", so item-1 is created last.
                    ' An "item-count" of 0 creates nothing. A non-numeric count throws, and the
                    ' error is rethrown wrapped.
                    sItemName = resources.GetStringValue("item-" + iGo.ToString)

                    ' créer l'item suivant son type
                    Select Case (Convert.ToInt32(resources.GetStringValue(sItemName & "_property_idtype")))

                        ' Only mail and contact types are created. Any other "_property_idtype"
                        ' value is skipped without notice.
                        Case OlItemType.olMailItem
                            createJalralorItemMail(resources, sItemName, paths, oJalralorFolder)

                        Case OlItemType.olContactItem
                            createJalralorItemContact(resources, sItemName, oJalralorFolder)

                    End Select

                Next

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItems pour la création des éléments dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
                Throw BEx
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
        End Sub
        ''' <summary>
        ''' création du (des) élément(s) JALRALOR-Contacts JALRALOR-Mails dans un dossier Jalralor pour 410
        ''' </summary>
        Public Sub createJalralorItems410(ByVal oJalralorFolder As MAPIFolder, ByVal resources As Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Outlook.Component.Paths)
            Dim sItemName As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItems")

            Try

                'création du sous dossier JALRALOR delete s'il n'existe pas
                createJalralorDeleteFolder(resources)

                'boucle sur tous les éléments de la ressource
                For iGo As Integer = Convert.ToInt32(resources.GetStringValue("item-count")) To 1 Step -1

                    sItemName = resources.GetStringValue("item-" + iGo.ToString)

                    ' créer l'item suivant son type
                    Select Case (Convert.ToInt32(resources.GetStringValue(sItemName & "_property_idtype")))

                        Case OlItemType.olMailItem
                            ' The loop index is passed on because the 410 template file names are
                            ' prefixed with it.
                            createJalralorItemMail410(resources, sItemName, paths, oJalralorFolder, iGo.ToString)

                        Case OlItemType.olContactItem
                            createJalralorItemContact(resources, sItemName, oJalralorFolder)

                    End Select

                Next

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItems pour la création des éléments dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
                Throw BEx
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
        End Sub
        ''' <summary>
        ''' fonction permettant d'obtenir le dossier jalralor contenu dans un dossier par défaut
        ''' </summary>
        Public Function getJalralorFolder(ByVal eJalralorFolderType As OlDefaultFolders, ByVal resources As Plugin.Base.V1.ResourceManager) As MAPIFolder

            Dim oLink As MAPIFolder = Nothing
            Dim oDefaultFolder As MAPIFolder = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "getJalralorFolder")

            Try
                'Dossier par défaut dossier jalralor
                oDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)

                ' All default folders use the same exercise folder name from the
                ' JalralorExercise_Folder resource. The caller treats a Nothing result as "no
                ' exercise folder here".
                oLink = pioCommon.getFolderByName(oDefaultFolder, resources.GetStringValue("JalralorExercise_Folder"))

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorFolder")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getJalralorFolder pour la récupération du dossier JALRALOR exercice dans un dossier par défaut", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorFolder")
                Throw BEx
            Finally
                oDefaultFolder = Nothing
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "getJalralorFolder")
            Return oLink
        End Function
        ''' <summary>
        ''' fonction retournant les users names pour ce faire elle récupère la liste des users grce à la ressource obtenue par le GraphicKernel
        ''' exemple <literal>sNameResource = ressource-users-name</literal>
        ''' </summary>
        ''' <param name="resources">le resourcemanager de l'unité de thème</param>
        ''' <param name="sNameResource">le nom de ressource recherché</param>
        ''' <returns>une chaine de caractère formatée pour l'affectation aux contacts et email ayant une liste de username</returns>
        Public Function getUserNames(ByVal resources As Plugin.Base.V1.ResourceManager, ByVal sNameResource As String) As String
            Dim oListUserNames As New List(Of String)
            Dim sUserNames As String = ""


            TraceHelp.DebutTrace("JalralorFolderManager", "getUserNames")

            Try
                ' The argument is a ";"-separated list of resource keys, not names. Each key is
                ' trimmed and resolved, and the results are joined with "; ". For example, "a; b"
                ' gives the value of "a", then "; ", then the value of "b". A single key with no
                ' separator gives just its value.
                oListUserNames.AddRange(sNameResource.Split(";"c))

                For iGo As Integer = 0 To oListUserNames.Count - 1

                    ' The "; " separator goes between entries only, so the result never ends with
                    ' a separator.
                    If iGo <> oListUserNames.Count - 1 Then
                        sUserNames += resources.GetStringValue(oListUserNames(iGo).Trim) & "; "
                    Else
                        sUserNames += resources.GetStringValue(oListUserNames(iGo).Trim)
                    End If

                Next

                Return sUserNames

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "getUserNames")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getUserNames pour la définition des noms des contacts dans les ressources", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getUserNames")
                Throw BEx
            End Try

        End Function

        ''' <summary>
        ''' obtenir le nom complet des users spécifiés
        ''' </summary>
        ''' <param name="sNameResource">le nom de la resource a retourner</param>
        ''' <param name="resources">le resourcemanger de l'unité de thème</param>
        ''' <returns>
        ''' le nom complet de la personne demandée 
        ''' </returns>
        Public Function getUserContactName(ByVal sNameResource As String, _
                                           ByVal resources As Plugin.Base.V1.ResourceManager) As String

            Dim sContactName As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "getUserContactName")

            ' The full name is the first name, a space, then the last name. For example, "Ab" and
            ' "Cd" give "Ab Cd".
            Try
                'générer le nom du contact
                Return resources.GetStringValue(sNameResource & "_property_firstname") + " " +
                                 resources.GetStringValue(sNameResource & "_property_lastname")

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "getUserContactName")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getUserContactName pour la définition des noms des contacts dans les ressources", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getUserContactName")
                Throw BEx
            End Try

        End Function
        ''' <summary>
        ''' fonction permettant de fermer toutes les fenêtres JALRALOR
        ''' Cette fonction ferme toutes les fenêtres ouvertes caractérisées par 
        ''' un inspector Jalralor tag ou ayant comme folderpath la resource JalralorExercise_Folder
        ''' </summary>
        ''' <param name="resources">Le resourcemanager de l'unité de thème.</param>
        Public Sub closeAllJalralorWindows(ByVal resources As Plugin.Base.V1.ResourceManager)

            Dim oMessageBoxContent As New Plugin.Base.V1.Forms.MessageBoxContent

            Dim oExplorer As Explorer = Nothing
            Dim oInspector As Inspector = Nothing
            Dim oNewExplorer As Explorer = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "closeAllJalralorWindows")

            Try
                'fermeture des fenêtres inspectors
                For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)
                    ' An inspector is closed either when its item carries an exercise tag or when
                    ' it is a mail stored under an exercise folder. Contacts rely on the tag test
                    ' alone, since isInspectorFromJalralorFolder only checks mail items.
                    If (isInspectorJalralorTagged(oInspector)) Or (isInspectorFromJalralorFolder(oInspector, resources)) Then
                        ' The cast to _Inspector reaches the Close method, because on the
                        ' Inspector interface Close is ambiguous with the Close event. olDiscard
                        ' drops unsaved changes without prompting.
                        CType(oInspector, _Inspector).Close(OlInspectorClose.olDiscard)
                    End If
                    oInspector = Nothing
                Next
                'fermeture des fenêtres explorers
                For iExplorer As Integer = My.Component.ApplicationManager.Application.Explorers.Count To 1 Step -1
                    oExplorer = My.Component.ApplicationManager.Application.Explorers.Item(iExplorer)
                    ' Matching is done on a case-insensitive substring of the folder path, so any
                    ' folder whose path contains the exercise folder name counts, subfolders
                    ' included.
                    If oExplorer.CurrentFolder.FolderPath.ToLower().Contains(resources.GetStringValue("JalralorExercise_Folder").ToLower()) Then
                        'si c'est la seule fenêtre, on l'affiche ailleurs avant la fermeture
                        If My.Component.ApplicationManager.Application.Explorers.Count = 1 Then
                            ' Closing the only explorer would leave Outlook with no main window,
                            ' so a maximized Inbox explorer is opened first.
                            oNewExplorer = My.Component.ApplicationManager.Application.Explorers.Add(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), OlFolderDisplayMode.olFolderDisplayNormal)
                            oNewExplorer.WindowState = OlWindowState.olMaximized
                        End If
                        ' The cast to _Explorer is needed for the same Close ambiguity as with
                        ' inspectors.
                        CType(oExplorer, _Explorer).Close()
                    End If
                    oExplorer = Nothing
                Next

            Catch ex As Exception
                ' Any failure stops the remaining closes and is swallowed without being logged, so
                ' the caller cannot tell whether every window was closed.
                TraceHelp.FinTrace("JalralorFolderManager", "closeAllJalralorWindows")

            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "closeAllJalralorWindows")
        End Sub

        ''' <summary>
        ''' fonction qui vérifie si un inspector affichée provient d'un dossier jalralor
        ''' </summary>
        ''' <param name="oInspector">l'inspector à verifier</param>
        ''' <param name="resources">le resourcemanager de l'unit theme</param>
        Public Function isInspectorFromJalralorFolder(ByVal oInspector As Inspector, ByVal resources As Plugin.Base.V1.ResourceManager) As Boolean

            Dim oCurentItem As Object = Nothing
            Dim oMailItem As MailItem = Nothing
            Dim oFolder As MAPIFolder = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")

            Try
                ' Only mail items whose parent is a folder are checked. Any other item returns
                ' False here.
                oCurentItem = oInspector.CurrentItem

                If TypeOf (oCurentItem) Is MailItem Then

                    oMailItem = CType(oCurentItem, MailItem)

                    If TypeOf oMailItem.Parent Is MAPIFolder Then
                        oFolder = CType(oMailItem.Parent, MAPIFolder)

                        ' The folder path test is a case-insensitive substring match, the same
                        ' rule used for explorers.
                        If oFolder.FolderPath.ToLower().Contains(resources.GetStringValue("JalralorExercise_Folder").ToLower()) Then
                            Return True
                        End If
                    End If

                End If

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorFromJalralorFolder pour la vérification qu'un inspector ouvert provient d'un dossier JALRALOR Exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")
                Throw BEx
            Finally
                oCurentItem = Nothing
                oMailItem = Nothing
                oFolder = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")
            Return False
        End Function

        ''' <summary>
        ''' Cette fonction recherche le bon objet caractérisé par son tag dans le MAPIFolder donné par son nom
        ''' </summary>
        ''' <param name="sTagName">Le nom du tag.</param>
        ''' <param name="oFolder">Le MAPIFolder.</param>
        ''' <returns>L'objet trouvé ou Null en cas d'échec.</returns>
        Public Function getObjectTaggedFromFolder(ByVal sTagName As String, _
                                                 ByVal oFolder As MAPIFolder) As Object
            Dim oItem As Object = Nothing
            Dim oUserProperties As UserProperties = Nothing
            Dim oUserProperty As Object = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "getObjectTaggedFromFolder")

            Try
                ' Returns the first item in the folder that has a user property named sTagName. An
                ' empty folder, or one with no match, returns Nothing.
                For Each oItem In oFolder.Items
                    'test sur les items
                    oUserProperties = pioCommon.getUserProperties(oItem)

                    'si l'objet a des propriétés
                    If Not oUserProperties Is Nothing Then

                        'si l'objet a la propriété recherchee
                        If Not oUserProperties(sTagName) Is Nothing Then
                            'On a trouve
                            Return oItem

                        End If
                    End If
                Next
            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getObjectTaggedFromFolder pour l'obtention d'un objet à partir de son tag dans un dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")
                Throw BEx
            Finally
                oItem = Nothing
                oUserProperties = Nothing
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")
            Return Nothing
        End Function

        ''' <summary>
        ''' Cette fonction teste la présence du tag JALRALOR sur un inspector
        ''' </summary>
        ''' <param name="oInspector">L'inspector à tester.</param>
        ''' <returns>True si l'inspector a le tag, False sinon.</returns>
        Private Function isInspectorJalralorTagged(ByVal oInspector As Inspector) As Boolean
            Dim oUserProperties As UserProperties = Nothing
            Dim oUserProperty As UserProperty = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorJalralorTagged")
            Try
                ' The item is treated as an exercise item when one of its user property names
                ' starts with a given prefix. The mail and contact creators tag items with their
                ' resource item name, so this test depends on those names beginning with "mail" or
                ' "contact".
                oUserProperties = pioCommon.getUserProperties(oInspector.CurrentItem)
                If Not oUserProperties Is Nothing Then
                    'parcours des propriétés
                    For Each oUserProperty In oUserProperties
                        'si la propriété commence par "JALRALOR" ou "mail" ou "contact"
                        If oUserProperty.Name.Length >= 3 AndAlso oUserProperty.Name.Substring(0, 3) = "JALRALOR" Then
                            Return True
                        End If
                        ' Prefix tests are case-sensitive: "Mail1" does not match "mail".
                        If oUserProperty.Name.Length >= 4 AndAlso oUserProperty.Name.Substring(0, 4) = "mail" Then
                            Return True
                        End If
                        If oUserProperty.Name.Length >= 7 AndAlso oUserProperty.Name.Substring(0, 7) = "contact" Then
                            Return True
                        End If
                    Next
                End If
                Return False

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorJalralorTagged")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorTagged pour savoir si un inspector possède bien le tag recherché", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorJalralorTagged")
                Throw BEx
            Finally

                oUserProperty = Nothing
                oUserProperties = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Cette fonction teste la présence d'un tag sur un inspector
        ''' </summary>
        ''' <param name="oInspector">L'inspector à tester.</param>
        ''' <param name="sTagName">Le nom du tag à tester.</param>
        ''' <returns>True si l'inspector a le tag, False sinon.</returns>
        Public Function isInspectorTagged(ByVal oInspector As Inspector, _
                                          Optional ByVal sTagName As String = "nothing") As Boolean
            Dim oUserProperties As UserProperties = Nothing
            Dim oUserProperty As UserProperty = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorTagged")
            Try
                ' The property name must match exactly, case included. With no tag name given, the
                ' name searched for is "nothing".
                oUserProperties = pioCommon.getUserProperties(oInspector.CurrentItem)
                If Not oUserProperties Is Nothing Then
                    'parcours des propriétés
                    For Each oUserProperty In oUserProperties
                        'si la propriété a le bon nom
                        If oUserProperty.Name = sTagName Then
                            Return True
                        End If
                    Next
                End If
                Return False

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorTagged")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorTagged pour savoir si un inspector possède bien le tag recherché", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorTagged")
                Throw BEx
            Finally

                oUserProperty = Nothing
                oUserProperties = Nothing
            End Try
        End Function
        ''' <summary>
        ''' method permettant de déplacer un objet Jalralor dans le dossier Jalralor-Corbeille
        ''' </summary>
        ''' <param name="oItem">l'objet à déplacer dans le dossier jalralor corbeille</param>
        ''' <param name="resources">le resource</param>
        Public Sub deleteJalralorItem(ByVal oItem As Object, ByVal resources As Plugin.Base.V1.ResourceManager)


            Dim oFolderDeleteJalralor As MAPIFolder = Nothing
            Dim oFolderDefault As MAPIFolder = Nothing

            Dim sObjectClass As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorItem")

            Try
                ' A Nothing item is ignored, so a caller can pass the result of getJalralorFolder
                ' without checking it first.
                If Not oItem Is Nothing Then

                    'récupération du dossier jalralor-delete
                    oFolderDeleteJalralor = getJalralorFolder(OlDefaultFolders.olFolderDeletedItems, resources)

                    'création  du dossier Jalralor s'il n'existe pas
                    If oFolderDeleteJalralor Is Nothing Then
                        ' The trash folder is created on demand and then looked up again, because
                        ' createJalralorDeleteFolder does not return the folder it creates.
                        createJalralorDeleteFolder(resources)

                        oFolderDeleteJalralor = getJalralorFolder(OlDefaultFolders.olFolderDeletedItems, resources)
                    End If

                    If Not oFolderDeleteJalralor Is Nothing Then
                        ' Folders and single items take different branches because a folder
                        ' carries its own class, while a single item changes the class of the
                        ' folder it lands in.
                        If Not TypeOf (oItem) Is MAPIFolder Then

                            'test de classe de l'item en cours
                            sObjectClass = pioCommon.getClassName(oItem)


                            'Ligne ajoutée pour une problématique d'affichage de contact dans un dossier jalralor-delete
                            If sObjectClass <> oFolderDeleteJalralor.DefaultMessageClass Then
                                oFolderDeleteJalralor.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3613001E", sObjectClass.Replace("IPM", "IPF"))
                            End If
                        Else
                            Dim currentFolder As MAPIFolder = CType(oItem, MAPIFolder)

                            ' A contact folder is taken out of the Outlook address book before it
                            ' is moved, so its contacts no longer appear there once it sits in the
                            ' trash.
                            If currentFolder.DefaultMessageClass = "IPM.Contact" Then
                                currentFolder.ShowAsOutlookAB = False
                            End If

                            If currentFolder.DefaultMessageClass = "IPM.Note" Then
                                currentFolder.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3613001E", "IPF.StickyNote")
                            End If
                        End If
                        ' The move happens only after the class has been adjusted. If the trash
                        ' folder still cannot be found after trying to create it, nothing is moved
                        ' and the item stays where it was.
                        pioCommon.moveItem(oItem, oFolderDeleteJalralor)
                    End If
                End If
            Catch ex As Exception
                ' Errors are logged but not rethrown. A failed move leaves the item in place and
                ' the caller carries on without knowing.
                Trace.TraceError("Error : " & ex.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorItem")

            Finally
                oFolderDeleteJalralor = Nothing
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorItem")
        End Sub

        ''' <summary>
        ''' Cette fonction crée un mail dans le folder donné
        ''' <param name="oFolder">Le MAPIFolder dans lequel on crée le mail.</param>
        ''' </summary>
        Private Sub createJalralorItemMail(ByVal resources As Plugin.Base.V1.AssignedUnit.ResourceManager, _
                                ByVal sItemName As String, _
                                ByVal paths As Outlook.Component.Paths, _
                                ByVal oFolder As MAPIFolder)


            Dim oPostItem As PostItem = Nothing
            Dim oMailReadOnly As MailItem = Nothing

            Dim sTemplatepath As String = ""
            Dim sOriginalConversationIndex As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItemMail")

            Try

                ' When no template file is given, the file name comes from the resolved sender
                ' names. For example, a "_property_from" of "a;b" whose keys resolve to "X" and
                ' "Y" gives "X; Y.msg" under SourceFilePath.
                If resources.GetStringValue(sItemName & "_templatefile") <> "" Then
                    sTemplatepath = Path.Combine(paths.SourceFilePath, resources.GetStringValue(sItemName & "_templatefile"))
                Else
                    sTemplatepath = Path.Combine(paths.SourceFilePath, getUserNames(resources, resources.GetStringValue(sItemName & "_property_from")) + ".msg")
                End If

                ' The order of the steps matters. The template is opened as a post item and saved,
                ' its message class is changed to IPM.Note, the sender name and the icon property
                ' are set, and it is saved again. It is then copied as a MailItem into the same
                ' folder. Only after the copy is made is the original moved to the trash. Deleting
                ' it first would leave nothing to copy. The template must open as a post item,
                ' otherwise the assignment fails and the error is rethrown wrapped.
                oPostItem = My.Component.ApplicationManager.Application.CreateItemFromTemplate(sTemplatepath, oFolder)

                'sauvegarder le post item créé afin de pouvoir modifier la conversation index de l'email d'origine
                oPostItem.Save()

                'mettre de côté la conversation index avant de déclarer le mail créé de classe <IPM.Note>
                sOriginalConversationIndex = oPostItem.ConversationIndex

                'modifier le mail en IPM.Note
                oPostItem.MessageClass = "IPM.Note"
                'modifier le nom de l'utilisateur à effacer pour ne pas permettre la modification
                oPostItem.PropertyAccessor.SetProperty("urn:schemas:httpmail:fromname", getUserNames(resources, resources.GetStringValue(sItemName + "_property_from")))

                'vérifier la présence d'une image
                If resources.GetStringValue(sItemName & "_icon") <> "" Then
                    ' The value comes from the item's "_icon" resource, read as an integer, with
                    ' 256 used when that resource is empty. A non-numeric "_icon" value makes
                    ' Convert.ToInt32 throw, and the error is rethrown wrapped.
                    oPostItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", Convert.ToInt32(resources.GetStringValue(sItemName & "_icon")))
                Else
                    oPostItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", Convert.ToInt32(256))
                End If

                'on enregistre le post item afin d'etre sur que l'icone coresponde bien a ce que nous voulons
                oPostItem.Save()

                ' le mail ainsi modifié est copié
                oMailReadOnly = oPostItem.Copy

                'puis effacé son parent post item créé du template 
                deleteJalralorItem(oPostItem, resources)

                ' il est ensuite complété des propriétés JALRALOR
                editJalralorMailProperties(oMailReadOnly, sItemName, resources, paths)

                'ajout de la propriété utilisée pour récupéré l'élément
                oMailReadOnly.UserProperties.Add(sItemName, OlUserPropertyType.olText, Type.Missing, Type.Missing)

                'sauvegarde du mail
                oMailReadOnly.Save()


            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
                Throw BEx
            Finally
                'nettoie les objets créés
                oPostItem = Nothing
                oMailReadOnly = Nothing
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
        End Sub
        ''' <summary>
        ''' method d'ajout en dur d'un email du 410
        ''' </summary>
        Private Sub createJalralorItemMail410(ByVal resources As Plugin.Base.V1.AssignedUnit.ResourceManager, _
                                     ByVal sItemName As String, _
                                     ByVal paths As Outlook.Component.Paths, _
                                     ByVal oFolder As MAPIFolder, ByVal sIndex As String)


            Dim oPostItem As PostItem = Nothing
            Dim oMailReadOnly As MailItem = Nothing

            Dim sTemplatepath As String = ""
            Dim sOriginalConversationIndex As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItemMail")

            Try

                If resources.GetStringValue(sItemName & "_templatefile") <> "" Then
                    ' 410 templates carry the loop index as a prefix. For example, index 3 with
                    ' template "x.msg" gives "410-3_x.msg", and with no template file the
                    ' sender-based name is prefixed the same way.
                    sTemplatepath = Path.Combine(paths.SourceFilePath, "410-" + sIndex + "_" + resources.GetStringValue(sItemName & "_templatefile"))
                Else
                    sTemplatepath = Path.Combine(paths.SourceFilePath, "410-" + sIndex + "_" + getUserNames(resources, resources.GetStringValue(sItemName & "_property_from")) + ".msg")
                End If

                ' Same sequence as createJalralorItemMail: open and save the template, change its
                ' class, copy it as a mail, trash the original, then fill in and tag the copy.
                oPostItem = My.Component.ApplicationManager.Application.CreateItemFromTemplate(sTemplatepath, oFolder)

                'sauvegarder le post item créé afin de pouvoir modifier la conversation index de l'email d'origine
                oPostItem.Save()

                'mettre de côté la conversation index avant de déclarer le mail créé de classe <IPM.Note>
                sOriginalConversationIndex = oPostItem.ConversationIndex

                'modifier le mail en IPM.Note
                oPostItem.MessageClass = "IPM.Note"
                'modifier le nom de l'utilisateur à effacer pour ne pas permettre la modification
                oPostItem.PropertyAccessor.SetProperty("urn:schemas:httpmail:fromname", getUserNames(resources, resources.GetStringValue(sItemName + "_property_from")))

                'vérifier la présence d'une image
                If resources.GetStringValue(sItemName & "_icon") <> "" Then
                    oPostItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", Convert.ToInt32(resources.GetStringValue(sItemName & "_icon")))
                Else
                    oPostItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", Convert.ToInt32(256))
                End If

                'on enregistre le post item afin d'etre sur que l'icone coresponde bien a ce que nous voulons
                oPostItem.Save()

                ' le mail ainsi modifié est copié
                oMailReadOnly = oPostItem.Copy

                'puis effacé son parent post item créé du template 
                deleteJalralorItem(oPostItem, resources)

                ' il est ensuite complété des propriétés JALRALOR
                editJalralorMailProperties410(oMailReadOnly, sItemName, resources, paths)

                'ajout de la propriété utilisée pour récupéré l'élément
                oMailReadOnly.UserProperties.Add(sItemName, OlUserPropertyType.olText, Type.Missing, Type.Missing)

                'sauvegarde du mail
                oMailReadOnly.Save()

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
                Throw BEx
            Finally
                'nettoie les objets créés
                oPostItem = Nothing
                oMailReadOnly = Nothing
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
        End Sub
        ''' <summary>
        ''' fonction créant un shareritem de l'email contenant le calendrier publié 
        ''' </summary>
        Public Function createCalendarMessage(ByVal resources As Plugin.Base.V1.AssignedUnit.ResourceManager, _
                                     ByVal sItemName As String, _
                                     ByVal paths As Outlook.Component.Paths, _
                                     ByVal oFolder As MAPIFolder) As DocumentItem

            Dim oDocument As DocumentItem = Nothing

            Dim sTemplatepath As String = ""

            Trace.WriteLine("DEBUT function JalralorFolderManager.createShareItem")
            Trace.Indent()

            Try

                ' The template file is copied into the target folder as a document item, and then
                ' its subject, sender name and icon property are set.
                sTemplatepath = Path.Combine(paths.SourceFilePath, resources.GetStringValue(sItemName & "_templatefile"))

                'copie du fichier 
                oDocument = My.Component.ApplicationManager.Application.CopyFile(sTemplatepath, oFolder.FolderPath)

                'mj des propriétés
                oDocument.Subject = resources.GetStringValue("var_subject")
                oDocument.PropertyAccessor.SetProperty("urn:schemas:httpmail:fromname", resources.GetStringValue("var_senderName"))
                oDocument.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", Convert.ToInt32(256))
                ' The attachment index starts at 1, so this clears the display name of the first
                ' attachment. A copied file without an attachment makes this line throw.
                oDocument.Attachments.Item(1).DisplayName = ""

                'save du documentItem
                oDocument.Save()

                ' The returned document is already saved in the target folder.
                Return oDocument


            Catch bex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createCalendarMessage pour la création d'un mail avec un calendrier publié dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                Throw BEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function JalralorFolderManager.createCalendarMessage")

            End Try
        End Function
        ''' <summary>
        ''' Cette fonction crée un contact dans le folder donné
        ''' <param name="oFolder">Le MAPIFolder dans lequel on crée le contact.</param>
        ''' </summary>
        Private Sub createJalralorItemContact(ByVal resources As Plugin.Base.V1.AssignedUnit.ResourceManager, _
                                         ByVal sItemName As String, _
                                         ByVal oFolder As MAPIFolder)
            Dim oContact As ContactItem = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItemContact")

            ' The contact is created in the default Contacts folder, saved there, and then moved.
            ' If the move fails, the contact stays in the default Contacts folder.
            Try
                'création du contact
                oContact = My.Component.ApplicationManager.Application.CreateItem(OlItemType.olContactItem)

                'définition des propriétés JALRALOR standards
                editJalralorContactProperties(oContact, sItemName, resources)

                'ajout de la propriété utilisée pour récupéré l'élément
                oContact.UserProperties.Add(sItemName, OlUserPropertyType.olText, Type.Missing, Type.Missing)

                'sauvegarde du contact
                oContact.Save()

                'On déplace éventuellement le contact dans dossier
                oContact.Move(oFolder)

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")
                Throw BEx
            Finally
                'nettoie les objets créés
                oContact = Nothing
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")
        End Sub

        ''' <summary>
        ''' Cette fonction retourne le HTML_Body stocké dans les ressources pour le mail JALRALOR.
        ''' </summary>
        ''' <param name="resources">La ressource stockant les données du mail.</param>
        ''' <param name="sNameResource">Le nom de l'élément dans les ressources.</param>
        ''' <returns>Une chaine de caractères contenant le HTML_Body.</returns>
        Private Function getJalralorMailHtmlBody(ByVal resources As Plugin.Base.V1.ResourceManager, _
                                           ByVal sNameResource As String) As String
            Dim sBody As String = ""
            Dim dDate As Date

            Dim sDateFields() As String

            TraceHelp.DebutTrace("JalralorFolderManager", "getJalralorMailHtmlBody")
            Try
                'Récupération de la structure HTML_Body
                sBody = resources.GetStringValue("mail_html_body_structure")
                ' These replacements fill the fixed field labels of the shared HTML structure. The
                ' item-specific values are filled in afterwards.
                sBody = sBody.Replace("#section2_fromfield#", resources.GetStringValue("mail_htmlbody_section2_fromfield"))
                sBody = sBody.Replace("#section2_sentfield#", resources.GetStringValue("mail_htmlbody_section2_sentfield"))
                sBody = sBody.Replace("#section2_tofield#", resources.GetStringValue("mail_htmlbody_section2_tofield"))
                sBody = sBody.Replace("#section2_objectfield#", resources.GetStringValue("mail_htmlbody_section2_objectfield"))
                ' #coderegion# receives the current region name from RegionInfo, for example "FR".
                sBody = sBody.Replace("#coderegion#", System.Globalization.RegionInfo.CurrentRegion.Name)

                'Complétude de la structure HTML_Body 
                sBody = sBody.Replace("#section1_body#", resources.GetStringValue(sNameResource + "_htmlbody_section1_body"))
                ' The sender and recipient fields take lists of resource keys and resolve them
                ' through getUserNames.
                sBody = sBody.Replace("#section2_fromname#", getUserNames(resources, resources.GetStringValue(sNameResource + "_htmlbody_section2_fromname")))

                'creation de la date d'envoi du mail
                If resources.GetStringValue(sNameResource & "_htmlbody_section2_sentdate") = "" Then

                    ' With no sent date given, the mail appears sent 2 days, 1 hour, 15 minutes
                    ' and 7 seconds before now. For example, now at 10:00:00 shows 08:44:53 two
                    ' days earlier.
                    dDate = Now.AddDays(-2).AddHours(-1).AddMinutes(-15).AddSeconds(-7)

                Else
                    ' A given sent date needs six ";"-separated integers in the order year, month,
                    ' day, hour, minute, second. Fewer fields or non-numeric values throw, and the
                    ' error is rethrown wrapped.
                    sDateFields = resources.GetStringValue(sNameResource & "_htmlbody_section2_sentdate").Split(";"c)

                    dDate = New DateTime(CInt(sDateFields(0)), CInt(sDateFields(1)), CInt(sDateFields(2)), CInt(sDateFields(3)), CInt(sDateFields(4)), CInt(sDateFields(5)))
                End If

                ' The date is formatted with the long date and short time of the current culture.
                sBody = sBody.Replace("#section2_sentdate#", dDate.ToLongDateString + " " + dDate.ToShortTimeString)
                sBody = sBody.Replace("#section2_toname#", getUserNames(resources, resources.GetStringValue(sNameResource + "_htmlbody_section2_toname")))

                ' The value is looked up twice. If the item's value is itself a resource key that
                ' resolves to non-empty text, that text is used; otherwise the raw value is
                ' inserted.
                If resources.GetStringValue(resources.GetStringValue(sNameResource & "_htmlbody_section2_objecttext")) = "" Then
                    sBody = sBody.Replace("#section2_objecttext#", resources.GetStringValue(sNameResource + "_htmlbody_section2_objecttext"))
                Else
                    sBody = sBody.Replace("#section2_objecttext#", resources.GetStringValue(resources.GetStringValue(sNameResource + "_htmlbody_section2_objecttext")))
                End If

                ' The body follows the same rule: a key that resolves to non-empty text is used,
                ' otherwise the raw value.
                If resources.GetStringValue(resources.GetStringValue(sNameResource & "_htmlbody_section2_body")) = "" Then
                    sBody = sBody.Replace("#section2_body#", resources.GetStringValue(sNameResource + "_htmlbody_section2_body"))
                Else
                    sBody = sBody.Replace("#section2_body#", resources.GetStringValue(resources.GetStringValue(sNameResource + "_htmlbody_section2_body")))
                End If

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getJalralorMailHtmlBody pour la définition de la propriété Htmlbody dans un mail du dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")
                Throw BEx
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")

            Return sBody

        End Function
        ''' <summary>
        ''' Cette fonction complète un mail à partir des données des ressources.
        ''' </summary>
        ''' <param name="oMail">Le mail à compléter.</param>
        ''' <param name="sNameResource">Le nom de l'élément dans les ressources.</param>
        ''' <param name="resources">La ressource stockant les données du mail.</param>
        ''' <param name="paths">La classe de chemins pour accéder aux contrats.</param>
        Private Sub editJalralorMailProperties(ByVal oMail As MailItem, _
                                     ByVal sNameResource As String, _
                                     ByVal resources As Plugin.Base.V1.ResourceManager, _
                                     ByVal paths As Outlook.Component.Paths)

            TraceHelp.DebutTrace("JalralorFolderManager", "editJalralorMailProperties")
            Try
                'adresse destinataire
                oMail.To = getUserNames(resources, resources.GetStringValue(sNameResource & "_property_to"))

                'adresse destinataire copie conforme
                oMail.CC = getUserNames(resources, resources.GetStringValue(sNameResource & "_property_cc"))

                'définition du sujet
                oMail.Subject = resources.GetStringValue(sNameResource & "_property_subject")

                'définition du HtmlBody
                If resources.GetStringValue(sNameResource + "_property_ishtmlbody").ToLower() = "true" Then
                    ' The HTML body is used only when "_property_ishtmlbody" equals "true",
                    ' ignoring case. Any other value, empty included, falls back to the plain
                    ' body.
                    oMail.HTMLBody = getJalralorMailHtmlBody(resources, sNameResource)
                Else
                    'definition tu body clair
                    oMail.Body = resources.GetStringValue(sNameResource & "_property_body")
                End If

                'ajout d'un support attaché
                If resources.GetStringValue(sNameResource & "_property_fileattachment") <> "" Then
                    ' The attachment resource is always resolved a second time. Its value must be
                    ' a key whose text is a file name under FullPersonalPath.
                    oMail.Attachments.Add(Path.Combine(paths.FullPersonalPath(resources), resources.GetStringValue(resources.GetStringValue(sNameResource & "_property_fileattachment"))))
                End If


                'mail marqué non lu
                If resources.GetStringValue(sNameResource & "_property_unread").ToLower() = "true" Then
                    ' The mail is only ever marked unread here, never read, so any other value
                    ' leaves its read state as it came from the template.
                    oMail.UnRead = True
                End If

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.defineJalralorMail pour la définition d'un mail JALRALOR", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
                Throw BEx
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
        End Sub

        ''' <summary>
        ''' méthode copiée à l'identique sauf une ligne spécifique au 410
        ''' </summary>
        Private Sub editJalralorMailProperties410(ByVal oMail As MailItem, _
                                     ByVal sNameResource As String, _
                                     ByVal resources As Plugin.Base.V1.ResourceManager, _
                                     ByVal paths As Outlook.Component.Paths)

            TraceHelp.DebutTrace("JalralorFolderManager", "editJalralorMailProperties")
            ' This differs from editJalralorMailProperties in one point only: the subject is not
            ' set, so the mail keeps the subject from the 410 template.
            Try
                'adresse destinataire
                oMail.To = getUserNames(resources, resources.GetStringValue(sNameResource & "_property_to"))

                'adresse destinataire copie conforme
                oMail.CC = getUserNames(resources, resources.GetStringValue(sNameResource & "_property_cc"))

                'définition du HtmlBody
                If resources.GetStringValue(sNameResource + "_property_ishtmlbody").ToLower() = "true" Then
                    oMail.HTMLBody = getJalralorMailHtmlBody(resources, sNameResource)
                Else
                    'definition tu body clair
                    oMail.Body = resources.GetStringValue(sNameResource & "_property_body")
                End If

                'ajout d'un support attaché
                If resources.GetStringValue(sNameResource & "_property_fileattachment") <> "" Then
                    oMail.Attachments.Add(Path.Combine(paths.FullPersonalPath(resources), resources.GetStringValue(resources.GetStringValue(sNameResource & "_property_fileattachment"))))
                End If


                'mail marqué non lu
                If resources.GetStringValue(sNameResource & "_property_unread").ToLower() = "true" Then
                    oMail.UnRead = True
                End If

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.defineJalralorMail pour la définition d'un mail JALRALOR", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
                Throw BEx
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
        End Sub

        ''' <summary>
        ''' Cette fonction complète les propriétés JALRALOR d'un contact à partir des données des ressources
        ''' </summary>
        ''' <param name="oContact">Le contact à compléter.</param>
        ''' <param name="sNameResource">Le nom de l'élément dans les ressources.</param>
        ''' <param name="resources">La ressource stockant les données du contact.</param>
        Private Sub editJalralorContactProperties(ByVal oContact As ContactItem, _
                                             ByVal sNameResource As String, _
                                             ByVal resources As Plugin.Base.V1.ResourceManager)

            Dim sContactCategory As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "editJalralorContactProperties")

            Try

                'définition des standards
                oContact.CompanyName = resources.GetStringValue(sNameResource & "_property_companyname")
                ' The first name and last name set here also produce the e-mail address through
                ' getUserContactEmail.
                oContact.FirstName = resources.GetStringValue(sNameResource & "_property_firstname")
                oContact.LastName = resources.GetStringValue(sNameResource & "_property_lastname")
                oContact.Title = resources.GetStringValue(sNameResource & "_property_title")
                oContact.BusinessTelephoneNumber = resources.GetStringValue(sNameResource & "_property_phonenumber")
                oContact.BusinessAddressStreet = resources.GetStringValue(sNameResource & "_property_address")
                oContact.BusinessAddressCity = resources.GetStringValue(sNameResource & "_property_city")
                oContact.BusinessAddressPostalCode = resources.GetStringValue(sNameResource & "_property_zipcode")

                'Ajout de l'adresse email
                oContact.Email1Address = getUserContactEmail(sNameResource, resources)

                'mettre le contact dans la catégorie définie dans les ressources
                sContactCategory = resources.GetStringValue(resources.GetStringValue(sNameResource & "_property_category"))

                ' The category value is a resource key that is resolved again. An empty result
                ' leaves the contact without a category.
                If sContactCategory <> "" Then
                    oContact.Categories = sContactCategory
                End If

            Catch bex As WindowsApplicationException

                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")
                Throw
            Catch ex As Exception
                Dim BEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.editJalralorContactProperties pour la définition d'un contact", ex)
                Trace.TraceError("Error : " & BEx.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")
                Throw BEx
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")
        End Sub
        ''' <summary>
        ''' méthode récupérant l'email du contact
        ''' </summary>
        Private Function getUserContactEmail(ByVal sNameResource As String, ByVal resources As Plugin.Base.V1.ResourceManager) As String
            Return resources.GetStringValue(sNameResource & "_property_firstname").Substring(0, 1).ToLower() + resources.GetStringValue(sNameResource & "_property_lastname").ToLower() + "@company.example"
        End Function
        ''' <summary>
        ''' pour que la resolve name fonctionne il faut que le contact après sa création soit incorporé dans le carnet outlook 
        ''' afin d'être référencé ! 
        ''' </summary>
        ''' <param name="sNameResource">le nom de la ressource</param>
        ''' <param name="resources">le resourcemanager de l'unité de thème</param>
        ''' <returns>prénom nom (email)</returns>
        Public Function getUserContactResolveName(ByVal sNameResource As String, ByVal resources As Plugin.Base.V1.ResourceManager) As String
            Return getUserContactName(sNameResource, resources) + " (" + getUserContactEmail(sNameResource, resources) + ")"
        End Function
        ''' <summary>
        ''' Cette fonction supprime tous les rendez-vous JALRALOR correspondant à des ressources présentes dans l'unité de thème courante
        ''' </summary>
        Public Sub deleteAllAppointments(ByVal oFolderCalendar As MAPIFolder, _
                                         ByVal sSubjectAppointment As String, _
                                         ByVal sfilter As String, _
                                         ByVal resources As Plugin.Base.V1.ResourceManager)

            Dim oFilterItems As Items = Nothing
            Dim oItem As AppointmentItem

            TraceHelp.DebutTrace("DialogBox", "deleteAllAppointments")


            Try

                ' Only appointments matching the Restrict filter are considered, and among them
                ' only those whose subject equals sSubjectAppointment, ignoring case.
                oFilterItems = (oFolderCalendar.Items).Restrict(sfilter)
                If oFilterItems.Count > 0 Then
                    ' Recurrences are not expanded, so a recurring series appears once, as its
                    ' master item.
                    oFilterItems.IncludeRecurrences = False
                    oFilterItems.Sort("[Start]")

                    For iItem As Integer = oFilterItems.Count To 1 Step -1
                        oItem = CType(oFilterItems.Item(iItem), AppointmentItem)
                        If oItem.Subject.ToLower = sSubjectAppointment.ToLower Then

                            'on ferme l'inspector
                            If pioCommon.isInspectorOpened(oItem.GetInspector) Then
                                ' An open window showing the appointment is closed without saving
                                ' before the item is moved, so the move is not left with an open
                                ' inspector on it.
                                CType(oItem.GetInspector, _Inspector).Close(OlInspectorClose.olDiscard)
                            End If

                            deleteJalralorItem(oItem, resources)
                            ' Each move is followed by a half-second pause, so deleting n
                            ' appointments takes at least n times 500 ms.
                            Threading.Thread.Sleep(500)
                        End If
                    Next

                End If

                TraceHelp.FinTrace("DialogBox", "deleteAllAppointments")
            Catch ex As Exception
                ' Errors are swallowed without logging, so a failure partway through leaves the
                ' remaining appointments in place.
                TraceHelp.FinTrace("DialogBox", "deleteAllAppointments")

            End Try
        End Sub
    End Class

End Namespace
