' Runs one exercise step on a contacts subfolder through the base manager's phases. PreInit checks
' the environment and saves user settings. Init creates the folder, any missing categories and the
' tagged contacts. InitComplete applies a named view, and PreTest confirms that this setup is
' still in place. Test scores the learner's categorisation, and TestComplete restores settings and
' deletes categories. State passes between phases only through instance fields, so one instance
' must run the phases in order. Every phase logs its entry and exit with balanced trace
' indentation and wraps unexpected errors with its own number from enuExceptionNumber.
#Region " Imports "

Imports Jalralor.Editions.Common
Imports OutlookInterop = Microsoft.Office.Interop.Outlook

#End Region

''' <summary>
''' Exercise step on a Jalralor contacts folder. Init creates up to three categories and the
''' tagged sample contacts. Test requires contacts 15 and 16 to carry category_name_3, and
''' contacts 9 to 14 to keep their set categories. TestComplete restores user settings and
''' removes only the categories this step added.
''' </summary>
Friend Class AU7x4304
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' PreInit fills these settings through QuickSearchDialogBox and SaveParamUser, and
    ''' TestComplete hands them back to RestoreParamUser; the restore only sees them if the same
    ''' instance ran PreInit.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Init sets a flag to True only when it had to add the matching category; TestComplete removes
    ''' a category only when its flag is set, so a category the user already had survives. For
    ''' example, if only category_name_2 existed beforehand, flags 1 and 3 become True and flag 2
    ''' keeps its False default.
    ''' </summary>
    Private bAddCategory1 As Boolean = False
    Private bAddCategory2 As Boolean = False
    Private bAddCategory3 As Boolean = False

#Region " Constructors "

    ' RAS

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    'Chemin vers les fichiers
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows gives a typed view of the base pioPaths field: the getter casts with CType,
            ' which throws if the stored object is not a Component.Paths, and the setter writes
            ' the same field the base class reads.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region " Ready State "

    ''' <summary>
    ''' Each environment check hands back its ReadyState as soon as that state is not Ok, skipping
    ''' the later steps; such a Return from inside Try still runs Finally.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()

        Try

            Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérifie l'environnement
            ioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If

            'Verifie si le formulaire a bien été fermé
            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If


            ' This dialog-box step gets pioUserParameters before CommonTasks is checked, while
            ' SaveParamUser runs only after CommonTasks has returned Ok.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ioReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If


            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)


            ' The default Contacts folder is shown maximised before FinalTasks runs.
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderContacts, OutlookInterop.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException

            ' Errors that are already the plugin's exception type pass through unchanged with
            ' their own error number; any other error is wrapped below with this phase's number,
            ' and each method of the class repeats this pattern.
            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            e.ErrorNumber = enuExceptionNumber.AU7x4304_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            ' This runs on the early Returns as well, so every Indent at entry is matched by one
            ' Unindent.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")

        End Try

        ' Reached only when every check returned Ok and no exception escaped the Try block.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Builds the state the exercise works on: the folder is created if absent and then fetched,
    ''' missing categories are added, the tagged contacts are created in it, and the folder is
    ''' shown. InitComplete then sets its view on the active explorer, so it depends on
    ''' displayFolder having run here.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Dim currentbuffer As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim destination As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oJalralorFolder As OutlookInterop.MAPIFolder = Nothing

        Try

            ' folderInfos pairs the source file path with the destination that Me.Paths resolves
            ' from the resources.
            folderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)


            '--------------------------------------
            '   récupérer le répertoire source
            '--------------------------------------

            'Créer dans les contacts, le dossier Jalralor s'il n'existe pas
            pioJalralorManager.createJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)

            ' récupérer le dossier
            oJalralorFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)

            ' Checks the names under keys category_name_1 to category_name_3; a name whose lookup
            ' gives Nothing is added to the session's categories and its flag is set, while a name
            ' already present is left alone. All three names are in place before
            ' createJalralorItems runs.
            For index As Integer = 1 To 3
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Me.Resources.GetStringValue("category_name_" & index.ToString)) Is Nothing Then
                    If index = 1 Then bAddCategory1 = True
                    If index = 2 Then bAddCategory2 = True
                    If index = 3 Then bAddCategory3 = True
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Add(Me.Resources.GetStringValue("category_name_" & index.ToString))
                End If
            Next

            pioJalralorManager.createJalralorItems(oJalralorFolder, Me.Resources, Me.Paths)

            ' ShowAsOutlookAB makes this contacts folder appear in the Outlook address book.
            oJalralorFolder.ShowAsOutlookAB = True 'affichage dans barre d'adressage

            pioCommon.displayFolder(oJalralorFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            e.ErrorNumber = enuExceptionNumber.AU7x4304_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            '' libération des variables
            folderInfos = Nothing
            currentbuffer = Nothing
            destination = Nothing

        End Try

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        'Passage du dossier selectionné à l'affichage "Icône"

        Dim objView As OutlookInterop.View = Nothing

        Try
            ' The view is looked up by name on the default Contacts folder and then applied to
            ' the active explorer, which displayFolder has pointed at the Jalralor folder.
            ' PreTest checks this same view name on that folder.
            objView = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts).Views.Item(Me.Resources.GetStringValue("category_viewname"))

            ' Sets the view on whatever explorer is active, so displayFolder must already have
            ' shown the Jalralor folder.
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView = objView

        Catch ex As Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            e.ErrorNumber = enuExceptionNumber.AU7x4304_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")

        End Try

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Re-checks, in a fixed order, that the setup from earlier phases still holds: common tasks,
    ''' an open explorer, the folder existing and active, the named view current, the item count and
    ''' the items correct, and all three categories defined. The first state that is not Ok is
    ''' returned as is; only a full pass reaches the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oJalralorFolder As OutlookInterop.MAPIFolder = Nothing

        Try
            ioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If

            ioReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If

            'Donne le focus à Jalralor Studio pour plus de lisibilité sur la playlist
            My.Component.ApplicationManager.Activate()

            ' si c'est ok, on est dans le dossier Contact
            oJalralorFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)

            ioReadyState = My.Component.PreTest.JalralorFolderExists(oJalralorFolder, Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If

            ioReadyState = My.Component.PreTest.isJalralorFolderActive(oJalralorFolder, Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If

            ioReadyState = My.Component.PreTest.isCurrentViewActive(Me.Resources.GetStringValue("category_viewname"), oJalralorFolder, Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If


            ioReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oJalralorFolder, Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If


            ioReadyState = My.Component.PreTest.hasAllCorrectItemsInJalralorFolder(oJalralorFolder, Me.Resources)
            If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                Return ioReadyState

            End If

            ' Each of the three category names must still exist, whether Init created it or it was
            ' already there.
            For index As Integer = 1 To 3
                ioReadyState = My.Component.PreTest.hasStillCategory(Me.Resources.GetStringValue("category_name_" & index.ToString), Me.Resources)
                If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                    Return ioReadyState

                End If

            Next

        Catch ex As Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            e.ErrorNumber = enuExceptionNumber.AU7x4304_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")

        End Try

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the learner's work by filling result, and each scoring path returns an Ok state, so a
    ''' wrong answer shows up as Score 0 with a message, not as a ReadyState. First, contacts 9 to
    ''' 14 must keep their categories, failing which the message is Html_Response_B. Then contacts
    ''' 15 and 16 must carry category_name_3, failing which it is Html_Response_A.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        Dim oContactCreationDateBis As OutlookInterop.ContactItem = Nothing
        Dim oContactUrlModificationBis As OutlookInterop.ContactItem = Nothing
        Dim oJalralorFolder As OutlookInterop.MAPIFolder = Nothing

        ' result is replaced before the Try, so the caller's variable holds a fresh Result even
        ' when a later step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            oJalralorFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Me.Resources)

            'Vérifie qu'aucune catégorie n'a changée
            If otherChangesCategory(oJalralorFolder) = True Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Renvoie l'objet taggé de la date de modification
            oContactCreationDateBis = pioJalralorManager.getObjectTaggedFromFolder("contact-15", oJalralorFolder)

            'Renvoie l'objet taggé de l'url de modification
            oContactUrlModificationBis = pioJalralorManager.getObjectTaggedFromFolder("contact-16", oJalralorFolder)

            'Vérifie si les catégories sont toujours présentes. Si elles ne le sont pas => erreur
            If oContactCreationDateBis.Categories Is Nothing Or oContactUrlModificationBis.Categories Is Nothing Then

                ' The Nothing test has to come before hasCategory, which calls Split on
                ' Categories. VB's Or evaluates both sides, so both contacts are read even when
                ' the first one already fails.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que la catégorie sélectionnée par l'apprenant est toujours presente sur les objets
            If Me.hasCategory(oContactCreationDateBis) = False Or Me.hasCategory(oContactUrlModificationBis) = False Then

                ' Or does not short-circuit here either, so hasCategory runs for both contacts.
                ' Each must list category_name_3 somewhere in its categories, and other categories
                ' next to it are allowed.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when contacts 9 to 14 kept their expected categories and contacts 15
            ' and 16 both carry category_name_3.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            e.ErrorNumber = enuExceptionNumber.AU7x4304_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")

        End Try

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the step's changes. After CommonTasks returns Ok, it restores the saved user
    ''' settings, removes each flagged category that still resolves, and runs FinalTasks; the base
    ''' TestComplete is returned on every path that does not exit early.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Dim oInspector As OutlookInterop.Inspector = Nothing

        Try

            ' When this ProgId lookup returns Nothing, the empty branch is taken and no settings
            ' or categories are restored or removed.
            If Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then

            Else

                Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                ioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If (ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                    ' Returning here skips both the settings restore and the category removal.
                    Return ioReadyState

                End If

                'restauration des parametres du user qui ont été modifiés
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                'suppression des catégories
                If bAddCategory1 Then
                    ' The name is looked up again before Remove, so a category that is already
                    ' gone by now is skipped rather than removed.
                    If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Me.Resources.GetStringValue("category_name_1")) Is Nothing Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_1"))
                    End If
                End If

                If bAddCategory2 Then
                    If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Me.Resources.GetStringValue("category_name_2")) Is Nothing Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_2"))
                    End If
                End If

                If bAddCategory3 Then
                    If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Item(Me.Resources.GetStringValue("category_name_3")) Is Nothing Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_3"))
                    End If
                End If

                My.Component.TestComplete.FinalTasks(Me.Resources)

            End If

        Catch ex As Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            e.ErrorNumber = enuExceptionNumber.AU7x4304_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")

        End Try

        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns True at the first contact that departs from its expected category, and False only
    ''' when all six match. Contacts 9 to 12 must hold exactly category_name_1, and contacts 13 and
    ''' 14 must hold exactly category_name_2. The whole Categories string is compared, so a contact
    ''' holding its expected category plus another, such as "A; B" against "A", counts as changed,
    ''' and so does a contact with no categories.
    ''' </summary>
    Private Function otherChangesCategory(ByVal ofolder As OutlookInterop.MAPIFolder) As Boolean
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".otherChangesCategory")
        Trace.Indent()

        Dim oCurrentContact As OutlookInterop.ContactItem = Nothing

        Try

            'La vue "Icône" montre 14 tâches
            'La 15 et la 16 ne sont pas critiques, on arrête de vérifier à 14
            For i As Integer = &H9 To &HC
                ' The hex bounds &H9 to &HC make i take 9, 10, 11 and 12, so the tags looked up
                ' run from contact-9 to contact-12.
                oCurrentContact = pioJalralorManager.getObjectTaggedFromFolder("contact-" & i.ToString, ofolder)
                If oCurrentContact.Categories Is Nothing Then

                    Return True

                Else

                    'Si la catégorie appliquée est différente de la catégorie "Cat1", on retourne Vrai (erreur)
                    If oCurrentContact.Categories <> Me.Resources.GetStringValue("category_name_1") Then
                        Return True
                    End If

                End If
            Next

            'La vue "Icône" montre 14 tâches
            'La 15 et la 16 ne sont pas critiques, on arrête de vérifier à 14
            For i As Integer = 13 To 14
                ' Same test as the first loop, now for contact-13 and contact-14 against
                ' category_name_2.
                oCurrentContact = pioJalralorManager.getObjectTaggedFromFolder("contact-" & i.ToString, ofolder)
                If oCurrentContact.Categories Is Nothing Then

                    Return True

                Else

                    'Si la catégorie appliquée est différente de la catégorie "Cat2", on retourne Vrai (erreur)
                    If oCurrentContact.Categories <> Me.Resources.GetStringValue("category_name_2") Then
                        Return True
                    End If

                End If
            Next

            ' Reached only when none of the six contacts triggered an early True.
            Return False

        Catch ex As Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du otherChangesCategory de la classe : " & Me.GetType.ToString, ex)

            e.ErrorNumber = enuExceptionNumber.AU7x4304_noOtherChangesCategory_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".otherChangesCategory")

        End Try

    End Function

    ''' <summary>
    ''' Splits Categories on ";" and trims each part, so parts separated by "; " still match
    ''' exactly. For "A; Name3" the parts are "A" and " Name3", and the second trims to "Name3",
    ''' giving True if that equals category_name_3. Callers must check that Categories is not
    ''' Nothing first; an empty string gives one empty part and returns False.
    ''' </summary>
    Private Function hasCategory(ByVal oContact As OutlookInterop.ContactItem) As Boolean
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".hasCategory")
        Trace.Indent()

        Try
            'Lecture de la catégorie appliquée au contact
            Dim aCategory() As String = oContact.Categories.Split(";")

            'Vérifie si la catégorie actuellement pointée est la bonne ou pas
            For i As Integer = 0 To aCategory.Length - 1
                If aCategory(i).Trim = Me.Resources.GetStringValue("category_name_3") Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim e As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du hasCategory de la classe : " & Me.GetType.ToString, ex)

            e.ErrorNumber = enuExceptionNumber.AU7x4304_hasCategory_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e

        Finally

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".hasCategory")

        End Try

    End Function

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Numbering starts at 2043985 and each later member is one higher, whatever blank lines sit
    ''' between them. So Init_Error is 2043986, TestComplete_Error 2043990,
    ''' noOtherChangesCategory_Error 2043991 and hasCategory_Error 2043992, and inserting a member
    ''' renumbers every member after it.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x4304_PreInit_Error = 2043985
        AU7x4304_Init_Error
        AU7x4304_InitComplete_Error
        AU7x4304_PreTest_Error
        AU7x4304_Test_Error
        AU7x4304_TestComplete_Error

        AU7x4304_noOtherChangesCategory_Error
        AU7x4304_hasCategory_Error

    End Enum

#End Region


End Class
