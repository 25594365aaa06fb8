' Runs one assigned unit in Outlook through the phases of the base model. PreInit checks that the
' application can be used, then fills and saves the user parameters and opens a maximized calendar
' explorer. Init builds the Jalralor folder under the default contacts folder, fills it from Paths
' and shows it as an address book. InitComplete loads the calendar list and removes any Jalralor
' calendar group left over. Test scores whether that group exists and holds exactly the two
' expected contact folders. TestComplete restores the saved parameters and removes the group
' again, so pioUserParameters ties PreInit to TestComplete and PreInit must run first.
Imports Office = Microsoft.Office.Core
Imports OutlookApi = Microsoft.Office.Interop.Outlook

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Partial Friend Class AU7x5407

    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per method, set on the WindowsApplicationException that wraps any other
    ''' exception raised in that method, so a logged number names the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5407_PreInit_Error = 2224546
        AU7x5407_Init_Error = 2224547
        AU7x5407_InitComplete_Error = 2224548
        AU7x5407_PreTest_Error = 2224549
        AU7x5407_Test_Error = 2224550
        AU7x5407_TestComplete_Error = 2224551
        AU7x5407_getJalralorCalendarGroup_Error = 2224552
        AU7x5407_deleteJALRALORCalendarGroup_Error = 2224553
        AU7x5407_hasCorrectContacts_Error = 2224554
    End Enum

#Region "declarations de variables"
    ''' <summary>
    ''' Filled by QuickSearchDialogBox and saved in PreInit, then handed back to RestoreParamUser in
    ''' TestComplete, so the same instance must live across all phases.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Rows of the calendar list loaded in InitComplete, before the group is deleted; the
    ''' predicates below read columns 0 and 1 of such rows.
    ''' </summary>
    Private tListCalendars As List(Of Object())
    ''' <summary>
    ''' Compared without case by findFolderCalendar and isNotInGroupCalendar, so both must be set
    ''' before either predicate is called.
    ''' </summary>
    Private sNameFolder As String
    Private sNameGroup As String
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes pioPaths; Init reads SourceFilePath and FullPersonalPath from it and passes it whole
    ''' to createJalralorItems.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' Each check returns its non-Ok ReadyState straight to the caller, so later steps such as
    ''' saving parameters or opening the explorer run only after all earlier checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' CONTROLE SI APPLICATION EST ACTIVE
            Dim oReadyState As ReadyState = [My].Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' CONTROLE SI ONGLET D'OPTIONS EST FERME
            oReadyState = [My].Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' REMPLIR CLASS USERPARAMETERS
            [My].Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters, Me.Resources)

            ' GESTION DES TÂCHES COMMUNES A CHAQUE PREINIT
            oReadyState = [My].Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' SAUVEGARDER LES PARAMETRES UTILISATEURS
            [My].Component.PreInit.SaveParamUser(Me.pioUserParameters, Me.Resources)

            ' PRE AFFICHAGE DE L'APPLICATION
            Me.pioCommon.displayExplorer(OutlookApi.OlDefaultFolders.olFolderCalendar, OutlookApi.OlWindowState.olMaximized, Me.Resources)

            '  OPERATION REUSSIE
            [My].Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so it is not wrapped twice; the
            ' end trace is written here because the code after Try is not reached.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit number, then
            ' logged and thrown.
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' After every step succeeds, the base model's PreInit decides the returned state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' The Jalralor folder is created under the default contacts folder, filled from Paths and
    ''' marked as an address book, then the explorer shows its current folder.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim oCalendar As OutlookApi.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oUserFolderInfos As FolderInfos

        Try

            ' SAUVEGARDER LE PERSONAL FOLDERS 
            oFolderInfos = New FolderInfos
            ' The folder pair is built from Paths, but no call in this method reads oFolderInfos
            ' afterwards.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' CREER DOSSIER
            pioJalralorManager.createJalralorFolder(OutlookApi.OlDefaultFolders.olFolderContacts, Resources)

            ' RECUPERE DOSSIER JALRALOR
            oCalendar = pioJalralorManager.getJalralorFolder(OutlookApi.OlDefaultFolders.olFolderContacts, Resources)

            ' COPIER CONTENU PERSO
            pioJalralorManager.createJalralorItems(oCalendar, Resources, Paths)

            ' AFFICHER DANS LA VUE CALENDRIER DES CONTACTS
            oCalendar.ShowAsOutlookAB = True

            ' NAVIGUER SUR LE DOSSIER CONTACT
            pioCommon.displayFolder([My].Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' OPERATION REUSSIE
            [My].Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_Init_Error
            Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx

        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oUserFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' RECUPERER LISTE DES CALENDRIERS
            tListCalendars = getListCalendars()

            ' Removing a leftover group here means Test can only find a group the user created
            ' during this run.
            deleteJALRALORCalendarGroup()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' PreTest stops at the first non-Ok ReadyState from the common tasks or the explorer check;
    ''' only when both pass is the application brought to the front.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim oCalendar As OutlookApi.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' GESTION DES TÂCHES COMMUNES A CHAQUE PRETEST
            Dim oReadyState As ReadyState = [My].Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' CONTROLE DE LA VUE DE L'EXPLORER
            oReadyState = [My].Component.PreTest.hasExplorer(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' AFFICHER A L'UTILISATEUR L'APPLICATION
            [My].Component.ApplicationManager.Activate(False)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' The score is 0 or 100 and the phase returns Ok in every scored case; only exceptions stop
    ''' it.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is assigned before Try, so the ByRef argument is replaced even if the test
        ' throws.
        result = New Result

        Try

            Dim oCalendarGroup As OutlookApi.NavigationGroup = getJalralorCalendarGroup()

            ' No Jalralor calendar group at all gives score 0 with the Html_Response_A message.
            If oCalendarGroup Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A") ' le groupe Calendriers n'a pas été créé
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A group that exists but fails hasCorrectContacts gives score 0 with the
            ' Html_Response_B message.
            If Not hasCorrectContacts(oCalendarGroup) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B") ' le groupes des calendriers n'est pas correct
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when the group exists and holds exactly the two expected folders.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' GESTION DES TACHES COMMUNES A CHAQUE TESTCOMPLETE
            Dim oReadyState As ReadyState = [My].Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' RETABLIR PERSONAL PARAMÉTRES
            [My].Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Resources)

            ' SUPPRESSION DU GROUPE DE CALENDRIER MCE
            deleteJALRALORCalendarGroup()

            ' ENVOI DU "OPERATION REUSSIE"
            [My].Component.TestComplete.FinalTasks(Me.Resources)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Verifie qu'il exist bien 2 contacts
    ''' </summary>
    ''' <returns>return true si 2 contacts existe false si absent</returns>
    Private Function hasCorrectContacts(ByVal oCalendarGroup As OutlookApi.NavigationGroup) As Boolean

        ' Passes only when the group holds exactly two folders whose display names match, ignoring
        ' case, the resolved names of contact-9 and contact-15.
        Dim bContact9 As Boolean = False
        Dim bContact15 As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "hasCorrectContacts")

        Try

            ' si differents de 2 faux
            If oCalendarGroup.NavigationFolders.Count <> 2 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
                Return False
            End If

            For Each contact As OutlookApi.NavigationFolder In oCalendarGroup.NavigationFolders
                ' nom dossier = contact-9
                If contact.DisplayName.ToLower = pioJalralorManager.getUserContactResolveName("contact-9", Me.Resources).ToLower Then
                    bContact9 = True
                End If

                ' nom dossier = contact-15
                If contact.DisplayName.ToLower = pioJalralorManager.getUserContactResolveName("contact-15", Me.Resources).ToLower Then
                    bContact15 = True
                End If
            Next

            ' si contact-15 ou contact-9 absent
            If bContact9 = False Or bContact15 = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
            ' les 2 contacts sont correctes
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_hasCorrectContacts_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectContacts")
            Throw jalralorEx
        End Try

    End Function

    Private Sub deleteJALRALORCalendarGroup()

        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteJALRALORCalendarGroup")

        Try

            ' Every folder of the Jalralor group is moved to the group getInitGroup returns for
            ' it, or removed when no such group exists, and then the group itself is deleted.
            Dim oGroup As OutlookApi.NavigationGroup = getJalralorCalendarGroup()

            Dim oInitGroup As OutlookApi.NavigationGroup
            Dim iTotFolders, iIndex, iPos, iCount As Integer

            If Not oGroup Is Nothing Then

                iTotFolders = oGroup.NavigationFolders.Count
                ' Item indexes start at 1, and iPos only moves forward when a pass leaves the
                ' collection's size unchanged.
                iPos = 1

                ' Count is read once and every pass works on Item(iPos). A folder that addFolder
                ' or removeFolder could not take out of oGroup is skipped on the next pass.
                For iIndex = 1 To iTotFolders

                    ' The size before the pass is kept to tell whether addFolder or removeFolder
                    ' took the folder out of oGroup.
                    iCount = oGroup.NavigationFolders.Count

                    ' Example with folders A, B, C where B cannot be removed: pass 1 removes A at
                    ' iPos 1, so the count falls from 3 to 2; pass 2 fails on B, the count stays 2
                    ' and iPos becomes 2; pass 3 removes C at iPos 2.
                    oInitGroup = getInitGroup(oGroup.NavigationFolders.Item(iPos))

                    If Not oInitGroup Is Nothing Then
                        addFolder(oInitGroup, oGroup.NavigationFolders.Item(iPos))
                    Else
                        removeFolder(oGroup, oGroup.NavigationFolders.Item(iPos))
                    End If

                    ' If no pass shrinks the group, iPos grows by one each pass, so with n folders
                    ' it reaches n on the last pass and stays within the collection.
                    If oGroup.NavigationFolders.Count = iCount Then
                        iPos += 1
                    End If

                Next iIndex

                ' The group is deleted even if some folders could not be moved or removed.
                deleteGroup(oGroup)

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORCalendarGroup")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_deleteJALRALORCalendarGroup_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORCalendarGroup")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORCalendarGroup")

    End Sub

    ''' <summary>
    ''' Takes one calendar row and matches column 1 against sNameFolder, ignoring case; its
    ''' signature fits Predicate(Of Object()) for searches over tListCalendars.
    ''' </summary>
    Public Function findFolderCalendar(ByVal item() As Object) As Boolean

        If item(1).ToString.ToLower = sNameFolder.ToLower Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Takes one calendar row and returns False only when column 0 equals sNameGroup, ignoring
    ''' case, so it keeps rows that belong to other groups.
    ''' </summary>
    Public Function isNotInGroupCalendar(ByVal item() As Object) As Boolean

        If item(0).ToString.ToLower = sNameGroup.ToLower Then
            Return False
        End If

        Return True

    End Function

    Public Sub addFolder(ByVal oGroup As OutlookApi.NavigationGroup, ByVal ofolder As OutlookApi.NavigationFolder)

        Try
            ' The folder's underlying Folder is added to the target group; any exception is
            ' swallowed, so the caller notices a failure only because the source group's count
            ' stays the same.
            oGroup.NavigationFolders.Add(ofolder.Folder)
        Catch ex As Exception ' gestion des sous dossiers Mes dossiers externes/contacts

        End Try

    End Sub

    Public Sub removeFolder(ByVal oGroup As OutlookApi.NavigationGroup, ByVal ofolder As OutlookApi.NavigationFolder)

        Try
            ' Any exception from Remove is swallowed, so the folder stays and
            ' deleteJALRALORCalendarGroup moves past it on the next pass.
            oGroup.NavigationFolders.Remove(ofolder)
        Catch ex As Exception

        End Try


    End Sub

    Public Sub deleteGroup(ByVal oGroup As OutlookApi.NavigationGroup)

        Try
            ' The group is deleted through its parent NavigationGroups collection; a failure is
            ' swallowed and the group stays in place.
            CType(oGroup.Parent, OutlookApi.NavigationGroups).Delete(oGroup)
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
