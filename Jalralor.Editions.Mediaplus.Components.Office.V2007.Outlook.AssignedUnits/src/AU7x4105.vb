Imports Microsoft.VisualBasic
Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
''' <summary>
'''   Classe liée à l'unité affectée : Créer un message.
''' </summary>
Class AU7x4105
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    '''   Identifiants des exceptions liées à la classe.
    ''' </summary>
    ''' <remarks>
    '''   Pour 700 : AU7x:4105 = 20X-4-3-760 à 765
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, 2043760 to 2043765, as given in the remarks. Each number
        ''' identifies the phase in which a wrapped error arose.
        ''' </summary>
        AU7x4105_PreInit_Error = 2043760 'Erreur lors de la phase de PréInit de la classe AU7x:4105 
        AU7x4105_Init_Error = 2043761 'Erreur lors de la phase de Init de la classe AU7x:4105 
        AU7x4105_InitComplete_Error = 2043762 'Erreur lors de la phase de InitComplete de la classe AU7x:4105 
        AU7x4105_PreTest_Error = 2043763 'Erreur lors de la phase de PréTest de la classe AU7x:4105 
        AU7x4105_Test_Error = 2043764 'Erreur lors de la phase de Test de la classe AU7x:4105 
        AU7x4105_TestComplete_Error = 2043765 'Erreur lors de la phase de TestComplete de la classe AU7x:4105 
    End Enum

    ''' <summary>
    '''   Chemins des fichiers utilisés pour l'unité affectée.
    ''' </summary>
    Protected Property Paths() As Office.V2007.Outlook.Component.Paths
        Get
            ' CType raises InvalidCastException if pioPaths holds anything other than an Outlook
            ' Component.Paths.
            Return CType(pioPaths, Office.V2007.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Office.V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    '''   Propriété qui retourne le Guid lié à l'unitée affectée depuis 
    '''   l'ID de l'unité affectée contenue dans la base de données.
    ''' </summary>
    ''' <returns>Guid of the AssignedUnit</returns>
    ''' <remarks>
    '''   <para>pour chaque nouvelle unité affectée, il y a lieu d'enregistrer son ID ainsi que son GUID
    '''    dans la base de données.
    '''   </para>
    ''' </remarks>
    Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    '''   Déclaration des variables d'utilisation de la classe
    ''' </summary>
    Dim pioUserParameters As New UserParameters
    Dim pioJalralorManager As New JalralorFolderManager
    Dim pioCommon As New Tools.Common
    Dim pioDialogBox As New DialogBox

    ''' <summary>
    '''   Le PreInit précise l’état dans lequel l’application est avant le début d’une session.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' This Indent is paired with the Unindent in the Finally block, so trace depth is restored
        ' on every exit path.
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()

        Dim hwnd As System.IntPtr
        Dim arrDialogBox As String()
        Dim intCount As Integer

        Try
            '*************************************
            '* [DEB] Code at PreInit stage
            '*************************************
            '1. Vérifier l'état de la version de l'application sur laquelle on travail [GENERIQUE] ****
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = _
                My.Component.PreInit.IsValidApplication(Resources)
            ' Each check returns its own non-Ready state at once. The later steps and the base
            ' PreInit are then skipped.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If
            '***********************************************************************************

            '2. Fermer les fenêtres de type dialogbox pour assurer la non ambiguité du OM **************
            arrDialogBox = Resources.GetStringValue("var_dialogboxnames").Split(";"c)

            ' Every named dialog box is closed before the session starts so that later object
            ' model calls do not run into an open dialog. IsDialogBoxClosed then checks the
            ' result.
            For intCount = 0 To arrDialogBox.Length - 1
                hwnd = pioDialogBox.getHwndWindow(arrDialogBox(intCount))
                ' A zero handle means no window with that name was found, so there is nothing to
                ' close.
                If hwnd.ToInt32() <> 0 Then
                    pioDialogBox.closeWindow(hwnd)
                End If
            Next
            '***********************************************************************************

            '3. Vérifier la fermeture des fenêtres de dialogue ***********************************
            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If
            '***********************************************************************************

            '4. Faire apparaitre la boite de dialogue de QuickSearch *****************************
            '   word, powerpoint, publisher, excel et e-learning
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)
            '***********************************************************************************

            '5. Vérifier les tâches communes pour le PreInitialisation ***************************
            ioReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If
            '***********************************************************************************

            '*************************************
            '* [FIN] Code at PreInit stage
            '*************************************

            '6. Sauvegarder les paramètres utilisateurs (cf RestoreParamUser dans la phase de TestComplete) *******
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            ' This runs after SaveParamUser, so the saved settings are captured before the
            ' explorer is switched to a maximized Inbox.
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            '7. Faire les tâches a effectuer avant de commencer la session ***********************
            My.Component.PreInit.FinalTasks(Resources)
            '************************************************************************************
        Catch WAEx As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged, so the error number set by
            ' the inner code is kept. Any other exception is wrapped with this phase's number.
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x4105_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Throw jalralorEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        ' The base PreInit is reached only when every check above returned Ready and no exception
        ' was thrown.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    '''   Le Init définit l’état dans lequel se réinstallera définitivement l’application après son aperçu.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objMailItem As OutlookInterop.MAPIFolder = Nothing
        Dim oFso As Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfo As Client.Plugin.Base.Component.FolderInfos
        Dim oStatistics As Object

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Try

            '*************************************
            '* [DEB] Code at Init stage
            '*************************************

            oFoldersInfo = New Client.Plugin.Base.Component.FolderInfos
            oFoldersInfo.SourceFolder = Paths.SourceFilePath
            oFoldersInfo.DestinationFolder = Paths(Resources)

            ' The Inbox is shown in the explorer so the session starts from the same folder that
            ' PreInit displayed.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))

            'Tâches à effectuer à la fin de la phase Init
            My.Component.Init.FinalTasks(Resources)

            '*************************************
            '* [FIN] Code at Init stage
            '*************************************
        Catch WAEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x4105_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Throw jalralorEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            oFoldersInfo = Nothing
            oFso = Nothing
            oStatistics = Nothing
        End Try

        Return MyBase.Init()
    End Function

    ''' <summary>
    '''   Le InitComplete précise l’état dans lequel sera l’application lorsqu’elle sera en session.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Dim objNewMailItem As OutlookInterop.MailItem = Nothing

        Try
            '*************************************
            '* [DEB] Code at InitComplete stage
            '*************************************
            objNewMailItem = My.Component.ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olMailItem)
            ' The JALRALOR user property tags this new message so that PreTest can find its
            ' inspector again by the same name. The two strings must stay identical.
            objNewMailItem.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
            ' Display opens the inspector window first, so the Activate and maximize calls below
            ' act on a visible window.
            objNewMailItem.Display()
            objNewMailItem.GetInspector.Activate()
            objNewMailItem.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized
            '*************************************
            '* [FIN] Code at InitComplete stage
            '*************************************
        Catch WAEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x4105_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Throw jalralorEx
        Finally
            ' This clears only the local reference. The message stays open in its inspector for
            ' the learner to work with.
            objNewMailItem = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    '''   Le PreTest est similaire au PreInit de la classe.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objMailItem As OutlookInterop.MAPIFolder = Nothing
        Dim objMessageTagged As OutlookInterop.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try
            '*************************************
            '* [DEB] Code at PreTest stage
            '*************************************

            '1.Vérifier les éléments communs du PreTest **********************************************
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If
            '*****************************************************************************************

            '   Verifier si la fenetre principale de l'application est ouverte
            ioReadyState = My.Component.PreTest.hasExplorer(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ioReadyState
            End If

            '2. Activer l'application  ****************************************************************
            '   Effectuer cette action lorsque qu'il y a une interaction avec l'ihm
            '******************************************************************************************
            My.Component.ApplicationManager.Activate()


            ' The tagged message is looked up again because the learner may have closed it since
            ' InitComplete. isObjectOpened decides whether the test can go on before the inspector
            ' is maximized below.
            objMessageTagged = pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem)
            '3. Vérifier si élément créé lors de l'Init est toujours ouvert 
            ioReadyState = My.Component.PreTest.isObjectOpened(objMessageTagged, Resources)
            ' A non-Ready state returns before the tagged message's inspector is touched, so its
            ' window state is only changed when the check passes.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'l'ouverture de l'élément lors du correction automatique sera de façon automatique. 
                Return ioReadyState
            End If
            '******************************************************************************************

            objMessageTagged.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized

            '*************************************
            '* [FIN] Code at PreTest stage
            '*************************************

        Catch WAEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x4105_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Throw jalralorEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try


        Return MyBase.PreTest()

    End Function

    ''' <summary>
    '''   Cette méthode est appelée habituellement à la suite de la méthode PreTest.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        ' The result is replaced before the Try block. The ByRef argument therefore always holds a
        ' fresh Result, even when an early return or an exception leaves it unscored.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            '*************************************
            '* [DEB] Code at Test stage
            '*************************************
            '   Description de l'unité affectée :
            '1er cas : La boite de dialogue n'est pas ouverte et le message n'est pas ouvert.
            '2eme cas : La boite de dialogue est ouverte et le message n'est pas ouvert.
            '3eme cas : La boite de dialogue n'est pas ouverte et le message est ouvert.
            '4eme cas : La boite de dialogue et le message ne peuvent être ouverte en meme temps.
            Dim arrDialogBox As String()

            arrDialogBox = Resources.GetStringValue("var_dialogboxnames").Split(";"c)

            Dim hwndDialogbox As System.IntPtr
            Dim hwndObject As System.IntPtr

            ' Only the first two names in var_dialogboxnames are used here. Index 0 is the dialog
            ' box that earns full marks, and index 1 is the window that earns response B. The
            ' resource must therefore list at least two names in this order.
            hwndDialogbox = pioDialogBox.getHwndWindow(arrDialogBox(0))
            hwndObject = pioDialogBox.getHwndWindow(arrDialogBox(1))

            ' Both windows missing means the learner opened nothing expected. This scores 0 with
            ' response A. Both handles are tested with And, so both lookups have already run.
            If hwndDialogbox.ToInt32() = 0 And hwndObject.ToInt32() = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' Returning here skips the final Return, but the Finally block still closes the
                ' trace indentation.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf hwndDialogbox.ToInt32() = 0 And hwndObject.ToInt32() <> 0 Then
                ' The second window is brought to the front so the learner sees the window they
                ' actually opened next to response B.
                pioDialogBox.setForeGroundHwnd(hwndObject)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' This branch is reached whenever the index 0 dialog box is found, whether or not
                ' the second window is also open. It always scores 100 and brings the dialog box
                ' to the front.
                pioDialogBox.setForeGroundHwnd(hwndDialogbox)
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

            '*************************************
            '* [FIN] Code at test stage
            '*************************************

        Catch WAEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x4105_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Throw jalralorEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        ' Only the full-marks branch reaches this line, because the two zero-score branches return
        ' earlier.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    '''   La méthode TestComplete est appelée lorsque l’utilisateur quitte le programme dans la phase de test.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim hwnd As System.IntPtr
        Dim objMailItem As OutlookInterop.MAPIFolder = Nothing
        Dim objDialogueBox As Object = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Try
            '*************************************
            '* [DEB] Code at TestComplete stage
            '*************************************
            '0. Vérifier si réellement Outlook est ouvert ********************************************
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then

                '1. Vérifier les éléments communs du TestComplete *****************************************
                '   Voir fonction Common
                Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = _
                     My.Component.TestComplete.CommonTasks(Resources)
                If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return ioReadyState
                End If
                '******************************************************************************************

                '2. Technique de récupération des paramètres sauvegardés ********************************************
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                Dim Cpt As Integer
                Dim arrDialogBox As String()
                ' The same resource list drives the closing loop in PreInit, so both phases close
                ' the same set of windows.
                arrDialogBox = Resources.GetStringValue("var_dialogboxnames").Split(";"c)
                For Cpt = 0 To arrDialogBox.Length - 1
                    ' On the first pass only, the active explorer's window is found through its
                    ' caption and maximized before any dialog box is closed.
                    If Cpt = 0 Then
                        hwnd = pioDialogBox.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption)
                        pioDialogBox.showHwndWindow(hwnd, DialogBox.enuWindowShowStyle.ShowMaximized)
                    End If
                    ' Every name in the list is closed here, including index 0. A zero handle
                    ' means the window was not found and is skipped.
                    hwnd = pioDialogBox.getHwndWindow(arrDialogBox(Cpt))
                    If hwnd.ToInt32() <> 0 Then
                        pioDialogBox.closeWindow(hwnd)
                    End If
                Next

                My.Component.TestComplete.FinalTasks(Resources)
            End If

            '*************************************
            '* [FIN] Code at testcomplete stage
            '*************************************
        Catch WAEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x4105_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Throw jalralorEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()

    End Function

End Class
