' Drives one Outlook exercise through the staged lifecycle PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit checks the application, saves the user's parameters and opens a
' maximised Inbox explorer, and InitComplete removes any existing signature under the configured
' name. Test then scores 100 if a signature folder with that name exists under the Outlook
' signatures directory in roaming AppData, or 0 otherwise. TestComplete restores the saved
' parameters and removes the signature again. The pioUserParameters instance must survive from
' PreInit to TestComplete, and Test and deleteJalralorSignature must build the same paths from
' getFolderSignature and the resource names.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' Insertion d'une signature Automatique via des paramètres HTML
''' </summary>
Friend Class AU7x5211
    Inherits AssignedUnitModel

#Region "Attributes"

    ''' <summary>
    ''' The same instance goes to QuickSearchDialogBox and SaveParamUser in PreInit and to
    ''' RestoreParamUser in TestComplete, so this object must persist on the unit between those
    ''' phases.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager

    ''' <summary>
    ''' Shared helper used by PreInit to open the Inbox explorer and by Init to show the current
    ''' folder of the active explorer.
    ''' </summary>
    Private pioCommon As New Tools.Common

#End Region

#Region "Enum"

    ''' <summary>
    ''' Only the first member has an explicit value, so the others count up by one: Init is 2224340,
    ''' InitComplete 2224341, PreTest 2224342, Test 2224343, TestComplete 2224344 and getTextFile
    ''' 2224345.
    ''' </summary>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' Erreur durant la phase du PreInit
        ''' </summary>
        AU7x5211_PreInit_Error = 2224339

        ''' <summary>
        ''' Erreur durant la phase du Init
        ''' </summary>
        AU7x5211_Init_Error

        ''' <summary>
        ''' Erreur durant la phase du InitComplete
        ''' </summary>
        AU7x5211_InitComplete_Error

        ''' <summary>
        ''' Erreur durant la phase du PreTest
        ''' </summary>
        AU7x5211_PreTest_Error

        ''' <summary>
        ''' Erreur durant la phase du Test
        ''' </summary>
        AU7x5211_Test_Error

        ''' <summary>
        ''' Erreur durant la phase du TestComplete
        ''' </summary>
        AU7x5211_TestComplete_Error

        ''' <summary>
        ''' Erreur durant la recuperation du contenu d'un fichier
        ''' </summary>
        AU7x5211_getTextFile_Error

    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid

        Get

        End Get

    End Property

    ''' <summary>
    ''' Reads the inherited pioPaths through a CType to Component.Paths, so a stored value of any
    ''' other type fails at the cast when Init reads SourceFilePath or FullPersonalPath.
    ''' </summary>
    Protected Property Paths() As Component.Paths

        Get
            Return CType(pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set

    End Property

#End Region

#Region "Méthodes"

#Region "Méthodes redéfinies / surchargées"

    ''' <summary>
    ''' Tache de preinit
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérification que l'application n'a pas déjà été lancé
            Dim PreturnValue As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state goes straight back to the caller, which skips every later step of
            ' PreInit, including the parameter save and MyBase.PreInit.
            If PreturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return PreturnValue

            End If

            ' 05/11/2012 - Ajout condition de fermeture de la boite avant ouverture
            PreturnValue = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If PreturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return PreturnValue

            End If

            ' Runs before CommonTasks and SaveParamUser and gets the same pioUserParameters object
            ' that those later steps and TestComplete use.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            PreturnValue = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If PreturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return PreturnValue

            End If

            ' The parameters are saved only after CommonTasks has returned Ok, so an early return
            ' leaves nothing for RestoreParamUser to restore from this run.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Leaves Outlook showing the Inbox in a maximised explorer, which is the window
            ' PreTest later expects to find through hasExplorer.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper passes through unchanged and keeps
            ' its own error number, while any other exception is wrapped below with 2224339.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw

        Catch ex As Exception

            Dim levApplicationEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                                     Me.GetType.ToString, ex)

            levApplicationEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5211_PreInit_Error)

            Trace.TraceError("Error : " & levApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw levApplicationEx

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' This is reached only when every check in the Try block returned Ok, and the base class
        ' then decides the final state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Tache d'initialisation
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim levInbox As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim levFileInfos As FileInfos
        Dim levFolderInfos As FolderInfos
        Dim levDestinationFolderInfos As FolderInfos

        Try

            '===================================================================================================================================================
            ' Affectation des propriétés concernant les chemins d'accès. Transformation du chemin local : #PATH#, #PATH_USER#,....
            '===================================================================================================================================================
            levFolderInfos = New FolderInfos

            With levFolderInfos

                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.FullPersonalPath(Resources)

            End With

            ' If Outlook has no active explorer, this line fails, and the failure is wrapped as an
            ' Init error with number 2224340.
            pioCommon.displayFolder(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook.Application).ActiveExplorer.CurrentFolder)


            My.Component.Init.FinalTasks(Resources)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim levApplicationEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            levApplicationEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5211_Init_Error)

            Trace.TraceError("Error : " & levApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw levApplicationEx

        Finally

            ' The Finally block clears the locals on the normal path as well as on both rethrow
            ' paths.
            levFolderInfos = Nothing
            levFileInfos = Nothing
            levDestinationFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Tache d'initialisation Complete
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Any signature left from an earlier run is removed before the test starts, so a score
            ' of 100 in Test can only come from folders created during this exercise.
            deleteJalralorSignature()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            ' The message text is the same as in Init, so the error number 2224341 is what tells
            ' the two phases apart.
            Dim levApplicationEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            levApplicationEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5211_InitComplete_Error)

            Trace.TraceError("Error : " & levApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw levApplicationEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Tache de post-initialisation
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim levInbox As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim levMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The checks run in a fixed order: common tasks, then the explorer check, then
            ' activation, then signature validation. The first non-Ok state is returned and the
            ' rest are skipped.
            Dim PreturnValue As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If PreturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return PreturnValue

            End If


            'Vérification de la présence de l'explorer
            PreturnValue = My.Component.PreTest.hasExplorer(Resources)
            If PreturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return PreturnValue

            End If

            ' Activation happens only after the explorer check has passed, and it runs before
            ' isValidSignature is asked for its state.
            My.Component.ApplicationManager.Activate(False)

            PreturnValue = My.Component.PreTest.isValidSignature(Resources)
            If PreturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return PreturnValue

            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim levApplicationEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            levApplicationEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5211_PreTest_Error)

            Trace.TraceError("Error : " & levApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw levApplicationEx

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Tache de test
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim PathJalralorSign As String = ""
        Dim PathJalralorSignDir As String = ""
        Dim strJalralorPath As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The ByRef result is replaced before the Try block, so the caller holds a fresh Result
        ' even when a later step throws.
        result = New AssignedUnit.Result

        Try

            Dim SignFolder As String = getFolderSignature()

            ' With the default folder name, this gives <AppData>\Microsoft\Signatures, and the two
            ' candidate folder paths below are built inside it.
            PathJalralorSign = IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft\" & SignFolder)

            ' If var_signaturename is S and var_directoryinfo is D, this checks the folder "S_D"
            ' and the next line checks "S-D", both directly under the signature folder. These
            ' names must stay identical to the ones built in deleteJalralorSignature.
            strJalralorPath = IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & "_" & Resources.GetStringValue("var_directoryinfo"), String))

            PathJalralorSignDir = IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & "-" & Resources.GetStringValue("var_directoryinfo"), String))

            ' Not is applied to each Exists call and the two are joined with And, so the score is
            ' 0 only when neither folder exists. For example, if only "S-D" exists, the Else
            ' branch gives 100.
            If Not IO.Directory.Exists(strJalralorPath) And Not IO.Directory.Exists(PathJalralorSignDir) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' A missing folder is a failed exercise and not an error, so the method reports Ok
                ' and carries the 0 score in result.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                result.Score = 100
                result.Message = Resources.HtmlWellDone

            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            ' Any unexpected failure while building paths or checking folders is raised as a Test
            ' error with number 2224343.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            oEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5211_Test_Error)

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Tache de post-test
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' If the common tasks do not return Ok, the method returns before the parameters are
            ' restored and the signature is deleted.
            Dim PreturnValue As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If PreturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return PreturnValue

            End If

            ' The user's parameters are restored before the signature files are removed and before
            ' the final tasks run.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            ' This second removal deletes the signature folders and files that were created during
            ' the test, using the same paths that Test checked.
            deleteJalralorSignature()

            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim levApplicationEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " &
                                                                     Me.GetType.ToString, ex)

            ' Wrapped failures from this phase carry 2224344, and this includes a failure inside
            ' deleteJalralorSignature that is not already a WindowsApplicationException.
            levApplicationEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5211_TestComplete_Error)

            Trace.TraceError("Error : " & levApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw levApplicationEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#Region "Autres méthodes"

    ''' <summary>
    ''' Récupération du contenu d'un fichier
    ''' </summary>
    ''' <param name="sPathFile"></param>
    Private Function getTextFile(ByVal sPathFile As String) As String
        ' Reads <sPathFile>\<var_signaturename>.txt line by line and joins the lines without
        ' separators, then removes every space. For example, the lines "Jean Dupont" and "Paris"
        ' become "JeanDupontParis".
        Dim myStream As IO.StreamReader = Nothing
        Dim htmlContent As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextFile")

        Try

            ' A missing file or folder makes the StreamReader constructor throw, and that
            ' exception is wrapped below with error number 2224345.
            myStream = New IO.StreamReader(IO.Path.Combine(sPathFile, CType(Resources.GetStringValue("var_signaturename") & ".txt", String)))

            'Traitement de la signature (html, txt)
            While myStream.EndOfStream = False

                ' ReadLine drops the line terminators, which is why consecutive lines run together
                ' in htmlContent.
                htmlContent &= myStream.ReadLine

            End While

            myStream.Close()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getTextFile")

            Throw

        Catch ex As Exception

            Dim levApplicationEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getTextFile de la classe : " &
                                                                     Me.GetType.ToString, ex)

            levApplicationEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5211_getTextFile_Error)

            Trace.TraceError("Error : " & levApplicationEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getTextFile")
            Throw levApplicationEx

        Finally

            ' The Finally block closes the reader on every path, including when construction
            ' succeeded but a read then failed.
            If (myStream IsNot Nothing) Then

                myStream.Close()

            End If
            myStream = Nothing

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "getTextFile")
        ' Only the space character is removed, so tabs and other whitespace stay in the returned
        ' text.
        Return htmlContent.Replace(" ", "")

    End Function

    ''' <summary>
    ''' Suppression des signatures JALRALOR
    ''' </summary>
    Private Sub deleteJalralorSignature()

        Dim PathJalralorSign As String = ""
        Dim PathJalralorSignDir As String = ""
        Dim strJalralorPath As String = ""
        Dim strJalralorPathDir As String = ""
        Dim strSignFolder As String

        ' Tracing here uses Trace.WriteLine with Indent, and the Unindent in Finally keeps the
        ' trace indentation balanced even when a deletion throws.
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".deleteJalralorSignature")
        Trace.Indent()

        ' Every exception is traced here and raised again, so a failed deletion stops
        ' InitComplete or TestComplete. The first failure skips all of the remaining
        ' deletion steps.
        Try
            strSignFolder = getFolderSignature()

            ' Built exactly as in Test, so the folders deleted here are the ones that Test looks
            ' for.
            PathJalralorSign = IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft\" & strSignFolder)

            strJalralorPath = IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & "_" & Resources.GetStringValue("var_directoryinfo"), String))

            PathJalralorSignDir = IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & "-" & Resources.GetStringValue("var_directoryinfo"), String))

            'Suppression du répertoire JALRALOR_Files dans le dossier Signature (ex : Signatures\JALRALOR_Files)
            If IO.Directory.Exists(strJalralorPath) Then

                ' The files are removed first, then the folder is deleted with the recursive flag
                ' so that any subfolder inside is removed as well.
                For Each FicJalralorSupp As String In IO.Directory.GetFiles(strJalralorPath)

                    IO.File.Delete(FicJalralorSupp)

                Next

                'On supprime ensuite le répertoire
                IO.Directory.Delete(strJalralorPath, True)

            End If

            'Suppression du répertoire JALRALOR-files dans le dossier Signature (ex : Signatures\JALRALOR-files)
            If IO.Directory.Exists(PathJalralorSignDir) Then

                ' The same steps as for the underscore folder are repeated for the folder whose
                ' name is joined with a dash.
                For Each fileJalralorSupp As String In IO.Directory.GetFiles(PathJalralorSignDir)

                    'On les supprime
                    IO.File.Delete(fileJalralorSupp)

                Next

                'On supprime ensuite le répertoire
                IO.Directory.Delete(PathJalralorSignDir, True)

            End If


            'Suppression des fichiers JALRALOR.TXT/RTF/HTML situé dans le dossier Signature (ex : signatures s'il existe)
            If IO.File.Exists(IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & ".txt", String))) Then

                ' The three files S.txt, S.rtf and S.htm, where S is var_signaturename, sit
                ' directly in the signature folder. Each one is deleted only if it exists, so
                ' calling this twice in a row succeeds.
                IO.File.Delete(IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & ".txt", String)))

            End If

            If IO.File.Exists(IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & ".rtf", String))) Then

                IO.File.Delete(IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & ".rtf", String)))

            End If

            If IO.File.Exists(IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & ".htm", String))) Then

                IO.File.Delete(IO.Path.Combine(PathJalralorSign, CType(Resources.GetStringValue("var_signaturename") & ".htm", String)))

            End If

        Catch ex As Exception

            ' Unlike the phase methods, no ErrorNumber is set here. InitComplete and TestComplete
            ' catch WindowsApplicationException and rethrow it unchanged, so this exception
            ' reaches their callers as it is.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du deleteJalralorSignature de la classe : " & Me.GetType.ToString, ex)

            Trace.TraceError("Error : " & oEx.ToString)
            Throw oEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".deleteJalralorSignature")
        End Try

    End Sub


    ''' <summary>
    ''' Returns the signature folder name read from the value "Signatures" under the HKCU subkey
    ''' named by Var_RegistryPath_GeneralCommon. If the key or the value is missing, it returns
    ''' "Signatures".
    ''' </summary>
    Public Function getFolderSignature() As String

        Dim appRegKey As Microsoft.Win32.RegistryKey
        Dim strGeneralKey As String = Resources.GetStringValue("Var_RegistryPath_GeneralCommon")
        Dim strSignFolder As String = "Signatures"

        appRegKey = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "getFolderSignature")
        ' OpenSubKey with False opens the key read-only and returns Nothing when the key is
        ' absent. An exception from this call is raised before the Try block, so it goes straight
        ' to the caller's catch.
        appRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strGeneralKey, False)
        Try

        If appRegKey IsNot Nothing Then

            If appRegKey.GetValue(strSignFolder) IsNot Nothing Then

                TraceHelp.FinTrace(Me.GetType.ToString, "getFolderSignature")
                ' The value is read a second time here, and ToString turns whatever registry type
                ' it holds into the folder name.
                Return appRegKey.GetValue(strSignFolder).ToString

            Else

                TraceHelp.FinTrace(Me.GetType.ToString, "getFolderSignature")
                Return "Signatures"

            End If
        Else

            TraceHelp.FinTrace(Me.GetType.ToString, "getFolderSignature")
            Return "Signatures"
        End If

        Finally
            If appRegKey IsNot Nothing Then
                ' The Finally block closes the key on every return path, whichever branch supplied
                ' the name.
                appRegKey.Close()
            End If
        End Try

    End Function
#End Region

#End Region

End Class
