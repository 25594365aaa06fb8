' Runs one Outlook 2007 exercise through the base Manager's phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. The earlier phases check the environment, copy a file, create a
' working folder with its items and open the tagged mail "mail-4" in an inspector, with a reply
' window opened for the user. Test finds the open reply windows for that mail's subject and scores
' 100 only when exactly one exists and its To and CC recipients match contact names from the
' resources. The same pioUserParameters instance is filled and saved in PreInit and restored in
' TestComplete. For that reason the phases must run on one object, in order. Each method rethrows
' a WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports System.Reflection

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions

Imports Microsoft.Office.Core


'''<summary>
'''Internal reference to the assigned unit.
'''</summary>
'''<remarks>
'''<para>Start: 13/08/2008</para></remarks>	
Friend Class AU7x4110
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Exception Management Code "

    '''<summary>
    '''Exception List Using By This Class.
    '''</summary>
    '''<remarks>
    '''<para>Start: 13/08/2008</para></remarks>	
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' One error number per method, consecutive from 2043785. Each catch block stores its
        ''' number in ErrorNumber, so a trace identifies the phase that failed.
        ''' </summary>
        AU7x4110_PreInit_Error = 2043785
        AU7x4110_Init_Error = 2043786
        AU7x4110_InitComplete_Error = 2043787
        AU7x4110_PreTest_Error = 2043788
        AU7x4110_Test_Error = 2043789
        AU7x4110_TestComplete_Error = 2043790
        AU7x4110_getResponseMailFromInspector_Error = 2043791
        AU7x4110_closeAllResponseWindow_Error = 2043792
    End Enum

#End Region

#Region " Class Variables "

    ''' <summary>
    ''' These are created once per instance and shared by every phase. pioUserParameters in
    ''' particular carries state from PreInit to TestComplete.
    ''' </summary>
    Private pioUserParameters As UserParameters = New UserParameters
    Private pioJalralorManager As JalralorFolderManager = New JalralorFolderManager
    Private pioCommon As Tools.Common = New Tools.Common
    Private pioDialogBox As DialogBox = New DialogBox
#End Region

#Region " User Property"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

#Region " Public Property"
    '''<summary>
    '''Path where files will be copied.
    '''</summary>
    '''<value>Path where files will be copied.</value>
    '''<returns>Path where files will be copied.</returns>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths
        Get
            ' Shadows hides the base member of the same name. Code typed as this class gets the
            ' Outlook-specific Paths type, while code holding a base-class reference still reaches
            ' the base member.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Public Function "
    '''<summary>
    '''Before beginning of the Pre-Initialization phase.
    '''</summary>
    '''<returns>Return if Pre-Init has been going correctly.</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every method pairs this DEBUT line and Indent with an Unindent and FIN line in Finally,
        ' so trace indentation stays balanced even on early Return or exception.
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreInit")
        Trace.Indent()

        Try

            Dim red As ReadyState

            ' The checks run in a fixed order, and the first one that is not Ok is the one
            ' reported to the caller.
            red = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Each check returns its ReadyState as soon as it is not Ok. Saving user
            ' parameters and showing the inbox then do not happen, and MyBase.PreInit is not
            ' called.
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            red = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            'Box to choose unit or entire course
            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters)

            ' Launch all common tasks for PreInit phase
            red = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Resources)
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            ' This stores the parameters the dialog just filled. TestComplete later restores them
            ' from the same pioUserParameters field.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' The inbox is shown maximized before the final tasks run, so the exercise starts from
            ' a known window state.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' Final tasks
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch exp As WindowsApplicationException
            ' A WindowsApplicationException from a deeper call already carries its own
            ' ErrorNumber. It is rethrown as is so that number is not replaced by this method's.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this phase's number and traced before being
            ' thrown. The original exception is kept as the inner exception.
            Dim BuildEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            BuildEx.ErrorNumber = enuExceptionNumber.AU7x4110_PreInit_Error
            Trace.TraceError("Error : " & BuildEx.ToString())
            Throw BuildEx
        Finally
            ' Finally also runs when a check returns early from inside Try, so the FIN line is
            ' written on every exit path.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreInit")
        End Try

        ' This is reached only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

    '''<summary>
    '''Initialization phase.
    '''</summary>
    '''<returns>Return if Init has been going correctly.</returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Init")
        Trace.Indent()
        Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' One file pair, with its source and destination names taken from the resources, is
            ' copied from the source path into the user's personal path before the Outlook items
            ' are built.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

            ' The folder is created before it is fetched, so getJalralorFolder can return it
            ' on the next line.
            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            oFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            ' The items are created inside the folder just fetched. A later step needs this folder
            ' to hold "mail-4", since InitComplete and PreTest look it up there.
            pioJalralorManager.createJalralorItems(oFolder, Me.Resources, Me.Paths)
            pioCommon.displayFolder(oFolder)
            ' Final tasks
            My.Component.Init.FinalTasks(Me.Resources)
        Catch exp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As Exception
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            DirectCast(ex2, WindowsApplicationException).ErrorNumber = enuExceptionNumber.AU7x4110_Init_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Init")
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
        End Try

        ' The base Init is reached only if every step above completed without an exception.
        Return MyBase.Init()
    End Function

    '''<summary>
    '''After the Initialization phase.
    '''</summary>
    '''<returns>Return if InitComplete has been going correctly.</returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim CmdBarControl As CommandBarControl = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".InitComplete")
        Trace.Indent()

        ' Reply windows left over from an earlier run are closed first. Otherwise
        ' getResponseMailFromInspector could count them in Test, and more than one reply scores 0.
        Try
            'Fermeture de la fenêtre de réponse
            closeAllResponseWindow()

            oJalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            ' The tagged item is read from the working folder created in Init. If none is found
            ' and Nothing comes back, the Display call below fails and the error is wrapped as
            ' InitComplete_Error.
            oItem = pioJalralorManager.getObjectTaggedFromFolder("mail-4", oJalralorFolder)

            oItem.Display(Missing.Value)

            ' The popup is found by control id in the active explorer's command bars, and its
            ' first child control (Office collections are 1-based) is executed. A missing control
            ' yields Nothing and a NullReferenceException, and a control that is not a popup makes
            ' CType throw. Both end up wrapped as InitComplete_Error.
            CmdBarControl = CType(My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(Missing.Value, 31289, Missing.Value, Missing.Value), CommandBarPopup).Controls.Item(1)
            CmdBarControl.Execute()

            ' The mail's inspector is brought to the front and maximized only after the command
            ' has run.
            oItem.GetInspector.Activate()
            oItem.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            'Vide le dossier jalralor de son contenu précédent. 
            pioCommon.emptyTheFolder(Me.Resources, Me.Paths)

        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As Exception
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            DirectCast(ex2, WindowsApplicationException).ErrorNumber = enuExceptionNumber.AU7x4110_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            oJalralorFolder = Nothing
            oItem = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

    '''<summary>
    '''Before beginning of the Pre-Test phase.
    '''</summary>
    '''<returns>Return if Pre-Test has been going correctly.</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".PreTest")
        Trace.Indent()

        Try

            Dim red As ReadyState

            ' The checks run in order: common tasks, an open explorer, the working folder, its
            ' item count, the presence of "mail-4", and finally that mail being open. The first
            ' failure is returned and nothing after it runs.
            red = My.Component.PreTest.CommonTasks(Me.Resources)
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            red = My.Component.PreTest.hasExplorer(Me.Resources)
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            ' Outlook is activated before the folder lookups and the window changes that follow.
            My.Component.ApplicationManager.Activate()

            oJalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            red = My.Component.PreTest.JalralorFolderExists(oJalralorFolder, Me.Resources)
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            red = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oJalralorFolder, Me.Resources)
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            red = My.Component.PreTest.hasCorrectItemInFolder("mail-4", oJalralorFolder, Me.Resources, True)
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            ' The mail is taken from an open inspector, not from the folder. isObjectOpened then
            ' reports whether one was found.
            oItem = pioCommon.getObjectTaggedFromInspector("mail-4", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)

            red = My.Component.PreTest.isObjectOpened(oItem, Me.Resources)
            If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

            ' This runs only when every check passed, so the mail's window is maximized just
            ' before the test phase.
            oItem.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

        Catch exp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As Exception
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            DirectCast(ex2, WindowsApplicationException).ErrorNumber = enuExceptionNumber.AU7x4110_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".PreTest")
        End Try
        ' Return no error
        Return MyBase.PreTest()
    End Function

    '''<summary>
    '''Test phase
    '''</summary>
    '''<param name="result">Result class</param>
    '''<returns>Return if Test has been going correctly.</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim oItemResponse As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim lstMailItem As List(Of Microsoft.Office.Interop.Outlook.MailItem)
        Dim sTempTo As String = ""
        Dim sTempCC As String = ""
        Dim alTo As New List(Of String)

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".Test")
        Trace.Indent()

        ' The result is assigned before Try. Because it is ByRef, the caller holds a fresh Result
        ' even if an exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            oItem = pioCommon.getObjectTaggedFromInspector("mail-4", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' Replies are matched on the subject of the open tagged mail. If that mail cannot be
            ' found and Nothing is returned, reading Subject throws and the error is wrapped as
            ' Test_Error.
            lstMailItem = getResponseMailFromInspector(oItem.Subject)

            ' Zero replies gives Html_Response_A and several replies give Html_Response_C.
            ' Both score 0 but still return Ok, because a wrong answer is a result, not
            ' a plug-in failure.
            If lstMailItem.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf lstMailItem.Count > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' At this point the list holds exactly one reply.
            oItemResponse = lstMailItem.Item(0)
            oItemResponse.GetInspector.Activate()

            ' The To line is lowercased, stripped of every space and split on semicolons. For
            ' example, "Ann Lee; Bob Ray" becomes "annlee" and "bobray", which can be compared
            ' with resource names normalized the same way.
            alTo.AddRange(oItemResponse.To.ToLower.Replace(" ", "").Split(";"c))

            ' All four names (contacts 1, 2, 3 and 5) must be present for this check to pass.
            ' Extra recipients are not rejected, because only Contains is tested. VB's And
            ' evaluates every operand.
            If Not (alTo.Contains(Me.Resources.GetStringValue("contact-1_property_name").ToLower.Replace(" ", "")) And _
                    (alTo.Contains(Me.Resources.GetStringValue("contact-3_property_name").ToLower.Replace(" ", "")) And _
                    alTo.Contains(Me.Resources.GetStringValue("contact-2_property_name").ToLower.Replace(" ", ""))) And _
                    alTo.Contains(Me.Resources.GetStringValue("contact-5_property_name").ToLower.Replace(" ", ""))) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf oItemResponse.CC Is Nothing OrElse oItemResponse.CC.ToLower.Replace(" ", "") <> Me.Resources.GetStringValue("contact-4_property_name").ToLower.Replace(" ", "") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score requires exactly one reply, all four To names and the exact CC name.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As Exception
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            DirectCast(ex2, WindowsApplicationException).ErrorNumber = enuExceptionNumber.AU7x4110_Test_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            oItem = Nothing
            alTo = Nothing
            lstMailItem = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".Test")
        End Try

        ' Return no error
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '''<summary>
    '''After Test Phase.
    '''</summary>
    '''<returns>Return if TestComplete has been going correctly.</returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".TestComplete")
        Trace.Indent()

        Try


            ' The cleanup runs only when the lookup of this ProgID returns something. Otherwise
            ' the method goes straight to the base TestComplete.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                Dim red As ReadyState

                red = My.Component.TestComplete.CommonTasks(Me.Resources)
                If red.ReadyState <> ReadyState.EnuReadyState.Ok Then Return red

                ' The parameters saved in PreInit are restored from the same instance before the
                ' reply windows are closed.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)
                'Fermeture de la fenêtre de réponse
                closeAllResponseWindow()

                My.Component.TestComplete.FinalTasks(Me.Resources)
            End If

        Catch exp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As Exception
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            DirectCast(ex2, WindowsApplicationException).ErrorNumber = enuExceptionNumber.AU7x4110_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            oInspector = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".TestComplete")
        End Try

        Return MyBase.TestComplete()
    End Function

    '''<summary>
    '''Récupère le contenu de la fenetre inspector de réponse à un mail.
    '''</summary>
    '''<param name="sSubject">Sujet du mail</param>
    Private Function getResponseMailFromInspector(ByVal sSubject As String) As List(Of Microsoft.Office.Interop.Outlook.MailItem)
        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim lsrContent As New List(Of Microsoft.Office.Interop.Outlook.MailItem)

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".getResponseMailFromInspector")
        Trace.Indent()

        Try
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                ' The prefix is the response caption resource, one space, then the subject, all
                ' lowercased. With a caption value R and subject S, any window whose caption
                ' begins with "r s" matches, whatever follows.
                If oInspector.Caption.ToLower.StartsWith(Me.Resources.GetStringValue("var_responseCaption").ToLower & " " & sSubject.ToLower) Then
                    If TypeOf oInspector.CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem Then
                        ' Windows whose current item is not a MailItem are skipped even if their
                        ' caption matches. Every matching mail is kept, so the caller can tell
                        ' zero, one or several replies apart.
                        lsrContent.Add(oInspector.CurrentItem)
                    End If
                End If
            Next
        Catch exp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As Exception
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase du getResponseMailFromInspector de la classe : " & Me.GetType().ToString(), ex)
            DirectCast(ex2, WindowsApplicationException).ErrorNumber = enuExceptionNumber.AU7x4110_getResponseMailFromInspector_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            oFolder = Nothing
            oInspector = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".getResponseMailFromInspector")
        End Try

        ' The list is always returned, even when empty, so Test can rely on Count without checking
        ' for Nothing.
        Return lsrContent
    End Function

    '''<summary>
    '''Ferme les inspectors des fenetre de réponse a un mail
    '''</summary>
    Public Sub closeAllResponseWindow()
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString() & ".closeAllResponseWindow")
        Trace.Indent()

        Try
            'Il est nécessaire de passer 2 fois sur la boucle inspector car impossible de closer un inspector 
            'depuis un iteration de la boucle. Dans les tests, il arrive que 2 mails de réponses soit ouvert donc 2 passadges minimums.
            For nPassage As Integer = 1 To 2

                ' Indexes run from Count down to 1. Closing a window removes it from the
                ' collection, and walking backwards keeps the indexes not yet visited valid.
                For iInsp As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInsp)
                    ' The subject here comes from the mail-4 subject resource, not from the open
                    ' mail as in getResponseMailFromInspector. The two only agree while the mail's
                    ' subject matches that resource.
                    If oInspector.Caption.ToLower.StartsWith(Me.Resources.GetStringValue("var_responseCaption").ToLower & " " & Me.Resources.GetStringValue("mail-4_property_subject").ToLower) Then
                        ' olDiscard closes the reply without saving, so whatever the user typed in
                        ' it is lost.
                        oInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                Next
            Next
        Catch exp As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As Exception
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase du closeAllResponseWindow de la classe : " & Me.GetType().ToString(), ex)
            DirectCast(ex2, WindowsApplicationException).ErrorNumber = enuExceptionNumber.AU7x4110_closeAllResponseWindow_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            oInspector = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".closeAllResponseWindow")
        End Try
    End Sub

#End Region

End Class
