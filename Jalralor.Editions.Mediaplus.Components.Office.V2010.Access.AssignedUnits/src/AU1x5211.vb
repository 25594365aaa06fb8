' Runs one Access exercise through the plugin's lifecycle phases, each an override that the base
' class sequences. PreInit checks the application and stores the user's settings in
' pioUserParameters. Init copies a source database into the personal folder and opens it, and
' InitComplete selects a default table. PreTest runs ordered readiness checks, and Test grades the
' run by checking an exported file's presence and byte length. TestComplete closes the working
' database, restores the stored settings from PreInit and runs final cleanup. Every phase rethrows
' a WindowsApplicationException unchanged and wraps any other exception with that phase's error
' number.
#Region " Imports "

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Imports AssignetUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports System.IO

#End Region

''' <summary>
''' Catalog access : modifications bloc
''' </summary>
Friend Class AU1x5211
  Inherits AssignedUnitModel

#Region " Enumerations "
  ''' <summary>
  ''' One error number per lifecycle phase, put into ErrorNumber of the wrapping exception so a
  ''' logged error shows which phase failed.
  ''' </summary>
  Private Enum enuExceptionNumber As Integer
    AU1x5211_PreInit_Error = 2247165
    AU1x5211_Init_Error = 2247166
    AU1x5211_InitComplete_Error = 2247167
    AU1x5211_PreTest_Error = 2247168
    AU1x5211_Test_Error = 2247169
    AU1x5211_TestComplete_Error = 2247170
  End Enum
#End Region

#Region " Declarations "

  'Paramètres utilisateur
  Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Propriétés publiques de la classe "

  ''' <summary>
  ''' Initialisation de l'identifiant unique de l'unité d'affectation.
  ''' </summary>
  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return New System.Guid
    End Get
  End Property
#End Region

#Region " Propriétés Protected "
  ''' <summary>
  ''' Hides the base Paths and reads and writes the pioPaths field directly. PreInit uses
  ''' SourceFilePath from it, and the later phases build the working database and export paths from
  ''' FullPersonalPath.
  ''' </summary>
  Protected Shadows Property Paths() As Component.Paths
    Get
      Return Me.pioPaths
    End Get
    Set(ByVal Value As Component.Paths)
      Me.pioPaths = Value
    End Set
  End Property
#End Region

#Region " Overrides "

#Region " Pre - Initialisation "

  ''' <summary>
  ''' Pré-initialisation de la classe.
  ''' Actions possibles : vérifications spécifiques
  ''' </summary>
  Public Overrides Function PreInit() As AssignetUnit.ReadyState

    ' Every exit from this method, including early returns and both catch blocks, calls FinTrace,
    ' so start and end traces stay paired.
    Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

    Try

      Dim rsRes As AssignetUnit.ReadyState

      'Validation de l'application
      rsRes = My.Component.PreInit.IsValidApplication( _
                     Me.Resources)

      ' A non-Ok result returns before the settings are saved, so pioUserParameters stays Nothing
      ' and TestComplete later passes Nothing to RestoreParamUser.
      If rsRes.ReadyState <> AssignetUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return rsRes
      End If

      'Tâches communes de pré-initialisation
      My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

      'Sauvegarde des paramètres utilisateur
      Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

      'Tâches finales de pré-initialisation
      My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)

    Catch ex As WindowsApplicationException

      ' Rethrown with a bare Throw so the stack trace and the ErrorNumber already set by lower
      ' code are kept.
      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
      Throw

    Catch ex As Exception

      ' Any other exception is wrapped with the original as inner exception and tagged with the
      ' PreInit number before being logged.
      Dim Exp As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
     & Me.GetType().ToString, ex)
      Exp.ErrorNumber = enuExceptionNumber.AU1x5211_PreInit_Error

      Trace.TraceError("Error : " & Exp.ToString)

      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
      Throw Exp

    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
    ' Once all steps succeed, the ready state returned is the one produced by the base
    ' implementation.
    Return MyBase.PreInit()
  End Function

#End Region

#Region " Initialisation "

  ''' <summary>
  ''' Initialisation
  ''' </summary>
  Public Overrides Function Init() As AssignetUnit.ReadyState

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

    ' Both are declared outside the Try so the Finally block can release them whether the copy
    ' succeeds or fails.
    Dim foFileCopy As BaseComponent.FileInfos
    Dim foStructure As BaseComponent.FolderInfos

    Try

      foStructure = New BaseComponent.FolderInfos

      'sets to copy
      foStructure.SourceFolder = Me.Paths.SourceFilePath
      ' The working copy goes into the personal folder. PreTest, Test and TestComplete rebuild
      ' paths from this same folder, so changing it here means changing it there too.
      foStructure.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

      ' A single source/destination file pair is read from resources. The destination name
      ' File_DestinationName_1 is the key later used to open, check and close the database.
      foFileCopy = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      foStructure.FileInfosList.Add(foFileCopy)

      'copy files
      BaseComponent.FileSystem.FileCopy(foStructure)

      'Open file
      My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(foStructure.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

      ' Called only after the database has been opened, so the common final tasks run against the
      ' opened working copy.
      My.Component.Init.FinalTasks(Me.Resources)

    Catch ex As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
      Throw

    Catch ex As Exception

      Dim Exp As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase d'initialisation de la classe : " _
     & Me.GetType().ToString, ex)
      Exp.ErrorNumber = enuExceptionNumber.AU1x5211_Init_Error

      Trace.TraceError("Error : " & Exp.ToString)

      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
      Throw Exp
    Finally
      ' Runs on both success and failure, after any catch block has rethrown.
      foFileCopy = Nothing
      foStructure = Nothing
    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
    Return MyBase.Init()
  End Function

#End Region

#Region " Initialisation complète "

  ''' <summary>
  ''' Complète l'initialisation
  ''' </summary>
  Public Overrides Function InitComplete() As AssignetUnit.ReadyState

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
    Try

      ' Selects the default table in the database window (third argument True). Its name is read
      ' with GetBaseStringValue rather than GetStringValue like the other keys in this class.
      My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetBaseStringValue("var_TableDefault"), True)

    Catch ex As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
      Throw

    Catch ex As Exception

      Dim Exp As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase d'initialisation de la classe : " _
     & Me.GetType().ToString, ex)
      Exp.ErrorNumber = enuExceptionNumber.AU1x5211_InitComplete_Error

      Trace.TraceError("Error : " & Exp.ToString)

      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
      Throw Exp
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
    Return MyBase.InitComplete()
  End Function

#End Region

#Region " Pre Test "

  ''' <summary>
  ''' Réalise les prétests
  ''' </summary>
  Public Overrides Function PreTest() As AssignetUnit.ReadyState

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

    Try

      Dim rsRes As AssignetUnit.ReadyState

      'Tâches communes de préTest
      rsRes = My.Component.PreTest.CommonTasks(Me.Resources)
      ' Checks run in a fixed order: common tasks, activation, database open, table exists, edit
      ' mode, open mode. The first non-Ok state is returned at once and the remaining checks are
      ' skipped.
      If rsRes.ReadyState <> AssignetUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return rsRes
      End If

      'Activation de l'application
      My.Component.ApplicationManager.Activate()

      'Test si la base de données est ouverte.
      rsRes = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
      If rsRes.ReadyState <> AssignetUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return rsRes
      End If

      'Test si l'objet existe.
      rsRes = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
      ' Both this check and IsValidMode use the table named by var_tableArticles_Name, which is
      ' not the table InitComplete selects.
      If rsRes.ReadyState <> AssignetUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return rsRes
      End If

      'Test si les modifications sont en cours
      rsRes = My.Component.PreTest.IsInEditMode(Me.Resources, False)
      If rsRes.ReadyState <> AssignetUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return rsRes
      End If

      'Vérifier le mode d'ouverture de l'objet
      'actuellement en ouverture avec modification.
      rsRes = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
      If rsRes.ReadyState <> AssignetUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return rsRes
      End If

    Catch ex As WindowsApplicationException

      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
      Throw

    Catch ex As Exception

      Dim Exp As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase de pré-test de la classe : " _
     & Me.GetType().ToString, ex)
      Exp.ErrorNumber = enuExceptionNumber.AU1x5211_PreTest_Error

      Trace.TraceError("Error : " & Exp.ToString)

      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
      Throw Exp
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
    ' When every check returns Ok, the base PreTest decides the final state.
    Return MyBase.PreTest()
  End Function

#End Region

#Region " Test "
  ''' <summary>
  ''' Réalise les différents test spécifique à l'unité d'affectation encours
  ''' </summary>
  Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignetUnit.ReadyState
    Dim oDb As Microsoft.Office.Interop.Access.Dao.Database = Nothing

    ' The caller's ByRef result is replaced before any check, so even a thrown exception leaves
    ' the caller holding a fresh Result rather than its previous one.
    result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
    Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

    Try

      ' A missing export file is a wrong answer, not an error. The message is set to
      ' Html_Response_A, the score keeps its default, and the phase still returns Ok.
      If System.IO.File.Exists(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("var_fileExport"))) = False Then
        result.Message = Resources.GetStringValue("Html_Response_A")
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
        Return New AssignetUnit.ReadyState(AssignetUnit.ReadyState.EnuReadyState.Ok)
      End If

      Dim oFile As System.IO.FileInfo

      oFile = New System.IO.FileInfo(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("var_fileExport")))

      ' The byte length must equal var_fileSize exactly. For example, a 2048-byte file passes
      ' against "2048" but gets Html_Response_A against "2047". A non-numeric resource makes CLng
      ' throw, and that ends up wrapped with the Test error number.
      If oFile.Length <> CLng(Resources.GetStringValue("var_fileSize")) Then
        result.Message = Resources.GetStringValue("Html_Response_A")
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
        Return New AssignetUnit.ReadyState(AssignetUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Full score is given only when the file exists and its size matches.
      result.Score = 100
      result.Message = Me.Resources.HtmlWellDone

    Catch ex As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
      Throw

    Catch ex As Exception

      Dim Exp As New WindowsApplicationException( _
      "Une erreur est survenue durant la phase du test de la classe : " _
      & Me.GetType().ToString, ex)
      Exp.ErrorNumber = enuExceptionNumber.AU1x5211_Test_Error

      Trace.TraceError("Error : " & Exp.ToString)

      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
      Throw Exp
    Finally
      oDb = Nothing
    End Try

    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(1)

  End Function

#End Region

#Region " Test complete "
  ''' <summary>
  ''' Réalise les tâches à effectuer à la fin de l'unité d'affectation
  ''' </summary>
  Public Overrides Function TestComplete() As AssignetUnit.ReadyState

    Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

    Try

      Dim rsRes As AssignetUnit.ReadyState

      ' Tâches communes de testCmplt
      rsRes = My.Component.TestComplete.CommonTasks(Me.Resources)
      ' A non-Ok common-task result returns before the database is closed and before user settings
      ' are restored.
      If rsRes.ReadyState <> AssignetUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return rsRes
      End If

      ' fermeture du fichier
      My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1")))

      'restauration des paramètres utilisateurs
      My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

      'Suppression des fichiers sur le BO de Travail
      My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Resources.GetStringValue("File_DestinationName_1"))

    Catch ex As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
      Throw

    Catch ex As Exception

      Dim Exp As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase du testcomplete de la classe : " _
     & Me.GetType().ToString, ex)
      Exp.ErrorNumber = enuExceptionNumber.AU1x5211_TestComplete_Error

      Trace.TraceError("Error : " & Exp.ToString)

      Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
      Throw Exp
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
    ' After cleanup succeeds, the base TestComplete supplies the returned state.
    Return MyBase.TestComplete
  End Function

#End Region

#End Region

End Class
