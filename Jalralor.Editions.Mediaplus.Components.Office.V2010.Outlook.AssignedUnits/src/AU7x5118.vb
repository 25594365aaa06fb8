' Drives one graded Outlook exercise through the lifecycle the base model calls in turn. PreInit
' checks the environment and saves user settings. Init builds a working contacts folder with its
' items and three named categories, and InitComplete switches to a named view. PreTest checks that
' the setup is still intact, Test grades the contacts' categories, and TestComplete clears them
' and removes what Init added. Init and TestComplete share the three bAddCategory flags, and
' PreInit and TestComplete share pioUserParameters; every method wraps unexpected exceptions in
' WindowsApplicationException with its own error number.
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports System.Collections.Generic
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports AssignedUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

' Class that defines the customization.
Friend Class AU7x5118
    Inherits AssignedUnitModel

    ' Defines variables for objects.
    Dim pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, fetches and reads tagged items from the working folder tied to the Contacts default
    ''' folder; Init, PreTest, Test and TestComplete each reach that folder through this instance.
    ''' </summary>
    Dim pioJalralorManager As New Tools.JalralorFolderManager
    Dim pioCommon As New Tools.Common
    Dim pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Init sets a flag only when it had to add that category because the namespace lookup returned
    ''' Nothing. TestComplete reads the flags so it deletes just those categories and keeps any the
    ''' mailbox already had. The flags stay False on an instance where Init never ran.
    ''' </summary>
    Private bAddCategory1 As Boolean = False
    Private bAddCategory2 As Boolean = False
    Private bAddCategory3 As Boolean = False

    ''' <summary>
    ''' Members after the first take consecutive values, so Init_Error is 2224261,
    ''' TestComplete_Error is 2224265 and hasCategory_Error is 2224267. Each method stamps its own
    ''' value on the exception it wraps.
    ''' </summary>
    Friend Enum enuExceptionNumber

        'sections
        AU7x5118_PreInit_Error = 2224260
        AU7x5118_Init_Error
        AU7x5118_InitComplete_Error
        AU7x5118_PreTest_Error
        AU7x5118_Test_Error
        AU7x5118_TestComplete_Error


        'Traitements Métiers
        AU7x5118_noOtherChangesCategory_Error
        AU7x5118_hasCategory_Error
    End Enum

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the base model's pioPaths as Component.Paths; Init reads the source and personal
    ''' paths from it and hands it to createJalralorItems.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the environment checks in order and returns the first ReadyState that is not Ok,
    ''' skipping everything after it. Only when all checks pass does it save the user parameters,
    ''' open a maximized Contacts explorer, run the final tasks and defer to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            Dim AUReadyState As AssignedUnit.ReadyState
            AUReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If AUReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return AUReadyState
            End If

            AUReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If AUReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return AUReadyState
            End If

            ' Passes the shared pioUserParameters in before CommonTasks; SaveParamUser below
            ' stores through the same instance, and TestComplete later hands it to
            ' RestoreParamUser.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            AUReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return AUReadyState
            End If

            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            Me.pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderContacts, OutlookInterop.OlWindowState.olMaximized, Me.Resources)

            My.Component.PreInit.FinalTasks(Me.Resources)
        Catch ex As WindowsApplicationException
            ' Closes the trace before rethrowing, because the trace call after End Try is not
            ' reached on this path; the original exception passes up with its error number
            ' unchanged.
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and PreInit's error number, then
            ' logged before it is thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU7x5118_PreInit_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the exercise data: creates the working folder, makes sure the categories named by
    ''' category_name_1 to category_name_3 exist, creates the items from Paths, lists the folder as
    ''' an address book and displays it. The Finally block clears the local info references whether
    ''' or not a step fails.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim FilInfos As FileInfos
        Dim FoldInfos, FoldInfosDest As FolderInfos

        Try
            FoldInfos = New FolderInfos

            FoldInfos.SourceFolder = Me.Paths.SourceFilePath
            FoldInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' The folder is created before it is fetched, so getJalralorFolder on the next line
            ' has something to return.
            Me.pioJalralorManager.createJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)

            oFolder = Me.pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)

            Dim i As Integer
            ' Walks the names in the order 3, 2, 1 and treats a Nothing lookup as a missing
            ' category, which it adds while setting the matching flag. A category that already
            ' exists leaves its flag False, so TestComplete will keep it.
            For i = 3 To 1 Step -1
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_" & i.ToString)) Is Nothing Then
                    If i = 1 Then bAddCategory1 = True
                    If i = 2 Then bAddCategory2 = True
                    If i = 3 Then bAddCategory3 = True
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Add(Me.Resources.GetStringValue("category_name_" & i.ToString))
                End If
            Next


            Me.pioJalralorManager.createJalralorItems(oFolder, Me.Resources, paths)

            ' ShowAsOutlookAB makes Outlook offer this contacts folder as an address book.
            oFolder.ShowAsOutlookAB = True

            Me.pioCommon.displayFolder(oFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU7x5118_Init_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw myException
        Finally
            FoldInfos = Nothing
            FilInfos = Nothing
            FoldInfosDest = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Makes the view named by category_viewname current in the active explorer. When the command
    ''' bar lookup for control 7620 returns something, that control is run through pioCommon; a
    ''' Nothing result is skipped.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim contactCategoryOptionCategoryView As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim oView As OutlookInterop.View = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try
            ' The view is taken from the default Contacts folder's views, not from the working
            ' folder, and then set on the active explorer.
            oView = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts).Views.Item(Me.Resources.GetStringValue("category_viewname"))
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView = oView

            contactCategoryOptionCategoryView = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(Id:=7620)
            If Not contactCategoryOptionCategoryView Is Nothing Then Me.pioCommon.executeControl(contactCategoryOptionCategoryView)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU7x5118_InitComplete_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw myException
        Finally
            contactCategoryOptionCategoryView = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks, in this order: the common conditions, an open explorer, that the working folder
    ''' exists and is active, its current view, its item count, its item content and each of the
    ''' three categories. The first check that is not Ok is returned and the rest are skipped.
    ''' Activate(False) runs before the folder checks.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oJalralorFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try
            Dim AUReadyState As AssignedUnit.ReadyState

            AUReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState

            AUReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState

            My.Component.ApplicationManager.Activate(False)

            'Le dossier existe?
            oJalralorFolder = Me.pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)
            AUReadyState = My.Component.PreTest.JalralorFolderExists(oJalralorFolder, Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState

            'Le Dossier est-il actif?
            AUReadyState = My.Component.PreTest.isJalralorFolderActive(oJalralorFolder, Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState

            AUReadyState = My.Component.PreTest.isCurrentViewActive(Me.Resources.GetStringValue("category_viewname"), oJalralorFolder, Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState

            'Le Nombre d'items est-il Correct?
            AUReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oJalralorFolder, Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState

            AUReadyState = My.Component.PreTest.hasAllCorrectItemsInJalralorFolder(oJalralorFolder, Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState

            'Est-ce que la catégorie existe toujours?
            Dim i As Integer
            ' Categories are checked from 1 to 3, so when several are gone the returned ReadyState
            ' comes from the lowest-numbered one.
            For i = 1 To 3
                AUReadyState = My.Component.PreTest.hasStillCategory(Me.Resources.GetStringValue("category_name_" + i.ToString), Me.Resources)
                If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU7x5118_PreTest_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the exercise into result, which is assigned before the Try so it is set even when a
    ''' check throws. Every graded outcome returns ReadyState Ok; pass or fail is carried only by
    ''' Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oContact1 As OutlookInterop.ContactItem = Nothing
        Dim oContact2 As OutlookInterop.ContactItem = Nothing
        Dim oJalralorFolder As OutlookInterop.MAPIFolder = Nothing
        Const _SCORE_ As Integer = 100
        TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)

        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            oJalralorFolder = Me.pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)

            ' The untouched-contacts check runs first, so any change to contacts 9 to 14 gives
            ' Response_B even when contacts 15 and 16 are right.
            If otherChangesCategory(oJalralorFolder) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' These two tagged contacts are the ones whose categories decide the score.
            oContact1 = Me.pioJalralorManager.getObjectTaggedFromFolder("contact-15", oJalralorFolder)
            oContact2 = Me.pioJalralorManager.getObjectTaggedFromFolder("contact-16", oJalralorFolder)

            ' Or evaluates both sides, so both contacts are read every time. A Nothing category
            ' string is caught here because hasCategory calls Split on it, which would throw.
            If oContact1.Categories Is Nothing Or oContact2.Categories Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Passing needs category_name_3 among the semicolon-separated entries of both
            ' contacts; other categories beside it do not change the result.
            If Not hasCategory(oContact1) Or Not hasCategory(oContact2) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A full pass gives the fixed score of 100; every failing branch above gives 0.
            result.Score = _SCORE_
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU7x5118_Test_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise once the common checks pass. It restores the saved user parameters,
    ''' empties the Categories of every contact item in the working folder, then removes each
    ''' category whose flag Init set and that still exists. Items that are not contacts are left as
    ''' they are.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oInspector As OutlookInterop.Inspector = Nothing
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing, oItem As Object
        TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            Dim AUReadyState As AssignedUnit.ReadyState

            AUReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If AUReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return AUReadyState

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)
            oFolder = Me.pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)
            ' Only ContactItem entries are cast and cleared; the type test lets other item kinds
            ' in the folder pass without a cast error.
            For Each oItem In oFolder.Items
                If TypeOf oItem Is OutlookInterop.ContactItem Then
                    CType(oItem, OutlookInterop.ContactItem).Categories = ""
                End If
            Next
            oFolder = Nothing

            ' Each removal is guarded twice: the flag limits it to categories Init added, and the
            ' Nothing lookup skips a category that no longer exists.
            If bAddCategory1 = True Then
                If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_1")) Is Nothing Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_1"))
                End If
            End If

            If bAddCategory2 = True Then
                If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_2")) Is Nothing Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_2"))
                End If
            End If

            If bAddCategory3 = True Then
                If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_3")) Is Nothing Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_3"))
                End If
            End If


            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU7x5118_TestComplete_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns True when any untouched contact was altered: contact-9 to contact-12 must hold
    ''' exactly category_name_1, and contact-13 and contact-14 exactly category_name_2. The whole
    ''' Categories string is compared, so adding a second category also counts. With category_name_1
    ''' set to Alpha, a contact-10 holding Alpha; Gamma differs from Alpha and returns True. The
    ''' first mismatch ends the search.
    ''' </summary>
    Private Function otherChangesCategory(ByVal ofolder As OutlookInterop.MAPIFolder) As Boolean
        Dim oContact As OutlookInterop.ContactItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try

            Dim i As Integer
            For i = 9 To 12
                oContact = Me.pioJalralorManager.getObjectTaggedFromFolder("contact-" & i.ToString, ofolder)
                ' A contact with no categories at all counts as changed.
                If oContact.Categories Is Nothing Then Return True
                If oContact.Categories <> Me.Resources.GetStringValue("category_name_1") Then Return True

            Next i
            For i = 13 To 14
                oContact = Me.pioJalralorManager.getObjectTaggedFromFolder("contact-" & i.ToString, ofolder)
                If oContact.Categories Is Nothing Then Return True
                If oContact.Categories <> Me.Resources.GetStringValue("category_name_2") Then Return True

            Next
            Return False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du otherChangesCategory de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU7x5118_noOtherChangesCategory_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw myException
        End Try
    End Function

    ''' <summary>
    ''' Splits the Categories string on semicolons and trims each entry before comparing it with
    ''' category_name_3, so neither position nor spacing matters. Alpha; Gamma becomes Alpha and
    ''' Gamma after trimming, and a category_name_3 of Gamma matches the second entry. An empty
    ''' string yields one empty entry and returns False.
    ''' </summary>
    Private Function hasCategory(ByVal oContact As OutlookInterop.ContactItem) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim categoryList() As String
        Dim i As Integer

        Try
            ' A Nothing Categories string makes Split throw here; the exception is wrapped with
            ' hasCategory's error number, which is why Test checks for Nothing before calling.
            categoryList = oContact.Categories.Split(CChar(";"))
            For i = 0 To categoryList.Length - 1
                If categoryList(i).Trim = Me.Resources.GetStringValue("category_name_3") Then Return True
            Next i
            Return False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du hasCategory de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU7x5118_hasCategory_Error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw myException
        End Try
    End Function

End Class
