' Runs one Outlook exercise through the lifecycle PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. Each phase returns a ReadyState and calls the base class only when all of its own
' checks pass. PreInit checks the application and saves the user parameters. Init builds the
' working folder under Contacts with its items and makes sure three named categories exist.
' PreTest confirms that the folder, the item tagged contact-9 and the first category are still
' there, and Test scores the user's work. TestComplete restores the user parameters and deletes
' only the categories that Init created, using flags kept on the instance, so Init and
' TestComplete must run on the same object.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Microsoft.Office
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports System.DateTime
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports Jalralor.Editions.Common
Imports System.Xml

''' <summary>
''' Every phase uses the same error pattern: a WindowsApplicationException is rethrown unchanged
''' after the end trace, and any other exception is wrapped with this class's error number for that
''' phase, logged, and thrown.
''' </summary>
Class AU7x5309
    Inherits AssignedUnitModel


#Region "Members"
    ''' <summary>
    ''' The values saved in PreInit through SaveParamUser are put back in TestComplete through
    ''' RestoreParamUser, so this one instance carries them between phases.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Each of the three flags becomes True only when Init finds the matching category_name_N
    ''' missing and adds it. TestComplete then removes only those categories and leaves any category
    ''' the user already had.
    ''' </summary>
    Private bAddCategory1 As Boolean = False
    Private bAddCategory2 As Boolean = False
    Private bAddCategory3 As Boolean = False
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives Init the source file path, the personal folder path and the value passed to
    ''' createJalralorItems. It reads and writes the pioPaths field of the base class.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
#Region "Public"
    ''' <summary>
    ''' Each check returns its non-Ok ReadyState right away, so the later steps and the base PreInit
    ''' run only after every earlier check has passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim roPreInitResult As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' check Outlook version
            roPreInitResult = My.Component.PreInit.IsValidApplication(Me.Resources)
            If roPreInitResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreInitResult
            End If

            roPreInitResult = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If roPreInitResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreInitResult
            End If

            ' The quick-search dialog step returns no ReadyState and cannot stop PreInit.
            ' CommonTasks then runs with the process name taken from the resources.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)
            roPreInitResult = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If roPreInitResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreInitResult
            End If

            ' User parameters are saved only after the common tasks succeed, and TestComplete
            ' restores them from the same pioUserParameters instance.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' Leaves the Contacts folder open in a maximized explorer, which is where Init creates
            ' its working folder.
            pioCommon.displayExplorer(Interop.Outlook.OlDefaultFolders.olFolderContacts, _
                                      Interop.Outlook.OlWindowState.olMaximized, Me.Resources)

            My.Component.PreInit.FinalTasks(Me.Resources)
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            Dim ors As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)

            ors.ErrorNumber = enuExceptionNumber.AU7x5309_PreInit_Error
            Trace.TraceError("Error : " & ors.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ors
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when no check returned early and nothing was thrown. The base class gives
        ' the final ReadyState.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rofoToProcess As Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim roFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim roFolderInfos, roFolderInfosDest As Client.Plugin.Base.Component.FolderInfos
        Try
            ' roFolderInfos gets its source and destination paths here but is not passed to any
            ' later call in this method.
            roFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' init the destination folder where the file is (sync on server - Personnal folders)
            ' and the local file path where is located the file coming from the server
            roFolderInfos.SourceFolder = Paths.SourceFilePath
            roFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            ' The folder is created first and then fetched, so rofoToProcess refers to the folder
            ' that createJalralorItems fills.
            pioJalralorManager.createJalralorFolder(Interop.Outlook.OlDefaultFolders.olFolderContacts, Me.Resources)
            rofoToProcess = pioJalralorManager.getJalralorFolder(Interop.Outlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            'create category
            For i = 1 To 3
                ' Looks up category_name_1, category_name_2 and category_name_3 in turn. If the
                ' namespace returns Nothing for a name, that category is missing: the matching
                ' flag is set before the category is added, so TestComplete knows to remove it.
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_" + i.ToString)) Is Nothing Then
                    If i = 1 Then bAddCategory1 = True
                    If i = 2 Then bAddCategory2 = True
                    If i = 3 Then bAddCategory3 = True
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Add(Me.Resources.GetStringValue("category_name_" + i.ToString))
                    ' After each category is added, the loop waits half a second before it looks
                    ' up the next name. When all three categories already exist, no wait happens.
                    System.Threading.Thread.Sleep(500)
                End If
            Next


            ' Fills the working folder with the exercise items, including the contact tagged
            ' contact-9 that PreTest and Test look for.
            pioJalralorManager.createJalralorItems(rofoToProcess, Me.Resources, Paths)

            ' Marks the working folder to appear as an Outlook address book, then shows it in the
            ' explorer.
            rofoToProcess.ShowAsOutlookAB = True
            pioCommon.displayFolder(rofoToProcess)

            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim ors As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)

            ors.ErrorNumber = enuExceptionNumber.AU7x5309_Init_Error
            Trace.TraceError("Error : " & ors.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw ors
        Finally
            roFolderInfos = Nothing
            roFileInfos = Nothing
            roFolderInfosDest = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The Try block is empty, so this phase only writes its traces and returns the base
    ''' InitComplete result.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim ors As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)

            ors.ErrorNumber = enuExceptionNumber.AU7x5309_InitComplete_Error
            Trace.TraceError("Error : " & ors.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ors
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in order and stops at the first one that is not Ok: common tasks, an
    ''' explorer is open, the working folder exists and is active, it holds contact-9, and
    ''' category_name_1 still exists.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rofoToProcess As Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim roPreTestResult As Client.Plugin.Base.AssignedUnit.ReadyState
            roPreTestResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If roPreTestResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreTestResult
            End If

            roPreTestResult = My.Component.PreTest.hasExplorer(Me.Resources)
            If roPreTestResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreTestResult
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The folder is fetched again here instead of being kept from Init. If it is missing,
            ' JalralorFolderExists reports the failure.
            rofoToProcess = pioJalralorManager.getJalralorFolder(Interop.Outlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            roPreTestResult = My.Component.PreTest.JalralorFolderExists(rofoToProcess, Me.Resources)
            If roPreTestResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreTestResult
            End If

            roPreTestResult = My.Component.PreTest.isJalralorFolderActive(rofoToProcess, Me.Resources)
            If roPreTestResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreTestResult
            End If

            ' The tag contact-9 is the same tag that Test uses to find the open contact.
            roPreTestResult = My.Component.PreTest.hasCorrectItemInFolder("contact-9", rofoToProcess, Me.Resources, True)
            If roPreTestResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreTestResult
            End If

            ' Test needs category_name_1 to be assigned, so the exercise cannot go on if the user
            ' has deleted it since Init.
            roPreTestResult = My.Component.PreTest.hasStillCategory(Me.Resources.GetStringValue("category_name_1"), Me.Resources)
            If roPreTestResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreTestResult
            End If


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim ors As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)

            ors.ErrorNumber = enuExceptionNumber.AU7x5309_PreTest_Error
            Trace.TraceError("Error : " & ors.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ors
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scoring is all or nothing. The first failed check sets Score to 0 with a message and returns
    ''' Ok, so a wrong answer is still a normal result and not an error. Only when every check
    ''' passes is Score set to 100 with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oContactItem As Interop.Outlook.ContactItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' The view grouping is checked first. If the current view is not grouped by category,
            ' the result is always Html_Response_A, even when the contact is correct.
            If Not isGroupByCategory() Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Finds the contact tagged contact-9 through an inspector. Nothing here means the item
            ' is not open, which gives Html_Response_B.
            oContactItem = pioCommon.getObjectTaggedFromInspector("contact-9", Interop.Outlook.OlItemType.olContactItem)
            If oContactItem Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' When the contact has an inspector that isOpenedInspector reports as closed, the
            ' answer is also Html_Response_B. The inspector is activated only after this check.
            If oContactItem.GetInspector IsNot Nothing Then
                If pioCommon.isInspectorOpened(oContactItem.GetInspector()) = False Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            oContactItem.GetInspector.Activate()

            ' A contact whose Categories property is Nothing has no category, so the result is
            ' Html_Response_C.
            If oContactItem.Categories Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Categories is split on the first character of the current culture's list separator.
            ' For example, with a comma separator, "Work, Clients" lowercases and splits into
            ' "work" and " clients". The leading space is the reason the check below also accepts
            ' the name with a space in front. A single entry, including an empty string, must
            ' equal category_name_1 exactly, ignoring case.
            If oContactItem.Categories.ToLower.Split(CChar(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator)).Length > 1 Then
                Dim ios = New List(Of String)
                ios.AddRange(oContactItem.Categories.ToLower.Split(CChar(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator)))

                ' Both forms must be missing for the result to fail, so category_name_1 passes
                ' whether it is the first entry or comes after a separator and a space.
                If Not ios.Contains(Me.Resources.GetStringValue("category_name_1").ToLower) And Not ios.Contains(" " + Me.Resources.GetStringValue("category_name_1").ToLower) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            ElseIf oContactItem.Categories.ToLower <> Me.Resources.GetStringValue("category_name_1").ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only after the grouping, the open contact and the category checks have all
            ' passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim ors As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)

            ors.ErrorNumber = enuExceptionNumber.AU7x5309_Test_Error
            Trace.TraceError("Error : " & ors.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw ors
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The category removals run after the user parameters are restored. Each removal also checks
    ''' that the category still exists, so a category the user already deleted is skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim roInspector As Interop.Outlook.Inspector = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim roPreTestCompleteResult As Client.Plugin.Base.AssignedUnit.ReadyState
            roPreTestCompleteResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If roPreTestCompleteResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return roPreTestCompleteResult
            End If

            ' Puts back the values saved by SaveParamUser in PreInit. The saved values are in
            ' pioUserParameters on this same instance.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)

            ' When the flag is False, category_name_1 existed before Init and is left in place.
            If bAddCategory1 Then
                If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_1")) Is Nothing Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_1"))
                End If
            End If

            If bAddCategory2 Then

                If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_2")) Is Nothing Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_2"))
                End If


            End If
            If bAddCategory3 Then

                If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_3")) Is Nothing Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_3"))
                End If

            End If



            My.Component.TestComplete.FinalTasks(Me.Resources)
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim ors As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)

            ors.ErrorNumber = enuExceptionNumber.AU7x5309_TestComplete_Error
            Trace.TraceError("Error : " & ors.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ors
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private"

    ''' <summary>
    ''' Returns True only when the active explorer's current view is a TableView whose XML has a
    ''' groupby element with exactly one child, and that child's first child element is named like
    ''' var_CategoryField_Name, ignoring case. Any other shape returns False.
    ''' </summary>
    Public Function isGroupByCategory() As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isGroupByCategory")
        Dim poXml As XmlDocument
        Dim poGroupByNode As XmlNode
        Dim poTableView As Interop.Outlook.TableView
        Try
            ' A current view that is not a table view cannot be grouped this way, so it returns
            ' False right away.
            If TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView Is Interop.Outlook.TableView Then
                poTableView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView

                poXml = New XmlDocument
                poXml.LoadXml(poTableView.XML)

                ' The path "groupby" selects only a direct child of the root element, so a groupby
                ' nested deeper is not found and the method returns False.
                poGroupByNode = poXml.DocumentElement.SelectSingleNode("groupby")
                If Not poGroupByNode Is Nothing Then
                    ' Two or more grouping levels fail, even if one of them is the category field,
                    ' and so does an empty groupby.
                    If poGroupByNode.ChildNodes.Count <> 1 Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "isGroupByCategory")
                        Return False
                    Else
                        ' The first child of the single grouping entry holds the grouped field's
                        ' name, which is compared with var_CategoryField_Name. If the entry has no
                        ' children, the method returns False.
                        If poGroupByNode.ChildNodes.Item(0).ChildNodes.Count > 0 Then
                            If poGroupByNode.ChildNodes.Item(0).ChildNodes.Item(0).Name.ToLower <> Me.Resources.GetStringValue("var_CategoryField_Name").ToLower Then
                                TraceHelp.FinTrace(Me.GetType.ToString(), "isGroupByCategory")
                                Return False
                            End If
                        Else
                            TraceHelp.FinTrace(Me.GetType.ToString(), "isGroupByCategory")
                            Return False
                        End If
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString(), "isGroupByCategory")
                    Return False
                End If

            Else
                TraceHelp.FinTrace(Me.GetType.ToString(), "isGroupByCategory")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "isGroupByCategory")
            Return True
        Catch ex As Exception
            ' No value is returned after an exception, so the function gives the Boolean default
            ' False and Test treats the view as not grouped by category.
            TraceHelp.FinTrace(Me.GetType.ToString(), "isGroupByCategory")
        Finally
            poGroupByNode = Nothing
            poXml = Nothing
            poTableView = Nothing
        End Try
    End Function
#End Region

#End Region

#Region "Enumeration"
    ''' <summary>
    ''' Holds one consecutive error number for each lifecycle phase. Each number is set on the
    ''' wrapped exception thrown by its phase, so a logged error shows where it happened.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5309_PreInit_Error = 2224434
        AU7x5309_Init_Error = 2224435
        AU7x5309_InitComplete_Error = 2224436
        AU7x5309_PreTest_Error = 2224437
        AU7x5309_Test_Error = 2224438
        AU7x5309_TestComplete_Error = 2224439
    End Enum
#End Region

End Class
