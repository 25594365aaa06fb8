' Implements an Outlook assigned unit whose test checks whether a signature information folder
' exists under the user's Signatures directory. The unit works through the base manager's
' lifecycle overrides. PreInit validates the running application and dialog state, keeps the
' user's settings in pioUserParameters and opens a maximized inbox explorer. Init shows the
' explorer's current folder. InitComplete and TestComplete both remove the signature folder and
' files, and TestComplete also restores the kept settings. Each lifecycle override wraps
' unexpected exceptions in a WindowsApplicationException carrying its own enum number and lets
' WindowsApplicationException pass through unchanged.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Microsoft.Office.Interop

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools

''' <summary>
''' One instance keeps the settings snapshot from PreInit until TestComplete restores it, so both
''' calls must reach the same instance. Its wrapped errors use the numbers 2043831 to 2043837, one
''' per method, inside the range named in the region header.
''' </summary>
Friend Class AU7x4116 : Inherits V1.AssignedUnit.Manager
#Region " exceptions " ' Exceptions Number : 2 043 800 à 2 043 899 : Office V2007 Outlook Methods

    ''' <summary>
    ''' enumération des exceptions de la classe
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' erreur lors de la pré-initialisation
        ''' </summary>
        AU7x4116_PreInit_Error = 2043831
        ''' <summary>
        ''' erreur lors de l'initialisation
        ''' </summary>
        AU7x4116_Init_Error = 2043832
        ''' <summary>
        ''' erreur lors de la fianlisation de l'initialisation
        ''' </summary>
        AU7x4116_InitComplete_Error = 2043833
        ''' <summary>
        ''' erreur lors de la pré-validation
        ''' </summary>
        AU7x4116_PreTest_Error = 2043834
        ''' <summary>
        ''' erreur lors de la validation
        ''' </summary>
        AU7x4116_Test_Error = 2043835
        ''' <summary>
        ''' erreur lors de la fianlisation de la validation
        ''' </summary>
        AU7x4116_TestComplete_Error = 2043836
        ''' <summary>
        ''' erreur lors du getTextFile
        ''' </summary>
        AU7x4116_getTextFile_Error = 2043837

    End Enum

#End Region

#Region "Membres"

    ''' <summary>
    ''' Informations de l'utilisateur
    ''' </summary>
    Private pioUserParameters As UserParameters

    Private pioJalralorManager As JalralorFolderManager
    ''' <summary>
    ''' pioCommon drives the Outlook windows: PreInit uses it to open the inbox explorer and Init
    ''' uses it to display the current folder.
    ''' </summary>
    Private pioCommon As Tools.Common

#End Region

#Region "Constructeurs"

    ''' <summary>
    ''' Constructeur par défaut
    ''' </summary>
    Public Sub New()
        'Déclarations des variables
        pioUserParameters = New UserParameters()
        pioJalralorManager = New JalralorFolderManager()
        pioCommon = New Tools.Common()

    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Init reads SourceFilePath from this value and indexes it with Resources to get the
    ''' destination folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " methods "

    ''' <summary>
    ''' Appelée afin de préparer l'assignedunit pour son initialisation
    ''' </summary>
    ''' <returns>BaseStateReady</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each method brackets its work with DEBUT and FIN trace lines around an indent that the
        ' Finally block undoes, so the trace stays balanced even when a check returns early or an
        ' exception escapes.
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()

        Try
            'Vérifie qu'Outlook soit bien ouvert
            Dim r As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check hands its non-Ok state straight back to the caller, which skips the later
            ' steps and MyBase.PreInit; the Finally block still closes the trace.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return r
            End If

            'Vérifie qu'un Dialogbox n'est pas en cours
            r = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return r
            End If

            'Sauvegarde des paramétres utilisateur
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            'Vérifie les prérequis de la classe
            r = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' A failure here returns after QuickSearchDialogBox has already been given
            ' pioUserParameters but before SaveParamUser runs, so no settings are saved in that
            ' case.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return r
            End If

            'Sauvegarde des paramétres utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'ouvre l'explorateur Outlook afin que la classe ApplicationManager ne le fasse pas
            Me.pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            'Effectue les taches de fin de la pré-initialisation
            My.Component.PreInit.FinalTasks(Resources)

        Catch appException As WindowsApplicationException
            ' Errors that already carry a number pass through unchanged, so their own number and
            ' message reach the caller instead of being rewrapped as a PreInit error.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped once, given the PreInit number, traced, and thrown
            ' with the original as its inner exception.
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU7x4116_PreInit_Error
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        ' Reached only when every check returned Ok and no exception escaped.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Appellée pendant l'initialisation de l'AssignedUnit ( Blocage , monitoring , ... )
    ''' </summary>
    ''' <returns>BaseStateReady</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Dim Files As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim Folders, TempFolders As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        ' Init depends on an active Outlook explorer, which PreInit opens. ActiveExplorer is cast
        ' to _Explorer to read CurrentFolder, which is then passed to displayFolder as a
        ' MAPIFolder.
        Try
            ' Folders pairs SourceFilePath with the destination that Paths gives for Resources.
            Folders = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            Folders.SourceFolder = Paths.SourceFilePath
            Folders.DestinationFolder = Paths(Resources)

            'Affichage du répertoire visible pour médiaplus
            Me.pioCommon.displayFolder(CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook._Explorer).CurrentFolder, Microsoft.Office.Interop.Outlook.MAPIFolder))
            'Effectue les taches de fin de l'initialisation
            My.Component.Init.FinalTasks(Resources)

        Catch appException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU7x4116_Init_Error
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            ' The locals are cleared in Finally whether the steps succeeded or threw.
            Folders = Nothing
            Files = Nothing
            TempFolders = Nothing
        End Try

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Appellée pendant l'initialisation de l'AssignedUnit (Déblocage , démonitoring ,... )
    ''' </summary>
    ''' <returns>BaseStateReady</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Try
            ' Clearing leftover signature files here means that, when Test follows InitComplete,
            ' any folder Test finds appeared after this call and was not left from an earlier run.
            deleteJalralorSignature()

        Catch appException As WindowsApplicationException
            Throw
        Catch ex As Exception
            ' This message speaks of initialisation while the number marks InitComplete.
            ' Errors from deleteJalralorSignature never reach this point, since that method
            ' catches its own.
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU7x4116_InitComplete_Error
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Appelée afin de préparer l'assignedunit pour son test
    ''' </summary>
    ''' <returns>BaseStateReady</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try
            Dim r As AssignedUnit.ReadyState
            'Vérifie les prérequis de la classe
            r = My.Component.PreTest.CommonTasks(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return r
            End If

            'Vérifie l'explorateur
            r = My.Component.PreTest.hasExplorer(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return r
            End If
            ' Outlook is activated only after hasExplorer returned Ok, and isValidSignature then
            ' runs with Outlook in front.
            My.Component.ApplicationManager.Activate()

            'Vérifie la signature
            r = My.Component.PreTest.isValidSignature(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return r
            End If

        Catch appException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU7x4116_PreTest_Error
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Appellée pendant le test de l'AssignedUnit
    ''' </summary>
    ''' <param name="result">enregistre le résultat du test auprés du serveur</param>
    ''' <returns>BaseStateReady</returns>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim pathSignature As String = ""
        Dim pathDirInfo As String = ""

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        ' result is replaced before any work, so the caller gets a new Result object even when an
        ' exception escapes.
        result = New Result

        Try
            ' Path example: with var_signaturename "Sig" and var_directoryinfo "info", the folder
            ' checked is the user's AppData\Microsoft\Signatures\Sig_info. deleteJalralorSignature
            ' builds the same path, and the two must stay in step.
            pathSignature = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Signatures")
            pathDirInfo = System.IO.Path.Combine(pathSignature, Me.Resources.GetStringValue("var_signaturename") & "_" & Me.Resources.GetStringValue("var_directoryinfo"))

            'vérifie s'il existe le répertoire d'informations dans le dossier signatures
            If Not IO.Directory.Exists(pathDirInfo) Then
                ' Both outcomes report an Ok ready state; pass or fail is carried only by
                ' result.Score, 0 or 100, and result.Message. This early Return still runs the
                ' Finally block.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch appException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU7x4116_Test_Error
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        ' Unlike the other lifecycle overrides, Test returns its own Ok state and never calls
        ' MyBase.Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Appelée à la fin du test de l'AssignedUnit
    ''' </summary>
    ''' <returns>BaseStateReady</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Try

            ' The settings restore and all cleanup run only when the Outlook.Application.12 ProgID
            ' lookup returns an object; otherwise TestComplete goes straight to
            ' MyBase.TestComplete.
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then

                Dim r As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
                ' On a non-Ok state the saved settings are not restored and the signature folder
                ' and files stay in place.
                If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return r
                End If

                'Restaure les paramétres utilisateurs
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                'nettoyage et suppression d'une signature JALRALOR
                deleteJalralorSignature()

                'Effectue les taches de fin du test
                My.Component.TestComplete.FinalTasks(Resources)

            End If
        Catch appException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU7x4116_TestComplete_Error
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Retourne le contenu d'un fichier .txt
    '''  </summary>
    '''  <returns>Content : String</returns>
    Private Function getTextFile(ByVal sPathFile As String) As String
        ' sPathFile names a folder. The file read is var_signaturename plus .txt inside that
        ' folder, and a missing file raises an exception that is wrapped with the getTextFile
        ' number.
        Dim sr As IO.StreamReader = Nothing
        Dim sContent As String = ""

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".getTextFile")
        Trace.Indent()

        Try
            sr = New IO.StreamReader(IO.Path.Combine(sPathFile, Me.Resources.GetStringValue("var_signaturename") & ".txt"))
            While Not sr.EndOfStream
                ' ReadLine drops line endings, so the lines are joined with nothing between them.
                sContent &= sr.ReadLine()
            End While
            sr.Close()

        Catch appException As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du getTextFile de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU7x4116_getTextFile_Error
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            ' Close runs here as well so the reader is released when reading throws. After a
            ' normal read, the reader was already closed in the Try block.
            If sr IsNot Nothing Then sr.Close()
            sr = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getTextFile")
        End Try

        ' Example: the lines "a b" and " c" join to "a b c" and then become "abc". Only the plain
        ' space character is removed; tabs stay.
        Return sContent.Replace(" ", "")
    End Function

    ''' <summary>
    ''' Supprimer la signature enregistrée dans apllication data
    ''' </summary>
    Private Sub deleteJalralorSignature()
        Dim pathSignature As String = ""
        Dim pathDirInfo As String = ""
        Dim pathFile As String = ""
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".deleteJalralorSignature")
        Trace.Indent()

        Try
            ' These paths must match the ones built in Test, or the test and the cleanup would
            ' look at different folders.
            pathSignature = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Signatures")
            pathDirInfo = System.IO.Path.Combine(pathSignature, Me.Resources.GetStringValue("var_signaturename") & "_" & Me.Resources.GetStringValue("var_directoryinfo"))
            If IO.Directory.Exists(pathDirInfo) Then
                ' The folder's files are removed first, then Directory.Delete runs recursively
                ' so any subfolder is removed with it.
                For Each sFile As String In IO.Directory.GetFiles(pathDirInfo)
                    IO.File.Delete(sFile)
                Next
                IO.Directory.Delete(pathDirInfo, True)
            End If
            ' The three loose files sit directly in the Signatures folder, named var_signaturename
            ' with the .txt, .rtf and .htm extensions. Each one is deleted only if it exists, so a
            ' missing file raises no error.
            If IO.File.Exists(IO.Path.Combine(pathSignature, Me.Resources.GetStringValue("var_signaturename") & ".txt")) Then
                IO.File.Delete(IO.Path.Combine(pathSignature, Me.Resources.GetStringValue("var_signaturename") & ".txt"))
            End If
            If IO.File.Exists(IO.Path.Combine(pathSignature, Me.Resources.GetStringValue("var_signaturename") & ".rtf")) Then
                IO.File.Delete(IO.Path.Combine(pathSignature, Me.Resources.GetStringValue("var_signaturename") & ".rtf"))
            End If
            If IO.File.Exists(IO.Path.Combine(pathSignature, Me.Resources.GetStringValue("var_signaturename") & ".htm")) Then
                IO.File.Delete(IO.Path.Combine(pathSignature, Me.Resources.GetStringValue("var_signaturename") & ".htm"))
            End If

        Catch ex As Exception
            ' Errors here are traced but not rethrown, and no error number is set. The first
            ' deletion that fails stops the ones after it, and callers such as InitComplete and
            ' TestComplete carry on as if the cleanup had finished.
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du deleteJalralorSignature de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & appException.ToString)
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".deleteJalralorSignature")
        End Try
    End Sub

#End Region

End Class
