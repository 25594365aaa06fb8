Imports System.Reflection.Assembly
Imports System.Runtime.InteropServices

Imports Microsoft.Office.Interop.Outlook
Imports office = Microsoft.Office.Core
Imports Microsoft.Vbe.Interop.Forms
Imports naa = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

''' <summary>
''' Exercise unit run through PreInit, Init, InitComplete, PreTest, Test and TestComplete. State
''' captured in earlier phases (settings, baseline paragraphs, window handle) is kept in fields
''' for the later ones.
''' </summary>
Friend Class AU7x5105
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Shared by PreInit, which saves the user's settings into it, and TestComplete, which
    ''' restores them. Replacing it between those phases loses the saved values.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common

    ''' <summary>
    ''' Baseline paragraphs captured in InitComplete and compared in Test.
    ''' </summary>
    Private sInitMailBody1 As String = ""
    Private sInitCountry1 As String = ""
    Private sInitCountry2 As String = ""
    Private sInitCountry3 As String = ""
    Private sInitMailBody2 As String = ""
    Private sInitSignature As String = ""
    Private hwndTopMost As IntPtr
    Private pioDialogBox As New DialogBox
#Region "Enumeration"

    Friend Enum enuExceptionNumber
        AU7x5105_PreInit_Error = 2224164
        AU7x5105_Init_Error = 2224165
        AU7x5105_InitComplete_Error = 2224166
        AU7x5105_PreTest_Error = 2224167
        AU7x5105_Test_Error = 2224168
        AU7x5105_TestComplete_Error = 2224169
        AU7x5105_getHtmlBodyFromResources_Error = 2224486
        AU7x5105_getTextIncludedInParams_Error = 2224487
    End Enum

#End Region

    ''' <summary>
    ''' Identifiant unique de l'UC
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Shadows hides the base property only for calls made through this class's type. Code
    ''' holding an AssignedUnitModel reference reaches the base member.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "PhasePreInit"

    ''' <summary>
    ''' Description : Procédure permettant d'effectuer des traitements juste avant l'initialisation 
    ''' de la solution 
    ''' </summary>
    ''' <returns>L'état du "Ready"</returns>
    ''' <remarks>Cette procédure a pour but d'effectuer des vérifications complémentaires telles que :
    ''' <list type="bullet">
    ''' <item>tests d'existences de fichiers et/ou répertoires</item>
    ''' <item>tests de droits</item>
    ''' <item>etc ...</item>
    ''' </list>
    ''' La gestion de l'état du "Ready" est effectué sous forme d'exception lancée par la procédure <c>EvaluateFilesAndFolders</c>.
    ''' </remarks>
    Public Overrides Function PreInit() As naa.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim pioReturn As naa.ReadyState

            ' Each check returns its non-ready state at once. Later steps, including saving
            ' the user's settings, run only when all earlier checks pass.
            pioReturn = My.Component.PreInit.IsValidApplication(Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            pioReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            pioReturn = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            ' Settings are saved before the explorer is switched to the maximized inbox below.
            ' TestComplete restores them from the same pioUserParameters instance.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch Excp As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so the number set where it
            ' arose survives. Any other exception is wrapped with this phase's number. The
            ' other methods follow the same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch Excp As Exception
            Dim jalralorExcp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), Excp)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU7x5105_PreInit_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorExcp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' MyBase.PreInit is returned only when every check passed without an early return.
        Return MyBase.PreInit
    End Function

#End Region
#Region "PhaseInit"
    ''' <summary>
    ''' Etat du "Ready" pour la phase Init
    ''' </summary>
    ''' <returns>Enum</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As naa.ReadyState

        Dim sDestinationFolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim pioFile As FileInfos
        Dim pioPath As FolderInfos
        Dim pioSubPath As FolderInfos
        Try
            '------------------------------------------------------------------------------
            ' Préparation des ressources (définition des dossiers source/destination)

            pioPath = New FolderInfos
            ' SUPPRESSION DE LA RECUPERATION DES SOUSREPERTOIRES
            ' LE CONTENU DU DOSSIER JALRALOR N'EST PAS CONSIDERE COMME UN SOUS REPERTOIRE CAR IL CONTIENT CETAINS FICHIERS ET DOSSIERS NECESSAIRES AU FONCTIONNEMENT DE LA CLASSE APP

            pioPath.SourceFolder = Paths.SourceFilePath
            pioPath.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' ActiveExplorer is Nothing when Outlook has no explorer window. Reading
            ' CurrentFolder then throws, which surfaces as AU7x5105_Init_Error.
            pioCommon.displayFolder(CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, MAPIFolder))

            ' Fin de la phase d'initialisation = Activation des vérifications en temps réel (clic gauche et clic droit)
            My.Component.Init.FinalTasks(Resources)

        Catch Excp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Excp As Exception
            Dim jalralorExcp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), Excp)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU7x5105_Init_Error
            Trace.TraceError(String.Concat("Error : ", jalralorExcp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorExcp
        Finally
            ' Libération de la mémoire
            pioPath = Nothing
            pioFile = Nothing
            pioSubPath = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

#End Region
#Region "PhaseInitComplete"
    ''' <summary>
    ''' Etat du "Ready" pour la phase Init
    ''' </summary>
    ''' <returns>Enum</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As naa.ReadyState

        ' Builds the exercise mail from the var_htmlbody template with the var_end_country3_1
        ' ending. It tags the mail with the JALRALOR user property, which PreTest and Test use
        ' to find it again, shows it maximized and snapshots its paragraphs.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim myMailItem As MailItem = Nothing

        Try
            'création du modèle de mail source
            myMailItem = CType(My.Component.ApplicationManager.Application.CreateItem(OlItemType.olMailItem), MailItem)
            'définission du body HTML
            myMailItem.HTMLBody = getHtmlBodyFromResources(Resources.GetStringValue("var_htmlbody"), Resources.GetStringValue("var_end_country3_1"))
            'trouve les destinataires du mail
            myMailItem.To = CType(pioJalralorManager.getUserNames(Resources, Resources.GetStringValue("mail-4_property_from")), String)
            'définition du sujet du mail source
            myMailItem.Subject = Resources.GetStringValue("var_mail_subject")
            'ajout de la propriété user JALRALOR
            myMailItem.UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
            'affichage du mail type
            myMailItem.Display()
            myMailItem.GetInspector.Activate()
            ' hwndTopMost keeps the process main window handle taken after this step; PreTest
            ' passes it to isActiveWindow.
            myMailItem.GetInspector.WindowState = OlWindowState.olMaximized
            'récupération du Handle de l'email
            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

            'récupère les valeurs entre les params passés dans le texte de l'email
            sInitMailBody1 = getTextIncludedInParams(myMailItem.HTMLBody, Resources.GetStringValue("var_mail_body_1"), "<P", "/P>")
            ' These baselines, like body 1 above, are read back from the displayed item's
            ' HTMLBody rather than from the template, so they hold the markup Test will read
            ' later. They live in fields, so Test needs InitComplete to have run on this
            ' instance. A key that is not found yields "".
            sInitCountry1 = getTextIncludedInParams(myMailItem.HTMLBody, Resources.GetStringValue("var_country_1"), "<P", "/P>")
            sInitCountry2 = getTextIncludedInParams(myMailItem.HTMLBody, Resources.GetStringValue("var_country_2"), "<P", "/P>")
            sInitCountry3 = getTextIncludedInParams(myMailItem.HTMLBody, Resources.GetStringValue("var_country_3"), "<P", "/P>")
            sInitMailBody2 = getTextIncludedInParams(myMailItem.HTMLBody, Resources.GetStringValue("var_mail_body_2"), "<P", "/P>")
            sInitSignature = getTextIncludedInParams(myMailItem.HTMLBody, Resources.GetStringValue("var_signature"), "<P", "/P>")

        Catch Excp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Excp As Exception
            Dim jalralorExcp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Excp)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU7x5105_InitComplete_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorExcp
        Finally
            ' Libération de la mémoire
            myMailItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region
#Region "PhasePretTest"
    ''' <summary>
    ''' Description : Procédure permettant d'effectuer des traitements avant le test d'une solution
    ''' </summary>
    ''' <returns><c>EnuProcessResult</c></returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As naa.ReadyState
        Dim sDestinationFolder As MAPIFolder = Nothing
        Dim myMailItem As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim pioReturn As naa.ReadyState

            pioReturn = My.Component.PreTest.CommonTasks(Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If
            pioReturn = My.Component.PreTest.hasExplorer(Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The item is looked up by the JALRALOR property set in InitComplete.
            ' isObjectOpened must accept it before the window and text checks use it.
            myMailItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem), MailItem)

            pioReturn = My.Component.PreTest.isObjectOpened(myMailItem, Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            pioReturn = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            pioReturn = My.Component.PreTest.hasStillTextInMail(myMailItem, Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            ' The window is maximized only after every check has passed.
            myMailItem.GetInspector.WindowState = OlWindowState.olMaximized

        Catch Excp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Excp As Exception
            Dim jalralorExcp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), Excp)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU7x5105_PreTest_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorExcp
        Finally
            ' Libération de la mémoire
            myMailItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region
#Region "PhasePTest"
    ''' <summary>
    ''' Méthode statique permettant de lancer les éditeurs manuels
    ''' </summary>
    ''' <param name="result">résultat du test (objet créé à l'intérieur de la routine par référence)</param>
    ''' <returns>état du "Ready"</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As naa.ReadyState

        Dim myMailItem As MailItem = Nothing
        Dim sMailBody1 As String = ""
        Dim sCountry1 As String = ""
        Dim sCountry2 As String = ""
        Dim sCountry3 As String = ""
        Dim sMailBody2 As String = ""
        Dim sSignature As String = ""
        Dim sEdit As String = ""
        Dim sInitEdit As String = ""
        Dim sOutlookCorrectionSuperCorrection As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'on instancie l'objet Result
        result = New Interfaces.AssignedUnit.Result

        Try
            ' The item is found again through the JALRALOR property set in InitComplete. It is
            ' then saved, so the HTMLBody read below holds the saved edits.
            myMailItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem), MailItem)
            'enregistrement du mail
            myMailItem.Save()
            '---------
            ' reinitialise la variable replace suite au plantage Outlook
            Dim sBody As String = myMailItem.HTMLBody
            ' 31/01/2013 : Suppression de la balise <span lang>, utile lors de la creation du mail mais problematique pour le controle
            sBody = getTextwithoutSpanLang(sBody)
            'on test le changement dans le corps du message
            sMailBody1 = getTextIncludedInParams(sBody, Resources.GetStringValue("var_mail_body_1"), "<P", "/P>")
            '-----------
            sCountry1 = getTextIncludedInParams(sBody, Resources.GetStringValue("var_country_1"), "<P", "/P>")
            sCountry2 = getTextIncludedInParams(sBody, Resources.GetStringValue("var_country_2"), "<P", "/P>")
            sCountry3 = getTextIncludedInParams(sBody, Resources.GetStringValue("var_country_3"), "<P", "/P>")
            '-----------
            sMailBody2 = getTextIncludedInParams(sBody, Resources.GetStringValue("var_mail_body_2"), "<P", "/P>")
            sSignature = getTextIncludedInParams(sBody, Resources.GetStringValue("var_signature"), "<P", "/P>")

            ' The scoring checks run in this order, and the first one that fails returns Ready
            ' with score 0 and its message. A means a country paragraph was left as it was. B
            ' means the signature was changed. C means the text of body 1 or 2 was altered. D
            ' means the formatting matches neither expected body. Countries are compared
            ' ignoring case. A key missing from both the baseline and the edit gives "" on
            ' both sides and counts as unchanged.
            If sInitCountry1.ToLower = sCountry1.ToLower Or sInitCountry2.ToLower = sCountry2.ToLower Or sInitCountry3.ToLower = sCountry3.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New naa.ReadyState(naa.ReadyState.EnuReadyState.Ok)
            End If

            ' Both sides are lowercased here because the strip helpers may have lowercased
            ' sBody, while the baselines were read without that step.
            If sInitSignature.ToLower() <> sSignature.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New naa.ReadyState(naa.ReadyState.EnuReadyState.Ok)
            End If

            Dim nGetStart As Integer
            Dim sTempEdit As String
            Dim sTempInitEdit As String
            nGetStart = 0
            sTempEdit = ""
            sTempInitEdit = ""
            ' Like the signature and unlike the countries, body 1 and 2 must match their baselines,
            ' ignoring case and whitespace. Any text change there fails with C.
            If sInitMailBody1.ToLower <> sMailBody1.ToLower Or sInitMailBody2.ToLower <> sMailBody2.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Return New naa.ReadyState(naa.ReadyState.EnuReadyState.Ok)
            End If

            'on test le changement sur le lv2 (italique, gras, etc...)
            'sur le mot clic-droit
            sEdit = getTextIncludedInParams(sBody, Resources.GetStringValue("var_mail_body_1"), "<BODY", "/BODY>")
            ' 01/02/2013 : Suppression du retour chariot à la fin du paragraphe, apparu lors de la correction du bug de la balise <span lang>
            sEdit = sEdit.Replace("<o:p></o:p>", "")
            ' 06/02/2013 : Suppression du lang=XXX inseré sur les balises lors de la correction des tests (compare sans l'attribut lang)
            ' 22/02/2013 : Suppression des balises ',middot;',&nbsp; causés par la differences de versions Outlook (2010 vs 2009)
            sEdit = sEdit.Substring(0, sEdit.IndexOf("lang=")) & sEdit.Substring(sEdit.IndexOf("link=")).Replace("&middot;", Chr(183))

            ' sEdit above keeps what comes before its first "lang=" and everything from its
            ' first "link=" on, so "<bodylang=frlink=blue>" becomes "<bodylink=blue>". If
            ' either marker is missing, Substring throws and the catch reports
            ' AU7x5105_Test_Error. The expected bodies lose line breaks and spaces here so
            ' they take the same form as the captured edit.
            sInitEdit = getHtmlBodyFromResources(Resources.GetStringValue("var_htmlbodycorrect"), Resources.GetStringValue("var_end_country3_1")).Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "").Replace("&middot;", Chr(183))

            ' 21/02/2013 : Lors de la correction, le test fait differences entre la 1 ereponse et la SuperCorrection
            ' les corrections etant differentes pour les versions 2009 et 2010, la presence d'un nouveau test est requise
            sOutlookCorrectionSuperCorrection = getHtmlBodyFromResources(Resources.GetStringValue("var_htmlbodycorrect"), Resources.GetStringValue("var_end_country3_2")).Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "").Replace("&middot;", Chr(183))

            ' 31/01/2013 : Suppression de la balise <span lang>, utile lors de la creation du mail mais problematique pour le controle
            sEdit = getTextwithoutSpanLang(sEdit)
            ' 31/01/2013 : Suppression de la balise <span style='font-family:xxx'>, utile lors de la creation du mail mais problematique pour le controle
            sEdit = getTextwithoutSpanStyleFontFamily(sEdit)
            ' Each normalisation step runs on the edit and on both expected bodies, in the
            ' same order. If one side skips a step it keeps markup the other side lacks, and
            ' the comparison fails.
            sInitEdit = getTextwithoutSpanStyleFontFamily(sInitEdit)
            sOutlookCorrectionSuperCorrection = getTextwithoutSpanStyleFontFamily(sOutlookCorrectionSuperCorrection)
            ' 01/02/2013 : Suppression de la balise <p class=MsoListParagraphStyle style='mso-list:none'> suite à la correction du bug lang
            sEdit = getTextwithoutListParagraphStyle(sEdit)
            sInitEdit = getTextwithoutListParagraphStyle(sInitEdit)
            sOutlookCorrectionSuperCorrection = getTextwithoutListParagraphStyle(sOutlookCorrectionSuperCorrection)
            ' 01/02/2013 : Suppression de la balise <p class=MsoNormal> suite à la correction du bug de l'italique
            sEdit = getTextwithoutStartItalic(sEdit)
            sInitEdit = getTextwithoutStartItalic(sInitEdit)
            sOutlookCorrectionSuperCorrection = getTextwithoutStartItalic(sOutlookCorrectionSuperCorrection)
            ' 07/02/2013 : Suppression de la balise class=spell suite à une différence de comparaison
            sEdit = getTextwithoutSpanSpelling(sEdit)
            sInitEdit = getTextwithoutSpanSpelling(sInitEdit)
            sOutlookCorrectionSuperCorrection = getTextwithoutSpanSpelling(sOutlookCorrectionSuperCorrection)
            ' 07/02/2013 : Suppression de la balise <b style= et </b>, ajoutée automatiquement lors d'une comparaison avec la version Outlook 2010
            sEdit = getTextwithoutbStyle(sEdit)
            sInitEdit = getTextwithoutbStyle(sInitEdit)
            sOutlookCorrectionSuperCorrection = getTextwithoutbStyle(sOutlookCorrectionSuperCorrection)
            ' 25/02/2013 : Reajustement du texte specifique MSCLOUD
            sEdit = getTextForCloud(sEdit)
            sInitEdit = getTextForCloud(sInitEdit)
            sOutlookCorrectionSuperCorrection = getTextForCloud(sOutlookCorrectionSuperCorrection)
            ' 25/02/2013 : Accepte maintenant la correction personnalisee ou celle de la SuperCorrection
            If sEdit.ToLower <> sInitEdit.ToLower And sEdit.ToLower <> sOutlookCorrectionSuperCorrection.ToLower Then
                ' Reached only when the edit, ignoring case, equals neither the
                ' var_end_country3_1 body nor the var_end_country3_2 body. Matching either one
                ' passes.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Return New naa.ReadyState(naa.ReadyState.EnuReadyState.Ok)
            End If
            '---------
            result.Score = 100
            ' Full score is given only after all four checks pass.
            result.Message = Resources.HtmlWellDone

        Catch Excp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch Excp As Exception
            Dim jalralorExcp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), Excp)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU7x5105_Test_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorExcp
        Finally
            ' Libération de la mémoire
            myMailItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New naa.ReadyState(naa.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Rewrites the two hex colours listed in the notes above as colour names, so a text
    ''' holding either value compares by the name. The quotes go with the hex: color="#0563c1"
    ''' becomes color=blue. Doubled quotes are collapsed first so that ""#954f72"" still
    ''' matches. Matching is case-sensitive.
    ''' </summary>
    Private Function getTextForCloud(ByVal sMailText As String) As String
        ' pour arriver au cloud ::
        'Body 1
        'Merci de bien lire les pièces jointes et de nous confirmer le bon déroulement de l’envoi.
        '	<font size=4 color="#0070C0" face="Calibri">
        '<code>Le document sans texte joint au mail est un document de synthèse des notes de corrections (prise à partie de 60 % de celles-ci). Merci de les demander à votre commanditaire et de nous les communiquer</code>
        'Body 2
        'Comme nous en sommes convenus à 19h00 ce soir, merci de bien vouloir nous les renvoyer dans les meilleurs délais.
        'Cordialement.
        ' Le pb cest que outlook 2010 met les signature et autres tekst en couleur apres l'envoi du mail et pas cloud donc notre parse html pour comparer est compare des chose mais qui sont en fait identique 
        'Par exemple 
        'créer une mail avec un texte en bleu dedans
        'sauvegarder et fermer le mail
        'l'ouvrir et vérifier le test (inspect)
        'lui toujours bleu
        'envoyer le mail et le récupérer comme un cloud 
        'On dirait que ca a remplacé le bleu par violet
        '<font color="#954f72"> --> bezieer 
        '<font color="#0563c1"> --> HotLigth 
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextForCloud")
        ' replace les "" par "
        sMailText = sMailText.Replace("""""", """")
        sMailText = sMailText.Replace("""#0563c1""", "blue")
        sMailText = sMailText.Replace("""#954f72""", "purple")
        Return sMailText
    End Function


#End Region
#Region "Ptest Complete"
    ''' <summary>
    ''' Procédure d'actions à la fin du test
    ''' </summary>
    ''' <returns>État du "Ready"</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As naa.ReadyState
        Dim sDestinationFolder As MAPIFolder = Nothing
        Dim myMailItem As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim pioReturn As naa.ReadyState

            pioReturn = My.Component.TestComplete.CommonTasks(Resources)
            If Not pioReturn.ReadyState = naa.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            ' Restores what PreInit saved into pioUserParameters, so both phases must run on
            ' the same instance.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            My.Component.TestComplete.FinalTasks(Resources)

        Catch Excp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Excp As Exception
            Dim jalralorExcp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), Excp)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU7x5105_TestComplete_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorExcp
        Finally
            ' Libération de la mémoire
            myMailItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Autres méthodes"

    ''' <summary>
    ''' Update the corrected Html text (safe against settings modifications)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getHtmlBodyFromResources(ByVal sHtmlBody As String, ByVal sEndcountry3 As String) As String
        ' Fills the "#…#" placeholders of a template with resource values. sEndcountry3
        ' selects the ending: var_end_country3_1 for the exercise mail and the first expected
        ' body, var_end_country3_2 for the alternative body. Placeholders with no matching
        ' Replace stay in the text.
        TraceHelp.DebutTrace(Me.GetType.ToString, "getHtmlBodyFromResources")
        Try
            sHtmlBody = sHtmlBody.Replace("#var_mail_body_1#", Resources.GetStringValue("var_mail_body_1"))
            sHtmlBody = sHtmlBody.Replace("#var_country_1#", Resources.GetStringValue("var_country_1"))
            sHtmlBody = sHtmlBody.Replace("#var_country_2#", Resources.GetStringValue("var_country_2"))
            sHtmlBody = sHtmlBody.Replace("#var_country_3#", Resources.GetStringValue("var_country_3"))
            sHtmlBody = sHtmlBody.Replace("#var_mail_body_2#", Resources.GetStringValue("var_mail_body_2"))
            sHtmlBody = sHtmlBody.Replace("#var_signature#", Resources.GetStringValue("var_signature"))
            sHtmlBody = sHtmlBody.Replace("#var_end_country3#", sEndcountry3)
            sHtmlBody = sHtmlBody.Replace("#var_language#", Resources.GetStringValue("var_language"))
            ' 01/02/2013 : Suppression du retour chariot à la fin du paragraphe, apparu lors de la correction du bug de la balise <span lang>
            sHtmlBody = sHtmlBody.Replace("<o:p></o:p>", "")

        Catch Excp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getHtmlBodyFromResources")
            Throw

        Catch Excp As Exception
            Dim jalralorExcp As New WindowsApplicationException("Une erreur est survenue durant la phase du getHtmlBodyFromResources de la classe : " & Me.GetType.ToString(), Excp)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU7x5105_getHtmlBodyFromResources_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getHtmlBodyFromResources")
            Throw jalralorExcp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getHtmlBodyFromResources")
        Return sHtmlBody
    End Function

    ' récupère le texte inclut dans les params passés
    ' parametres : 
    ' sWholeText = string dans laquel la fonction cherche le texte inclut entre les params passés
    ' sFindText = texte recheché dans sWholeText
    ' sParamStart = param utilisé pour trouver le DEBUT du texte à retourner (ex : <p> ou <body> ...)
    ' sParamEND = param utilisé pour trouver la FIN du texte à retourner (ex : </p> ou </body> ...)
    'ex de ligne d'appel de la fonction : getTextIncludedInParams(myMailItem.HTMLBody, Resources.GetStringValue("var_mail_body_1"), "<P", "/P>")
    'devra retourner : "toto titi tutu tete" si :  
    'myMailItem.HTMLBody = "<o:p><img border=0 width=80 height=80 id=_x0000_i1025 src=""cid:image007.png@01CC171F.D536D650"
    '<p class=MsoNormal><o:p>Madame, Monsieur,&nbsp;</o:p></p>
    '
    '<p class=MsoNormal><o:p>&nbsp;</o:p></p>
    '
    '<!-- PARAM : var_mail_body_1 -->   !!!!!
    '<p class=MsoNormal><o:p>Merci &agrave; partir de votre corps de commande de commander un lot conforme &agrave; la demande</o:p></p>
    '<!-- PARAM END -->     !!!!!
    ' 
    '<p class=MsoNormal><o:p>&nbsp;</o:p></p>
    '
    '<!-- PARAM : var_country_1 -->
    '<p style='margin-left:69.65pt;mso-para-margin-left:0pt;mso-add-space:auto;
    'text-indent:-21.0pt;mso-list:l0 level1 lfo1'><![if !supportLists]><span
    'lang=FR style='mso-list:Ignore'>1.<span style='font:7.0pt "Times New Roman"'>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;
    '</span></span><![endif]><b>PREMIER PAYS traité dans la maquette ((1)Corps de commande)</b></p>
    '<!-- PARAM END -->
    '
    '<p class=MsoNormal><b>&nbsp;</b></p>
    '<p class=MsoNormal><o:p>&nbsp;</o:p></p>

    ' 30/05/2011
    ' Suppression des sauts de ligne et caractères spéciaux avant le controle
    ' 01/02/2013 : Ajout des champs <>/<> en input pour correction
    Private Function getTextIncludedInParams(ByVal sWholeText As String, ByVal sFindText As String, ByVal sParamStart As String, ByVal sParamEnd As String) As String
        Dim sTextStart As String = ""
        Dim sTextEnd As String = ""
        Dim sTextFind As String = ""
        Dim nDebut As Integer
        Dim nFin As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextIncludedInParams")

        Try
            ' Line breaks and every space are removed, inside tags as well, so "<p class=x>"
            ' becomes "<pclass=x>". This is why the tag patterns in the getTextwithout helpers
            ' are written without spaces.
            sWholeText = sWholeText.Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "")
            sFindText = sFindText.Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "")
            ' A key found at index 0 counts as absent. An empty key does too, since IndexOf of
            ' an empty string returns 0. In both cases the method returns "".
            If sWholeText.ToLower.IndexOf(sFindText.ToLower) > 0 Then
                sTextStart = sWholeText.ToLower.Substring(1, sWholeText.ToLower.IndexOf(sFindText.ToLower) - 1)
                sTextEnd = sWholeText.ToLower.Substring(sWholeText.ToLower.IndexOf(sFindText.ToLower), sWholeText.Length - sWholeText.ToLower.IndexOf(sFindText.ToLower))
                ' sTextStart begins at offset 1 of sWholeText, so adding 1 turns its index
                ' back into a sWholeText index. If no start tag comes before the key,
                ' LastIndexOf gives -1 and the capture starts at index 0.
                nDebut = sTextStart.ToLower.LastIndexOf(sParamStart.ToLower) + 1 ' position début du param 
                ' The end marker is searched only from the key onward, so the first sParamEnd
                ' after the key closes the capture.
                nFin = sTextEnd.ToLower.IndexOf(sParamEnd.ToLower) + 1 ' taille totale (param inclut)
                ' The capture runs from the start tag through the end marker and keeps the
                ' original case. Example: "ab<P>key</P>" with key "key": index 5, nDebut 2,
                ' nFin 5, length 5 - 2 + 5 + 3 - 1 = 10, giving "<P>key</P>".
                sTextFind = sWholeText.Substring(nDebut, sWholeText.ToLower.IndexOf(sFindText.ToLower) - nDebut + nFin + sParamEnd.Length - 1)
                ' 01/02/2013 : Suppression du retour chariot à la fin du paragraphe, apparu lors de la correction du bug de la balise <span lang>
                sTextFind = sTextFind.Replace("<o:p></o:p>", "")

            Else
                sTextFind = ""
            End If
        Catch Excp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getTextIncludedInParams")
            Throw

        Catch Excp As Exception
            Dim jalralorExcp As New WindowsApplicationException("Une erreur est survenue durant la phase du getHtmlBodyFromResources de la classe : " & Me.GetType.ToString(), Excp)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU7x5105_getTextIncludedInParams_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getTextIncludedInParams")
            Throw jalralorExcp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getTextIncludedInParams")
        Return sTextFind
    End Function

    ''' <summary>
    ''' Removes every "&lt;spanlang…&gt;" opening tag, or "&lt;span lang…&gt;" in text that
    ''' still has spaces, together with every "&lt;/span&gt;" in the text. Example:
    ''' "&lt;spanlang=fr&gt;abc&lt;/span&gt;" becomes "abc". When a tag is found, the whole text
    ''' comes back lowercased; otherwise it is returned as given.
    ''' </summary>
    Private Function getTextwithoutSpanLang(ByVal sMailText As String) As String
        Dim nSizeSubstring As Integer = 0 ' taille pour le substring à capturer
        Dim sNewText As String = ""
        Dim sTextToRemove As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextwithoutSpanLang")

        ' 01/02/2013 : Suppression de la balise <span lang>, utile lors de la creation du mail mais problematique pour le controle
        If sMailText.ToLower.IndexOf("<spanlang") <> -1 Then
            sNewText = sMailText.Substring(sMailText.IndexOf("<spanlang"))
            For i As Integer = 0 To sNewText.Length - 1
                If sNewText.Substring(i, 1) = ">" Then
                    nSizeSubstring = i
                    Exit For
                End If
            Next
            ' The removed text runs to the first ">" after the tag start. Replace drops every
            ' identical copy at once. Tags with other attributes are left for the recursive
            ' call, which works on the now lowercased text.
            sTextToRemove = sMailText.ToLower.Substring(sMailText.ToLower.IndexOf("<spanlang"), nSizeSubstring + 1)
            ' il faut maintenant virer également les balise </span>
            sMailText = sMailText.ToLower.Replace(sTextToRemove, "").Replace("</span>", "")
            ' parcours récursif si d'autres balises sont trouvées
            If sMailText.IndexOf("<spanlang") <> -1 Then
                ' Each pass removes at least the tag it found, so the recursion ends.
                Return getTextwithoutSpanLang(sMailText)
            Else
                Return sMailText
            End If
        ElseIf sMailText.ToLower.IndexOf("<span lang") <> -1 Then
            sNewText = sMailText.Substring(sMailText.IndexOf("<span lang"))
            For i As Integer = 0 To sNewText.Length - 1
                If sNewText.Substring(i, 1) = ">" Then
                    nSizeSubstring = i
                    Exit For
                End If
            Next
            sTextToRemove = sMailText.ToLower.Substring(sMailText.ToLower.IndexOf("<span lang"), nSizeSubstring + 1)
            ' il faut maintenant virer également les balise </span>
            sMailText = sMailText.ToLower.Replace(sTextToRemove, "").Replace("</span>", "")
            ' parcours récursif si d'autres balises sont trouvées
            If sMailText.IndexOf("<span lang") <> -1 Then
                Return getTextwithoutSpanLang(sMailText)
            Else
                Return sMailText
            End If
        End If
        ' Si pas trouver de balise à taire, on lui dit mais c'est sous contrôle
        TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutSpanLang")
        Return sMailText
    End Function

    ''' <summary>
    ''' Same scheme for "&lt;bstyle=…&gt;": each such opening tag goes, and so does every
    ''' "&lt;/b&gt;" in the text, including those that close plain "&lt;b&gt;" tags. Example:
    ''' "&lt;bstyle='x'&gt;hi&lt;/b&gt;" becomes "hi".
    ''' </summary>
    Private Function getTextwithoutbStyle(ByVal sMailText As String) As String
        Dim nSizeSubstring As Integer = 0 ' taille pour le substring à capturer
        Dim sNewText As String = ""
        Dim sTextToRemove As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextwithoutbStyle")

        If sMailText.ToLower.IndexOf("<bstyle=") <> -1 Then
            sNewText = sMailText.Substring(sMailText.IndexOf("<bstyle="))
            For i As Integer = 0 To sNewText.Length - 1
                If sNewText.Substring(i, 1) = ">" Then
                    nSizeSubstring = i
                    Exit For
                End If
            Next
            sTextToRemove = sMailText.ToLower.Substring(sMailText.ToLower.IndexOf("<bstyle="), nSizeSubstring + 1)
            ' il faut maintenant virer également les balise </b>
            sMailText = sMailText.ToLower.Replace(sTextToRemove, "").Replace("</b>", "")
            ' parcours récursif si d'autres balises sont trouvées
            If sMailText.IndexOf("<bstyle=") <> -1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutbStyle")
                Return getTextwithoutbStyle(sMailText)
            Else
                Return sMailText
            End If
        End If
        ' Si pas trouver de balise à taire, on lui dit mais c'est sous contrôle
        TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutbStyle")
        Return sMailText
    End Function


    ''' <summary>
    ''' Same scheme for opening tags that start with "&lt;spanclass=spelle"; again every
    ''' "&lt;/span&gt;" is dropped.
    ''' </summary>
    Private Function getTextwithoutSpanSpelling(ByVal sMailText As String) As String
        Dim nSizeSubstring As Integer = 0 ' taille pour le substring à capturer
        Dim sNewText As String = ""
        Dim sTextToRemove As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextwithoutSpanSpelling")

        If sMailText.ToLower.IndexOf("<spanclass=spelle") <> -1 Then
            sNewText = sMailText.Substring(sMailText.IndexOf("<spanclass=spelle"))
            For i As Integer = 0 To sNewText.Length - 1
                If sNewText.Substring(i, 1) = ">" Then
                    nSizeSubstring = i
                    Exit For
                End If
            Next
            sTextToRemove = sMailText.ToLower.Substring(sMailText.ToLower.IndexOf("<spanclass=spelle"), nSizeSubstring + 1)
            ' il faut maintenant virer également les balise </span>
            sMailText = sMailText.ToLower.Replace(sTextToRemove, "").Replace("</span>", "")
            ' parcours récursif si d'autres balises sont trouvées
            If sMailText.IndexOf("<spanclass=spelle") <> -1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutSpanSpelling")
                Return getTextwithoutSpanSpelling(sMailText)
            Else
                Return sMailText
            End If
        End If
        ' Si pas trouver de balise à taire, on lui dit mais c'est sous contrôle
        TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutSpanSpelling")
        Return sMailText
    End Function


    ''' <summary>
    ''' Same scheme for "&lt;spanstyle='font-family…&gt;" tags and every "&lt;/span&gt;".
    ''' </summary>
    Private Function getTextwithoutSpanStyleFontFamily(ByVal sMailText As String) As String
        Dim nSizeSubstring As Integer = 0 ' taille pour le substring à capturer
        Dim sNewText As String = ""
        Dim sTextToRemove As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextwithoutSpanLang")

        If sMailText.ToLower.IndexOf("<spanstyle='font-family") <> -1 Then
            sNewText = sMailText.Substring(sMailText.IndexOf("<spanstyle='font-family"))
            For i As Integer = 0 To sNewText.Length - 1
                If sNewText.Substring(i, 1) = ">" Then
                    nSizeSubstring = i
                    Exit For
                End If
            Next
            sTextToRemove = sMailText.ToLower.Substring(sMailText.ToLower.IndexOf("<spanstyle='font-family"), nSizeSubstring + 1)
            ' il faut maintenant virer également les balise </span>
            sMailText = sMailText.ToLower.Replace(sTextToRemove, "").Replace("</span>", "")
            ' parcours récursif si d'autres balises sont trouvées
            If sMailText.IndexOf("<spanstyle='font-family") <> -1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutSpanLang")
                Return getTextwithoutSpanStyleFontFamily(sMailText)
            Else
                Return sMailText
            End If
        End If
        ' Si pas trouver de balise à taire, on lui dit mais c'est sous contrôle
        TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutSpanLang")
        Return sMailText
    End Function

    ''' <summary>
    ''' Removes each "&lt;pclass=msolistparagraphstyle='…'" up to and including the closing
    ''' apostrophe. The tag's "&gt;" and the paragraph's "&lt;/p&gt;" stay. Example:
    ''' "&lt;pclass=msolistparagraphstyle='mso-list:none'&gt;" loses 31 + 13 + 1 = 45
    ''' characters, leaving "&gt;".
    ''' </summary>
    Private Function getTextwithoutListParagraphStyle(ByVal sMailText As String) As String
        Dim nSizeSubstring As Integer = 0 ' taille pour le substring à capturer
        Dim sNewText As String = ""
        Dim sTextToRemove As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextwithoutListParagraphStyle")

        If sMailText.ToLower.IndexOf("<pclass=msolistparagraphstyle='") <> -1 Then
            sNewText = sMailText.Substring(sMailText.IndexOf("<pclass=msolistparagraphstyle='") + "<pclass=msolistparagraphstyle='".Length)
            For i As Integer = 0 To sNewText.Length - 1
                If sNewText.Substring(i, 1) = "'" Then
                    nSizeSubstring = i
                    Exit For
                End If
            Next
            sTextToRemove = sMailText.ToLower.Substring(sMailText.ToLower.IndexOf("<pclass=msolistparagraphstyle='"), "<pclass=msolistparagraphstyle='".Length + nSizeSubstring + 1)
            sMailText = sMailText.ToLower.Replace(sTextToRemove, "")
            ' parcours récursif si d'autres balises sont trouvées
            If sMailText.IndexOf("<pclass=msolistparagraphstyle='") <> -1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutListParagraphStyle")
                Return getTextwithoutListParagraphStyle(sMailText)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutListParagraphStyle")
                Return sMailText
            End If
        End If
        ' Si pas trouver de balise à taire, on lui dit mais c'est sous contrôle
        TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutListParagraphStyle")
        Return sMailText
    End Function

    ''' <summary>
    ''' Removes the first "&lt;istyle=…&gt;" tag and its closing "&lt;/i&gt;&lt;/p&gt;" and
    ''' leaves the italic text in place. This happens only when the tag lies after the body 2
    ''' text and the first "&lt;/i&gt;" comes before the signature.
    ''' </summary>
    Private Function getTextwithoutStartItalic(ByVal sMailText As String) As String
        Dim nSizeSubstring As Integer = 0 ' taille pour le substring à capturer
        Dim sNewText As String = ""
        Dim sTextToRemove As String = ""
        Dim nBalisepMsoNormal As Integer
        Dim nBalisePbody2 As Integer
        Dim nBaliseIStyle As Integer
        Dim nBaliseEndI As Integer
        Dim sbaliseIStyle As String = "<istyle="
        Dim sbaliseEndI As String = "</i></p>"
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextwithoutStartItalic")

        '--- VOODOO ----
        ' 01/02/2013 : Suppression de la balise <p class=MsoListParagraphStyle style='mso-list:none'> suite à la correction du bug lang
        ' 06/02/2013 : Suppression de la balise <p class=msonormal> suite à la correction du bug lang
        sMailText = sMailText.Replace("<pclass=msonormal>", "")
        ' 25/02/2013 : Même si l'italique est desactivee, le controle doit passer, car les positions ne sont plus les memes
        ' 01/02/2013 : Fix Duplicate Word                 
        nBalisePbody2 = sMailText.ToLower().IndexOf(Resources.GetStringValue("var_mail_body_2").ToLower().Replace(" ", ""))
        ' The body 2 key is matched with its spaces removed, because the text has none. The
        ' "<pclass=msonormal>" removal above matches exactly and is case-sensitive.
        nBaliseIStyle = sMailText.ToLower().IndexOf(sbaliseIStyle)
        nBaliseEndI = sMailText.ToLower().IndexOf("</i>")
        nBalisepMsoNormal = sMailText.ToLower().IndexOf(Resources.GetStringValue("var_signature").ToLower())
        ' If any of the four markers is missing, the text is only lowercased, so an edit
        ' without an italic tag still reaches the comparison.
        If nBaliseIStyle = -1 Or nBalisePbody2 = -1 Or nBaliseEndI = -1 Or nBalisepMsoNormal = -1 Then
            Return sMailText.ToLower
        End If
        If nBalisePbody2 < nBaliseIStyle And nBaliseEndI < nBalisepMsoNormal Then
            Dim sSubstringbaliseIStyle As String = sMailText.ToLower.Substring(nBaliseIStyle)
            Dim nSizebaliseIStyle As Integer = sSubstringbaliseIStyle.IndexOf(">")
            Dim sSubstringbaliseEndI As String = sMailText.ToLower.Substring(nBaliseIStyle + nSizebaliseIStyle + 1)
            Dim nSizeBaliseEndI As Integer = sSubstringbaliseEndI.ToLower.IndexOf(sbaliseEndI)
            If nSizeBaliseEndI <> -1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutStartItalic")
                ' Example: "x<istyle='a'>t</i></p>y" gives "xty". This path returns the text
                ' without lowercasing it.
                Return sMailText.Substring(0, nBaliseIStyle) & sSubstringbaliseEndI.Substring(0, nSizeBaliseEndI) & sSubstringbaliseEndI.Substring(nSizeBaliseEndI + sbaliseEndI.Length)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutStartItalic")
                ' An empty result can match only an expected body that also reduces to "".
                Return ""
            End If
        End If
        ' Outside that window the text is lowercased, and in
        ' "</p><o:p>&nbsp;</o:p></p><istyle" the second "</p>" is dropped.
        TraceHelp.FinTrace(Me.GetType.ToString, "getTextwithoutStartItalic")
        ' 30/01/2013 : Fix Duplicate Word                                
        Return sMailText.ToLower.Replace("</p><o:p>&nbsp;</o:p></p><istyle", "</p><o:p>&nbsp;</o:p><istyle")
    End Function

#End Region

End Class
