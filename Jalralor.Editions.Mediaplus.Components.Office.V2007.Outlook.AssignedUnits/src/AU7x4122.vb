' Runs one Outlook exercise in which the user must give a category to the contact tagged
' "contact-9" inside a dedicated contacts folder. Each overridden lifecycle method runs its steps
' in order, returns the first ReadyState that is not Ok, and otherwise ends by calling the base
' implementation. Three pieces of state are shared across phases. PreInit saves interface settings
' into pioUserParameters, and TestComplete restores them. InitComplete sets bAddCategory when it
' creates the category, and TestComplete reads it. Init builds and shows the folder through
' pioJalralorManager, PreTest checks that folder again, and Test grades the contact's Categories
' against the resource category name.
Option Strict On

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.My
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports MsOutlook = Microsoft.Office.Interop.Outlook


''' <summary>
''' Classe d'exercice 7.4.1.2
''' </summary>
Class AU7x4122
    Inherits V1.AssignedUnit.Manager

#Region "declarations"
    ''' <summary>Contient tous les parametres de l'ainterface utilisateur d'Outlook susceptibles d'etre modifie par l'exercice. Entre autre la barre de commande ou le panneau de lecture ...</summary>
    Private pioUserParameters As New UserParameters
    ''' <summary>Contient toute les fonctions necessaires a la manipulation de dossier "Jalralor". Entre autre la suppression, la creation, les droits ... </summary>
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>Contient toute les fonctions utiles a l'application. Fonction general.</summary>
    Private pioCommon As New Tools.Common
    ''' <summary>Concerne les fonctions sur les boites de dialogues ( popup standard Outlook )</summary>
    Private pioDialogBox As New DialogBox
    ''' <summary>Flag de categorie </summary>
    Private bAddCategory As Boolean = False
#End Region

#Region "properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the inherited Paths so callers in this class get the exercise-specific
    ''' Component.Paths type instead of the base type. Both accessors read and write the inherited
    ''' pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType on a reference type throws InvalidCastException if pioPaths holds some other
            ' Paths type, so the cast only succeeds when the stored value really is a
            ' Component.Paths.
            Return CType(Me.pioPaths, Component.Paths)
        End Get

        Set(ByVal Value As Component.Paths)
            ' The setter stores the value without conversion because Component.Paths is assignable
            ' to the field; the type check only happens when reading.
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "methods"

#Region "Classic Assigned Unit Life Cycle"
    ''' <summary>
    ''' Prepares Outlook before the exercise starts. It checks the application and any open dialog,
    ''' saves user parameters, and maximises a contacts explorer. Each gate that fails returns its
    ''' ReadyState at once, and the base PreInit is skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        ' Indent is paired with Unindent in the Finally block, so trace nesting stays balanced on
        ' early returns and on exceptions alike.
        Trace.Indent()
        Try

            '-----------------------------------------------------------------------------
            ' Tests parametre client Outlook
            '-----------------------------------------------------------------------------
            Dim rs As ReadyState
            ' Application validity is checked first; none of the later steps touch Outlook until
            ' this gate returns Ok.
            rs = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If

            '-----------------------------------------------------------------------------
            ' Popup Away
            '-----------------------------------------------------------------------------
            rs = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If


            '-----------------------------------------------------------------------------
            ' Quick Search 
            '-----------------------------------------------------------------------------
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)
            '-----------------------------------------------------------------------------
            ' Fermeture eventuels explorer
            ' Save Paramétre utilisateur Quicksearch, DialogBox
            '-----------------------------------------------------------------------------
            rs = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' CommonTasks gets the process name as well as the resources; a non-Ok result stops
            ' PreInit before any user parameter is saved.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If

            '-----------------------------------------------------------------------------
            ' Sauvegarde les paramètres utilisateur susceptibles d'être modifié
            ' par l'exercice
            '-----------------------------------------------------------------------------
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            '-----------------------------------------------------------------------------
            ' Affichage de l'explorer
            '-----------------------------------------------------------------------------
            pioCommon.displayExplorer(MsOutlook.OlDefaultFolders.olFolderContacts, MsOutlook.OlWindowState.olMaximized)

            '-----------------------------------------------------------------------------
            ' Enregistrement du temps pris par les procédures de PreInit()
            '-----------------------------------------------------------------------------
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so an error number set deeper
            ' down is kept. Only other exception types are wrapped below.
            Throw
        Catch ex As Exception
            Dim oioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The wrapper gets the PreInit-specific code from enuExceptionNumber, so a logged
            ' error identifies which phase failed.
            oioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x4122_PreInit_Error)
            Trace.TraceError("Error : " & oioEx.ToString)
            Throw oioEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        ' Reached only when every gate returned Ok and nothing threw. The base class result
        ' becomes the phase result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Creates the exercise folder under the default contacts folder, fills it with the predefined
    ''' items, exposes it as an address book and displays it. The folder-info locals are cleared in
    ''' Finally whatever the outcome.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Dim oioMapiFolder As MsOutlook.MAPIFolder = Nothing
        Dim ocFiles As FileInfos
        Dim ocFolders As FolderInfos
        Dim ocFolder As FolderInfos

        Try

            '-----------------------------------------------------------------------------
            ' Permet la copie des fichiers eventuel d'un dossier de la CDROM 
            ' vers le répertoire de travail et le déroulement de l'exercice
            '-----------------------------------------------------------------------------
            ocFolders = New FolderInfos()
            ' The source and destination are recorded on ocFolders. The destination comes from the
            ' Paths default property indexed with the resources.
            ocFolders.SourceFolder = Me.Paths.SourceFilePath
            ocFolders.DestinationFolder = Me.Paths(Me.Resources)

            '-----------------------------------------------------------------------------
            ' Création des dossier Jalralor
            ' Attribution des droits pour le dossier Jalralor 
            '-----------------------------------------------------------------------------
            pioJalralorManager.createJalralorFolder(MsOutlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            '-----------------------------------------------------------------------------
            ' Ajout de façon dynamque des items prédéterminés
            ' dataFileName = folder in current directory
            '-----------------------------------------------------------------------------
            oioMapiFolder = pioJalralorManager.getJalralorFolder(MsOutlook.OlDefaultFolders.olFolderContacts, Resources)
            ' The folder must be created first and then fetched, because createJalralorItems
            ' writes into the MAPIFolder returned by getJalralorFolder just above.
            pioJalralorManager.createJalralorItems(oioMapiFolder, Resources, Me.Paths)

            '-----------------------------------------------------------------------------
            ' Attribution d'un AddressBook Virtuel auc contacts
            ' Affichage & Ouverture du dossier , Lancement de la fenetre d'Exercice
            '-----------------------------------------------------------------------------
            oioMapiFolder.ShowAsOutlookAB = True
            ' ShowAsOutlookAB is set before the folder is displayed, so the folder is shown with
            ' that setting already applied.
            pioCommon.displayFolder(oioMapiFolder)

            '-----------------------------------------------------------------------------
            ' Enregistrement du temps pris par les procédures
            '-----------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            ' As in every phase, only non-WindowsApplicationException errors are wrapped, here
            ' with the Init code.
            Throw
        Catch ex As Exception
            Dim oioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x4122_Init_Error)
            Trace.TraceError("Error : " & oioEx.ToString)
            Throw oioEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            ' Releasing the locals happens in Finally, so it also runs when Init throws.
            ocFolders = Nothing
            ocFiles = Nothing
            ocFolder = Nothing

        End Try
        ' Only reached after a successful Try, so the base Init never runs after a wrapped
        ' failure.
        Return MyBase.Init()


    End Function

    ''' <summary>
    ''' Makes sure the category named by the "category_name_1" resource exists in the MAPI
    ''' namespace, creating it when missing.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Try

            '-----------------------------------------------------------------------------
            ' Pour tous les test concernant categories
            '-----------------------------------------------------------------------------
            If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Resources.GetStringValue("category_name_1")) Is Nothing Then
                ' The flag is set before Add is called. If Add throws, the flag is already true,
                ' so TestComplete checks that the category exists before it removes it.
                bAddCategory = True
                ' A category already present is left alone and bAddCategory stays False.
                ' TestComplete therefore never deletes a category the user had before the
                ' exercise.
                My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Add(Resources.GetStringValue("category_name_1"))
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x4122_InitComplete_Error)
            Trace.TraceError("Error : " & oioEx.ToString)
            Throw oioEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")

        End Try
        ' The base InitComplete runs only after the category step succeeded.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Validates the environment before the correction runs: common tasks, an open explorer, the
    ''' exercise folder's existence and active state, the tagged contact, and the category. The
    ''' first failing check is returned and the base PreTest is skipped.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Dim oioMapiFolder As MsOutlook.MAPIFolder = Nothing

        Try
            Dim rs As ReadyState
            rs = My.Component.PreTest.CommonTasks(Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' An early return still runs the Finally block, which unindents and logs the end
                ' of the phase.
                Return rs
            End If

            '-----------------------------------------------------------------------------
            ' Controle la présence d'un explorer pour activer la fonction Inspector
            '-----------------------------------------------------------------------------
            rs = My.Component.PreTest.hasExplorer(Me.Resources)
            ' The explorer check comes before ApplicationManager.Activate and the folder lookups,
            ' so those steps only run once an explorer is present.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If

            '-----------------------------------------------------------------------------
            '  Etape obligatoire lorsque la fenetre Inspector est Active :  
            '  Active les fenetres Quicksearch
            '-----------------------------------------------------------------------------
            My.Component.ApplicationManager.Activate()

            '-----------------------------------------------------------------------------
            ' Vérification de la présence du dossier Jalralor, de son état , de son type
            ' Charge les items d'exercices dans 'oioMapiFolder'
            '-----------------------------------------------------------------------------
            oioMapiFolder = pioJalralorManager.getJalralorFolder(MsOutlook.OlDefaultFolders.olFolderContacts, Resources)

            ' The folder checks go in a fixed order: existence, then active state, then content.
            ' Each later check assumes the earlier one passed for the same oioMapiFolder.
            rs = My.Component.PreTest.JalralorFolderExists(oioMapiFolder, Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If

            rs = My.Component.PreTest.isJalralorFolderActive(oioMapiFolder, Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If

            ' Looks for the item tagged "contact-9", the same tag Test later uses to find the
            ' contact through its inspector.
            rs = My.Component.PreTest.hasCorrectItemInFolder("contact-9", oioMapiFolder, Resources, True)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If


            '-----------------------------------------------------------------------------
            ' Confirme la présence d'un categorie de couleur Rouge
            '-----------------------------------------------------------------------------
            rs = My.Component.PreTest.hasStillCategory(Resources.GetStringValue("category_name_1"), Resources)
            ' The user may have removed the category after InitComplete created or found it.
            ' PreTest stops here rather than letting Test grade against a category that is gone.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return rs
            End If


        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x4122_PreTest_Error)
            Trace.TraceError("Error : " & oioEx.ToString)
            Throw oioEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try
        ' The base PreTest result is returned only after all checks above returned Ok.
        Return MyBase.PreTest()


    End Function

    '-----------------------------------------------------------------------------
    ' S'ouvre de façon automatique dès que l'utilisateur clic sur l'icone "Correction"
    ' Voir PreTest() =  S'execute uniquement si no Exception et si RS.READY = True
    '-----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        ' Grades the exercise into result, which is always replaced by a new Result first. Every
        ' path that grades returns an Ok ReadyState, and the score is either 0 or 100. The checks
        ' run in order: view name, tagged contact, open inspector, then categories. The first
        ' failure sets the matching response message.
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        result = New Interfaces.AssignedUnit.Result()

        Dim ociTest As MsOutlook.ContactItem = Nothing

        Try

            '-----------------------------------------------------------------------------
            ' Vérification si changement automatique de view
            '-----------------------------------------------------------------------------
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name <> _
                Resources.GetStringValue("category_viewname") Then
                ' Wrong current view gives score 0 with response A, and the contact is never
                ' inspected.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '-----------------------------------------------------------------------------
            ' Verifie si l'inspector est Ouvert et que l'objet est toujours present
            '-----------------------------------------------------------------------------
            ociTest = CType(pioCommon.getObjectTaggedFromInspector("contact-9", MsOutlook.OlItemType.olContactItem), MsOutlook.ContactItem)

            ' No inspector holding the tagged contact gives score 0 with response B.
            If ociTest Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The open-state check runs only when the contact returns an inspector. A closed
            ' inspector also gives response B.
            If Not ociTest.GetInspector Is Nothing Then
                If Not pioCommon.isInspectorOpened(ociTest.GetInspector) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            '-----------------------------------------------------------------------------
            ' Active la fenetre Inspector - 
            ' Avec l'option Outlook.ContactItem.Activate(), le chronometre s'arrete 
            ' pendant que l'utilisateur travail sur un autre element Requette Windows ...
            '-----------------------------------------------------------------------------
            ociTest.GetInspector.Activate()

            '-----------------------------------------------------------------------------
            ' Verification si le contact est affecté 
            '-----------------------------------------------------------------------------
            If ociTest.Categories Is Nothing Then
                ' A contact with no Categories value gives score 0 with response C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The whole Categories string is compared after lowercasing both sides. For example, a
            ' resource name "Red" and a contact value "red" both become "red", so the score is
            ' 100. A contact value of "Red, Blue" does not equal "red", so the score is 0.
            If ociTest.Categories.ToLower = Resources.GetStringValue("category_name_1").ToLower Then
                ' On success there is no early return; control falls through to the final Ok
                ' return after Finally has run.
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            Else
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If


        Catch ex As WindowsApplicationException
            ' Only exceptions are reported through throws. Grading outcomes are reported through
            ' result, never as errors.
            Throw
        Catch ex As Exception
            Dim oioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x4122_Test_Error)
            Trace.TraceError("Error : " & oioEx.ToString)
            Throw oioEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")

        End Try

        ' Reached only by the full-score path, since every failing branch returns earlier.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the correction: common checks, restoring saved user parameters, and removing
    ''' the category only when InitComplete added it. All of this runs only when the ProgID lookup
    ''' returns a non-Nothing value.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Dim ociTest As MsOutlook.Inspector = Nothing

        Try

            '-----------------------------------------------------------------------------
            ' Prise en compte de la version de Microsoft Office Outlook
            '-----------------------------------------------------------------------------
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then

                '-----------------------------------------------------------------------------
                ' Petites vérifications Eniformatique
                '-----------------------------------------------------------------------------
                Dim rs As ReadyState
                ' A non-Ok result returns before the user parameters are restored or the category
                ' is removed.
                rs = My.Component.TestComplete.CommonTasks(Resources)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Return rs
                End If

                '-----------------------------------------------------------------------------
                ' Remise en etat l'interface utilisateur avant de passer à l'exercice suivant
                ' Seul le parametre utilisateur Quick Search peut être remis sans risque
                '-----------------------------------------------------------------------------
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                '-----------------------------------------------------------------------------
                ' Suppression de la categorie Rouge
                '-----------------------------------------------------------------------------
                If bAddCategory = True Then
                    ' Checks that the category still exists before removing it, since it may
                    ' already have been deleted.
                    If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Resources.GetStringValue("category_name_1")) Is Nothing = False Then
                        ' Removal is guarded both by bAddCategory and by the existence check, so a
                        ' category the user already had is never removed.
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Resources.GetStringValue("category_name_1"))
                    End If
                End If

                '-----------------------------------------------------------------------------
                ' Enregistrement du temps pris par les procedures de TestComplete
                '-----------------------------------------------------------------------------
                My.Component.TestComplete.FinalTasks(Me.Resources)

            End If


        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x4122_TestComplete_Error)
            Trace.TraceError("Error : " & oioEx.ToString)
            Throw oioEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try
        ' The base TestComplete runs whether or not the ProgID check passed, as long as nothing
        ' threw or returned earlier.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Gives each lifecycle phase its own error code. Each phase's catch block assigns the matching
    ''' member to the wrapped exception's ErrorNumber. The values are consecutive, one per phase, in
    ''' lifecycle order.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x4122_PreInit_Error = 2043877
        AU7x4122_Init_Error = 2043878
        AU7x4122_InitComplete_Error = 2043879
        AU7x4122_PreTest_Error = 2043880
        AU7x4122_Test_Error = 2043881
        AU7x4122_TestComplete_Error = 2043882
    End Enum
#End Region

#End Region
End Class
