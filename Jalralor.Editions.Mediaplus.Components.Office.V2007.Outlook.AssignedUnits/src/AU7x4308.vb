' Implements one Outlook assigned unit that checks whether the user has opened a new calendar
' sharing item. PreInit validates the host application, saves the user's settings and records in
' the nested ResourceManager whether the default store is Exchange. InitComplete takes a snapshot
' of the sharing items already open in inspectors. Test compares the sharing items open now
' against that snapshot and scores the result. TestComplete restores the user's settings and
' discards the inspectors of the newly opened items. Item matching goes through the shared
' oCurrentShareItem field and the equalItem predicate, so that field must be set before each Find
' or Exists call.
Imports System.Threading
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Friend Class AU7x4308
    Inherits Base.V1.AssignedUnit.Manager

#Region " Attributes "
    ''' <summary>
    ''' QuickSearchDialogBox and SaveParamUser fill this instance in PreInit, and RestoreParamUser
    ''' reads it back in TestComplete, so the same object must carry the settings across phases.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox

    'Le sharing item de la demande courante. Cet objet est utilisé par la fonction equalItem
    Private oCurrentShareItem As Microsoft.Office.Interop.Outlook.SharingItem = Nothing

    'Liste des sharing item ouverts dès l'onglet Init 
    Private oListInitOpenedShareItem As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)
    'Liste des sharing item créés par l'apprenant
    Private oListNewOpenedShareItem As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)

    Private pieStateStore As enuStoreType
#End Region

#Region " Initialization "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base Paths and reads and writes pioPaths directly. Init takes its source
    ''' path and personal destination path from it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Each check assigns to the function's return variable, so Exit Function hands that non-OK
    ''' state straight back to the caller. Finally still unindents and logs. MyBase.PreInit runs
    ''' only when every check passes.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try

            '----------------------------------------------------------------------------
            'Check prerequis

            'Si l'application hôte demandée n'est pas ouverte, on sort
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.OK Then Exit Function

            'Si l'utilsateur a décidé de fermer la dialog box, on sort
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.OK Then Exit Function

            '----------------------------------------------------------------------------
            'MAJ paramètres utilisateurs Outlook

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            '----------------------------------------------------------------------------
            'Préparation base

            PreInit = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.OK Then Exit Function

            '----------------------------------------------------------------------------
            'Si le storage type n'est pas exchange et aucun compte n'existe

            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                ' The DirectCast needs pioResources to be the nested ResourceManager that
                ' SetResource creates.
                DirectCast(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If

            '----------------------------------------------------------------------------
            'Si le storage type n'est pas exchange mais un compte existe

            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count > 0 Then
                DirectCast(pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If

            '----------------------------------------------------------------------------
            'Save param user

            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            '----------------------------------------------------------------------------
            'Affichage de l'explorer sur le calendrier

            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            '----------------------------------------------------------------------------
            'Finaltask
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4308_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds folder infos from the source and personal paths, then shows the active explorer's
    ''' current folder. The same wrap-or-rethrow error pattern applies, here with number 2044014.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim foFolderDefault As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Dim foInit As FolderInfos
        Dim foInfos As FileInfos
        Dim foInfos2 As FolderInfos
        Try

            '----------------------------------------------------------------------------
            'Copy des fichiers (déporté au EndInit)

            foInit = New FolderInfos
            foInit.SourceFolder = Paths.SourceFilePath
            foInit.DestinationFolder = Paths.FullPersonalPath(Resources)

            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            '----------------------------------------------------------------------------
            'FinalTask
            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4308_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            '----------------------------------------------------------------------------
            'Libération des objets
            foInit = Nothing
            foInfos = Nothing
            foInfos2 = Nothing

        End Try

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Takes the baseline that Test and TestComplete later compare against. It must run before the
    ''' user acts, or their new sharing items would land in the baseline.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim CommandBar As Microsoft.Office.Core.CommandBarPopup = Nothing 'CommandBar Menu principal

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Try

            'Récupération de la liste des share Item ouvert
            oListInitOpenedShareItem = getListOfShareItem()


        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4308_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Same early-exit pattern as PreInit. The application is activated only after both the common
    ''' tasks and the explorer check return OK.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim foFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim foMessage As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Try

            '----------------------------------------------------------------------------
            'Pretask (gestion PreTest de la ressource)

            PreTest = My.Component.PreTest.CommonTasks(Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.OK Then Exit Function

            '----------------------------------------------------------------------------
            'Si l'interface ne contient pas d'explorer on affiche un message et on sort 

            PreTest = My.Component.PreTest.hasExplorer(Resources)


            If PreTest.ReadyState <> ReadyState.EnuReadyState.OK Then Exit Function

            '----------------------------------------------------------------------------
            'Activate l'application

            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4308_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is replaced by a new Result before the Try, so the caller always gets a fresh object,
    ''' even on an early return. The score is 0 for a non-Exchange store, 0 when no new item exists,
    ''' and 100 otherwise. Each of these cases returns OK.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim olListFile As List(Of String)
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        result = New Result
        Try

            ' Both None and OtherAccount take this branch and receive the not-Exchange message.
            If DirectCast(pioResources, ResourceManager).DefaultStoreType <> enuStoreType.Exchange Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotExchange")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            '----------------------------------------------------------------------------
            'Vérification qu'un nouveau sharing item a bien été ouvert

            oListNewOpenedShareItem = getListOfNewOpenedShareItem()
            If oListNewOpenedShareItem.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            '----------------------------------------------------------------------------
            'Activation de l'inspector du premier nouveau sharing item

            DirectCast(oListNewOpenedShareItem(0), Microsoft.Office.Interop.Outlook.SharingItem).GetInspector.Activate()

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4308_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        Return New ReadyState(ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' The whole cleanup runs only when the ProgID lookup returns an object. Otherwise execution
    ''' goes straight to MyBase.TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim x As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Try

            '----------------------------------------------------------------------------
            'Si application outlook 2007 existe
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then

                '----------------------------------------------------------------------------
                'Common tasks
                'Seulement common car un autre test comlete est soublenty pour le fermeture des inspectors

                TestComplete = My.Component.TestComplete.CommonTasks(Resources)
                ' As in PreInit, a non-OK result leaves early, skipping the settings restore and
                ' the inspector closing.
                If TestComplete.ReadyState <> ReadyState.EnuReadyState.OK Then Exit Function

                '----------------------------------------------------------------------------
                'Restauration des paramètres utilisateurs

                My.Component.TestComplete.RestoreParamUser(pioUserParameters)


                '--------------------------------------------------------------------------------
                'Si l'inspect contient un share item
                oListNewOpenedShareItem = getListOfNewOpenedShareItem()
                ' Walks backward from Count to 1 because Inspectors is 1-based and closing one
                ' removes it from the collection. Example: with 3 inspectors, closing item 3
                ' leaves items 1 and 2 at their indices, whereas a forward walk would skip the
                ' item that shifts down.
                For i As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    x = My.Component.ApplicationManager.Application.Inspectors.Item(i)
                    If TypeOf (x.CurrentItem) Is Microsoft.Office.Interop.Outlook.SharingItem Then
                        ' Sets the shared field so that Exists(AddressOf equalItem) compares each
                        ' new item against this inspector's item.
                        oCurrentShareItem = DirectCast(x.CurrentItem, Microsoft.Office.Interop.Outlook.SharingItem)
                        ' Only items whose creation time is absent from the baseline are closed.
                        ' olDiscard closes without saving, and inspectors open since InitComplete
                        ' stay open.
                        If oListNewOpenedShareItem.Exists(AddressOf equalItem) Then x.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                Next
                '----------------------------------------------------------------------------
                'Final tasks
                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4308_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Fonctions "
    ''' <summary>
    ''' Walks every open inspector and keeps the sharing items whose named property reads
    ''' "IPF.Appointment", the Outlook calendar folder class. Returns an empty list when none match.
    ''' </summary>
    Private Function getListOfShareItem() As List(Of Microsoft.Office.Interop.Outlook.SharingItem)
        Dim oSharingList As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)
        Dim foInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oShareItemTemp As Microsoft.Office.Interop.Outlook.SharingItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".getListOfShareItem")
        Trace.Indent()
        Try
            For Each foInspector In My.Component.ApplicationManager.Application.Inspectors

                If TypeOf (foInspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.SharingItem Then
                    oShareItemTemp = DirectCast(foInspector.CurrentItem, Microsoft.Office.Interop.Outlook.SharingItem)

                    ' Save persists every sharing item found, including those the property check
                    ' then filters out, before its property is read.
                    oShareItemTemp.Save()

                    ' GetProperty returns an object that is turned into a string. A failure to
                    ' read the property is wrapped with error number 2044021.
                    If oShareItemTemp.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062040-0000-0000-C000-000000000046}/8A1D001E").ToString = "IPF.Appointment" Then
                        ' Adds the inspector's CurrentItem, the same item that was cast into
                        ' oShareItemTemp.
                        oSharingList.Add(foInspector.CurrentItem)
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfShareItem de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4308_getListOfShareItem_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            foInspector = Nothing
            oShareItemTemp = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getListOfShareItem")

        End Try
        Return oSharingList
    End Function

    ''' <summary>
    ''' Returns the calendar sharing items open now that have no creation-time match in the
    ''' baseline. Example: baseline {T1} and current {T1, T2} give {T2}. With an empty baseline, all
    ''' current items are returned.
    ''' </summary>
    Private Function getListOfNewOpenedShareItem() As List(Of Microsoft.Office.Interop.Outlook.SharingItem)
        Dim oList As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)
        Dim oSharingList As New List(Of Microsoft.Office.Interop.Outlook.SharingItem)
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".getListOfNewOpenedShareItem")
        Trace.Indent()
        Try
            oSharingList = getListOfShareItem()

            For i As Integer = 0 To oSharingList.Count - 1
                ' Must be assigned before Find, because equalItem reads this field rather than a
                ' parameter.
                oCurrentShareItem = oSharingList(i)
                ' Find returns Nothing when no baseline item has the same CreationTime. Two
                ' distinct items created at the same instant would therefore count as one.
                If oListInitOpenedShareItem.Find(AddressOf equalItem) Is Nothing Then oList.Add(oCurrentShareItem)
            Next
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewOpenedShareItem de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x4308_getListOfNewOpenedShareItem_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getListOfNewOpenedShareItem")
        End Try

        Return oList

    End Function
    ''' <summary>
    ''' Matches the Predicate signature that Find and Exists need. It compares only CreationTime
    ''' against oCurrentShareItem, so the caller sets that field before each search.
    ''' </summary>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.SharingItem) As Boolean
        If item.CreationTime = oCurrentShareItem.CreationTime Then Return True
        Return False
    End Function
#End Region

#Region " Resources "

    ''' <summary>
    ''' Creates the nested ResourceManager keyed by this type's name. PreInit, Test and HtmlQuery
    ''' cast pioResources to this type, so it must run before them.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub


    Public Class ResourceManager
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Starts at Exchange. PreInit only ever sets None or OtherAccount, and only for a
        ''' non-Exchange default store.
        ''' </summary>
        Private pieStateStore As enuStoreType = enuStoreType.Exchange

        ''' <summary>
        ''' Picks the query text key from the stored type. None and OtherAccount both select
        ''' Html_Query_NotExchange.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If DefaultStoreType <> enuStoreType.Exchange Then
                    Return Me.GetStringValue("Html_Query_NotExchange")
                Else
                    Return Me.GetStringValue("Html_Query")
                End If

            End Get
        End Property
        Property DefaultStoreType() As enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(ByVal value As enuStoreType)
                pieStateStore = value
            End Set
        End Property
    End Class

#End Region

#Region " Enum "

    ''' <summary>
    ''' PreInit is 2044013, and each following member adds 1: Init 2044014, InitComplete 2044015,
    ''' PreTest 2044016, Test 2044017, TestComplete 2044018. The helper functions restart at 2044020
    ''' and 2044021, so 2044019 is not assigned here.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4308_PreInit_Error = 2044013
        AU7x4308_Init_Error
        AU7x4308_InitComplete_Error
        AU7x4308_PreTest_Error
        AU7x4308_Test_Error
        AU7x4308_TestComplete_Error

        AU7x4308_getListOfNewOpenedShareItem_Error = 2044020
        AU7x4308_getListOfShareItem_Error
    End Enum

#End Region

#Region "Enum "
    ''' <summary>
    ''' Implicit values are None 0, Exchange 1 and OtherAccount 2. The nested ResourceManager
    ''' initializes its field to Exchange explicitly rather than relying on the default, which would
    ''' be None.
    ''' </summary>
    Friend Enum enuStoreType
        None
        Exchange
        OtherAccount
    End Enum


#End Region
End Class
