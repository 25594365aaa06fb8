Option Explicit On
Option Strict On
#Region "Imports"
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
#End Region
Friend Class AU4x5507
    Inherits AssignedUnitModel

 
#Region " Methods : PrivateEnum "
    ''' <summary>
    ''' Each phase has its own error number, so the ErrorNumber of a wrapped exception tells which
    ''' phase of this unit failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5507_PreInit_Error = 2180164
        AU4x5507_Init_Error = 2180165
        AU4x5507_InitComplete_Error = 2180166
        AU4x5507_PreTest_Error = 2180167
        AU4x5507_Test_Error = 2180168
        AU4x5507_TestComplete_Error = 2180169
    End Enum

#End Region
#Region " Property : Paths "

    ''' <value>Les propriétés qui retournent les chemins d'accès sur le poste de l'apprenant.</value>
    ''' <returns>Retourne une instance de la classe Paths.</returns>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The shadowed property returns the base field pioPaths as Component.Paths. The setter
            ' writes the same field, so this class and the base share one object.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region
#Region "Champs privés"
    ''' <summary>
    ''' SaveParamUser fills this in PreInit, and RestoreParamUser gets it back in TestComplete. It
    ''' stays Nothing if PreInit returned before saving.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
#Region " Methods : AssignedUnitModel Members "

    ''' <summary>Retourne l'identifiant unique de l'unité.</summary>
    ''' <returns>L'identifiant unique de l'unité.</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>Effectue une série de tests sur l'existence de certains fichiers, répertoires, sur l'état de Word, ...</summary>
    ''' <returns>Un enum 'Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState;' indiquant si l'initialisation s’est bien déroulée ou si
    ''' elle a échoué, un message en cas d’échec et un enum 'AssignedUnit.ErrorAction' indiquant l'action à effectuer en cas
    ''' d'erreur 'Abort : Arrêter l'unité;Ignore: Ignorer l'erreur;Retry: Réessayer'.</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each DebutTrace is paired with a FinTrace on every exit path: each early return, each
        ' catch and the normal end. Any new exit path needs its own FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim oReturn As AssignedUnit.ReadyState
        Try
            oReturn = My.Component.PreInit.IsValidApplication(Resources)
            ' On a non-Ok state the unit stops here, before CommonTasks runs and before the user
            ' settings are saved.
            If (Not oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch objExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Exp As Exception
            Dim objNew As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Exp)
            objNew.ErrorNumber = CInt(enuExceptionNumber.AU4x5507_PreInit_Error)
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNew
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only when every step above succeeded.
        Return MyBase.PreInit()
    End Function
    ''' <summary>La méthode Init est la méthode principale d'une unité. Elle est chargée de préparer les conditions de travail pour
    ''' Déroulement du test de l'exercice, de la création des fichiers de travail aux sauvegardes diverses. L'initialisation
    ''' varie donc selon la nature de l'unité ou selon les paramétrages définis dans la ressource. Ce processus étant très spécifique à chaque unité, la mise en place du code n'est pas standardisable.</summary>
    ''' <returns>Un enum 'Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState;' indiquant si l'initialisation s’est bien déroulée ou si
    ''' elle a échoué, un message en cas d’échec et un enum 'AssignedUnit.ErrorAction' indiquant l'action à effectuer en cas
    ''' d'erreur 'Abort : Arrêter l'unité;Ignore: Ignorer l'erreur;Retry: Réessayer'.</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim _oFiles As Client.Plugin.Base.Component.FileInfos
        Dim _oFolders As Client.Plugin.Base.Component.FolderInfos
        Dim _objDocument As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try

            'Copie des fichiers nécessaires.
            _oFolders = New Client.Plugin.Base.Component.FolderInfos()
            _oFolders.SourceFolder = Paths.SourceFilePath
            ' The copy goes to Paths(Resources) under File_DestinationName_1. PreTest finds the
            ' workbook by the same folder and name, so both places must change together.
            _oFolders.DestinationFolder = Paths(Resources)
            _oFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            _oFolders.FileInfosList.Add(_oFiles)
            Client.Plugin.Base.Component.FileSystem.FileCopy(_oFolders)

            'Ouverture du document et affectation à la variable objDoc
            _objDocument = My.Component.ApplicationManager.Application.Workbooks.Open( _
                                                                      (System.IO.Path.GetFullPath(System.IO.Path.Combine(_oFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))))
            ' Workbook exposes both an Activate method and an Activate event, and the cast to
            ' _Workbook selects the method. Activation must come before the next step, because
            ' that step maximizes whatever window is active.
            DirectCast(_objDocument, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If Not _objDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'FinalTasks permet de gérer la mise à jour de la barre de progression de la fenêtre
            'd'initialisation.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, _
                                      System.IO.Path.GetFullPath((System.IO.Path.Combine(Paths.PersonalFolder, _
                                                                                                       Resources.JalralorExerciseFolder))))

        Catch objExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Exp As Exception
            Dim objNew As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exp)
            objNew.ErrorNumber = CInt(enuExceptionNumber.AU4x5507_Init_Error)
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objNew
        Finally
            ' Only the references are dropped. The workbook stays open in Excel for the learner.
            _objDocument = Nothing
            _oFiles = Nothing
            _oFolders = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>La méthode InitComplete cette méthode est lancée immédiatement après la méthode PreTest. Elle est destiné à
    ''' accueillir les dernières tâches d'initialization problématiques. Elle est activée si la variable Component.IsInitError a
    ''' la valeur false par opposition à InitIncomplete lorsque cette valeur est true.</summary>
    ''' <returns>Un enum 'Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState;' indiquant si la méthode InitComplete s’est bien déroulée ou si elle a échoué, un message en cas d’échec et un enum 'AssignedUnit.ErrorAction' indiquant l'action à effectuer en cas d’erreur 'Abort : Arrêter l'unité;Ignore: Ignorer l'erreur;Retry: Réessayer'.</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim objDocument As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            ' This relies on Init having left the exercise workbook active. If another workbook
            ' were active, it would receive the comment, the selection and the save.
            objDocument = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Commentaire dans la formule H24
            Dim ColCommentaires(,) As Object = New Object(0, 1) {}
            ' The table has one row: 1 in the first column and the cell address in the second.
            ' PreTest calls IsCommentOK with the same 1 and "H24", so both places must change
            ' together.
            ColCommentaires(0, 0) = 1
            ColCommentaires(0, 1) = "H24"
            My.Component.InitComplete.CreateComment(Resources, objDocument, ColCommentaires)

            'Selection de la cellule H1
            Dim ColData(,) As Object = New Object(0, 1) {}
            ColData(0, 0) = 1
            ColData(0, 1) = "H1"

            ' This uses the same layout as the comment table: 1, then the address of the cell to
            ' select. The save that follows writes the comment and the selection to the file that
            ' PreTest later finds by path.
            My.Component.InitComplete.ActiveCell(Resources, objDocument, ColData)

            'Sauvegarde du classeur

            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch objExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Exp As Exception
            Dim objNew As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exp)
            objNew.ErrorNumber = CInt(enuExceptionNumber.AU4x5507_InitComplete_Error)
			Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objNew
        Finally
            objDocument = Nothing
        End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()
    End Function

    ''' <summary>Cette méthode gère les opérations effectuées juste avant le test. Ces tâches varient selon la nature de l'unité testée (tests sur l'existence de fichiers d'exercice, fichier de sauvegarde, etc.). Elle participe donc à la spécificité des unités.</summary>
    ''' <returns>Un enum 'Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState;' indiquant si la méthode PreTest s’est bien déroulée ou si
    ''' elle a échoué, un message en cas d’échec et un enum 'AssignedUnit.ErrorAction' indiquant l'action à effectuer en cas
    ''' d'erreur 'Abort : Arrêter l'unité;Ignore: Ignorer l'erreur;Retry: Réessayer'.</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oObjReturn As AssignedUnit.ReadyState

        Dim objDocument As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            ' test des prérequis communs
            oObjReturn = My.Component.PreTest.CommonTasks(Resources)
            ' Every check returns the first non-Ok state unchanged. The order of the checks
            ' therefore decides which message the learner gets.
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oObjReturn
            End If

            'Mise au premier plan de l'application sous Windows .....
            My.Component.ApplicationManager.Activate()

            ' mode interactif utilisateur
            oObjReturn = My.Component.PreTest.IsInEditMode(Resources)
            ' This is reached only after the application was brought to the front. The workbook
            ' checks below run only once this check passes.
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oObjReturn
            End If

            ' The path is built the same way as for the file opened in Init. objDocument is
            ' Nothing before this call and is the workbook handed to the checks that follow.
            oObjReturn = My.Component.PreTest.GetWorkBook(Resources, objDocument, System.IO.Path.GetFullPath((System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1")))))
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oObjReturn
            End If

            oObjReturn = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oObjReturn
            End If

            oObjReturn = My.Component.PreTest.IsWorkBookActive(Resources, objDocument)
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oObjReturn
            End If

            oObjReturn = My.Component.PreTest.IsSheetNumberOK(Resources, objDocument)
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oObjReturn
            End If

            oObjReturn = My.Component.PreTest.IsSheetsNameOK(Resources, objDocument)
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oObjReturn
            End If

            ' This checks the comment that InitComplete placed at H24.
            oObjReturn = My.Component.PreTest.IsCommentOK(Resources, objDocument, 1, "H24")
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oObjReturn
            End If


        Catch objExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Exp As Exception
            Dim objNew As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Exp)
            objNew.ErrorNumber = CInt(enuExceptionNumber.AU4x5507_PreTest_Error)
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNew
        Finally
            ' Only the reference is cleared; the workbook is not closed.
            objDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>Lance le test lui même. Cette méthode est un test binaire au final : le test est réussi ou non. La note finale évaluée pour
    ''' cette unité doit être 0 ou 100. Le paramètre result de type Result contient trois membres : un entier pour la note, une booleénne
    ''' pour indiquer le succès ou l'échec du test et sa valeur est copiée dans la propriété this.result suivit de la date et une chaine pour communiquer toute information complémentaire (message en cas d'échec).</summary>
    ''' <param name="result">Paramètre passé par référence de type Result qui contient trois membres : un entier pour la note, une booleénne
    ''' pour indiquer le succès ou l'échec du test et sa valeur est copiée dans la propriété this.result suivit de la date et une chaine pour communiquer toute information complémentaire (message en cas d'échec).</param>
    ''' <returns>Un enum 'Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState;' indiquant si le test s’est bien déroulée ou si
    ''' elle a échoué, un message en cas d’échec et un enum 'AssignedUnit.ErrorAction' indiquant l'action à effectuer en cas
    ''' d'erreur 'Abort : Arrêter l'unité;Ignore: Ignorer l'erreur;Retry: Réessayer'.</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oEval As Tools.AccessibleDialog = New Tools.AccessibleDialog(pioResources)
        Dim boRequest As Boolean = False
        ' result is replaced before any check, so the caller never sees values left from an
        ' earlier run.
        result = New AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' vérifie au préalable si les formules sont bien affichées , sinon article introuvable ....
            If Not (My.Component.ApplicationManager.Application.ActiveWindow.DisplayFormulas()) Then
                ' Formulas not shown counts as a learner mistake, not an error: the score is 0
                ' with the Html_Response_A message, while the state stays Ok. The formula check
                ' below is reached only when formulas are displayed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A False return from getFormulaCheckErrors also scores 0, with Html_Response_B. The
            ' score is always 0 or 100, never partial.
            If Not (oEval.getFormulaCheckErrors()) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when both checks above pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch objExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch Exp As Exception
            Dim objNew As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Exp)
            objNew.ErrorNumber = CInt(enuExceptionNumber.AU4x5507_Test_Error)
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw objNew
        Finally
            oEval = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>La méthode TestComplete est utilisée pour séparer les tâches de l'unité AU entre les tâches de test standard et celles spécifiques à l'unité. Si le test est réussi ou si le taux d'erreur n'a pas encore été atteint, alors le test peut enchaîner sur TestComplete. Si aucune opération finale n'est nécessaire, TestComplete n'a pas à être surchargée, car la méthode par défaut s'occupe déjà de ce type d'opération (fermer les fichiers ouverts par l'AU en cas d'échec du test par exemple).</summary>
    ''' <returns>Un enum 'Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState;' indiquant si le testcomplete s’est bien déroulée ou si
    ''' elle a échoué, un message en cas d’échec et un enum 'AssignedUnit.ErrorAction' indiquant l'action à effectuer en cas
    ''' d'erreur 'Abort : Arrêter l'unité;Ignore: Ignorer l'erreur;Retry: Réessayer'.</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim oObjReturn As AssignedUnit.ReadyState
        Try
            ' Libération du fichier de travail s'il existe
            ' Réactivation de Excel .....

            oObjReturn = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok result from CommonTasks ends the phase. For None the Jalralor
            ' files are still closed first, and the original state is returned unless that close
            ' fails, in which case the close state is returned instead.
            If Not (oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Si les traitements habituels du test complete ont déjà été effectué, inutile de recommencer
                If (oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim oObjCloseReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (Not oObjCloseReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oObjCloseReturn
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oObjReturn
            End If

            ' This is the same edit-mode check as in PreTest. The closing and restoring steps
            ' below run only once it passes.
            oObjReturn = My.Component.PreTest.IsInEditMode(Resources)
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oObjReturn
            End If

            ' close dossier de travail

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture de tous les classeurs qui ne sont pas ceux d'Jalralor
            'Des scripts très vilain font ouvrir des dossiers et l'écriture de valeurs ne s'applique
            'plus complètement à la cellule active du fichier d'exercice.
            oObjReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Other workbooks are closed before the user settings are restored and before the
            ' Jalralor workbooks are closed.
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oObjReturn
            End If


            ' restaure parametres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            'Suppression automatique des classeurs d'Jalralor
            oObjReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The user settings are restored from the values saved in PreInit before the Jalralor
            ' workbooks are closed. If PreInit stopped early, pioUserParameters is Nothing at the
            ' restore step.
            If (Not oObjReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oObjReturn
            End If
        Catch objExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Exp As Exception
            Dim objNew As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Exp)
            objNew.ErrorNumber = CInt(enuExceptionNumber.AU4x5507_TestComplete_Error)
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNew
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Every early return above skips the base TestComplete. It runs only when all the steps
        ' succeeded.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
