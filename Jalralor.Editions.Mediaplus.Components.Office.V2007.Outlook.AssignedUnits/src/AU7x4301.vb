' Grades an Outlook exercise in which the user must add a subfolder under the Inbox whose name
' matches the "var_folder_name" resource. PreInit runs the shared readiness checks, saves the user
' parameters and opens the Inbox maximized. InitComplete records the Inbox subfolders that already
' exist in oListInitFolder. Test and TestComplete call getListOfNewFolder, which compares the
' current subfolders with that record by EntryID. Test scores the result 0 or 100, and
' TestComplete restores the parameters and deletes the new folders. InitComplete must run before
' Test and TestComplete, because while oListInitFolder is empty every subfolder counts as new.
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU7x4301 : Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Attributes"
    ''' <summary>
    ''' PreInit passes this same instance to QuickSearchDialogBox and SaveParamUser, and
    ''' TestComplete passes it to RestoreParamUser, so it carries the saved settings from setup to
    ''' cleanup.
    ''' </summary>
    Dim pioUserParameters As New UserParameters
    Dim pioJalralorManager As New JalralorFolderManager()
    Dim pioCommon As New Tools.Common()
    Dim pioDialogBox As New DialogBox()

    Dim dDateInit As DateTime

    ''' <summary>
    ''' Gives equalItem its comparison target, because a Predicate receives only the list item.
    ''' Callers must assign it before each Exists call, and it keeps the last folder assigned.
    ''' </summary>
    Dim oCurrentFolder As OutlookInterop.MAPIFolder = Nothing
    ''' <summary>
    ''' Snapshot of the Inbox subfolders taken by InitComplete. It is only appended to, so calling
    ''' InitComplete twice adds each folder twice, which does not change the EntryID lookups.
    ''' </summary>
    Dim oListInitFolder As New List(Of OutlookInterop.MAPIFolder)
    ''' <summary>
    ''' Reassigned by Test and TestComplete from a fresh enumeration, so each phase sees the folders
    ''' present at the moment it runs.
    ''' </summary>
    Dim oListFinalFolder As New List(Of OutlookInterop.MAPIFolder)

#End Region

#Region "Public functions"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "Protected function"

    ''' <summary>
    ''' CType throws InvalidCastException if the base pioPaths holds something other than a
    ''' Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Récupère le chemin de base
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Overrides functions"
    ''' <summary>
    ''' Each check returns early with its non-Ok ReadyState, so MyBase.PreInit is reached only when
    ''' all checks pass. Finally still runs on an early return, so the trace indentation stays
    ''' balanced.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreInit")
        Trace.Indent()
        Try

            ' Initialisation des variables générales
            Dim oRS As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oRS
            End If

            oRS = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oRS
            End If

            ' Runs between the dialog-box check and CommonTasks, and fills pioUserParameters
            ' before SaveParamUser stores it.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            oRS = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oRS
            End If

            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Shows the Inbox so that the user starts in the folder under which the new subfolder
            ' is expected.
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            ' A bare Throw keeps the original stack trace, so errors that already carry a code
            ' pass up unchanged and are not wrapped twice.
            Throw ' l'exception est déjà catalogué win32, on la remonte telle quelle
        Catch ex As Exception
            ' Any other error is wrapped, tagged with the code for this phase from
            ' enuExceptionNumber and traced before it is thrown. The same pattern repeats in every
            ' phase below.
            Dim oWin32Ex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWin32Ex.ErrorNumber = enuExceptionNumber.AU7x4301_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWin32Ex.ToString())
            Throw oWin32Ex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreInit")
        End Try

        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Builds a FolderInfos from the source and destination paths and opens the explorer's current
    ''' folder. The FolderInfos is not passed anywhere else before the Finally block clears it.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Init")
        Trace.Indent()
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oFolderInfosDest As FolderInfos
        Try

            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            Throw ' l'exception est déjà catalogué win32, on la remonte telle quelle
        Catch ex As Exception
            Dim oWin32Ex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWin32Ex.ErrorNumber = enuExceptionNumber.AU7x4301_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWin32Ex.ToString())
            Throw oWin32Ex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Init")

            ' Clears the locals in Finally, so they are cleared on both the success path and the
            ' error path.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosDest = Nothing
        End Try

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Takes the baseline of subfolders that exist directly under the Inbox. Nested folders are not
    ''' enumerated, so a folder created deeper down is never detected.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim oOutlookDefaultFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".InitComplete")
        Trace.Indent()
        Try
            oOutlookDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)

            ' MAPIFolder references are kept rather than names, because the later comparisons use
            ' EntryID, which does not change when a folder is renamed.
            For Each oFolder In oOutlookDefaultFolder.Folders
                oListInitFolder.Add(oFolder)
            Next
        Catch ex As WindowsApplicationException
            Throw ' l'exception est déjà catalogué win32, on la remonte telle quelle
        Catch ex As Exception
            Dim oWin32Ex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oWin32Ex.ErrorNumber = enuExceptionNumber.AU7x4301_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWin32Ex.ToString())
            Throw oWin32Ex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Activates Outlook only after CommonTasks and hasExplorer both return Ok, and any failing
    ''' check returns before that call.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oMail As OutlookInterop.AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreTest")
        Trace.Indent()
        Try

            Dim oRS As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oRS
            End If

            oRS = My.Component.PreTest.hasExplorer(Resources)
            If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oRS
            End If

            ' on active l'application pour avoir les tests.
            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            Throw ' l'exception est déjà catalogué win32, on la remonte telle quelle
        Catch ex As Exception
            Dim oWin32Ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oWin32Ex.ErrorNumber = enuExceptionNumber.AU7x4301_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWin32Ex.ToString())
            Throw oWin32Ex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreTest")
        End Try

        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Grading, for example: if the baseline held Archive and Clients and the Inbox now holds
    ''' Archive, Clients and a folder named like the resource value, the new list has one entry,
    ''' findFolder matches it and the score is 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oOutlookDefaultFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Test")

        Trace.Indent()
        ' Assigned before any check, so every return path hands the caller a new Result object.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' On récupére la liste des nouveaux dossiers.
            oListFinalFolder = getListOfNewFolder()

            ' ===========================================================
            '   On vérifie si un nouveau dossier a été créé.
            ' ===========================================================
            If oListFinalFolder.Count = 0 Then

                ' No subfolder was added since InitComplete, so the user gets a score of 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ===========================================================
            '   On vérifie le dossier créé possède le nom adéquate.
            ' ===========================================================
            If oListFinalFolder.Exists(AddressOf findFolder) = False Then
                ' Exists returns True as soon as one new folder matches. Extra folders with other
                ' names therefore do not lower the score, but a wrongly named folder on its own
                ' scores 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Html_Response_A is used for both failure cases, so the message does not show which
            ' check failed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw ' l'exception est déjà catalogué win32, on la remonte telle quelle
        Catch ex As Exception
            Dim oWin32Ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oWin32Ex.ErrorNumber = enuExceptionNumber.AU7x4301_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWin32Ex.ToString())
            Throw oWin32Ex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Test")
        End Try

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup runs only when the ProgID lookup returns a value. Otherwise the method skips
    ''' straight to MyBase.TestComplete without restoring the parameters or deleting any folder.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Dim oOutlookDefaultFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".TestComplete")
        Trace.Indent()
        Try

            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then

                Dim oRS As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
                If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Return oRS
                End If

                ' Restores the settings that PreInit saved into the same pioUserParameters
                ' instance.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                oOutlookDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)
                ' Recomputes the new folders instead of trusting the list from Test, so a folder
                ' the user added or removed after grading is also handled.
                oListFinalFolder = getListOfNewFolder()

                For Each oFolder In oListFinalFolder
                    ' Each folder comes from oListFinalFolder itself, so equalItem finds its own
                    ' EntryID and every new folder, whatever its name, is passed to
                    ' deleteJalralorItem.
                    oCurrentFolder = oFolder
                    If oListFinalFolder.Exists(AddressOf equalItem) Then
                        pioJalralorManager.deleteJalralorItem(oFolder, Resources)
                    End If
                Next

                My.Component.TestComplete.FinalTasks(Resources)
            End If

        Catch ex As WindowsApplicationException
            Throw ' l'exception est déjà catalogué win32, on la remonte telle quelle
        Catch ex As Exception
            Dim oWin32Ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oWin32Ex.ErrorNumber = enuExceptionNumber.AU7x4301_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWin32Ex.ToString())
            Throw oWin32Ex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".TestComplete")
        End Try

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns the Inbox subfolders whose EntryID is absent from oListInitFolder. The result is
    ''' empty when nothing was added. Removed folders do not appear, since only current folders are
    ''' enumerated.
    ''' </summary>
    Private Function getListOfNewFolder() As List(Of OutlookInterop.MAPIFolder)
        Dim oRetList As New List(Of OutlookInterop.MAPIFolder)
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oOutlookDefaultFolder As OutlookInterop.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".getListOfNewFolder")
        Trace.Indent()
        Try

            oOutlookDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)
            For Each oFolder In oOutlookDefaultFolder.Folders

                ' Sets the shared target before Exists, because equalItem reads oCurrentFolder
                ' instead of taking a parameter.
                oCurrentFolder = oFolder
                ' Exists calls equalItem on each baseline folder until one EntryID matches. With
                ' an empty baseline it returns False, so the folder counts as new.
                If oListInitFolder.Exists(AddressOf equalItem) = False Then
                    oRetList.Add(oFolder)
                End If
            Next

        Catch ex As WindowsApplicationException
            Throw ' l'exception est déjà catalogué win32, on la remonte telle quelle
        Catch ex As Exception
            Dim oWin32Ex As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewFolder de la classe : " & Me.GetType().ToString(), ex)
            oWin32Ex.ErrorNumber = enuExceptionNumber.AU7x4301_getListOfNewFolder_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWin32Ex.ToString())
            Throw oWin32Ex
        Finally
            ' Drops the local COM references. oRetList still holds references to the folders it
            ' returns.
            oOutlookDefaultFolder = Nothing
            oFolder = Nothing

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".getListOfNewFolder")
        End Try

        Return oRetList
    End Function

    ''' <summary>
    ''' Predicate for List.Exists. It compares EntryID strings exactly, so the result depends on
    ''' oCurrentFolder having been set just before the call.
    ''' </summary>
    Private Function equalItem(ByVal item As OutlookInterop.MAPIFolder) As Boolean
        If item.EntryID = oCurrentFolder.EntryID Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Exists on the new-folder list. Both sides go through ToLower, so
    ''' "Clients" and "CLIENTS" match, but extra spaces or a different spelling do not.
    ''' </summary>
    Private Function findFolder(ByVal oFolder As OutlookInterop.MAPIFolder) As Boolean
        ' The expected name is read from the resources on every call, so changing the resource
        ' changes the name being graded without any code change.
        If oFolder.Name.ToLower() = Resources.GetStringValue("var_folder_name").ToLower() Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Enumerations"
    ''' <summary> Enumération des codes du composant </summary>
    Friend Enum enuExceptionNumber As Integer

        ''' <summary> Erreur de PreInit </summary>
        AU7x4301_PreInit_Error = 2043965

        ''' <summary> Erreur d'Init </summary>
        AU7x4301_Init_Error = 2043966

        ''' <summary> Erreur d'InitComplete </summary>
        AU7x4301_InitComplete_Error = 2043967

        ''' <summary> Erreur de PreTest </summary>
        AU7x4301_PreTest_Error = 2043968

        ''' <summary> Erreur de Test </summary>
        AU7x4301_Test_Error = 2043969

        ''' <summary> Erreur de TestComplete </summary>
        AU7x4301_TestComplete_Error = 2043970

        ''' <summary> Erreur de getListOfNewFolder </summary>
        AU7x4301_getListOfNewFolder_Error = 2043971

    End Enum
#End Region
End Class
