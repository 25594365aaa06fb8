' Wraps Outlook object-model calls: it detects the reading-pane layout and the default-folder type
' of a folder, opens or switches explorers, finds tagged open inspectors, and runs late-bound
' operations (close, move, delete, read class or user properties) on items whose type is known
' only at run time. restoreDefaultFolder chains these helpers. It resolves a saved folder by id,
' shows an explorer, corrects the folder through getCurrentDefaultFolderType, then applies a saved
' view through getView and a saved calendar position. A second group manages binary MRU values
' under the default mail profile in the current user's registry hive. getMruRegKey opens the key,
' restoreMruValues writes saved values and closes it, and deleteMruValues removes them; both name
' values through getNameMruKey.
Imports OfficeCore = Microsoft.Office.Core
Imports Microsoft.Win32
Imports System.Reflection
Imports Microsoft.Office.Interop.Outlook

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions

Namespace Tools
Friend Class Common

  ''' <summary>
  ''' Shared by all instances; isInspectorOpened uses it to look up a window handle from an
  ''' inspector caption.
  ''' </summary>
  Private Shared pioDialogBox As New DialogBox
  ''' <summary>
  ''' Shared by all instances; getObjectTaggedFromInspector asks it whether an open inspector
  ''' carries a given tag.
  ''' </summary>
  Private Shared pioJalralorManager As New JalralorFolderManager

  ''' <summary>
  ''' Etat du panneau d'apercu
  ''' </summary>
  Enum enuStateReadingPane
    ''' <summary>
    ''' Values equal the 1-based position of the child control that readingPane finds matching, so
    ''' they must stay 1, 2 and 3 in this order.
    ''' </summary>
    Right = 1
    Bottom = 2
    Inactive = 3
  End Enum

  ''' <summary>
  ''' getNameMruKey turns each value into a registry value name, and deleteMruValues walks every
  ''' member, so adding a member adds a value that gets deleted.
  ''' </summary>
  Enum eMruType As Integer
    searchMRU = &H101F0445
    contactMRU = &H101F0446
    newMailMRU = &H101F035E
    businessCardMRU = &H101F042B
    insertMRU = &H101F035C
    fileOpenMRU = &H101F0390
    moveFolderMRU = &H101F031E
  End Enum


  ''' <summary>
  ''' Retourne l'état du panneau d'apercu
  ''' </summary>
  Public Function readingPane() As enuStateReadingPane

    Dim ocommandbarPopup As OfficeCore.CommandBarPopup = Nothing
    Trace.WriteLine("DEBUT function Common.readingPane")
    Trace.Indent()

    Try
      ' Le CommandBarPopup ver.12 stocke les infos sur l'affichage du panneau d'apercu. Si l'id correspond à celui utilisé ici, l'IHM est en ver.12, sinon ancienne IHM 
      ocommandbarPopup = CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars, OfficeCore._CommandBars).FindControl(, 31134), OfficeCore.CommandBarPopup)
      ' If no popup is found or no child matches, the function reaches its end without a Return
      ' and yields 0, which names no member of the enum.
      If ocommandbarPopup IsNot Nothing Then
        ' Only the first three child controls are checked, and the first whose accessibility state
        ' equals either accepted value wins; the loop index becomes the result, so a match on
        ' control 2 gives Bottom.
        For i As Integer = 1 To 3
          If ((Convert.ToInt32(ocommandbarPopup.Controls(i).accState) = &H100010) Or (Convert.ToInt32(ocommandbarPopup.Controls(i).accState) = &H8010)) Then
            Return CType(i, enuStateReadingPane)
          End If
        Next
      End If
    Catch ex As WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.readingPane pour la vérification de l'option d'affichage du volet de lecture", ex)

      Trace.TraceError("Error : " & oex.ToString)

      Throw oex
    Finally
      ocommandbarPopup = Nothing
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.readingPane")
    End Try

  End Function

  '---------------------------------------------------------------------------------
  ' Retourne le type de dossier
  '---------------------------------------------------------------------------------
  Public Function getCurrentDefaultFolderType( _
    ByVal ofolder As MAPIFolder) As OlDefaultFolders

    Dim otypes As OlDefaultFolders

    Trace.WriteLine("DEBUT function Common.getCurrentDefaultFolderType")
    Trace.Indent()

    Try
      ' Tests candidate types in the order of defaultFolderType and returns the first hit, or 0
      ' with no hit; each pass asks MAPI for that default folder again.
      For Each otypes In Me.defaultFolderType
        ' Substring test on lowercased paths, so subfolders inherit their parent's type: a folder
        ' at \\Box\Inbox\Projects contains \\Box\Inbox and yields olFolderInbox.
        If ofolder.FolderPath.ToLower.Contains(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(otypes).FolderPath.ToLower) Then
          Return otypes
        End If
      Next

    Catch ex As WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getCurrentDefaultFolderType pour la récupération du type du dossier actif", ex)

      Trace.TraceError("Error : " & oex.ToString)

      Throw oex
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.getCurrentDefaultFolderType")
    End Try
  End Function

  '---------------------------------------------------------------------------------
  ' Renvoie l'objet outlook à partir de son Id
  '---------------------------------------------------------------------------------
  Public Function getItemFromId( _
    ByVal sEntryId As String, _
    ByVal sStoreId As String _
  ) As Object

    Dim oitem As Object = Nothing

    Trace.WriteLine("DEBUT function Common.getItemFromId")
    Trace.Indent()

    Try
      ' Any exception is swallowed without logging, so an id pair that cannot be resolved gives
      ' Nothing.
      Return CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(sEntryId, sStoreId), Object)
    Catch ex As Exception

      Return Nothing
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.getItemFromId")
    End Try

  End Function

  ''' <summary>
  ''' Restore le dossier par défaut de Mediaplus
  ''' </summary>
  Public Sub restoreDefaultFolder( _
    ByVal userParameters As UserParameters)

    Dim ofolder As MAPIFolder = Nothing
    Dim oExplorer As Explorer = Nothing
    Dim ofolderDefault As MAPIFolder = Nothing
    Dim oview As View = Nothing
    Dim ocalendarview As CalendarView = Nothing

    Trace.WriteLine("DEBUT function Common.restoreDefaultFolder")
    Trace.Indent()
    Try
      ' Récupération du dossier à partir de son EntryId
      ofolder = Me.getFolderFromId(userParameters.activeFolderEntryId, userParameters.activeFolderStoreId)

      If ofolder IsNot Nothing Then
        ' With no explorer open, one has to be created on the folder; otherwise the active one is
        ' reused and switched to it.
        If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
          oExplorer = My.Component.ApplicationManager.Application.Explorers.Add(ofolder, OlFolderDisplayMode.olFolderDisplayNormal)
        Else
          oExplorer = My.Component.ApplicationManager.Application.ActiveExplorer
          oExplorer.CurrentFolder = ofolder
        End If
      Else
        ' Without a resolvable saved folder, the Inbox opens if no explorer exists; otherwise the
        ' active explorer keeps whatever it already shows.
        If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
          ofolderDefault = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
          oExplorer = My.Component.ApplicationManager.Application.Explorers.Add(ofolderDefault, OlFolderDisplayMode.olFolderDisplayNormal)
        Else
          oExplorer = My.Component.ApplicationManager.Application.ActiveExplorer
        End If

      End If

      With oExplorer
        .Display()
        ' A saved count of zero means no window state was recorded, so the explorer is maximized
        ' instead.
        If userParameters.countExplorers <> 0 Then
          .WindowState = userParameters.explorerWindowState
        Else
          .WindowState = OlWindowState.olMaximized
        End If


        If .CurrentFolder IsNot Nothing Then

          ' Switches folders only when a type was saved (non-zero) and the current folder is not
          ' detected as that type; e.g. a saved olFolderCalendar while an Inbox subfolder is shown
          ' moves the explorer to the Calendar.
          If userParameters.currentDefaultFolderType <> Me.getCurrentDefaultFolderType(.CurrentFolder) _
          AndAlso userParameters.currentDefaultFolderType <> 0 Then
            .CurrentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(userParameters.currentDefaultFolderType)
          End If

          ' getView returns Nothing for a name the folder lacks, so an unknown saved view leaves
          ' the current one in place.
          oview = getView(.CurrentFolder, userParameters.currentViewName)
          If oview IsNot Nothing Then
            oview.Apply()
          End If

          If userParameters.currentViewCalendarDate IsNot Nothing Then
            ' This step reads the active explorer, not oExplorer; the date is applied only when
            ' the current view is a calendar view.
            If TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView Is CalendarView Then
              ocalendarview = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView

              ocalendarview.GoToDate(userParameters.currentViewCalendarDate)

              ' A saved mode of -1 keeps the view's existing mode; any other value is set and the
              ' view is applied again.
              If userParameters.currentViewCalendarMode <> -1 Then
                ocalendarview.CalendarViewMode = userParameters.currentViewCalendarMode
                ocalendarview.Apply()
              End If
            End If
          End If

        End If
      End With

    Catch ex As Exception
      ' All failures end here and are only logged, so restoring never throws to the caller.
      Trace.TraceError("Error : " & ex.ToString)
    Finally
      ofolderDefault = Nothing
      ofolder = Nothing
      oExplorer = Nothing
      oview = Nothing

      Trace.Unindent()
      Trace.WriteLine("FIN function Common.restoreDefaultFolder")
    End Try
  End Sub

  ''' <summary>
  ''' Table des types de dossiers par défaut d'Outlook utilisés pour identifier le dossier actif
  ''' </summary>
  Public defaultFolderType As OlDefaultFolders() = { _
                                             OlDefaultFolders.olFolderContacts, _
                                             OlDefaultFolders.olFolderDeletedItems, _
                                             OlDefaultFolders.olFolderInbox, _
                                             OlDefaultFolders.olFolderNotes, _
                                             OlDefaultFolders.olFolderTasks, _
                                             OlDefaultFolders.olFolderCalendar _
                                             }

  ''' <summary>
  ''' Ouvre l'explorateur au départ du point
  ''' </summary>
  Public Sub displayExplorer( _
    ByVal olTypefolder As OlDefaultFolders, _
    ByVal estate As OlWindowState)

    Dim ofolderDefault As MAPIFolder = Nothing
    Dim oExplorer As Explorer = Nothing

    Trace.WriteLine("DEBUT function Common.displayExplorer")
    Trace.Indent()

    Try

      ' On récupère le dossier qu'on active et on l'affiche dans l'explorateur
      ofolderDefault = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(olTypefolder)

      ' A new explorer must be shown with Display; an existing one is switched with SelectFolder
      ' rather than by assigning CurrentFolder.
      If My.Component.ApplicationManager.Application.Explorers.Count = 0 Then
        oExplorer = My.Component.ApplicationManager.Application.Explorers.Add(ofolderDefault, OlFolderDisplayMode.olFolderDisplayNormal)
        oExplorer.Display()
      Else
        oExplorer = My.Component.ApplicationManager.Application.ActiveExplorer
        oExplorer.SelectFolder(ofolderDefault)
      End If

      ' Both branches end by bringing the explorer to the front and applying the requested window
      ' state.
      oExplorer.Activate()
      oExplorer.WindowState = estate

    Catch ex As WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.displayExplorer pour afficher l'explorateur au départ du point", ex)

      Trace.TraceError("Error : " & oex.ToString)

      Throw oex
    Finally
      ofolderDefault = Nothing
      oExplorer = Nothing

      Trace.Unindent()
      Trace.WriteLine("FIN function Common.displayExplorer")
    End Try

  End Sub

  ''' <summary>
  ''' Affiche le dossier en paramètre dans l'explorateur actif
  ''' </summary>
  ''' <param name="ofolder">Le dossier à afficher</param>
  Public Sub displayFolder( _
    ByVal ofolder As MAPIFolder)

    Trace.WriteLine("DEBUT function Common.displayFolder")
    Trace.Indent()

    Try

      ' With no explorer open, the call does nothing and raises nothing.
      If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
        My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(ofolder)
        My.Component.ApplicationManager.Application.ActiveExplorer.WindowState = OlWindowState.olMaximized
      End If

    Catch ex As WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.displayFolder pour l'affichage d'un dossier dans l'explorateur actif", ex)

      Trace.TraceError("Error : " & oex.ToString)

      Throw oex
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.displayFolder")
    End Try
  End Sub

  ''' <summary>
  ''' Retourne un objet outlook ouvert taggé par l'environnement mediaplus
  ''' </summary>
  Public Function getObjectTaggedFromInspector( _
  ByVal sTagName As String, _
  ByVal eType As OlItemType) As Object

    Dim oitem As Object = Nothing
    Dim oInspector As Inspector = Nothing

    Trace.WriteLine("DEBUT function Common.getObjectTagFromInspector")
    Trace.Indent()

    Try
      ' A new item of the requested type is created only to read its message class for the
      ' comparison below; it is not saved or displayed here.
      oitem = My.Component.ApplicationManager.Application.CreateItem(eType)

      For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
        ' Contains lets an inspector whose class name extends the base class name also match,
        ' before the tag is checked.
        If Me.getClassName(oInspector.CurrentItem).Contains(Me.getClassName(oitem)) Then
          If Common.pioJalralorManager.isInspectorTagged(oInspector, sTagName) Then
            Return oInspector.CurrentItem
          End If
        End If
      Next

    Catch ex As WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getObjectTagFromInspector pour l'obtention d'un objet à partir de sa fenêtre ouverte", ex)

      Trace.TraceError("Error : " & oex.ToString)

      Throw oex
    Finally
      oInspector = Nothing
      oitem = Nothing

      Trace.Unindent()
      Trace.WriteLine("FIN function Common.getObjectTagFromInspector")
    End Try

    ' Reached only when no open inspector matches both class and tag.
    Return Nothing

  End Function


  ''' <summary>
  ''' Retourne la view de Dossier
  ''' </summary>
  Public Function getView( _
    ByVal oFolder As MAPIFolder, _
    ByVal sNameview As String) As View

    Dim oviews As Object = Nothing

    Trace.WriteLine("DEBUT function Common.getView")
    Trace.Indent()

    Try

      Try
        ' Reads the indexed Views property through late binding, with the view name as the index;
        ' an unknown name throws, which becomes Nothing.
        oviews = _
            oFolder.GetType.InvokeMember( _
            "Views", _
            BindingFlags.GetProperty, _
            Nothing, _
            oFolder, _
            New Object() {sNameview} _
        )

      Catch ex As Exception
        Return Nothing
      End Try

      ' The Views result is typed Object and is converted to View on return.
      Return oviews

    Finally
      Trace.Unindent()
      Trace.WriteLine("DEBUT function Common.getView")
    End Try

  End Function

  ''' <summary>
  ''' Retourne un objet UserProperties 
  ''' </summary>
  Public Function getUserProperties( _
    ByVal oObject As Object) As UserProperties

    Dim oProperties As UserProperties = Nothing

    Trace.WriteLine("DEBUT function Common.getUserProperties")
    Trace.Indent()

    Try

      ' Late binding lets any item type that exposes UserProperties be passed; an item without it,
      ' or a Nothing argument, yields Nothing.
      oProperties = _
          CType( _
              oObject.GetType.InvokeMember( _
                  "userProperties", _
                  BindingFlags.GetProperty Or BindingFlags.GetProperty, _
                  Nothing, oObject, _
                  New Object() {} _
              ), UserProperties)
    Catch ex As Exception

      Return Nothing
    Finally

      Trace.Unindent()
      Trace.WriteLine("FIN function Common.getUserProperties")
    End Try

    Return oProperties

  End Function

  ''' <summary>
  ''' Vide un dossier
  ''' </summary>
  Public Sub emptyTheFolder(ByVal resources As ResourceManager, ByVal paths As Paths)

    Trace.WriteLine("DEBUT function Common.emptyTheFolder")
    Trace.Indent()

    Try
      ' Paths is indexed by the resource manager to get the folder to empty; any failure is
      ' silently ignored.
      FileSystem.EmptyTheFolder(paths(resources))
    Catch ex As Exception
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.emptyTheFolder")
    End Try
  End Sub

  ''' <summary>
  ''' Ferme un objet
  ''' </summary>
  ''' <param name="oitem">L'objet à fermer</param>
  Public Sub closeObject( _
    ByVal oitem As Object)

    Dim soptionnelArgument As String = ""

    Trace.WriteLine("DEBUT function Common.closeObject")
    Trace.Indent()

    Try

      ' Late binding lets any Outlook object be passed; the method is called with an empty
      ' argument array and failures are ignored.
      oitem.GetType.InvokeMember( _
          "close", _
          BindingFlags.InvokeMethod, _
          Nothing, _
          oitem, _
          New Object() {})

    Catch ex As Exception
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.closeObject")
    End Try

  End Sub

  ''' <summary>
  ''' Déplace un objet dans un dossier
  ''' </summary>
  Public Sub moveItem( _
    ByVal oitem As Object, _
    ByVal oDestFolder As MAPIFolder)

    Trace.WriteLine("DEBUT function Common.moveItem")
    Trace.Indent()

    Try

      ' Folders move with MoveTo and items with Move, so the early exit keeps Move from being
      ' tried on a folder; failures in either call are ignored.
      If TypeOf (oitem) Is MAPIFolder Then
        oitem.GetType.InvokeMember( _
        "MoveTo", _
        BindingFlags.InvokeMethod, _
        Nothing, _
        oitem, _
        New Object() {oDestFolder} _
        )
        Exit Sub
      End If

      oitem.GetType.InvokeMember( _
          "Move", _
          BindingFlags.InvokeMethod, _
          Nothing, _
          oitem, _
          New Object() {oDestFolder})

    Catch ex As Exception
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.moveItem")
    End Try
  End Sub

  ''' <summary>
  ''' Supprime un objet
  ''' </summary>
  ''' <param name="oitem">L'objet à supprimer</param>
  Public Function deleteObject( _
    ByVal oitem As Object) As Boolean

    Trace.WriteLine("DEBUT function Common.moveItem")
    Trace.Indent()

    Try

      ' Success is reported as True; any exception, including one from a Nothing item, is reported
      ' as False.
      oitem.GetType.InvokeMember( _
          "Delete", _
          BindingFlags.InvokeMethod, _
          Nothing, _
          oitem, _
          New Object() {})

      Return True

    Catch ex As Exception
      Return False
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.moveItem")
    End Try

  End Function

  '----------------------------------------------------------------------------------------------
  ' Renvoie true ou false si la fenêtre Inspector est toujours ouverte 
  '----------------------------------------------------------------------------------------------
  Public Function isInspectorOpened(ByVal oInspector As Inspector) As Boolean

    Trace.WriteLine("DEBUT function Common.isInspectorOpened")
    Trace.Indent()

    Try

      ' A Nothing inspector counts as closed.
      If oInspector IsNot Nothing Then
        ' An inspector counts as open when a window with its caption can be found; two windows
        ' with the same caption are not told apart.
        If Common.pioDialogBox.getHwndWindow(oInspector.Caption).ToInt32 <> 0 Then
          Return True
        End If
        ' Mono on Unix lists no window: there an inspector is open while Outlook lists it.
        If Environment.OSVersion.Platform = PlatformID.Unix Then Return My.Component.ApplicationManager.Application.Inspectors.Cast(Of Inspector)().Contains(oInspector)
      End If

      Return False

    Catch ex As WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorOpened pour la vérification de l'ouverture d'un inspector à partir de sa fenêtre", ex)

      Trace.TraceError("Error : " & oex.ToString)

      Throw oex
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.isInspectorOpened")
    End Try

  End Function

  ''' <summary>
  ''' Retourne le nom de classe d'un objet outlook
  ''' </summary>
  Public Function getClassName(ByVal oitem As Object) As String

    Dim sName As String = ""

    Trace.WriteLine("DEBUT function Common.getClassName")
    Trace.Indent()

    Try
      ' Folders report DefaultMessageClass and other items MessageClass; Exit Try skips the item
      ' branch.
      If TypeOf (oitem) Is MAPIFolder Then
        sName = oitem.GetType.InvokeMember( _
                          "DefaultMessageClass", _
                          BindingFlags.GetProperty, _
                    Nothing, _
                    oitem, _
                    New Object() {}).ToString
        Exit Try
      End If

      sName = oitem.GetType.InvokeMember( _
                  "MessageClass", _
                  BindingFlags.GetProperty, _
            Nothing, _
            oitem, _
            New Object() {}).ToString

    Catch ex As Exception
      ' On failure, whatever was read so far is returned, which is the initial value unless the
      ' read succeeded.
      Return sName
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.getClassName")
    End Try

    Return sName

  End Function

  ''' <summary>
  ''' Retourne un MAPIFolder 
  ''' </summary>
  Public Function getFolderByName( _
    ByVal oRootFolder As MAPIFolder, _
    ByVal sNameFolder As String) As MAPIFolder

    Dim ofolder As MAPIFolder = Nothing

    ' Only direct children of the root are searched and the first exact name match wins; deeper
    ' folders are not found.
    For Each ofolder In oRootFolder.Folders
      If ofolder.Name = sNameFolder Then
        Return ofolder
      End If
    Next

    Return Nothing

  End Function

  ''' <summary>
  ''' Renvoie l'objet outlook à partir de son Id
  ''' </summary>
  Private Function getFolderFromId( _
  ByVal sEntryId As String, _
  ByVal sStoreId As String _
  ) As MAPIFolder

    Dim ofolder As MAPIFolder = Nothing

    Trace.WriteLine("DEBUT function Common.getFolderFromId")
    Trace.Indent()

    Try
      ' Any exception yields Nothing, and restoreDefaultFolder relies on this for its fallback.
      Return CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(sEntryId, sStoreId), MAPIFolder)
    Catch ex As Exception
      Return Nothing
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function Common.getFolderFromId")
    End Try


  End Function


  ''' <summary>
  ''' Retourne un Registrykey vers une clé de la base de registre concernant un profile Outlook actif
  ''' </summary>
  Public Function getMruRegKey() As RegistryKey

    Dim osubkey As RegistryKey
    Const msKeyRootProfiles As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
    Const msKeyDefaultProfile As String = "DefaultProfile"
    Const msKeyRootMRU As String = "0a0d020000000000c000000000000046"
    Dim olistSubkeys As List(Of String) = New List(Of String)
    Dim sname As String = ""

    osubkey = Nothing
    ' Each step gives Nothing when a key or the DefaultProfile value is absent; the profile and
    ' MRU subkeys open writable because the restore and delete methods write through the returned
    ' key.
    Using oroot As RegistryKey = Registry.CurrentUser.OpenSubKey(msKeyRootProfiles, False)
      If Not oroot Is Nothing Then
        If Not oroot.GetValue(msKeyDefaultProfile) Is Nothing Then
          sname = oroot.GetValue(msKeyDefaultProfile).ToString
          Using oprofile As RegistryKey = oroot.OpenSubKey(sname, True)
            If Not oprofile Is Nothing Then
              osubkey = oprofile.OpenSubKey(msKeyRootMRU, True)
              If Not osubkey Is Nothing Then
                ' The returned key lies outside the Using blocks, so it stays open; the caller
                ' owns it, and restoreMruValues closes it.
                Return osubkey
              End If
            End If
          End Using
        End If

      End If
    End Using

    Return Nothing

  End Function

  ''' <summary>
  ''' Restore les valeurs de mru sauvegardés dans la table
  ''' </summary>
  Public Sub restoreMruValues( _
  ByRef regkey As RegistryKey, _
  ByVal userParameters As UserParameters)

    If Not regkey Is Nothing Then

      ' Only non-Nothing saved values are written, as binary; a missing one leaves the existing
      ' registry value untouched.
      If userParameters.businessCardMRU IsNot Nothing Then
        regkey.SetValue(getNameMruKey(eMruType.businessCardMRU), userParameters.businessCardMRU, _
                        RegistryValueKind.Binary)
      End If

      If userParameters.contactMRU IsNot Nothing Then
        regkey.SetValue(getNameMruKey(eMruType.contactMRU), userParameters.contactMRU, _
                        RegistryValueKind.Binary)
      End If

      If userParameters.fileOpenMRU IsNot Nothing Then
        regkey.SetValue(getNameMruKey(eMruType.fileOpenMRU), userParameters.fileOpenMRU, _
                        RegistryValueKind.Binary)
      End If

      If userParameters.insertMRU IsNot Nothing Then
        regkey.SetValue(getNameMruKey(eMruType.insertMRU), userParameters.insertMRU, _
                        RegistryValueKind.Binary)
      End If

      If userParameters.moveFolderMRU IsNot Nothing Then
        regkey.SetValue(getNameMruKey(eMruType.moveFolderMRU), userParameters.moveFolderMRU, _
                        RegistryValueKind.Binary)
      End If

      If userParameters.newMailMRU IsNot Nothing Then
        regkey.SetValue(getNameMruKey(eMruType.newMailMRU), userParameters.newMailMRU, _
                        RegistryValueKind.Binary)
      End If

      If userParameters.searchMRU IsNot Nothing Then
        regkey.SetValue(getNameMruKey(eMruType.searchMRU), userParameters.searchMRU, _
                        RegistryValueKind.Binary)
      End If

      ' The key is closed here, so the caller's reference cannot be used for further writes or
      ' deletes.
      regkey.Close()

    End If

  End Sub

  ''' <summary>
  ''' Retourne le nom d'une clé de mru à partir d'une énumération de MruType
  ''' </summary>
  Public Function getNameMruKey(ByVal etype As eMruType) As String

    Dim sreturn As String

    ' Hex gives uppercase digits with no prefix, e.g. businessCardMRU = &H101F042B gives
    ' "101F042B".
    sreturn = Hex(etype)

    Return sreturn

  End Function

  ''' <summary>
  ''' Supprime les valeurs mru passées en argument de la base de registre
  ''' </summary>
  ''' <param name="regkey">Un RegistryKey vers le root de MRU</param>
  Public Sub deleteMruValues(ByRef regkey As RegistryKey)

    If Not regkey Is Nothing Then
      ' Covers every eMruType member; unlike restoreMruValues, this leaves the key open.
      For Each ekey As eMruType In [Enum].GetValues(GetType(eMruType))
        deleteMruValues(regkey, ekey)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Supprime les valeurs mru passées en argument de la base de registre
  ''' </summary>
  ''' <param name="regkey">Un RegistryKey vers le root de MRU</param>
  ''' <param name="ekey">la clé concernés</param>
  Public Sub deleteMruValues(ByRef regkey As RegistryKey, ByVal ekey As eMruType)

    If Not regkey Is Nothing Then
      ' DeleteValue throws for a missing value, so existence is checked first and absent values
      ' are skipped.
      If Not regkey.GetValue(getNameMruKey(ekey)) Is Nothing Then
        regkey.DeleteValue(getNameMruKey(ekey))
      End If
    End If

  End Sub

End Class
End Namespace
