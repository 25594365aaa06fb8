Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports oOutlook = Microsoft.Office.Interop.Outlook
Friend Class AU7x4108
    Inherits Base.V1.AssignedUnit.Manager


    ''' <summary>
    ''' Filled in PreInit by QuickSearchDialogBox and SaveParamUser and given back to
    ''' RestoreParamUser in TestComplete, so this same instance must live across all phases.
    ''' </summary>
    Private pioUserParameters As UserParameters = New UserParameters
    Private pioJalralorManager As JalralorFolderManager = New JalralorFolderManager
    Private pioCommon As Tools.Common = New Tools.Common
    Private hwndTopMost As IntPtr ' Pour mettre en surimpression la fenetre word
    Private pioDialogBox As DialogBox = New DialogBox

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' Reads the base field pioPaths as Component.Paths; the cast fails if the base
            ' holds another type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region 'Propriétés

#Region "Enumérations"
    ''' <summary>
    ''' Each phase sets its own number as ErrorNumber on the exception it wraps, so the values
    ''' must stay distinct.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4107_PreInit_Error = 2043772
        AU7x4107_Init_Error = 2043773
        AU7x4107_InitComplete_Error = 2043774
        AU7x4107_PreTest_Error = 2043775
        AU7x4107_Test_Error = 2043776
        AU7x4107_TestComplete_Error = 2043777
    End Enum
#End Region 'Enumérations


#Region "Fonctions/Sub/Events Public"

    ''' <summary>Prépare l'environnement de l'application avant l'initialisation</summary>
    ''' <returns>ReadyStateEnu indiquant le résultat de l'opération 
    ''' (ReadyStateEnu.ReadyOK si tout s'est bien passé)
    ''' (ReadyStateEnu.ReadyFail s'il y a eu un problème durant l'opération)</returns>
    Public Overrides Function PreInit() As ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try

            'On test si l'application existe sur le poste de travail
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            ' With Exit Function, VB returns the current value of PreInit, so the failed
            ' ReadyState reaches the caller and MyBase.PreInit is skipped. The Finally block
            ' still balances the trace indent.
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

            'On test s'il y a déjà une boite de dialog ouverte qui gène
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

            ' Runs before SaveParamUser, on the same pioUserParameters object that
            ' SaveParamUser then receives.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            'Initialisation des données
            PreInit = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

            'On sauve les paramètres utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)


            'On affiche l'explorer
            pioCommon.displayExplorer(oOutlook.OlDefaultFolders.olFolderInbox, oOutlook.OlWindowState.olMaximized)

            'Tâches finales
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type go up unchanged so their own ErrorNumber is
            ' kept; any other exception is wrapped once with the number of this phase.
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4107_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        Return MyBase.PreInit()

    End Function

    ''' <summary>Initialise l'environnement de travail de la tâche pratique</summary>
    ''' <returns>ReadyStateEnu indiquant le résultat de l'opération 
    ''' (ReadyStateEnu.ReadyOK si tout s'est bien passé)
    ''' (ReadyStateEnu.ReadyFail s'il y a eu un problème durant l'opération)</returns>
    Public Overrides Function Init() As ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Dim objFolder As oOutlook.MAPIFolder = Nothing
        Dim pioFolderInfos As Base.Component.FolderInfos
        Dim pioFileInfos As Base.Component.FileInfos
        Try

            pioFolderInfos = New Base.Component.FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths(Resources)
            ' The first file's destination name is also the attachment name Test expects, so
            ' changing this key changes the expected answer.
            pioFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            pioFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            ' Both files are copied in one call after the list is complete; TestComplete later
            ' closes both by their destination names.
            Base.Component.FileSystem.FileCopy(pioFolderInfos)

            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks(Resources)


        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4107_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            pioFolderInfos = Nothing
            pioFileInfos = Nothing
        End Try

        Return MyBase.Init()
    End Function

    ''' <summary>Simule  une action réalisée par l'utilisateur</summary>
    ''' <returns>ReadyStateEnu indiquant le résultat de l'opération 
    ''' (ReadyStateEnu.ReadyOK si tout s'est bien passé)
    ''' (ReadyStateEnu.ReadyFail s'il y a eu un problème durant l'opération)</returns>
    Public Overrides Function InitComplete() As ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Dim objMailItem As oOutlook.MailItem = Nothing
        Try

            'Création d'un mail 
            objMailItem = DirectCast(My.Component.ApplicationManager.Application.CreateItem(oOutlook.OlItemType.olMailItem), oOutlook.MailItem)

            objMailItem.Body = Resources.GetStringValue("var_mailbody")
            objMailItem.Subject = Resources.GetStringValue("var_subject")
            objMailItem.To = pioJalralorManager.getUserNames(Resources, Resources.GetStringValue("mail-5_property_from"))

            ' PreTest and Test find this mail through getObjectTaggedFromInspector with the
            ' same "JALRALOR" name, so the three strings must stay identical.
            objMailItem.UserProperties.Add("JALRALOR", oOutlook.OlUserPropertyType.olText)
            objMailItem.Display()

            'On active la méthode de surimpression de la fenetre
            objMailItem.GetInspector().Activate()
            objMailItem.GetInspector.WindowState = oOutlook.OlWindowState.olMaximized
            ' Kept in a field because PreTest checks this handle with isActiveWindow;
            ' InitComplete must therefore run before PreTest. It is read after the inspector
            ' has been shown and activated.
            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle


        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4107_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            objMailItem = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

    ''' <summary>Vérifie si l'environnement dans lequel l'utilisateur a travaillé est propice pour l'exécution du test</summary>
    ''' <returns>ReadyStateEnu indiquant le résultat de l'opération 
    ''' (ReadyStateEnu.ReadyOK si tout s'est bien passé)
    ''' (ReadyStateEnu.ReadyFail s'il y a eu un problème durant l'opération)</returns>
    Public Overrides Function PreTest() As ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Dim objFolder As oOutlook.MAPIFolder = Nothing
        Dim objMailItem As oOutlook.MailItem = Nothing
        Try

            PreTest = My.Component.PreTest.CommonTasks(Resources)
            ' Each check assigns PreTest and exits on failure, so later checks, including the
            ' maximize below, run only when all earlier ones gave Ok.
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

            'Test si un explorateur existe
            PreTest = My.Component.PreTest.hasExplorer(Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

            'On active Outlook au premier plan
            My.Component.ApplicationManager.Activate()

            'Récupération du mail
            objMailItem = DirectCast(pioCommon.getObjectTaggedFromInspector("JALRALOR", oOutlook.OlItemType.olMailItem), oOutlook.MailItem)

            'Test si le mail est ouvert
            PreTest = My.Component.PreTest.isObjectOpened(objMailItem, Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

            'Test si la fenêtre d'Outlook est au premier plan
            PreTest = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

            'On maximise le mail
            objMailItem.GetInspector.WindowState = oOutlook.OlWindowState.olMaximized

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4107_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            objMailItem = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        Return MyBase.PreTest()

    End Function

    ''' <summary>Exécute le test correctif</summary>
    ''' <returns>ReadyStateEnu indiquant le résultat de l'opération 
    ''' (ReadyStateEnu.ReadyOK si tout s'est bien passé)
    ''' (ReadyStateEnu.ReadyFail s'il y a eu un problème durant l'opération)</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        Dim objMailItem As oOutlook.MailItem = Nothing
        result = New Interfaces.AssignedUnit.Result

        Try
            'Récupération du mail
            objMailItem = DirectCast(pioCommon.getObjectTaggedFromInspector("JALRALOR", oOutlook.OlItemType.olMailItem), oOutlook.MailItem)

            ' Checks run in a fixed order and each returns at once, so a mail with no
            ' attachment always gets Html_Response_A, even though the name check below would
            ' also fail. The Finally block still runs on these early returns.
            If objMailItem.Attachments.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' More than one attachment scores 0 even when one of them is the expected file, so
            ' attaching both copied files gives Html_Response_C.
            If objMailItem.Attachments.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Outlook collections start at 1, so Item(1) is the only attachment here. The
            ' comparison ignores case, e.g. "Report.DOCX" matches a resource value of
            ' "report.docx". A file named File_DestinationName_2, though copied in Init, gives
            ' Html_Response_B.
            If objMailItem.Attachments.Item(1).FileName.ToLower <> Resources.GetStringValue("File_DestinationName_1").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only for exactly one attachment whose name equals
            ' File_DestinationName_1.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4107_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            objMailItem = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        ' Test returns Ok itself and never calls MyBase.Test; a wrong answer is reported
        ' through result.Score, not through the ReadyState.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>ultimes méthodes d'action lors de la validation de la tâche</summary>
    ''' <returns>ReadyStateEnu indiquant le résultat de l'opération 
    ''' (ReadyStateEnu.ReadyOK si tout s'est bien passé)
    ''' (ReadyStateEnu.ReadyFail s'il y a eu un problème durant l'opération)</returns>
    Public Overrides Function TestComplete() As ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Dim objFolder As oOutlook.MAPIFolder = Nothing
        Dim objMailItem As oOutlook.MailItem = Nothing
        Try

            ' Everything below runs only when the ProgID "Outlook.Application.12" is
            ' registered; otherwise no settings are restored and no file is closed, yet
            ' MyBase.TestComplete is still returned.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then

                TestComplete = My.Component.TestComplete.CommonTasks(Resources)
                If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

                'On restaure la boite de dialog
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                'On ferme le premier fichier
                TestComplete = My.Component.TestComplete.CloseFile(Resources.GetStringValue("File_DestinationName_1"), Resources)
                ' A failure closing the first file stops here, leaving the second file open
                ' and FinalTasks not run.
                If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

                'On ferme le second fichier
                TestComplete = My.Component.TestComplete.CloseFile(Resources.GetStringValue("File_DestinationName_2"), Resources)
                If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then Exit Function

                'Tâches finales
                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4107_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            objMailItem = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()

    End Function

#End Region 'Fonctions/Sub/Events Public

End Class
