#Region "Imports"

Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook

#End Region

''' <summary>
''' Drives the Outlook contacts exercise through the Manager phases PreInit, Init, InitComplete,
''' PreTest, Test and TestComplete.
''' </summary>
Friend Class AU7x4305
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enums"

    ''' <summary>
    ''' Consecutive error numbers 2043993 to 2043999, one for each phase. They are stored
    ''' through CUInt in ErrorNumber.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x4305_PreInit_Error = 2043993

        AU7x4305_Init_Error = 2043994

        AU7x4305_InitComplete_Error = 2043995

        AU7x4305_PreTest_Error = 2043996

        AU7x4305_Test_Error = 2043997

        AU7x4305_TestComplete_Error = 2043998

        AU7x4305_hasFieldCategory_Error = 2043999

    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Récupère le guid du plugin
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Chemins d'accés du plugin
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shadows Property Paths As Component.Paths
        Get
            ' This hides the base Paths. The stored value must be a Component.Paths, or the
            ' cast throws.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "UserParameters"

    ''' <summary>
    ''' objet UserParameters
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As New UserParameters

#End Region

#Region "JalralorFolderManager"

    ''' <summary>
    ''' objet JalralorFolderManager
    ''' </summary>
    ''' <remarks></remarks>
    Private pioJalralorManager As New JalralorFolderManager

#End Region

#Region "Common"

    ''' <summary>
    ''' objet Common
    ''' </summary>
    ''' <remarks></remarks>
    Private pioCommon As New Tools.Common

#End Region

#Region "DialogBox"

    ''' <summary>
    ''' objet DialogBox
    ''' </summary>
    ''' <remarks></remarks>
    Private pioDialogBox As New DialogBox

#End Region

#Region "Categories"

    ''' <summary>
    ''' Indique si les catégories ont été ajoutées par le plugin
    ''' </summary>
    ''' <remarks></remarks>
    Private bAddCategory1 As Boolean = False
    ''' <summary>
    ''' Each flag is True only when Init added that category because it was missing.
    ''' TestComplete removes only flagged categories, so categories the user already had are
    ''' kept.
    ''' </summary>
    Private bAddCategory2 As Boolean = False
    Private bAddCategory3 As Boolean = False

#End Region

#Region "PreInit()"

    ''' <summary>
    ''' Pré-Initialisation du plugin
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()

        Try

            'Check si la version d'application installée est validée par le plugin
            'Check si un explorer JALRALOR est actif
            'Fermeture du dialogbox de progression JALRALOR si toujours ouverte
            Dim objReadyState As ReadyState =
                My.Component.PreInit.IsValidApplication(Resources)

            ' Any non-Completed state ends PreInit at once. SaveParamUser and MyBase.PreInit
            ' are then not reached.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Interruption du plugin
                Return objReadyState
            End If

            ' Close DialogBox of progressBar JALRALOR if it is still open
            objReadyState =
                My.Component.PreInit.IsDialogBoxClosed(Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Interruption du plugin
                Return objReadyState
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' Common tasks in PreInit
            objReadyState =
                My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return objReadyState
            End If

            ' Enregistrement des parametres utilisateur courant
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' affichage de l'explorer
            pioCommon.displayExplorer(OlDefaultFolders.olFolderContacts, OlWindowState.olMaximized)

            'Next steps will be in the init method
            My.Component.PreInit.FinalTasks(Resources)

        Catch oie As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its own error number is
            ' kept. Any other exception is wrapped below with this phase's number.
            Throw

        Catch ex As System.Exception
            ' The inner exception is kept and the wrapped error is traced before it is thrown.
            Dim oie As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = CUInt(enuExceptionNumber.AU7x4305_PreInit_Error)}
            Trace.TraceError("Error : " & oie.ToString)
            Throw oie

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        'Next steps will take place in the init method
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init()"

    ''' <summary>
    ''' Initialisation du plugin
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        Dim oFld As MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Dim FileInfo As Client.Plugin.Base.Component.FileInfos
        Dim FolderInfo As Client.Plugin.Base.Component.FolderInfos
        Dim OtherFolderInfo As Client.Plugin.Base.Component.FolderInfos

        Try

            FolderInfo = New Client.Plugin.Base.Component.FolderInfos
            FolderInfo.SourceFolder = Paths.SourceFilePath
            FolderInfo.DestinationFolder = Paths(Resources)

            ' on crée le répertoire dans Outlook
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)
            ' The folder is read back after it is created. It is then the target for the
            ' contacts, the address book flag and the display.
            oFld = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            ' The range 1 To 3 matches the three flags and the resource keys category_name_1
            ' to category_name_3.
            For i As Integer = 1 To 3
                ' A category counts as missing only when Item returns Nothing.
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Resources.GetStringValue("category_name_" & i.ToString)) Is Nothing Then
                    ' The flag is set before Add. If Add throws, the flag is already True, so
                    ' TestComplete checks that the category exists before removing it.
                    If i = 1 Then bAddCategory1 = True
                    If i = 2 Then bAddCategory2 = True
                    If i = 3 Then bAddCategory3 = True
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Add(Resources.GetStringValue("category_name_" & i.ToString))
                End If
            Next

            'Create Subfolders, Contacts and assign them differents categories
            pioJalralorManager.createJalralorItems(oFld, Resources, Paths)

            'Affiche le dossier
            oFld.ShowAsOutlookAB = True
            pioCommon.displayFolder(oFld)

            My.Component.Init.FinalTasks(Resources)

        Catch oie As WindowsApplicationException
            Throw

        Catch ex As System.Exception
            Dim oie As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = CUInt(enuExceptionNumber.AU7x4305_Init_Error)}
            Trace.TraceError("Error : " & oie.ToString)
            Throw oie

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            FolderInfo = Nothing
            FileInfo = Nothing
            OtherFolderInfo = Nothing
        End Try

        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Finalisation : affichage de la vue JALRALOR
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        Dim oNewView As Microsoft.Office.Interop.Outlook.View = Nothing
        Dim oFld As MAPIFolder = Nothing
        Dim oNewField As ViewField = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Try

            ' The view is looked up by name on the default Contacts folder, not on the
            ' Jalralor folder.
            oNewView = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Views(Resources.GetStringValue("category_viewname"))

            'Réinitialise la vue
            CType(oNewView, TableView).Reset()

            ' on active la vue pour l'explorer active
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentView = oNewView
            ' The explorer's current view is read back and applied as a TableView. A view of
            ' any other type makes this cast throw.
            CType(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentView, TableView).Apply()

            'Ouvre le répertoire JALRALOR pour le rendre actif
            oFld = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            'Selectionne la boîte de réception
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(
                My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            )

            ' Sélectionne le dossier JALRALOR
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(oFld)

        Catch oie As WindowsApplicationException
            Throw

        Catch ex As System.Exception
            Dim oie As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = CUInt(enuExceptionNumber.AU7x4305_InitComplete_Error)}
            Trace.TraceError("Error : " & oie.ToString)
            Throw oie

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest()"

    ''' <summary>
    ''' Pré-test du plugin
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim oFld As MAPIFolder = Nothing
        Dim objContact As ContactItem = Nothing
        Dim objMsgBoxContent As New MessageBoxContent

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try

            Dim objReadyState As ReadyState

            ' Check if COM Server is accessible
            ' Check if Explorer is activated             
            objReadyState =
                My.Component.PreTest.CommonTasks(Resources)

            ' Each check returns its own non-Completed state unchanged. The checks run in a
            ' fixed order and stop at the first failure.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return objReadyState
            End If

            ' Verify if the Jalralor Explorer is active
            objReadyState =
                My.Component.PreTest.hasExplorer(Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return objReadyState
            End If

            ' On met l'application en avant plan
            My.Component.ApplicationManager.Activate()

            ' The folder is fetched before JalralorFolderExists runs, and that check is what
            ' stops the pre-test when the folder is missing.
            oFld = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            'Si le dossier Jalralor existe
            objReadyState =
                My.Component.PreTest.JalralorFolderExists(oFld, Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return objReadyState
            End If

            ' Est-ce que le dossier JALRALOR est le dossier courant ?
            objReadyState =
                My.Component.PreTest.isJalralorFolderActive(oFld, Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return objReadyState
            End If

            ' Est-ce que la vue est la vue JALRALOR ?
            objReadyState =
                My.Component.PreTest.isCurrentViewActive(Resources.GetStringValue("category_viewname"), oFld, Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return objReadyState
            End If

            ' Is JALRALOR Folder Number Items Correct ?
            objReadyState =
                My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oFld, Resources)

            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return objReadyState
            End If

            ' Vérifie que l'utilisateur a toujours les categories
            For i As Integer = 1 To 3
                objReadyState =
                    My.Component.PreTest.hasStillCategory(Resources.GetStringValue("category_name_" & i.ToString), Resources)

                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Return objReadyState
                End If
            Next

            ' Inclusive range: 8 contacts, tagged contact_9 to contact_16.
            For i_contact As Integer = 9 To 16

                ' Récupération du contact n° info
                objContact = CType(pioJalralorManager.getObjectTaggedFromFolder("contact_" & i_contact.ToString, oFld), ContactItem)

                'Check if all custom category labels are present in the contact
                If objContact IsNot Nothing AndAlso Not My.Component.PreTest.isCorrectContact(objContact, Resources, True) Then

                    With objMsgBoxContent
                        .Message = Resources.GetStringValue("General_Message_D")
                        .Title = Resources.GetStringValue("MessageBox_Title_Warning")

                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' The first contact that fails the check stops the loop. The learner gets
                    ' a warning dialog and the pre-test starts again.
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMsgBoxContent)

                End If

            Next

        Catch oie As WindowsApplicationException
            Throw

        Catch ex As System.Exception
            Dim oie As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = CUInt(enuExceptionNumber.AU7x4305_PreTest_Error)}
            Trace.TraceError("Error : " & oie.ToString)
            Throw oie

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        ' Toute les vérifications ont été validées
        ' Le rideau JALRALOR se ferme, le test peut démarrer
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test()"

    ''' <summary>
    ''' Test du plugin
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oNewView As Microsoft.Office.Interop.Outlook.View = Nothing
        Dim oFld As MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        'création du resultat de test
        result = New Result

        Try

            ' Test sets the same view and repeats the Inbox-then-Jalralor selection before
            ' reading the columns.
            oNewView = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Views(Resources.GetStringValue("category_viewname"))

            ' on active la vue pour l'explorer active
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentView = oNewView

            ' Récupère le dossier JALRALOR
            oFld = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            ' Selectionne la boîte de réception
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(
                My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            )

            ' Sélectionne le dossier JALRALOR
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(oFld)

            ' Si la colonne des catégories est toujours présente dans la vue
            If hasFieldCategory() Then

                ' The score is inverted. If the category column is still in the view, the
                ' exercise counts as failed with 0. The early Return still passes through
                ' Finally, so the trace is unindented.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when no column label matched, which is the one path that scores
            ' 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oie As WindowsApplicationException
            Throw

        Catch ex As System.Exception
            Dim oie As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = CUInt(enuExceptionNumber.AU7x4305_Test_Error)}
            Trace.TraceError("Error : " & oie.ToString)
            Throw oie

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete()"

    ''' <summary>
    ''' Finalisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        Dim Inspect As Inspector = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Try

            ' Si office 2007 pas installé n'exécute pas le code
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then

                Dim objReadyState As ReadyState

                ' Common Tasks in TestComplete
                objReadyState =
                    My.Component.TestComplete.CommonTasks(Resources)

                ' ReadyState different from 'Completed'
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    ' On retourne l'état
                    Return objReadyState
                End If

                ' Restauration des paramètres utilisateur : Pas dans le réseau AAV
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                ' Supression des catégories
                If bAddCategory1 Then
                    ' The Item check stops Remove from running on a category that is no longer
                    ' in the list, for example one the learner deleted.
                    If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Resources.GetStringValue("category_name_1")) IsNot Nothing Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Resources.GetStringValue("category_name_1"))
                    End If
                End If
                If bAddCategory2 Then
                    If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Resources.GetStringValue("category_name_2")) IsNot Nothing Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Resources.GetStringValue("category_name_2"))
                    End If
                End If
                If bAddCategory3 Then
                    If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Resources.GetStringValue("category_name_3")) IsNot Nothing Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Resources.GetStringValue("category_name_3"))
                    End If
                End If

                ' Next steps will be in OnTestComplete methods of Globals.ThisAddin.vb
                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch oie As WindowsApplicationException
            Throw

        Catch ex As System.Exception
            Dim oie As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = CUInt(enuExceptionNumber.AU7x4305_TestComplete_Error)}
            Trace.TraceError("Error : " & oie.ToString)
            Throw oie

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete

    End Function

#End Region

#Region "hasFieldCategory()"

    ''' <summary>
    ''' if the category column does not exist the function return ===> false
    ''' else the function return ===> true.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function hasFieldCategory() As Boolean
        ' Nothing is assigned before the Try, so Finally can be reached before the folder is
        ' fetched.
        Dim TabView As TableView = Nothing
        Dim oFld As MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".hasFieldCategory")
        Trace.Indent()

        Try

            ' récupérer le répertoire Jalralor
            oFld = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)
            ' This reads the folder's current view, not the view fetched by name. If the
            ' current view is not a TableView, the cast throws and is wrapped with the
            ' hasFieldCategory error number.
            TabView = CType(oFld.CurrentView, TableView)

            ' Traiter toutes les colonnes de la vue pour vérifier la présence de categorie
            For i As Integer = 1 To TabView.ViewFields.Count
                ' The match is on the column's display label against a resource string, not on
                ' the field's property name.
                If CType(TabView.ViewFields.Item(i), ViewField).ColumnFormat.Label = Resources.GetStringValue("var_categoryfield_name") Then
                    Return True
                End If
            Next

            Return False

        Catch oie As WindowsApplicationException
            Throw

        Catch ex As System.Exception
            Dim oie As New WindowsApplicationException("Une erreur est survenue durant la phase du hasFieldCategory de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = CUInt(enuExceptionNumber.AU7x4305_hasFieldCategory_Error)}
            Trace.TraceError("Error : " & oie.ToString)
            Throw oie

        Finally
            ' This runs on every exit from the method, including the early True and False
            ' returns and a wrapped exception. After the columns have been read, it removes a
            ' view named "JALRALOR" from the Jalralor folder.
            If oFld IsNot Nothing Then
                Try
                    If oFld.Views("JALRALOR") IsNot Nothing Then oFld.Views("JALRALOR").Delete()
                Catch exCleanup As System.Exception
                    Trace.TraceWarning("Warning : " & exCleanup.ToString)
                End Try
            End If
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".hasFieldCategory")
        End Try

    End Function

#End Region

End Class
