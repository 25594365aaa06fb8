Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Interfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports mp = Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.My.Component
Imports MSOutlook = Microsoft.Office.Interop.Outlook
Imports MSOffice = Microsoft.Office.Core


Friend Class AU7x4115
    Inherits V1.AssignedUnit.Manager

    'Déclaration Object
    Private pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' The same manager instance locates the practice folder in Init, PreTest and Test, always
    ''' under the Inbox.
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    'Exeptions
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase wraps unexpected errors with its own code, and the code is set on
        ''' WindowsApplicationException.ErrorNumber.
        ''' </summary>
        AU7x4115_PreInit_Error = 2043824
        AU7x4115_Init_Error = 2043825
        AU7x4115_InitComplete_Error = 2043826
        AU7x4115_PreTest_Error = 2043827
        AU7x4115_Test_Error = 2043828
        AU7x4115_TestComplete_Error = 2043829
        AU7x4115_isCorrectGroupField_Error = 2044036
    End Enum

    'Déclaration des variables globales
    Private Structure OrderBy
        Dim FromNameDisplay As String
        Dim FromNameNotDisplay As String
    End Structure
    ''' <summary>
    ''' Empty until InitComplete fills both fields.
    ''' </summary>
    Private arrangeBy As New OrderBy
    '-----------------------------------------------------------------
    'DECLARATION DES PROCEDURES ET FONCTIONS DU PLUGIN DE L'UNITE
    '   PROCEDURE PREINIT
    '   PROCEDURE INIT
    '   PROCEDURE INITCOMPLETE
    '   PROCEDURE PRETEST
    '   PROCEDURE TEST
    '   PROCEDURE TESTCOMPLETE
    '   FONCTIONS
    '-----------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        'Libellé : Valeur de Retour du Guid de la manipulation
        Get

        End Get
    End Property
    Protected Overloads Property Paths() As Component.Paths
        'Libellé : Property qui récupère l'instance du manager Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    '-----------------------------------------------------------
    'Libellé : Procedure pour préparer l'environnement de la manipulation 
    'Entrées : 
    'Sorties : 
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        ' Each check returns its non-Ok state straight away, which skips the later steps and
        ' MyBase.PreInit. SaveParamUser runs before the explorer is switched to the Inbox. It
        ' fills the same pioUserParameters that TestComplete later hands to RestoreParamUser.
        Try
            'Vérifier si outlook est bien installé
            Dim ireadyState As AssignedUnit.ReadyState
            ireadyState = mp.PreInit.IsValidApplication(Resources)
            If ireadyState.ReadyState <> EnuReadyState.Ok Then
                Return ireadyState
            End If

            'Vérifier si la boite de dialogue est fermée
            ireadyState = mp.PreInit.IsDialogBoxClosed(Resources)
            If ireadyState.ReadyState <> EnuReadyState.Ok Then
                Return ireadyState
            End If

            'Afficher la boite de dialogue j'ai déjà un outil de recherche
            mp.PreInit.QuickSearchDialogBox(pioUserParameters)

            'Effectuer des taches communes
            ireadyState = mp.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If ireadyState.ReadyState <> EnuReadyState.Ok Then
                Return ireadyState
            End If

            'Sauvagarder les parametres de l'utilisateur
            mp.PreInit.SaveParamUser(pioUserParameters, Resources)

            'Afficher l'explorer sur la boite de réception
            pioCommon.displayExplorer(MSOutlook.OlDefaultFolders.olFolderInbox, MSOutlook.OlWindowState.olMaximized)

            'Effectuer des taches finales
            mp.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its own ErrorNumber is
            ' kept. Any other exception is wrapped with this phase's code from
            ' enuExceptionNumber. Every phase follows this pattern.
            Throw
        Catch ex As Exception
            Dim dmError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            dmError.ErrorNumber = enuExceptionNumber.AU7x4115_PreInit_Error
            Trace.TraceError("Error : " & dmError.ToString)
            Throw dmError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try
        ' This line is reached only when every readiness check returned Ok.
        Return MyBase.PreInit()
    End Function
    '-----------------------------------------------------------
    'Libellé : Procédure de suppression ou de création de l'ESI et Création des éléments dans l'ESI
    'Entrées : 
    'Sorties : 
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim Folder As MSOutlook.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Dim FileA As BaseComponent.FileInfos = Nothing
        Dim Source As BaseComponent.FolderInfos = Nothing
        ' The scenario file is copied before any Outlook change, so a copy failure stops Init
        ' before the folder is touched. The folder must be created before getJalralorFolder
        ' fetches it, and createJalralorItems and displayFolder both use that fetched object.
        Try

            'Copie des fichiers du scénario dans le répertoire source 
            '-------------------------------------------------------------------------------------------
            Source = New BaseComponent.FolderInfos

            'Source folder
            Source.SourceFolder = Paths.SourceFilePath

            'Destination folder
            Source.DestinationFolder = Paths(Resources)

            'Ajout des fichiers à copier
            FileA = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is queued. Source and destination names come from Resources,
            ' and the copy runs in a single FileCopy call.
            Source.FileInfosList.Add(FileA)
            BaseComponent.FileSystem.FileCopy(Source)

            'Suppression de l'ESI et création des éléments dans l'ESI
            '--------------------------------------------------------------------------------------

            'Créer l'Jalralor Source Interactive 
            pioJalralorManager.createJalralorFolder(MSOutlook.OlDefaultFolders.olFolderInbox, Resources)

            'Récupérer l'objet de l'ESI
            Folder = pioJalralorManager.getJalralorFolder(MSOutlook.OlDefaultFolders.olFolderInbox, Resources)

            'Créer les différents éléments de l'ESI
            pioJalralorManager.createJalralorItems(Folder, Resources, Paths)

            'Afficher le dossier dans le volet de navigation
            pioCommon.displayFolder(Folder)

            'Afficher les taches finales
            mp.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim dmError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            dmError.ErrorNumber = enuExceptionNumber.AU7x4115_Init_Error
            Trace.TraceError("Error : " & dmError.ToString)
            Throw dmError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            ' The local references are dropped on every exit path, including after an
            ' exception.
            Source = Nothing
            FileA = Nothing
            Folder = Nothing
        End Try
        Return MyBase.Init()
    End Function
    '-----------------------------------------------------------
    'Libellé : Procedure pour préparer à la vue apprenant
    'Entrées : 
    'Sorties : 
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Cleared in Finally so the command bar reference is not kept after the call.
        Dim oComandBarButton As MSOffice.CommandBarControl = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        ' The reading pane is closed by executing the first control of a command bar popup
        ' found by ID. If that control is missing, or the active view is not a TableView, the
        ' cast or index fails and is reported as AU7x4115_InitComplete_Error.
        Try
            'Déclaration des paramètres par défaut de ma manipulation
            arrangeBy.FromNameDisplay = "urn:schemas:httpmail:fromname"
            ' These are the two schema names under which the sender field can appear. The
            ' group-by check accepts either one, but the sort-only form accepts only
            ' FromNameDisplay.
            arrangeBy.FromNameNotDisplay = "http://schemas.microsoft.com/mapi/proptag/0x0042001f"

            'Chercher le volet de lecture dans l'Outlook en cours
            oComandBarButton = CType(mp.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 31289), MSOffice.CommandBarPopup).Controls(1)

            'Fermer le volet de lecture
            oComandBarButton.Execute()

            'Affiché les élements par ordre d'envoi en groupe
            CType(mp.ApplicationManager.Application.ActiveExplorer.CurrentView, MSOutlook.TableView).ShowItemsInGroups = True

            'Vider le dossier SendSys
            pioCommon.emptyTheFolder(Resources, Paths)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim dmError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            dmError.ErrorNumber = enuExceptionNumber.AU7x4115_InitComplete_Error
            Trace.TraceError("Error : " & dmError.ToString)
            Throw dmError
        Finally
            oComandBarButton = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try
        Return MyBase.InitComplete()
    End Function
    '-----------------------------------------------------------
    'Libellé : Procedure pour vérifier si tout est bon avant de lancer la correction
    'Entrées : 
    'Sorties : 
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim Folder As MSOutlook.MAPIFolder = Nothing
        Dim mailItem As MSOutlook.MailItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        ' The order is common checks, an open explorer, window activation, then the folder's
        ' existence and activity. The first non-Ok state is returned without reaching
        ' MyBase.PreTest.
        Try
            'Vérifier si outlook est bien installé
            Dim ireadyState As AssignedUnit.ReadyState
            ireadyState = mp.PreTest.CommonTasks(Resources)
            If ireadyState.ReadyState <> EnuReadyState.Ok Then
                Return ireadyState
            End If

            'Vérifier si l'explorer est déjà ouvert
            ireadyState = mp.PreTest.hasExplorer(Resources)
            If ireadyState.ReadyState <> EnuReadyState.Ok Then
                Return ireadyState
            End If

            'Active la fenêtre Outlook si elle n'est pas active
            mp.ApplicationManager.Activate()

            'Récupérer l'ESI de l'utilisateur 
            Folder = pioJalralorManager.getJalralorFolder(MSOutlook.OlDefaultFolders.olFolderInbox, Resources)

            'Vérifie si l'ESI existe
            ireadyState = mp.PreTest.JalralorFolderExists(Folder, Resources)
            If ireadyState.ReadyState <> EnuReadyState.Ok Then
                Return ireadyState
            End If

            'Vérifier si l'ESI est active
            ireadyState = mp.PreTest.isJalralorFolderActive(Folder, Resources)
            If ireadyState.ReadyState <> EnuReadyState.Ok Then
                Return ireadyState
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim dmError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            dmError.ErrorNumber = enuExceptionNumber.AU7x4115_PreTest_Error
            Trace.TraceError("Error : " & dmError.ToString)
            Throw dmError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function
    '-----------------------------------------------------------
    'Libellé : Procedure pour vérifier la vue et le regroupement des éléments par expéditeur
    'Entrées : 
    'Sorties : Réponse est Vrai
    Public Overloads Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        'Variable locale
        Dim Folder As MSOutlook.MAPIFolder = Nothing
        Dim oView As MSOutlook.TableView = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        ' result is replaced before the Try, so the caller always receives a new Result, even
        ' when an exception follows.
        result = New Interfaces.AssignedUnit.Result
        ' Folder.CurrentView is converted to TableView. A non-table view therefore raises an
        ' exception here and ends as AU7x4115_Test_Error instead of a score.
        Try

            'Récupérer le dossier actif
            Folder = pioJalralorManager.getJalralorFolder(MSOutlook.OlDefaultFolders.olFolderInbox, Resources)

            'Déclaration de l'objet viewer 
            oView = Folder.CurrentView

            'Vérifier si la vue a été modifiée
            If oView.Name <> Resources.GetStringValue("var_actualViewName") Then
                ' If the view name differs from var_actualViewName, the score is 0 and the
                ' grouping is never checked. The #1 marker in the feedback is replaced by the
                ' learner's view name in bold.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", "<B>" & oView.Name & "</B>")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            'Vérifier si on affiche les éléments par ordre d'envoi en groupe
            If Not isCorrectGroupField(oView) Then
                ' The view is right but it is not grouped by sender, so the score is 0 with
                ' the fixed feedback.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' Both checks passed. The score is all or nothing: only 0 or 100 is ever set.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim dmError As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            dmError.ErrorNumber = enuExceptionNumber.AU7x4115_Test_Error
            Trace.TraceError("Error : " & dmError.ToString)
            Throw dmError
        Finally
            Folder = Nothing
            oView = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try
        Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
    End Function
    '-----------------------------------------------------------
    'Libellé : Procedure de post escution
    'Entrées : 
    'Sorties : 
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        ' All restore work runs only when the Outlook.Application.12 ProgID is registered.
        ' Otherwise user parameters are not restored, yet MyBase.TestComplete is still
        ' returned.
        Try
            'Vérifier si outlook est bien installé
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                Dim ireadyState As AssignedUnit.ReadyState
                ireadyState = mp.TestComplete.CommonTasks(Resources)
                If ireadyState.ReadyState <> EnuReadyState.Ok Then
                    Return ireadyState
                End If

                'Restaurer les parametres de l'utilisateur
                mp.TestComplete.RestoreParamUser(pioUserParameters)

                'Afficher les taches finales
                mp.TestComplete.FinalTasks(Resources)
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim dmError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            dmError.ErrorNumber = enuExceptionNumber.AU7x4115_TestComplete_Error
            Trace.TraceError("Error : " & dmError.ToString)
            Throw dmError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try
        Return MyBase.TestComplete()
    End Function
    '-----------------------------------------------------------
    '----------------  FONCTIONS ------------------
    Private Function isCorrectGroupField(ByVal oView As MSOutlook.TableView) As Boolean
        ' Returns True only for the two sender groupings below and False otherwise. The
        ' arrangeBy values are set only in InitComplete, so this check relies on InitComplete
        ' having run on the same instance.
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".isCorrectGroupField")
        Trace.Indent()
        ' First accepted form: no explicit group-by field, grouping switched on, and exactly
        ' one sort field, which is the sender under the display-name schema. AndAlso checks
        ' SortFields.Count before SortFields(1) is read, and the collection is 1-based.
        Try

            'Vérifier le nom de la colone trié
            If oView.GroupByFields.Count = 0 _
            AndAlso oView.ShowItemsInGroups = True _
            AndAlso oView.SortFields.Count = 1 _
            AndAlso oView.SortFields(1).ViewXMLSchemaName = arrangeBy.FromNameDisplay Then
                Return True
            End If

            ' Second accepted form: the first group-by field is the sender under either schema
            ' name. Only index 1 is compared, so further nested groupings after it still pass.
            ' Or evaluates both sides, and index 1 exists because Count > 0 is tested first
            ' with AndAlso.
            If oView.GroupByFields.Count > 0 _
            AndAlso (oView.GroupByFields(1).ViewXMLSchemaName = arrangeBy.FromNameDisplay _
            Or oView.GroupByFields(1).ViewXMLSchemaName = arrangeBy.FromNameNotDisplay) Then
                Return True
            End If

            Return False
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim dmError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            dmError.ErrorNumber = enuExceptionNumber.AU7x4115_isCorrectGroupField_Error
            Trace.TraceError("Error : " & dmError.ToString)
            Throw dmError
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".isCorrectGroupField")
        End Try
    End Function
End Class
