' Gathers the helpers an Outlook add-in uses to drive the Outlook object model and the user's
' registry. They restore and show explorer windows and folders, find items, views and open
' inspectors, and move, close or delete items through late-bound calls. Most methods wrap their
' work in TraceHelp start and end calls. Some turn unexpected errors into
' WindowsApplicationException and rethrow an existing one unchanged, while others swallow errors
' and return Nothing, False or an empty string. restoreDefaultFolder chains getFolderFromId,
' getCurrentDefaultFolderType and getView to bring back a saved explorer state, and the MRU
' methods expect getMruRegKey to supply a writable key that restoreMruValues then closes.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Repository
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component

Namespace Tools
   ''' <summary>
   ''' Holds two shared helper objects used by every instance and a per-instance list of default
   ''' folder types. The constructor fills that list, so getCurrentDefaultFolderType only works on
   ''' an instance built through New.
   ''' </summary>
   Friend Class Common


      ''' <summary>
      ''' Shared by all instances; isInspectorOpened uses it to get a window handle from an
      ''' inspector caption.
      ''' </summary>
      Private Shared pioDialogBox As New DialogBox
      ''' <summary>
      ''' Shared by all instances; getObjectTaggedFromInspector asks it whether an inspector carries
      ''' a given tag.
      ''' </summary>
      Private Shared pioJalralorManager As New JalralorFolderManager
      ''' <summary>
      ''' Candidate folder types for getCurrentDefaultFolderType, tested in array order so that the
      ''' first match wins.
      ''' </summary>
      Public defaultFolderType() As OlDefaultFolders
      ''' <summary>
      ''' Enumération des types de clef MRU
      ''' </summary>
      Enum eMruType
         ''' <summary>
         ''' These values are never used as numbers. getNameMruKey turns each into hexadecimal text,
         ''' which is the registry value name that restoreMruValues writes and deleteMruValues
         ''' removes.
         ''' </summary>
         businessCardMRU = 270468139
         contactMRU = 270468166
         fileOpenMRU = 270467984
         insertMRU = 270467932
         moveFolderMRU = 270467870
         newMailMRU = 270467934
         searchMRU = 270468165
      End Enum
      ''' <summary>
      ''' readingPane casts the 1-based position of the matching sub-control straight to this enum,
      ''' so these values must follow the order of those sub-controls.
      ''' </summary>
      Enum enuStateReadingPane
         Right = 1
         Bottom = 2
         Inactive = 3
      End Enum

      Public Sub New()

         ' The order here decides precedence in getCurrentDefaultFolderType when one default
         ' folder's path is contained in another folder's path.
         defaultFolderType = New OlDefaultFolders() {OlDefaultFolders.olFolderContacts, OlDefaultFolders.olFolderDeletedItems,
                                             OlDefaultFolders.olFolderInbox, OlDefaultFolders.olFolderNotes, OlDefaultFolders.olFolderTasks,
                                             OlDefaultFolders.olFolderCalendar, OlDefaultFolders.olFolderSentMail}


      End Sub


      ''' <summary>
      ''' Finds the reading-pane popup by control ID in the active explorer's command bars and
      ''' reports which of its first three sub-controls shows one of two accessibility states. If
      ''' the popup is missing or none match, the function ends without a Return and yields 0, which
      ''' matches no enum member.
      ''' </summary>
      Public Function readingPane() As Common.enuStateReadingPane

         TraceHelp.DebutTrace("Common", "readingPane")

         Dim coCbCtrlReadingPane As CommandBarPopup = Nothing

         Try
            Dim i As Integer
            ' FindControl called with only the ID argument returns Nothing when no such control
            ' exists, and the next test handles that case.
            coCbCtrlReadingPane = ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 31134)

            If Not coCbCtrlReadingPane Is Nothing Then

               For i = 1 To 3
                  ' Command bar collections are 1-based, so i runs from 1 to 3. accState is
                  ' converted to Int32 before it is compared with the two accepted state values.
                  If Convert.ToInt32(coCbCtrlReadingPane.Controls(i).accState()) = 1048592 Or Convert.ToInt32(coCbCtrlReadingPane.Controls(i).accState()) = 32784 Then
                     Return CType(i, Common.enuStateReadingPane)
                  End If
               Next i

            End If

         Catch oEX2 As WindowsApplicationException

            ' An exception that is already of the add-in's type is rethrown as is, so it is not
            ' wrapped a second time.
            TraceHelp.FinTrace("Common", "readingPane")
            Throw

         Catch oEX As Exception

            ' Any other failure gets a method-specific message, keeps the original as its inner
            ' exception, is logged and is thrown.
            Dim oEX3 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.readingPane pour la vérification de l'option d'affichage du volet de lecture", oEX)
            Trace.TraceError("Error : " & oEX3.ToString)

            TraceHelp.FinTrace("Common", "readingPane")
            Throw oEX3

         Finally
            ' Runs on every exit, including the early Return from inside the loop.
            coCbCtrlReadingPane = Nothing
         End Try

         TraceHelp.FinTrace("Common", "readingPane")
      End Function

      ''' <summary>
      ''' Maps a folder to the default folder type whose path it sits under. Both paths are
      ''' lowercased and compared with Contains, so a path ending in Inbox\Projects resolves to
      ''' olFolderInbox. When nothing matches, the function ends without a Return and yields 0.
      ''' </summary>
      Public Function getCurrentDefaultFolderType(ByVal ofolder As MAPIFolder) As OlDefaultFolders

         TraceHelp.DebutTrace("Common", "getCurrentDefaultFolderType")

         Try
            For Each oDefaultFolderRef As OlDefaultFolders In defaultFolderType
               ' The default folder's path is fetched again on every iteration. A default folder
               ' matches itself as well as any folder below it.
               If ofolder.FolderPath.ToLower.Contains(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(oDefaultFolderRef).FolderPath.ToLower) Then
                  Return oDefaultFolderRef
               End If

            Next

         Catch oEX2 As WindowsApplicationException

            TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
            Throw
         Catch oEX As Exception

            Dim oEX3 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getCurrentDefaultFolderType pour la récupération du type du dossier actif", oEX)
            Trace.TraceError("Error : " & oEX3.ToString)
            TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")
            Throw oEX3

         End Try

         TraceHelp.FinTrace("Common", "getCurrentDefaultFolderType")

      End Function

      ''' <summary>
      ''' Retourne un item au départ de son entryId
      ''' </summary>
      ''' <param name="sEntryId">EntryId de l'item</param>
      ''' <param name="sStoreId">StoreId de l'item</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Function getItemFromId(ByVal sEntryId As String, ByVal sStoreId As String) As Object

         ' Any failure, such as an unknown entry ID, returns Nothing instead of throwing, so
         ' callers must test the result.
         Dim oItem As Object = Nothing

         TraceHelp.DebutTrace("Common", "getItemFromId")

         Try
            oItem = ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(sEntryId, sStoreId)
         Catch oEX As Exception

            TraceHelp.FinTrace("Common", "getItemFromId")
            Return Nothing

         End Try

         TraceHelp.FinTrace("Common", "getItemFromId")

         Return oItem

      End Function

      ''' <summary>
      ''' Restaure les dossier par défaut de l'utilisateur en fonction de la dernière fermeture d'Outlook.
      ''' </summary>
      ''' <param name="userParameters">Classe contenant les paramètres utilisateurs.</param>
      Public Sub restoreDefaultFolder(ByVal userParameters As UserParameters)
         Dim oFolder As MAPIFolder = Nothing
         Dim oExplorer As Explorer = Nothing
         Dim oView As View = Nothing
         Dim oFolderInDeletedItems As MAPIFolder = Nothing
         Dim oCalendarView As CalendarView = Nothing

         TraceHelp.DebutTrace("Common", "restoreDefaultFolder")

         Try
            ' getFolderFromId returns Nothing on failure, which sends control to the fallback
            ' branch below.
            oFolder = Me.getFolderFromId(userParameters.activeFolderEntryId, userParameters.activeFolderStoreId)

            If oFolder IsNot Nothing Then

               ' With no explorer open, a new one is created directly on the saved folder.
               ' Otherwise the active explorer is reused and switched to that folder.
               If ApplicationManager.Application.Explorers.Count = 0 Then
                  oExplorer = ApplicationManager.Application.Explorers.Add(oFolder, OlFolderDisplayMode.olFolderDisplayNormal)
               Else
                  oExplorer = ApplicationManager.Application.ActiveExplorer()
                  oExplorer.CurrentFolder = oFolder
               End If

            Else
               If ApplicationManager.Application.Explorers.Count = 0 Then
                  ' When the saved folder cannot be found and no explorer exists, a new explorer
                  ' is opened on the default Inbox.
                  oFolderInDeletedItems = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
                  oExplorer = ApplicationManager.Application.Explorers.Add(oFolderInDeletedItems, OlFolderDisplayMode.olFolderDisplayNormal)
               Else
                  ' When an explorer is already open and no saved folder was found, the active
                  ' explorer keeps the folder it already shows.
                  oExplorer = ApplicationManager.Application.ActiveExplorer()
               End If
            End If

            oExplorer.Display()
            oExplorer.Activate()

            ' When the saved explorer count is zero, the saved window state is ignored and the
            ' window is maximized.
            If userParameters.countExplorers <> 0 Then
               oExplorer.WindowState = userParameters.explorerWindowState
            Else
               oExplorer.WindowState = OlWindowState.olMaximized
            End If

            If Not oExplorer.CurrentFolder Is Nothing Then
               ' Switches to the saved default folder only when a non-zero type was saved and the
               ' current folder does not already resolve to it. A restored subfolder under the
               ' right default folder is therefore kept.
               If Not userParameters.currentDefaultFolderType = Me.getCurrentDefaultFolderType(oExplorer.CurrentFolder) AndAlso
                  Not userParameters.currentDefaultFolderType = 0 Then
                  oExplorer.CurrentFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(userParameters.currentDefaultFolderType)
               End If

               ' The saved view is looked up by name in the current folder. getView returns
               ' Nothing when the lookup fails, and the folder then keeps its current view.
               oView = Me.getView(oExplorer.CurrentFolder, userParameters.currentViewName)

               If Not oView Is Nothing Then
                  oView.Apply()
               End If

               'Restauration des paramètre de la vue du calendrier si l'explorateur actif est afficher dans ce dossier
               If Not userParameters.currentViewCalendarDate Is Nothing AndAlso TypeOf (ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView) Is CalendarView Then
                  ' Runs only when a calendar date was saved and the current view is a calendar
                  ' view. The view is read from ActiveExplorer rather than from oExplorer.
                  oCalendarView = CType(ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, CalendarView)
                  oCalendarView.GoToDate(CDate(userParameters.currentViewCalendarDate))
                  ' A saved mode of -1 means no mode is restored. Otherwise the mode is set and
                  ' the view is applied again.
                  If Not userParameters.currentViewCalendarMode = -1 Then
                     oCalendarView.CalendarViewMode = userParameters.currentViewCalendarMode
                     oCalendarView.Apply()
                  End If
               End If

            End If

         Catch oEx As Exception
            ' Errors are logged and swallowed, so a failed restore leaves Outlook as it is and
            ' never reaches the caller.
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace("Common", "restoreDefaultFolder")

         Finally
            oFolderInDeletedItems = Nothing
            oFolder = Nothing
            oExplorer = Nothing
            oView = Nothing
         End Try

         TraceHelp.FinTrace("Common", "restoreDefaultFolder")
      End Sub

      ''' <summary>
      ''' Affiche l'explorateur Outlook au départ d'un point particulier
      ''' </summary>
      ''' <param name="olTypefolder">Type du point de départ</param>
      ''' <remarks></remarks>
      Public Sub displayExplorer(ByVal olTypefolder As OlDefaultFolders, ByVal estate As OlWindowState, ByVal resources As Base.V1.ResourceManager)

         Dim oExplorer As Explorer = Nothing
         Dim oFolder As MAPIFolder = Nothing
         TraceHelp.DebutTrace("Common", "displayExplorer")

         Try
            ' Resolves the requested type in the default store. A new explorer is created on it
            ' when none exists; otherwise the active explorer moves to it with SelectFolder.
            oFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(olTypefolder)

            If ApplicationManager.Application.Explorers.Count = 0 Then
               oExplorer = ApplicationManager.Application.Explorers.Add(oFolder, OlFolderDisplayMode.olFolderDisplayNormal)
            Else
               oExplorer = ApplicationManager.Application.ActiveExplorer()
               oExplorer.SelectFolder(oFolder)
            End If

            oExplorer.Display()
            oExplorer.Activate()

         Catch oEx2 As WindowsApplicationException

            TraceHelp.FinTrace("Common", "displayExplorer")
            Throw

         Catch oEx As Exception

            ' Unexpected errors are wrapped with a message naming this method, logged and
            ' rethrown.
            Dim oEx3 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.displayExplorer pour afficher l'explorateur au départ du point", oEx)
            Trace.TraceError("Error : " & oEx3.ToString)
            TraceHelp.FinTrace("Common", "displayExplorer")
            Throw oEx3

         Finally
            oFolder = Nothing
            oExplorer = Nothing
         End Try

         TraceHelp.FinTrace("Common", "displayExplorer")
      End Sub
      ''' <summary>
      ''' Permet d'afficher un dossier dans l'explorateur actif
      ''' </summary>
      ''' <param name="ofolder">Classe dossier contenant le dossier à afficher</param>
      ''' <remarks></remarks>
      Public Sub displayFolder(ByVal ofolder As MAPIFolder)
         TraceHelp.DebutTrace("Common", "displayFolder")

         Try
            ' Nothing happens when no explorer is open; the folder is only selected in an existing
            ' active explorer.
            If ApplicationManager.Application.Explorers.Count > 0 Then
               ApplicationManager.Application.ActiveExplorer().SelectFolder(ofolder)
            End If

         Catch oEx2 As WindowsApplicationException

            TraceHelp.FinTrace("Common", "displayFolder")
            Throw

         Catch oEx As Exception

            Dim oEx3 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.displayFolder pour l'affichage d'un dossier dans l'explorateur actif", oEx)
            Trace.TraceError("Error : " & oEx3.ToString)
            TraceHelp.FinTrace("Common", "displayFolder")
            Throw oEx3
         End Try

         TraceHelp.FinTrace("Common", "displayFolder")

      End Sub

      ''' <summary>
      ''' Cette methode retourne le premier objet taggé par l'item passé en parametre
      ''' </summary>
      ''' <param name="sTagName">Tag recherché</param>
      ''' <returns></returns>
      Public Function getObjectTaggedFromInspector(ByVal sTagName As String, ByVal eType As OlItemType) As Object

         Dim coItem As Object = Nothing
         Dim oInspector As Inspector = Nothing

         TraceHelp.DebutTrace("Common", "getObjectTaggedFromInspector")
         Try
            ' A new item of the requested type is created only to read its message class. It is
            ' never saved or displayed, and its reference is dropped in Finally.
            coItem = ApplicationManager.Application.CreateItem(eType)

            ' Returns the current item of the first open inspector whose message class contains
            ' the new item's class and that is tagged with sTagName. Because the test is Contains,
            ' a reference class of IPM.Note also matches an inspector holding IPM.Note.Custom.
            For Each oInspector In ApplicationManager.Application.Inspectors

               If getClassName(oInspector.CurrentItem).Contains(getClassName(coItem)) AndAlso pioJalralorManager.isInspectorTagged(oInspector, sTagName) Then
                  Return oInspector.CurrentItem
               End If
            Next

         Catch oEX2 As WindowsApplicationException

            TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
            Throw
         Catch oEX As Exception

            Dim oEX3 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getObjectTagFromInspector pour l'obtention d'un objet à partir de sa fenêtre ouverte", oEX)
            Trace.TraceError("Error : " & oEX3.ToString)
            TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
            Throw oEX3

         Finally

            oInspector = Nothing
            coItem = Nothing

         End Try

         TraceHelp.FinTrace("Common", "getObjectTaggedFromInspector")
         ' Reached when no inspector matches, or when no inspector is open.
         Return Nothing

      End Function

      ''' <summary>
      ''' Retourne une vue en fonction de son nom dans un dossier donné
      ''' </summary>
      ''' <param name="oFolder">Dossier où se trouve la vue</param>
      ''' <param name="sNameview">Nom de la vue</param>
      ''' <returns>Objet View</returns>
      ''' <remarks></remarks>
      Public Function getView(ByVal oFolder As MAPIFolder, ByVal sNameview As String) As View

         Dim View As Object = Nothing

         TraceHelp.DebutTrace("Common", "getView")

         Try
            ' Views is read by reflection with the view name as its index argument, which returns
            ' the named view. Any exception raised by this lookup returns Nothing.
            View = oFolder.GetType.InvokeMember("Views", System.Reflection.BindingFlags.GetProperty, Nothing, oFolder, New Object() {sNameview})

         Catch oEx As Exception
            TraceHelp.FinTrace("Common", "getView")
            Return Nothing
         End Try
         TraceHelp.FinTrace("Common", "getView")
         Return View

      End Function

      ''' <summary>
      ''' Retourne la collection de UserPropertie porter par l'objet
      ''' </summary>
      ''' <param name="oObject">Objet dont on veut récupérer la collection de userPropertie</param>
      ''' <returns>Objet de type USerPropeties</returns>
      ''' <remarks></remarks>

      Public Function getUserProperties(ByVal oObject As Object) As UserProperties
         Dim oUserProperties As UserProperties = Nothing
         TraceHelp.DebutTrace("Common", "getUserProperties")
         Try

            ' Read by reflection so that any object exposing a UserProperties property works. An
            ' object without it, or any other failure, gives Nothing.
            oUserProperties = oObject.GetType.InvokeMember("userProperties", System.Reflection.BindingFlags.GetProperty, _
                                                    Nothing, oObject, New Object() {})

         Catch oEX As Exception
            TraceHelp.FinTrace("Common", "getUserProperties")
            Return Nothing

         End Try
         TraceHelp.FinTrace("Common", "getUserProperties")
         Return oUserProperties

      End Function

      ''' <summary>
      ''' Clears the local personal folder found through paths and resources by calling the shared
      ''' file-system helper. Any error is swallowed, so callers get no sign of failure.
      ''' </summary>
      Public Sub emptyTheFolder(ByVal resources As Base.V1.ResourceManager, ByVal paths As Component.Paths)


         'Optimisation du vidage du dossier en local (inutilile de parcourir le dossier pour tout effacer)
         TraceHelp.DebutTrace("Common", "emptyTheFolder")

         Try

            Base.Component.FileSystem.EmptyTheFolder(paths.FullPersonalPath(resources))

         Catch oEx As Exception

            TraceHelp.FinTrace("Common", "emptyTheFolder")
            Return
         End Try
         TraceHelp.FinTrace("Common", "emptyTheFolder")

      End Sub
      Public Sub closeObject(ByVal oitem As Object)

         Dim sResult As String = ""
         TraceHelp.DebutTrace("Common", "closeObject")

         Try

            ' Calls Close late-bound with olDiscard, so unsaved changes in the item are thrown
            ' away. Exceptions are swallowed and the sub simply returns.
            oitem.GetType.InvokeMember("close", System.Reflection.BindingFlags.InvokeMethod, _
                                                   Nothing, oitem, New Object() {OlInspectorClose.olDiscard})

         Catch oEx As Exception

            TraceHelp.FinTrace("Common", "closeObject")

         End Try
         TraceHelp.FinTrace("Common", "closeObject")
      End Sub

      ''' <summary>
      ''' Permet de déplacer un objet quelconque dans un dossier outlook
      ''' </summary>
      ''' <param name="oitem">Objet à déplacer</param>
      ''' <param name="oDestFolder">Dossier destinaire</param>
      ''' <remarks></remarks>
      Public Sub moveItem(ByVal oitem As Object, ByVal oDestFolder As MAPIFolder)

         TraceHelp.DebutTrace("Common", "moveItem")

         Try
            ' A folder is moved with MoveTo and an item with Move, so the member name is chosen by
            ' type before the late-bound call. Errors are swallowed without logging.
            If TypeOf oitem Is MAPIFolder Then
               oitem.GetType.InvokeMember("MoveTo", System.Reflection.BindingFlags.InvokeMethod, _
                                         Nothing, oitem, New Object() {oDestFolder})

            Else
               oitem.GetType.InvokeMember("Move", System.Reflection.BindingFlags.InvokeMethod, _
                                         Nothing, oitem, New Object() {oDestFolder})
            End If


         Catch oEx As Exception
            TraceHelp.FinTrace("Common", "moveItem")
         End Try

         TraceHelp.FinTrace("Common", "moveItem")

      End Sub

      ''' <summary>
      ''' Permet de supprimer un objet
      ''' </summary>
      ''' <param name="oitem">Objet à suprimer</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Function deleteObject(ByVal oitem As Object) As Boolean


         TraceHelp.DebutTrace("Common", "deleteObject")
         Try

            ' Any exception, including from an object with no Delete member, turns into False.
            ' True means Delete returned without error.
            oitem.GetType.InvokeMember("Delete", System.Reflection.BindingFlags.InvokeMethod, _
                                                  Nothing, oitem, New Object() {})

         Catch oEx As Exception
            TraceHelp.FinTrace("Common", "deleteObject")
            Return False
         End Try
         TraceHelp.FinTrace("Common", "deleteObject")
         Return True

      End Function

      ''' <summary>
      ''' Permet de vérifier l'ouverture ou pas d'un inspector à partir de la fenêtre de l'inspector passée en paramètre
      ''' </summary>
      ''' <param name="oInspector"></param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Function isInspectorOpened(ByVal oInspector As Inspector) As Boolean

         TraceHelp.DebutTrace("Common", "isInspectorOpened")

         Try

            If Not oInspector Is Nothing Then

               ' A non-zero window handle found for the inspector's caption counts as an open
               ' inspector.
               If CType(pioDialogBox.getHwndWindow(oInspector.Caption), IntPtr).ToInt32 <> 0 Then

                  Return True

               End If
               ' Mono on Unix lists no window: there an inspector is open while Outlook lists it.
               If Environment.OSVersion.Platform = PlatformID.Unix Then Return My.Component.ApplicationManager.Application.Inspectors.Cast(Of Inspector)().Contains(oInspector)

            End If
            ' Reached for a Nothing inspector, or for a zero handle on a non-Unix platform, and
            ' gives False.
            Return False


         Catch oEX2 As WindowsApplicationException

            TraceHelp.FinTrace("Common", "isInspectorOpened")
            Throw

         Catch oEX As Exception

            Dim oEX3 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorOpened pour la vérification de l'ouverture d'un inspector à partir de sa fenêtre", oEX)
            Trace.TraceError("Error : " & oEX3.ToString)

            TraceHelp.FinTrace("Common", "isInspectorOpened")

            Throw oEX3

         End Try

      End Function

      ''' <summary>
      ''' Permet d'obtenir la class d'un item
      ''' </summary>
      ''' <param name="oitem">item</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Function getClassName(ByVal oitem As Object) As String

         Dim sResult As String = ""
         TraceHelp.DebutTrace("Common", "getClassName")

         Try

            ' Folders report DefaultMessageClass and items report MessageClass, so
            ' getObjectTaggedFromInspector can compare both kinds the same way. On any failure the
            ' initial empty value is returned.
            If TypeOf oitem Is MAPIFolder Then
               sResult = oitem.GetType.InvokeMember("DefaultMessageClass", System.Reflection.BindingFlags.GetProperty, _
                                             Nothing, oitem, New Object() {}).ToString
            Else
               sResult = oitem.GetType.InvokeMember("MessageClass", System.Reflection.BindingFlags.GetProperty, _
                                             Nothing, oitem, New Object() {}).ToString
            End If

         Catch oEx As Exception
            TraceHelp.FinTrace("Common", "getClassName")
            Return sResult
         End Try
         TraceHelp.FinTrace("Common", "getClassName")
         Return sResult

      End Function

      ''' <summary>
      ''' Permet d'obtenir un dossier à partir de son nom
      ''' </summary>
      ''' <param name="oRootFolder"> oRootFolder à parcourir</param>
      ''' <param name="sNameFolder" >Nom du dossier recherché</param>
      ''' <returns>Dossier si la recherche fructueuse</returns>
      ''' <remarks>Dans le cas contraire, la methode retoure nothing</remarks>
      Public Function getFolderByName(ByVal oRootFolder As MAPIFolder, ByVal sNameFolder As String) As MAPIFolder
         Dim ofolder As MAPIFolder = Nothing

         TraceHelp.DebutTrace("Common", "getFolderByName")

         ' Only the direct subfolders of oRootFolder are searched, not deeper levels, and the
         ' first one with an equal name is returned. There is no Try block, so errors reach the
         ' caller.
         For Each ofolder In oRootFolder.Folders

            If ofolder.Name = sNameFolder Then
               TraceHelp.FinTrace("Common", "getFolderByName")
               Return ofolder
            End If

         Next

         TraceHelp.FinTrace("Common", "getFolderByName")
         Return Nothing
      End Function

      Private Function getFolderFromId(ByVal sEntryId As String, ByVal sStoreId As String) As MAPIFolder

         Dim ofolder As MAPIFolder = Nothing

         TraceHelp.DebutTrace("Common", "getFolderFromId")

         Try
            ' Any failure returns Nothing. restoreDefaultFolder relies on this to fall back to the
            ' Inbox or to the active explorer.
            ofolder = ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(sEntryId, sStoreId)
         Catch oEx As Exception
            TraceHelp.FinTrace("Common", "getFolderFromId")
            Return Nothing
         End Try
         TraceHelp.FinTrace("Common", "getFolderFromId")
         Return ofolder

      End Function

      ''' <summary>
      ''' Retourne la clef de registre concernant la dernière mailbox sélectionné
      ''' </summary>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Function getMruRegKey() As RegistryKey
         Const PROFILE_KEY_NAME As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
         Const DEFAULT_PROFILE_KEY As String = "DefaultProfile"
         Const PATH_REG_NAME_OFFICE14_SERVICES_EXTENDER As String = "0a0d020000000000c000000000000046"

         Dim oList As List(Of String) = New List(Of String)
         Dim s As String = ""
         Dim oKey As RegistryKey = Nothing
         Dim oParentKey As RegistryKey = Nothing

         TraceHelp.DebutTrace(Me.GetType.ToString, "getMruRegKey")

         ' The profiles key is opened read-only. The deeper keys are opened writable because
         ' callers write or delete values in the key that is returned.
         oKey = Registry.CurrentUser.OpenSubKey(PROFILE_KEY_NAME, False)

         If Not oKey Is Nothing AndAlso Not oKey.GetValue(DEFAULT_PROFILE_KEY) Is Nothing Then

            ' The DefaultProfile value holds the name of the next subkey to open.
            s = oKey.GetValue(DEFAULT_PROFILE_KEY).ToString

            oParentKey = oKey
            oKey = oParentKey.OpenSubKey(s, True)
            ' Each parent key is closed as soon as its child is opened, so only the last key
            ' opened stays open.
            oParentKey.Close()

            If Not oKey Is Nothing Then

               oParentKey = oKey
               oKey = oParentKey.OpenSubKey(PATH_REG_NAME_OFFICE14_SERVICES_EXTENDER, True)
               oParentKey.Close()

               If Not oKey Is Nothing Then

                  ' The caller owns this open key and must close it; restoreMruValues does so.
                  Return oKey

               End If

            End If

         End If

         ' Closes the profiles key when it opened but had no DefaultProfile value. On every other
         ' failing path oKey is already Nothing.
         If Not oKey Is Nothing Then
            oKey.Close()
         End If

         TraceHelp.FinTrace(Me.GetType.ToString, "getMruRegKey")

         Return Nothing

      End Function
      ''' <summary>
      ''' Writes each saved MRU value that is not Nothing as a binary value named by getNameMruKey.
      ''' Values left as Nothing are neither written nor removed, so the key keeps whatever it
      ''' already held for them.
      ''' </summary>
      Public Sub restoreMruValues(ByRef regkey As RegistryKey, ByVal userParameters As UserParameters)

         TraceHelp.DebutTrace(Me.GetType.ToString, "restoreMruValues")

         If Not regkey Is Nothing Then

            If Not userParameters.businessCardMRU Is Nothing Then
               regkey.SetValue(Me.getNameMruKey(eMruType.businessCardMRU), userParameters.businessCardMRU, Microsoft.Win32.RegistryValueKind.Binary)
            End If
            If Not userParameters.contactMRU Is Nothing Then
               regkey.SetValue(Me.getNameMruKey(eMruType.contactMRU), userParameters.contactMRU, Microsoft.Win32.RegistryValueKind.Binary)
            End If
            If Not userParameters.fileOpenMRU Is Nothing Then
               regkey.SetValue(Me.getNameMruKey(eMruType.fileOpenMRU), userParameters.fileOpenMRU, Microsoft.Win32.RegistryValueKind.Binary)
            End If
            If Not userParameters.insertMRU Is Nothing Then
               regkey.SetValue(Me.getNameMruKey(eMruType.insertMRU), userParameters.insertMRU, Microsoft.Win32.RegistryValueKind.Binary)
            End If
            If Not userParameters.moveFolderMRU Is Nothing Then
               regkey.SetValue(Me.getNameMruKey(eMruType.moveFolderMRU), userParameters.moveFolderMRU, Microsoft.Win32.RegistryValueKind.Binary)
            End If
            If Not userParameters.newMailMRU Is Nothing Then
               regkey.SetValue(Me.getNameMruKey(eMruType.newMailMRU), userParameters.newMailMRU, Microsoft.Win32.RegistryValueKind.Binary)
            End If
            If Not userParameters.searchMRU Is Nothing Then
               regkey.SetValue(Me.getNameMruKey(eMruType.searchMRU), userParameters.searchMRU, Microsoft.Win32.RegistryValueKind.Binary)
            End If

            ' The key is closed here even though it is passed ByRef. The caller's variable still
            ' refers to a closed key and must not be used again.
            regkey.Close()

         End If

         TraceHelp.FinTrace(Me.GetType.ToString, "restoreMruValues")

      End Sub
      Public Function getNameMruKey(ByVal etype As eMruType) As String
         ' VB Hex gives uppercase hexadecimal without leading zeros; for example, a value of 255
         ' would give FF.
         Return Hex(CInt(etype))
      End Function
      Public Sub deleteMruValues(ByRef regkey As RegistryKey)

         TraceHelp.DebutTrace(Me.GetType.ToString, "deleteMruValues")

         If Not regkey Is Nothing Then

            ' Iterates every eMruType member and removes its value through the overload below.
            ' Unlike in restoreMruValues, the key stays open afterwards.
            For Each oMruType As Common.eMruType In [Enum].GetValues(GetType(eMruType))
               Me.deleteMruValues(regkey, oMruType)
            Next

         End If

         TraceHelp.FinTrace(Me.GetType.ToString, "deleteMruValues")

      End Sub
      Public Sub deleteMruValues(ByRef regkey As RegistryKey, ByVal e As eMruType)

         TraceHelp.DebutTrace(Me.GetType.ToString, "deleteMruValues")

         If Not regkey Is Nothing Then
            ' RegistryKey.DeleteValue called with only a name throws when the value is missing, so
            ' the value is checked first.
            If Not regkey.GetValue(getNameMruKey(e)) Is Nothing Then
               regkey.DeleteValue(getNameMruKey(e))
            End If
         End If

         TraceHelp.FinTrace(Me.GetType.ToString, "deleteMruValues")

      End Sub
      ''' <summary>
      ''' Permet de lancer le controle en déclenchant  sa fonction  onAction
      ''' </summary>
      ''' <param name="ocontrol">Control à executer,</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Function executeControl(ByVal ocontrol As CommandBarControl) As Boolean

         TraceHelp.DebutTrace(Me.GetType.ToString, "executeControl")
         Try

            ' Runs the control's action. Any exception makes the function return False instead of
            ' propagating.
            ocontrol.Execute()

            TraceHelp.FinTrace(Me.GetType.ToString, "executeControl")
            Return True

         Catch ex As Exception

            TraceHelp.FinTrace(Me.GetType.ToString, "executeControl")
            Return False

         End Try

      End Function

      ''' <summary>
      ''' Assemble et consolide une adresse HTTP ou un chemin UNC.
      ''' </summary>
      ''' <param name="sBaseUrl">Chemin de base.</param>
      ''' <param name="sPaths">Une ressource relative ou un chemin additionel.</param>
      ''' <returns>L'URI assemblé/consolidé.</returns>
      ''' <remarks></remarks>
      Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths As String()) As String

         'Assemble et consolide une adresse HTTP ou un chemin UNC. Assemble aussi des chemins relatifs, cela afin d'être utilisable pour le file system et le file transfer.
         Dim sUri As String = sBaseUrl
         Dim sSeparator As Char = "/"c
         TraceHelp.DebutTrace(Me.GetType.ToString, "CombineUrl")


         'Trim, il est possible que l'utilisateur ait fait n'importe quoi ...
         sUri = sUri.TrimEnd("/"c).TrimEnd("\"c)
         ' The Uri is built from the original base, not the trimmed copy, and is used only to read
         ' its scheme. A base that is not an absolute URI makes the constructor throw, and nothing
         ' here catches that.
         Dim u As New Uri(sBaseUrl)

         'Si c'est le scheme file (chemin partagé)
         If u.Scheme = Uri.UriSchemeFile Then
            ' File-scheme bases, including UNC paths, are joined with backslashes; every other
            ' scheme is joined with forward slashes.
            sSeparator = "\"c
         End If

         'Assemble le nouveau chemin
         For Each sItem As String In sPaths
            ' Leading separators of the chosen kind are stripped from each segment, which is then
            ' appended after one separator. For an http base ending in a slash with segments b and
            ' /c, the result is the base without its trailing slash, followed by /b/c.
            sUri = String.Format("{0}{2}{1}", sUri, sItem.TrimStart(sSeparator), sSeparator)
         Next

         TraceHelp.FinTrace(Me.GetType.ToString, "CombineUrl")

         Return sUri

      End Function

      ''' <summary>
      ''' Retourne si oui ou non Outlook se réduit ou non en barre d'icône dans le tray.
      ''' </summary>
      ''' <param name="sRegPath">Clef de reg dans laquelle se trouve la paramètrage à interprèter.</param>
      ''' <returns>Retourne vrai si Outlook se reduit en icône.</returns>
      ''' <remarks></remarks>
      Public Function isMinToTray(ByVal sRegPath As String) As Boolean
         Dim _Key As RegistryKey = Nothing
         Dim sValue As String = "MinToTray"

         TraceHelp.DebutTrace(Me.GetType.ToString, "isMinToTray")

         'Vérifie si l'utilisateur veut reduire en tray Outlook
         _Key = Registry.CurrentUser.OpenSubKey(sRegPath, False)

         If Not _Key Is Nothing Then
            If Not _Key.GetValue(sValue) Is Nothing Then

               ' Only the text 0 means Outlook does not minimize to the tray; any other stored
               ' value means it does.
               If _Key.GetValue(sValue).ToString = "0" Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "isMinToTray")
                  _Key.Close()
                  Return False
               Else
                  TraceHelp.FinTrace(Me.GetType.ToString, "isMinToTray")
                  _Key.Close()
                  Return True
               End If

            End If
            ' When the key exists but has no MinToTray value, control falls through to the end and
            ' the function returns its default, False.
            _Key.Close()
         Else

            TraceHelp.FinTrace(Me.GetType.ToString, "isMinToTray")
            Return False
         End If

         TraceHelp.FinTrace(Me.GetType.ToString, "isMinToTray")

      End Function
   End Class
End Namespace
