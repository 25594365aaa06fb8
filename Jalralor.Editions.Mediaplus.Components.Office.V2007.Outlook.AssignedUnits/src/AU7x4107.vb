Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Friend Class AU7x4107
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Properties "
	' Declaration des variables
       Private pioUserParameters As New Tools.UserParameters
       Private pioJalralorManager As New Tools.JalralorFolderManager
	Private pioCommon As New Tools.Common
       ''' <summary>
       ''' Baseline paragraphs are read back from the displayed mail in InitComplete and compared
       ''' in Test. They stay empty until InitComplete has run.
       ''' </summary>
       Private sInitMailBody1 As String = ""
       Private sInitCountry1 As String = ""
       Private sInitCountry2 As String = ""
       Private sInitCountry3 As String = ""
       Private sInitMailBody2 As String = ""
       Private sInitSignature As String = ""
#End Region
#Region " Public Properties "
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property

	Protected Shadows Property Paths() As Component.Paths
		Get
			Return MyBase.pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			MyBase.pioPaths = value
		End Set
	End Property

#End Region
#Region "Function"
   ''' <summary>
   ''' Set in InitComplete and checked by PreTest.isActiveWindow. It holds IntPtr.Zero until
   ''' InitComplete has run.
   ''' </summary>
   Private hwndTopMost As System.IntPtr
   Private pioDialogBox As New Tools.DialogBox
#End Region

#Region " enum "
	Friend Enum enuExceptionNumber As Int32
           ''' <summary> Exception inconnue (non attrapée) levée par la méthode PreInit de la classe AU7x4107 </summary>
           AU7x4107_PreInit_Error = &H1F2F7C

           ''' <summary> Exception inconnue (non attrapée) levée par la méthode Init de la classe AU7x4107 </summary>
		AU7x4107_Init_Error = &H1F2F7D

           ''' <summary> Exception inconnue (non attrapée) levée par la méthode InitComplete de la classe AU7x4107 </summary>
		AU7x4107_InitComplete_Error = &H1F2F7E

           ''' <summary> Exception inconnue (non attrapée) levée par la méthode PreTest de la classe AU7x4107 </summary>
		AU7x4107_PreTest_Error = &H1F2F7F

           ''' <summary> Exception inconnue (non attrapée) levée par la méthode Test de la classe AU7x4107 </summary>
		AU7x4107_Test_Error = &H1F2F80

           ''' <summary> Exception inconnue (non attrapée) levée par la méthode TestComplete de la classe AU7x4107 </summary>
       AU7x4107_TestComplete_Error = &H1F2F81
   End Enum
#End Region

#Region " PreInit "
	''' <summary>
	''' Checks the environment, saves the user's settings before the explorer is changed, and
	''' opens the inbox maximized. pioUserParameters is the same instance that TestComplete
	''' restores from.
	''' </summary>
	Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

		System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
		System.Diagnostics.Trace.Indent()

		Try
			Dim oReadyState As Base.AssignedUnit.ReadyState

			' 1ere étape => vérifie la version d'Outlook
			oReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' An early Return skips MyBase.PreInit. The base call is reached only when every
			' check reports Ok, while Finally still balances the trace indent.
			If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

               oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
               If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

               ' Dans le cas où la fenêtre de recherche rapide a été affichée sur le PC, la fermer
               My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

               ' 2eme étape common
               oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
               If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

			' 3eme étape : Sauvegarde les parametres utilisateur
               My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

               'Par defaut, afficher la boite de reception
               pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

               ' 4eme étape common
               My.Component.PreInit.FinalTasks(Resources)

           Catch ex As Common.Exceptions.WindowsApplicationException
               ' An exception that is already a WindowsApplicationException passes through
               ' unchanged and keeps its own ErrorNumber. Exceptions wrapped by the helper
               ' functions therefore reach the caller without this class's phase number.
               Throw

           Catch ex As System.Exception
               ' Any other exception is wrapped with the number for this phase, so the failing
               ' phase can be identified from the number.
               Dim headEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
               headEx.ErrorNumber = enuExceptionNumber.AU7x4107_PreInit_Error
               System.Diagnostics.Trace.TraceError("Error : " & headEx.ToString)
               Throw headEx

           Finally
               System.Diagnostics.Trace.Unindent()
               System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
           End Try

           Return MyBase.PreInit()
       End Function
#End Region

#Region " Init "
       Public Overrides Function Init() As Base.AssignedUnit.ReadyState

           Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

           System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
           System.Diagnostics.Trace.Indent()

           Dim oFolderInfos As Base.Component.FolderInfos
           Dim oRefFolderBase As Base.Component.FileInfos
           Dim oFolderInfosPendingComp As Base.Component.FolderInfos

           Try
               ' envoie des éléments attendus pour le re-rangement par la Sub
               oFolderInfos = New Base.Component.FolderInfos
               oFolderInfos.SourceFolder = Paths.SourceFilePath
               oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

               ' Répertoire actif dans l'explorateur est le répertoire parent
               pioCommon.displayFolder(CType(My.Component.ApplicationManager.Application.ActiveExplorer(), Microsoft.Office.Interop.Outlook._Explorer).CurrentFolder)

               ' 3eme étape common
               My.Component.Init.FinalTasks(Resources)

           Catch ex As Common.Exceptions.WindowsApplicationException
               Throw

           Catch ex As System.Exception
               Dim headEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               headEx.ErrorNumber = enuExceptionNumber.AU7x4107_Init_Error
               System.Diagnostics.Trace.TraceError("Error : " & headEx.ToString)
               Throw headEx

           Finally
               System.Diagnostics.Trace.Unindent()
               System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
               oFolderInfos = Nothing
               oRefFolderBase = Nothing
               oFolderInfosPendingComp = Nothing
           End Try

           Return MyBase.Init()
       End Function
#End Region

#Region " InitComplete "
       ''' <summary>
       ''' Creates, fills and displays the exercise mail, then records the window handle and the
       ''' baseline paragraphs that Test compares against.
       ''' </summary>
       Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

           Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

		System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
		System.Diagnostics.Trace.Indent()

           Try
               ' création d'un nouveau message qui va contenir le code html 
               oMailItem = CType(My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)

               ' Variable stockant le body à recopier dans le mail à partir du bloc note html dans les ressources
               oMailItem.HTMLBody = getHtmlBodyFromResources(Resources.GetStringValue("var_htmlbody"), Resources.GetStringValue("var_end_country3_1"))

               ' Récupération du nom du user
               oMailItem.To = pioJalralorManager.getUserNames(Resources, Resources.GetStringValue("mail-4_property_from"))
               ' The JALRALOR user property added next is the tag that PreTest and Test use to
               ' find this mail through getObjectTaggedFromInspector. The names must stay
               ' identical.
               oMailItem.Subject = Resources.GetStringValue("var_mail_subject")

               ' Positionnement de la variable JALRALOR pour l'ouverture du mail par le candidat
               oMailItem.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)

               ' Ouverture du message
               oMailItem.Display()

               With oMailItem.GetInspector
                   ' la fenêtre de mail est maximisée par rapport à l'écran
                   .Activate()
                   .WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
               End With

               ' Variable stockant la fenêtre du programme pour la remontée à la fenêtre de candidat pendant le test
               hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

               ' A partir du texte entier, variable récupérant des bouts de texte du mail à des fins de vérif pendant le test
               sInitMailBody1 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_mail_body_1"), "<P", "/P>")
               ' The baseline comes from the item's HTMLBody rather than the resource string, so
               ' baseline and candidate text come from the same property. If a search text is
               ' missing here, InitComplete fails.
               sInitCountry1 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_country_1"), "<P", "/P>")
               sInitCountry2 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_country_2"), "<P", "/P>")
               sInitCountry3 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_country_3"), "<P", "/P>")
               sInitMailBody2 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_mail_body_2"), "<P", "/P>")
               sInitSignature = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_signature"), "<P", "/P>")

           Catch ex As Common.Exceptions.WindowsApplicationException
               Throw

           Catch ex As System.Exception
               Dim headEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               headEx.ErrorNumber = enuExceptionNumber.AU7x4107_InitComplete_Error
               System.Diagnostics.Trace.TraceError("Error : " & headEx.ToString)
               Throw headEx

           Finally
               oMailItem = Nothing
               System.Diagnostics.Trace.Unindent()
               System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
           End Try

           Return MyBase.InitComplete()
       End Function
#End Region

#Region " getHtmlBodyFromResources "
       ''' <summary>
       ''' Fills the #name# placeholders of an HTML template with resource texts.
       ''' </summary>
       Private Function getHtmlBodyFromResources(ByVal sHtmlBody As String, ByVal sEndcountry3 As String) As String

		System.Diagnostics.Trace.Indent()
		System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getHtmlBodyFromResources")

		Try
               sHtmlBody = sHtmlBody.Replace("#var_mail_body_1#", Resources.GetStringValue("var_mail_body_1"))
               sHtmlBody = sHtmlBody.Replace("#var_country_1#", Resources.GetStringValue("var_country_1"))
               sHtmlBody = sHtmlBody.Replace("#var_country_2#", Resources.GetStringValue("var_country_2"))
               sHtmlBody = sHtmlBody.Replace("#var_country_3#", Resources.GetStringValue("var_country_3"))
               sHtmlBody = sHtmlBody.Replace("#var_mail_body_2#", Resources.GetStringValue("var_mail_body_2"))
               sHtmlBody = sHtmlBody.Replace("#var_signature#", Resources.GetStringValue("var_signature"))
               ' Each caller supplies the ending after the third country, so one template yields
               ' both the initial mail and the accepted answer variants.
               sHtmlBody = sHtmlBody.Replace("#var_end_country3#", sEndcountry3)
               ' Empty Office paragraph markers are removed here and again in extracted text, so
               ' both sides of a comparison agree on them.
               sHtmlBody = sHtmlBody.Replace("<o:p></o:p>", "")

           Catch ex As Common.Exceptions.WindowsApplicationException
               Throw

           Catch ex As System.Exception
			Dim headEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getHtmlBodyFromResources de la classe : " & Me.GetType.ToString, ex)
			System.Diagnostics.Trace.TraceError("Error : " & headEx.ToString)
			Throw headEx

		Finally
			System.Diagnostics.Trace.Unindent()
			System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getHtmlBodyFromResources")
		End Try

           Return sHtmlBody
       End Function
#End Region

#Region " getTextIncludedInParams "
       ''' <summary>
       ''' Returns the tag block around the first occurrence of sFindText: from the last
       ''' sParamStart before it to the first sParamEnd after it.
       ''' </summary>
       Private Function getTextIncludedInParams(ByVal sWholeText As String, ByVal sFindText As String, ByVal sParamStart As String, ByVal sParamEnd As String) As String

           Dim sPrivWholeText As String = ""
           Dim sPostWholeText As String = ""
           Dim sResult As String = ""


           System.Diagnostics.Trace.Indent()
           System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getTextIncludedInParams")

           ' The prefix is taken from index 1, skipping the first character, and the +1 on its
           ' LastIndexOf maps the prefix offset back to an offset in sWholeText. If no
           ' sParamStart comes before the match, LastIndexOf gives -1 and the block starts at
           ' index 0. If sFindText is absent, or is found at index 0, the Substring length is
           ' negative and the call ends in a WindowsApplicationException.
           Try

               ' Retrait des retours à la ligne des textes pour les comparaisons
               sWholeText = sWholeText.Replace(Chr(13), "").Replace(Chr(10), "").Replace(" ", "")
               ' Both texts lose CR, LF and every space before searching, so the result is never
               ' the raw HTML. Callers must compare it only with text stripped the same way. The
               ' search is case-insensitive, but the returned text keeps the case of sWholeText.
               sFindText = sFindText.Replace(Chr(13), "").Replace(Chr(10), "").Replace(" ", "")

               ' Isolement de la partie initiale du texte sans la phrase à trouver
               sPrivWholeText = sWholeText.ToLower.Substring(1, sWholeText.ToLower.IndexOf(sFindText.ToLower) - 1)

               ' Isolement de la partie initiale du texte avec la phrase à trouver
               sPostWholeText = sWholeText.ToLower.Substring(sWholeText.ToLower.IndexOf(sFindText.ToLower), sWholeText.Length - sWholeText.ToLower.IndexOf(sFindText.ToLower))

               ' Valeur du début de la balise de la phrase que l'on cherche
               Dim iStartOfBloc As Integer = sPrivWholeText.ToLower.LastIndexOf(sParamStart.ToLower) + 1

               ' Valeur de la fin de la balise de la phrase que l'on cherche
               Dim iEndOfBloc As Integer = sPostWholeText.ToLower.IndexOf(sParamEnd.ToLower) + 1

               ' création de la variable de retour
               sResult = sWholeText.Substring(iStartOfBloc, sWholeText.ToLower.IndexOf(sFindText.ToLower) - iStartOfBloc + iEndOfBloc + sParamEnd.Length - 1)

               ' Suppression des paragraphes vides avant le texte recherché
               sResult = sResult.Replace("<o:p></o:p>", "")

           Catch ex As Common.Exceptions.WindowsApplicationException
               Throw

           Catch ex As System.Exception
               Dim headEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getHtmlBodyFromResources de la classe : " & Me.GetType.ToString, ex)
               System.Diagnostics.Trace.TraceError("Error : " & headEx.ToString)
               Throw headEx

           Finally
               System.Diagnostics.Trace.Unindent()
               System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getTextIncludedInParams")
           End Try

           Return sResult
       End Function
#End Region

#Region " PreTest "
       Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

           Dim oRefFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
           Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

           System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
           System.Diagnostics.Trace.Indent()
           Try

               Dim oReadyState As Base.AssignedUnit.ReadyState

               ' 1ere étape
               oReadyState = My.Component.PreTest.CommonTasks(Resources)
               If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

               ' 2eme étape
               oReadyState = My.Component.PreTest.hasExplorer(Resources)
               If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

               ' 3eme étape
               ' Focus sur la fenêtre d'Outlook
               My.Component.ApplicationManager.Activate()

               ' récupérer le mail si elle est ouverte
               oMailItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)

               ' 4eme étape
               oReadyState = My.Component.PreTest.isObjectOpened(oMailItem, Resources)
               ' isObjectOpened runs on the result of the tag search. The later steps use
               ' oMailItem only after this check has passed.
               If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

               ' 5eme étape
               oReadyState = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
               If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

               ' 7eme étape
               oReadyState = My.Component.PreTest.hasStillTextInMail(oMailItem, Resources)
               ' The inspector is maximized only after every check has passed. An early return
               ' leaves the window as the candidate left it.
               If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

               ' position de mail maximisée sur l'ecran
               oMailItem.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

           Catch ex As Common.Exceptions.WindowsApplicationException
               Throw

           Catch ex As System.Exception
			Dim headEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			headEx.ErrorNumber = enuExceptionNumber.AU7x4107_PreTest_Error
			System.Diagnostics.Trace.TraceError("Error : " & headEx.ToString)
			Throw headEx

		Finally
               oMailItem = Nothing
               System.Diagnostics.Trace.Unindent()
               System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
           End Try

           Return MyBase.PreTest()
       End Function
#End Region

#Region " Test "
       Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

           Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

           ' Variable recevant le texte à tester, ici issu du mail remis par le candidat pour tester
           Dim sGetBodyMail As String = "", sGetCountry1 As String = "", sGetCountry2 As String = "", sGetCountry3 As String = ""
           Dim sGetMailBody2 As String = "", sGetSignature As String = "", sGetBodyMailFromMail As String = ""
           Dim sGetBodyMailOK_Put1 As String = "", sGetBodyMailOK_Put2 As String = ""

           System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
           System.Diagnostics.Trace.Indent()

           ' result is replaced before the Try, so even when an exception is thrown the caller
           ' holds a fresh Result rather than the one passed in.
           result = New Plugin.Interfaces.AssignedUnit.Result

           Try

               ' Every search text must still be present in the edited mail. If one is missing,
               ' getTextIncludedInParams raises an exception and no score is produced.
               oMailItem = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)
               sGetBodyMail = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_mail_body_1"), "<P", "/P>")
               sGetCountry1 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_country_1"), "<P", "/P>")
               sGetCountry2 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_country_2"), "<P", "/P>")
               sGetCountry3 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_country_3"), "<P", "/P>")
               sGetMailBody2 = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_mail_body_2"), "<P", "/P>")
               sGetSignature = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_signature"), "<P", "/P>")

               ' The score is 0 if any country paragraph is still identical to its baseline from
               ' InitComplete. Each of the three must differ. The checks run in a fixed order and
               ' the first failing one sets the message. Each failure still returns Ok,
               ' because a low score is a result, not an error.
               If sInitCountry1 = sGetCountry1 Or sInitCountry2 = sGetCountry2 Or sInitCountry3 = sGetCountry3 Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_A") ' "Ne pas modifier le texte concernant les pays bénéficiaires de l'aide"
                   Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' The signature paragraph, unlike the countries, must stay as it is in its baseline,
               ' or the attempt scores 0.
               If sInitSignature <> sGetSignature Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_B") ' "Ne pas modifier la signature dans le courrier, uniquement le corps du mail  d'apres la lettre remise."
                   Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Both body paragraphs must likewise equal their baselines exactly, after stripping.
               If sInitMailBody1 <> sGetBodyMail Or sInitMailBody2 <> sGetMailBody2 Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_C") ' "Ne pas modifier le texte de base fourni dans le courrier original"
                   Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' La comparaison des 2 body vont se faire en comparant 2 chaines de caracteres après leur mise en formte, c'est à dire :
               ' le body à recopier tel qu'il est attendu pour le comparer avec le body à recopier tel qu'il a été édité par le candidat
               ' Et par la suite, faire une comparaison ligne a ligne en commençant par le grain minimal, par exemple le 1er paragraphe
               ' du body avec l'ensemble des travaux du candidat concernant ce bloc en cours de comparaison, pour ensuite faire un VRAI OU FAUX

               ' Au sein du mail, isolement du body à rechercher
               sGetBodyMailFromMail = getTextIncludedInParams(oMailItem.HTMLBody, Resources.GetStringValue("var_mail_body_1"), "<BODY", "/BODY>")
               ' Here the block searched for is the whole BODY element containing the first body
               ' text, stripped the same way as the paragraph blocks. Removing the empty Office
               ' paragraph markers keeps it comparable with the expected body, which
               ' getHtmlBodyFromResources cleans the same way.
               sGetBodyMailFromMail = sGetBodyMailFromMail.Replace("<o:p></o:p>", "")
               ' This cuts everything from "lang=" up to, but not including, "link=" out of the
               ' BODY tag. It needs both markers, matched case-sensitively, with "lang=" before
               ' "link=". If either marker is missing, Substring gets a negative length and the
               ' test ends in an exception instead of a score.
               sGetBodyMailFromMail = sGetBodyMailFromMail.Substring(0, sGetBodyMailFromMail.IndexOf("lang=")) & sGetBodyMailFromMail.Substring(sGetBodyMailFromMail.IndexOf("link="))
               ' Le body à traiter " OK " est celui parfaitement dans le bloc note html
               sGetBodyMailOK_Put1 = getHtmlBodyFromResources(Resources.GetStringValue("var_htmlbodycorrect"), Resources.GetStringValue("var_end_country3_1")).Replace(Chr(13), "").Replace(Chr(10), "").Replace(" ", "")
               ' The expected body is built twice from the same template, differing only in the
               ' ending after the third country, so either ending is accepted. Spaces and line
               ' breaks are stripped to match the candidate's text. The template must already
               ' have the BODY-element shape that the candidate text has after the lang cut,
               ' because it is not passed through getTextIncludedInParams.
               sGetBodyMailOK_Put2 = getHtmlBodyFromResources(Resources.GetStringValue("var_htmlbodycorrect"), Resources.GetStringValue("var_end_country3_2")).Replace(Chr(13), "").Replace(Chr(10), "").Replace(" ", "")

               ' The comparison ignores case. The attempt fails only if it matches neither
               ' accepted variant.
               If sGetBodyMailFromMail.ToLower <> sGetBodyMailOK_Put1.ToLower And sGetBodyMailFromMail.ToLower <> sGetBodyMailOK_Put2.ToLower Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_D")
                   Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Si on arrive ici, c'est que toutes les conditions sont tenues => GAGNE (on a bien fait le travail demandé)
               result.Score = 100
               result.Message = Resources.HtmlWellDone

           Catch ex As Common.Exceptions.WindowsApplicationException
               Throw

           Catch ex As System.Exception
			Dim headEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			headEx.ErrorNumber = enuExceptionNumber.AU7x4107_Test_Error
			System.Diagnostics.Trace.TraceError("Error : " & headEx.ToString)
			Throw headEx

		Finally
               oMailItem = Nothing
               System.Diagnostics.Trace.Unindent()
               System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
           End Try
           Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function
#End Region

#Region " TestComplete "
       Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

           Dim oRefFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
           Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

           System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
           System.Diagnostics.Trace.Indent()

           ' Settings are restored only when the versioned Outlook ProgID is registered.
           ' Otherwise nothing is restored, and only the base TestComplete runs.
           Try

               ' Ceci permet de s'assurer que l'application est présente sur le poste
               If Not (Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing) Then
				Dim oReadyState As Base.AssignedUnit.ReadyState

                   ' 1ere étape
                   oReadyState = My.Component.TestComplete.CommonTasks(Resources)
				' If the common tasks are not ready, the saved settings are not restored and
				' the base TestComplete is skipped.
				If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

                   ' 2eme étape : Restaure les parametres utilisateur
				My.Component.TestComplete.RestoreParamUser(pioUserParameters)

				' 3eme étape common
				My.Component.TestComplete.FinalTasks(Resources)
			End If

		Catch ex As Common.Exceptions.WindowsApplicationException
			Throw

		Catch ex As System.Exception
			Dim headEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			headEx.ErrorNumber = enuExceptionNumber.AU7x4107_TestComplete_Error
			System.Diagnostics.Trace.TraceError("Error : " & headEx.ToString)
			Throw headEx

		Finally
               oMailItem = Nothing
               System.Diagnostics.Trace.Unindent()
               System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
           End Try

		Return MyBase.TestComplete()
	End Function
#End Region

End Class
