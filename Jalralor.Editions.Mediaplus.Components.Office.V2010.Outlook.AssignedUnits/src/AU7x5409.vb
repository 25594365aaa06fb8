' Runs an Outlook contacts exercise through the PreInit, Init, InitComplete, PreTest, Test and
' TestComplete phases of an AssignedUnitModel. PreInit checks readiness and opens the Contacts
' explorer. Init copies a file, builds a dedicated folder under Contacts with its items, and shows
' it as an address book. InitComplete writes a business-card layout onto the item tagged
' "contact-9". PreTest checks the folder and that item again, and Test scores 100 only when the
' card layout holds an img element while the contact has no picture. The pioUserParameters
' instance links PreInit to TestComplete, and every phase shares the same trace and
' exception-wrapping pattern.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Friend Class AU7x5409
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance goes to QuickSearchDialogBox and SaveParamUser in PreInit and to
    ''' RestoreParamUser in TestComplete. It is kept as a field so that one object spans those
    ''' phases.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates and looks up the folder under olFolderContacts. Init, InitComplete, PreTest and Test
    ''' each fetch the folder again through it instead of keeping a MAPIFolder between phases.
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common

    Private pioDialogBox As New Tools.DialogBox

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim m_UnitGuid As New Guid()

            Return m_UnitGuid
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Init dereferences it for SourceFilePath and FullPersonalPath and passes it
    ''' to createJalralorItems, so it needs a value before Init runs; if it is Nothing, the
    ''' resulting error surfaces as AU7x5409_Init_Error.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs its checks in a fixed order. The first ReadyState that is not Ok is returned as is and
    ''' the remaining steps are skipped. MyBase.PreInit() is reached only when every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim m_ReadyState As AssignedUnit.ReadyState

            m_ReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreInit.IsValidApplication(Resources)

            If m_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_ReadyState
            End If

            m_ReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreInit.IsDialogBoxClosed(Resources)

            If m_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_ReadyState
            End If

            ' Gives no ReadyState, so nothing here can stop the chain; it still runs before
            ' CommonTasks and before the parameters are saved.
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            m_ReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            If m_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_ReadyState
            End If

            ' Reached only after CommonTasks reports Ok. It works on the same pioUserParameters
            ' object that TestComplete later hands to RestoreParamUser.
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Opens an explorer on the default Contacts folder, maximised, after the user
            ' parameters have been handled.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreInit.FinalTasks(Resources)

        Catch m_Exception As WindowsApplicationException
            ' A WindowsApplicationException is closed in the trace and rethrown unchanged, keeping
            ' its own ErrorNumber.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch m_Exception As Exception
            ' Any other exception is wrapped with this class name and a phase-specific number from
            ' enuExceptionNumber, then logged through Trace.TraceError before being thrown.
            Dim m_NewException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), m_Exception)
            m_NewException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5409.enuExceptionNumber.AU7x5409_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & m_NewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw m_NewException
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim m_jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' Describes a single copy: from Paths.SourceFilePath to the personal path, with source
            ' and destination file names read from the resource keys File_SourceName_1 and
            ' File_DestinationName_1.
            Dim m_FolderInfos = New FolderInfos
            m_FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            m_FolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            Dim m_FileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            m_FolderInfos.FileInfosList.Add(m_FileInfos)

            ' The copy runs before the folder is built, and createJalralorItems below receives the
            ' same Paths.
            FileSystem.FileCopy(m_FolderInfos)

            ' Creates the folder first, then reads it back through getJalralorFolder, so the later
            ' steps work on the instance the manager finds rather than on a value returned by the
            ' creation call.
            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)
            m_jalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)
            pioJalralorManager.createJalralorItems(m_jalralorFolder, Resources, Me.Paths)

            ' Setting this Outlook property lists the folder's contacts in the Outlook address
            ' book.
            m_jalralorFolder.ShowAsOutlookAB = True

            pioCommon.displayFolder(m_jalralorFolder)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.Init.FinalTasks(Resources)

        Catch m_Exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch m_Exception As Exception
            Dim m_NewException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), m_Exception)
            m_NewException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5409.enuExceptionNumber.AU7x5409_Init_Error
            Diagnostics.Trace.TraceError("Error : " & m_NewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw m_NewException
        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Puts the layout from the resource var_xmlcard onto the contact tagged "contact-9" and saves
    ''' it. Test later inspects this layout for an img element.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim m_contactItem As Microsoft.Office.Interop.Outlook.ContactItem
            Dim m_jalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)

            m_contactItem = pioJalralorManager.getObjectTaggedFromFolder("contact-9", m_jalralorFolder)
            m_contactItem.BusinessCardLayoutXml = Resources.GetStringValue("var_xmlcard")
            ' Without Save, the new layout would stay only on this in-memory item.
            m_contactItem.Save()


        Catch m_Exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch m_Exception As Exception
            Dim m_NewException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), m_Exception)
            m_NewException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5409.enuExceptionNumber.AU7x5409_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & m_NewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw m_NewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs its checks in order: common tasks, an open explorer, then the folder's existence, its
    ''' active state, and the "contact-9" item. The folder is fetched before the existence check so
    ''' that this check judges what getJalralorFolder returned. A state that is not Ok is returned
    ''' at once.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim m_jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim m_readyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)

            If m_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_readyState
            End If

            m_readyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreTest.hasExplorer(Resources)

            If m_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_readyState
            End If

            m_jalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)
            m_readyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreTest.JalralorFolderExists(m_jalralorFolder, Resources)

            If m_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_readyState
            End If

            m_readyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreTest.isJalralorFolderActive(m_jalralorFolder, Resources)

            If m_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_readyState
            End If

            m_readyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.PreTest.hasCorrectItemInFolder("contact-9", m_jalralorFolder, Resources, True)

            If m_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_readyState
            End If

            ' Runs only after every check has passed.
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.ApplicationManager.Activate(False)

        Catch m_Exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch m_Exception As Exception
            Dim m_NewException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), m_Exception)
            m_NewException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5409.enuExceptionNumber.AU7x5409_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & m_NewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw m_NewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the "contact-9" contact. The result is created before the Try, so the caller's ByRef
    ''' variable holds a fresh Result even if an exception follows.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim m_ProjectItem1 As Microsoft.Office.Interop.Outlook.ContactItem
        Dim m_Image As Boolean = False

        Dim m_jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim lecteur As Xml.XmlReader
        Dim m_CardContent As String = ""

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New AssignedUnit.Result
        Try
            m_jalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Resources)
            m_ProjectItem1 = pioJalralorManager.getObjectTaggedFromFolder("contact-9", m_jalralorFolder)

            ' When the contact's inspector is open, the layout is read from the inspector's
            ' CurrentItem, which is the item that window shows. Otherwise it is read from the item
            ' taken from the folder.
            If pioCommon.isInspectorOpened(m_ProjectItem1.GetInspector) Then
                m_CardContent = CType(DirectCast(m_ProjectItem1.GetInspector(), Microsoft.Office.Interop.Outlook.Inspector).CurrentItem, Microsoft.Office.Interop.Outlook.ContactItem).BusinessCardLayoutXml
            Else
                m_CardContent = m_ProjectItem1.BusinessCardLayoutXml
            End If

            lecteur = Xml.XmlReader.Create(New IO.StringReader(m_CardContent))

            ' Read moves onto the first node. ReadToFollowing then looks for the next element
            ' named img at any depth after that node. Malformed XML makes the reader throw, which
            ' ends up wrapped as AU7x5409_Test_Error.
            lecteur.Read()

            If lecteur.ReadToFollowing("img") = False Then
                m_Image = False
            Else
                m_Image = True
            End If

            lecteur.Close()

            ' Example: with no img in the layout and HasPicture False, both Not terms are True, so
            ' the score is 0 with Html_Response_A.
            If Not m_Image And Not m_ProjectItem1.HasPicture Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' HasPicture is checked on the item taken from the folder, not on the inspector's
            ' item. A picture gives a score of 0 with Html_Response_B whether or not the layout
            ' has an img.
            If m_ProjectItem1.HasPicture Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the layout has an img element and HasPicture is False. For
            ' example, m_Image True and HasPicture False make both tests above False, so the score
            ' is 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch m_Exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch m_Exception As Exception
            Dim m_NewException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), m_Exception)
            m_NewException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5409.enuExceptionNumber.AU7x5409_Test_Error
            Diagnostics.Trace.TraceError("Error : " & m_NewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw m_NewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user parameters from the shared pioUserParameters, but only after CommonTasks
    ''' reports Ok. FinalTasks runs last.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim m_readyState = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)

            If m_readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return m_readyState
            End If

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component.TestComplete.FinalTasks(Resources)

        Catch m_Exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch m_Exception As Exception
            Dim m_NewException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), m_Exception)
            m_NewException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5409.enuExceptionNumber.AU7x5409_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & m_NewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw m_NewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ' Gestion des numéros d'exception, afin d'avoir un identifiant unique
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Later members count up by one from this value: Init_Error 2224574, InitComplete_Error
        ''' 2224575, PreTest_Error 2224576, Test_Error 2224577 and TestComplete_Error 2224578.
        ''' Inserting a member in between shifts every number after it.
        ''' </summary>
        AU7x5409_PreInit_Error = 2224573 'Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5409
        AU7x5409_Init_Error
        AU7x5409_InitComplete_Error
        AU7x5409_PreTest_Error
        AU7x5409_Test_Error
        AU7x5409_TestComplete_Error
    End Enum

End Class
