' Runs one Outlook exercise through the assigned-unit lifecycle. PreInit and Init check the
' application, save the user's settings and show the Inbox. InitComplete moves the reading pane to
' the right, and Test scores the learner on whether it is now at the bottom. The helpers created
' in the constructor last for the whole instance, so the pane state that InitComplete records in
' pioUserParameters is what TestComplete later restores through restoreReadingPane. Each phase
' returns the first non-Ok ReadyState from its checks; every phase except Test otherwise defers to
' the base, and each wraps unexpected exceptions with its own number from enuExceptionNumber.
#Region " Imports "

Imports System.Diagnostics
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

#End Region

Friend Class AU7x4103

    Inherits Base.V1.AssignedUnit.Manager

#Region " Constructor "

#End Region

#Region " privates objects "

    ''' <summary>
    ''' Carries the learner's settings across phases: SaveParamUser fills it in PreInit,
    ''' InitComplete stores the original reading-pane state in its readingPane member, and
    ''' TestComplete and restoreReadingPane read it back to undo the exercise's changes.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Private pioJalralorManager As Tools.JalralorFolderManager
    ''' <summary>
    ''' Supplies the reading-pane state and the folder display and restore operations used across
    ''' the phases; Test and restoreReadingPane compare its readingPane() result with
    ''' Tools.Common.enuStateReadingPane values.
    ''' </summary>
    Private pioCommon As Tools.Common

    ''' <summary>
    ''' The helpers are created once per instance, so state saved in the early phases is still
    ''' present when TestComplete runs on the same object.
    ''' </summary>
    Public Sub New()
        pioUserParameters = New Tools.UserParameters
        pioJalralorManager = New Tools.JalralorFolderManager
        pioCommon = New Tools.Common
    End Sub

#End Region

#Region " properties "

    '===================================================================================
    ' Nom      : Guid (Héritée doit être surchargée)
    '===================================================================================

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    '===================================================================================
    ' Nom      :  Paths
    ' Objet    :  Met à disposition le chemin du répertoire source
    '===================================================================================

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reinterprets the base class's pioPaths as the component-specific Paths type; Init
            ' reads SourceFilePath and FullPersonalPath from it, so the stored object must be a
            ' Component.Paths or the CType throws InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " Methods "
#Region " HTTP protocol Methods "


    '===================================================================================
    ' Nom      :  PreInit
    ' Objet    :  Méthode d'initialisation
    '===================================================================================
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' The DEBUT trace and Indent pair with the Unindent and FIN trace in Finally, which also
        ' runs on each early Return, so the trace indentation stays balanced however the method
        ' exits.
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Dim stReturn As Base.AssignedUnit.ReadyState
        ' The checks run in order and stop at the first one that does not report Ok: the
        ' application must exist and no external dialog may be open before user parameters are
        ' saved or the Inbox is shown, and the base PreInit runs only when every check passes.
        Try
            'vérification de l'existence de l'application
            stReturn = My.Component.PreInit.IsValidApplication(Resources)
            If stReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return stReturn
            End If

            'vérification de boite de dialogue ouverte par un process externe
            stReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If stReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return stReturn
            End If

            'activation du moteur de recherche rapide
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            'vérification de la présence d'une assigned unit d'un état supérieure
            stReturn = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If stReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return stReturn
            End If

            'mémorisation des paramètres utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)


            'Affichage du boite de réception
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)


            'Tâches finales
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            ' An exception already of the component's own type is rethrown unchanged so its
            ' original ErrorNumber survives; only other exceptions are wrapped below with the
            ' PreInit number.
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU7x4103_PreInit_Error
            Trace.TraceError("Error : " & objError.ToString)
            Throw objError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        'Base
        Return MyBase.PreInit()

    End Function

    '===================================================================================
    ' Nom      :  Init
    ' Objet    :  Méthode d'initialisation
    '===================================================================================
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oOutlookFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim objFolderInfosIn As Base.Component.FileInfos
        Dim objFolderInfosOut As Base.Component.FolderInfos
        Dim objFolderInfosOutLanguage As Base.Component.FolderInfos
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Try
            objFolderInfosOut = New Base.Component.FolderInfos
            objFolderInfosOut.SourceFolder = Paths.SourceFilePath

            objFolderInfosOut.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' Fetches the default Inbox through the MAPI namespace of the running Outlook instance
            ' and has pioCommon display it, so the exercise starts on the Inbox whatever folder
            ' was open.
            oOutlookFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            pioCommon.displayFolder(oOutlookFolder)
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU7x4103_Init_Error
            Trace.TraceError("Error : " & objError.ToString)
            Throw objError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            'libère la mémoire
            objFolderInfosOut = Nothing
            objFolderInfosIn = Nothing
            objFolderInfosOutLanguage = Nothing

        End Try

        'Base
        Return MyBase.Init()

    End Function

    '===================================================================================
    ' Nom      :  InitComplete
    ' Objet    :  Méthode d'initialisation
    '===================================================================================
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim commandBarButtonControl As Microsoft.Office.Core.CommandBarControl = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Try
            'Mise en place du volet de lecture à droite
            pioUserParameters.readingPane = pioCommon.readingPane()
            ' The pane state read just above is kept in pioUserParameters before anything changes,
            ' because restoreReadingPane later uses it both to decide whether to act and as the
            ' index of the command to run. For example, a pane that was Bottom is stored as Bottom
            ' here, the pane is switched to Right, and TestComplete switches it back to Bottom.
            If (pioUserParameters.readingPane <> Tools.Common.enuStateReadingPane.Right) Then
                ' Looks up the command bar control with ID 31134 in the active explorer, casts it
                ' to a popup and executes its entry at the index given by the Right enum value. If
                ' the lookup yields Nothing, the call on Controls fails and is reported with the
                ' InitComplete error number.
                commandBarButtonControl = _
                    CType(My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 31134), Microsoft.Office.Core.CommandBarPopup).Controls(Tools.Common.enuStateReadingPane.Right)
                commandBarButtonControl.Execute()
            End If
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU7x4103_InitComplete_Error
            Trace.TraceError("Error : " & objError.ToString)
            Throw objError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        'Base
        Return MyBase.InitComplete()

    End Function


    '===================================================================================
    ' Nom      :  PreTest
    ' Objet    :  Méthode de pré-test
    '===================================================================================

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim outlookFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim item As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        ' There are three gates in order: no higher-state assigned unit, an explorer exists, and
        ' the active explorer shows the Inbox. Any non-Ok answer is returned directly and the base
        ' PreTest is skipped.
        Try
            'vérification de la présence d'une assigned unit d'un état supérieure
            Dim stReturn As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If stReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return stReturn
            End If
            'vérification de la présence d'une intance de l'explorer
            stReturn = My.Component.PreTest.hasExplorer(Resources)
            If stReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return stReturn
            End If
            'activation de l'application
            My.Component.ApplicationManager.Activate()
            ' Activate is called before ActiveExplorer is read, so the explorer checked against
            ' the Inbox is taken after Outlook has been activated.
            stReturn = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, _
                Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
            If stReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return stReturn
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU7x4103_PreTest_Error
            Trace.TraceError("Error : " & objError.ToString)
            Throw objError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        'Base
        Return MyBase.PreTest()

    End Function

    '===================================================================================
    ' Nom      :  Test
    ' Objet    :  Méthode de test
    '===================================================================================
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim view As Microsoft.Office.Interop.Outlook.TableView = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        ' The result is created before the Try, so the ByRef argument is never left as Nothing,
        ' even when a check below throws.
        result = New Interfaces.AssignedUnit.Result

        ' The Inactive case must be tested before the Bottom check, because an inactive pane is
        ' also not Bottom and would otherwise get the Html_Response_A message instead of
        ' Html_Response_B.
        Try
            'Si le volet de lecture est inactif : Erreur
            If pioCommon.readingPane() = Tools.Common.enuStateReadingPane.Inactive Then
                result.Score = 0
                result.Message = Resources.GetStringValue( _
        "Html_Response_B")
                ' A wrong answer is still a completed test, so the ReadyState is Ok and only Score
                ' and Message distinguish failure from success.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Si le volet de lecture n'est pas en bas 
            If pioCommon.readingPane() <> Tools.Common.enuStateReadingPane.Bottom Then
                ' Worked case: the pane is left on Right, as InitComplete set it, so the Inactive
                ' test fails, this test succeeds, and the learner gets score 0 with
                ' Html_Response_A.
                result.Score = 0
                result.Message = Resources.GetStringValue( _
        "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the pane is Bottom, giving the full score of 100 with the
            ' well-done message; Test then returns a fresh Ok state and never calls the base Test.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU7x4103_Test_Error
            Trace.TraceError("Error : " & objError.ToString)
            Throw objError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        'Base
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '===================================================================================
    ' Nom      :  TestComplete
    ' Objet    :  Méthode de finalisation
    '===================================================================================
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim outlookFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        ' All restoration is skipped when ProgIdType.Get finds nothing for the
        ' Outlook.Application.12 ProgID; in that case only the base TestComplete runs.
        Try
            'S'il existe au moins une application Outlook
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then

                'recherche de la présence d'une assigned unit de fin de cours
                Dim stReturn As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
                ' A non-Ok answer from CommonTasks returns before the user parameters are
                ' restored, so the settings and reading pane stay as the exercise left them.
                If stReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return stReturn
                End If

                'restauration des paramètres utilisateur
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                ' restoreReadingPane reads ActiveExplorer, so it is called only while Outlook has
                ' at least one explorer open; with none, the saved pane state is not reapplied,
                ' but FinalTasks still runs.
                If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
                    restoreReadingPane()
                End If

                'tâches finales
                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU7x4103_TestComplete_Error
            Trace.TraceError("Error : " & objError.ToString)
            Throw objError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        'Base
        Return MyBase.TestComplete()

    End Function
    '===================================================================================
    ' Nom      :  restoreReadingPane
    ' Objet    :  Restaure l'état d'origine du volet de lecture
    '===================================================================================

    Public Sub restoreReadingPane()
        'test si le dossier de reception est courant
        Dim hasInbox As Boolean = False

        Dim commandBarButtonControl As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim outlookExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Dim view As Microsoft.Office.Interop.Outlook.TableView = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        ' When the current folder is not the Inbox, a second explorer is opened on the Inbox in
        ' normal display mode and hasInbox records this, so the folder restore at the end runs
        ' only in that case; otherwise the active explorer is used as is.
        Try
            'détermination si le dossier reception n'est pas le défault
            If pioCommon.getCurrentDefaultFolderType( _
                My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder) <> _
                Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox Then
                outlookExplorer = My.Component.ApplicationManager.Application.Explorers.Add( _
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder( _
                Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox), Microsoft.Office.Interop.Outlook.OlFolderDisplayMode.olFolderDisplayNormal)
                'definir le dossier reception
                hasInbox = True
            Else
                outlookExplorer = My.Component.ApplicationManager.Application.ActiveExplorer
            End If

            ' Acts only when the current pane state differs from the one InitComplete saved; the
            ' saved enum value then indexes the entries of the popup with control ID 31134 in the
            ' chosen explorer's command bars, and a Nothing entry is skipped rather than executed.
            If pioCommon.readingPane() <> pioUserParameters.readingPane Then
                commandBarButtonControl = _
                    CType(outlookExplorer.CommandBars.FindControl(, 31134), Microsoft.Office.Core.CommandBarPopup).Controls(pioUserParameters.readingPane)
                If Not (commandBarButtonControl Is Nothing) Then
                    commandBarButtonControl.Execute()
                End If
            End If

            'restauration du dossier de reception
            If hasInbox Then
                ' Puts back the folder held in pioUserParameters, needed only after an extra
                ' explorer had to be opened on the Inbox.
                pioCommon.restoreDefaultFolder(pioUserParameters)
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la procédure restoreReadingPane de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU7x4103_restoreReadingPane_Error
            Trace.TraceError("Error : " & objError.ToString)
            Throw objError
        Finally
            ' The local references are cleared on every exit path, whether the restore succeeded
            ' or threw.
            outlookExplorer = Nothing
            view = Nothing
            commandBarButtonControl = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Error numbers assigned to ErrorNumber when a method wraps an unexpected exception, one
    ''' distinct value per method, so the number alone identifies which phase of this unit failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        AU7x4103_PreInit_Error = 2043718
        AU7x4103_Init_Error = 2043719
        AU7x4103_InitComplete_Error = 2043720
        AU7x4103_PreTest_Error = 2043721
        AU7x4103_Test_Error = 2043722
        AU7x4103_TestComplete_Error = 2043723
        AU7x4103_restoreReadingPane_Error = 2043736

    End Enum
End Class
