' Runs one Excel exercise through six stage overrides, PreInit, Init, InitComplete, PreTest, Test
' and TestComplete, which the base class is expected to call in that order. PreInit saves the
' user's Excel parameters into pioUserParameters, and TestComplete hands that same object back to
' RestoreParamUser. Init copies the exercise file into the destination folder and opens it.
' InitComplete works on whatever workbook is then active, and PreTest reopens the same destination
' path through GetWorkBook. Test grades only the active sheet and cell. Every stage ends each exit
' with a FinTrace that matches its DebutTrace, and it wraps unexpected exceptions in a
' WindowsApplicationException carrying that stage's number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.My
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x5103
  Inherits AssignedUnitModel

  ''' <summary>
  ''' Holds one error number per stage, in consecutive order from PreInit to TestComplete. A number
  ''' is set only on exceptions that this class wraps itself. A WindowsApplicationException raised
  ''' by a helper is rethrown unchanged, so it keeps its own number.
  ''' </summary>
  Private Enum enuExceptionNumber
    AU4x5103_PreInit_Error = 2179340
    AU4x5103_Init_Error = 2179341
    AU4x5103_InitComplete_Error = 2179342
    AU4x5103_PreTest_Error = 2179343
    AU4x5103_Test_Error = 2179344
    AU4x5103_TestComplete_Error = 2179345
  End Enum

#Region " Declaration des variables "

  'Sauvegarde des parametres 
  Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Propriétés "

  Public Overrides ReadOnly Property Guid() As Guid
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Reads and writes the inherited pioPaths field, cast to Component.Paths. Expressions such as
  ''' Paths(Resources) call the default indexed member of that Paths object with Resources, not this
  ''' parameterless property.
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

#Region " Mode préinitialisation "

  ''' <summary>
  ''' Traite la préinitialisation 
  ''' </summary>
  ''' <returns>Résultat de la préinitialisation</returns>
  Public Overrides Function PreInit() As ReadyState

    ' The trace opened here is closed on every exit path: the early return, both Catch branches
    ' and the normal end. This keeps begin and end traces paired.
    TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

    Try

      '--------------------------------------------------------
      '--- CONTROLES
      '--------------------------------------------------------

      'VALIDE L'APPLICATION 
      Dim result As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
      ' An invalid application ends PreInit here. In that case CommonTasks and SaveParamUser are
      ' not run and pioUserParameters stays as it was.
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return result
      End If

      '--------------------------------------------------------
      '--- TRAITEMENTS PREINIT
      '--------------------------------------------------------

      'TACHES ORDINAIRES
      My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

      'SAUVEGARDER LES PARAMETRES "c:\users\.....\excel.xlb"
      pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

    Catch ex As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
      ' A bare Throw keeps the original error number and stack trace. Only exceptions of other
      ' types are wrapped below.
      Throw

    Catch ex As Exception

      Dim cWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
      cWinEx.ErrorNumber = enuExceptionNumber.AU4x5103_PreInit_Error

      System.Diagnostics.Trace.TraceError("Error : " & cWinEx.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
      Throw cWinEx

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

    ' The base PreInit is reached only when validation passed and the parameters were saved
    ' without an exception.
    Return MyBase.PreInit()

  End Function

#End Region

#Region " Mode initialisation "

  ''' <summary>
  ''' Traite l'initialisation 
  ''' </summary>
  ''' <returns>Résultat de l'initialisation</returns>
  Public Overrides Function Init() As ReadyState

    Dim cFileInfos As BaseComponent.FileInfos
    Dim cFolderinfos As BaseComponent.FolderInfos
    ' Set to Nothing up front because the Finally block clears it even when an exception happens
    ' before the workbook is opened.
    Dim cWBSite1 As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

    Try

      '-----------------------------------------------------
      '--- COPIER LES FICHIERS 
      '-----------------------------------------------------

      'AJOUTER LES FICHIERS A COPIER
      cFolderinfos = New BaseComponent.FolderInfos
      cFolderinfos.SourceFolder = Paths.SourceFilePath
      ' This destination folder plus File_DestinationName_1 gives the path that PreTest later
      ' passes to GetWorkBook. Both places must build the path the same way, or PreTest will look
      ' for a different file.
      cFolderinfos.DestinationFolder = Paths(Resources)

      'ajout fichier
      cFileInfos = New BaseComponent.FileInfos( _
                  Resources.GetStringValue("File_SourceName_1"), _
                  Resources.GetStringValue("File_DestinationName_1"))
      ' Exactly one source/destination pair is queued, so FileCopy handles a single file.
      cFolderinfos.FileInfosList.Add(cFileInfos)

      'COPIE DES FICHIERS
      BaseComponent.FileSystem.FileCopy(cFolderinfos)

      'OUVERTURE + FORMAT DU FICHIER ORIGINE1
      cWBSite1 = My.Component.ApplicationManager.Application.Workbooks.Open( _
        System.IO.Path.GetFullPath( _
        System.IO.Path.Combine(cFolderinfos.DestinationFolder, _
                        Resources.GetStringValue("File_DestinationName_1"))))

      cWBSite1.Activate()
      If Not cWBSite1 Is Nothing Then
        ' Activate has just been called on the opened workbook, so ActiveWindow here is that
        ' workbook's window.
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
      End If

      '--------------------------------------------------------
      '--- TRAITEMENTS INIT (tâches ordinaires) 
      '--------------------------------------------------------
      My.Component.Init.FinalTasks(Resources _
        , Paths.SourceFilePath _
        , System.IO.Path.GetFullPath( _
            IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

    Catch ex As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
      Throw

    Catch ex As Exception

      Dim cWinEx As New WindowsApplicationException( _
                          "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                          & Me.GetType.ToString(), ex)
      cWinEx.ErrorNumber = enuExceptionNumber.AU4x5103_Init_Error

      Trace.TraceError("Error : " & cWinEx.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
      Throw cWinEx

    Finally
      ' Only the local references are released; the workbook itself stays open. InitComplete
      ' depends on this, because it takes ActiveWorkbook rather than reopening the file.
      cWBSite1 = Nothing
      cFileInfos = Nothing
      cFolderinfos = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

    Return MyBase.Init()

  End Function

#End Region

#Region " Mode initialisationcomplete "

  ''' <summary>
  ''' Traite l'initialisationcomplete 
  ''' </summary>
  ''' <returns>Résultat de l'initialisationcomplete</returns>
  Public Overrides Function InitComplete() As ReadyState

    ' Taken from ActiveWorkbook, so it is the file Init opened and activated, provided nothing
    ' else took focus in between.
    Dim cWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

    Try

      '-----------------------------------------------------------
      '--- CREATION DES COMMENTAIRES
      '-----------------------------------------------------------
      cWb = My.Component.ApplicationManager.Application.ActiveWorkbook

      ' Each row is a sheet index and a cell address: sheets 1 and 2, both at D11. These are the
      ' same pairs that PreTest checks with IsCommentOK, so changing one side means changing the
      ' other.
      Dim oDataGrid02(,) As Object = {
                                      {1, "D11"},
                                      {2, "D11"}
                                     }
      My.Component.InitComplete.CreateComment(Resources _
                                          , cWb _
                                          , oDataGrid02)

      '-----------------------------------------------------------
      '--- ACTIVE LA CELLULE 
      '-----------------------------------------------------------
      Dim oDataGrid01(,) As Object = {
                            {2, "A1"},
                            {1, "A1"}
                           }

      My.Component.InitComplete.ActiveCell(Resources _
                                       , cWb _
                                       , oDataGrid01)

      '-----------------------------------------------------------
      '--- ENREGISTRE LA FICHIER DE TRAVAIL 
      '-----------------------------------------------------------
      My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

    Catch ex As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
      Throw

    Catch ex As Exception

      Dim cWinEx As New Common.Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                  & Me.GetType.ToString(), ex)
      cWinEx.ErrorNumber = enuExceptionNumber.AU4x5103_InitComplete_Error

      Trace.TraceError("Error : " & cWinEx.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
      Throw cWinEx

    Finally

      cWb = Nothing

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

    ' The base InitComplete runs only after the comments, active cells and save have all finished
    ' without an exception.
    Return MyBase.InitComplete()

  End Function

#End Region

#Region " Mode Pre Test "

  ''' <summary>
  ''' Traite les préalables au test 
  ''' </summary>
  ''' <returns>Résultat du préalable</returns>
  Public Overrides Function PreTest() As ReadyState

    ' Every check below stores its outcome here. The first outcome that is not OK is returned at
    ' once and the remaining checks are skipped. For example, if IsWorkBookHide fails, the sheet
    ' count, sheet names and comments are never examined.
    Dim result As ReadyState
    Dim cWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

    Try

      '--------------------------------------------------------
      '--- tâches ordinaires 
      '--------------------------------------------------------
      result = My.Component.PreTest.CommonTasks(Resources)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

      '--------------------------------------------------------
      '--- ACTIVATION DE LA FENETRE APPLICATION 
      '--------------------------------------------------------
      My.Component.ApplicationManager.Activate()

      '--------------------------------------------------------
      '--- IS IN EDIT MODE 
      '--------------------------------------------------------
      result = My.Component.PreTest.IsInEditMode(Resources)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

      '--------------------------------------------------------
      '--- IS WORKBOOK 
      '--------------------------------------------------------
      result = My.Component.PreTest.GetWorkBook(Resources _
                                  , cWb _
                                  , System.IO.Path.GetFullPath( _
                                        IO.Path.Combine(Paths(Resources), _
                                              Resources.GetStringValue("File_DestinationName_1"))))
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

      '-------------------------------------------------------
      '--- IS FILE HIDE
      '-------------------------------------------------------
      result = My.Component.PreTest.IsWorkBookHide(Resources _
                                     , Resources.GetStringValue("File_DestinationName_1"))
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

      '-------------------------------------------------------
      '--- IS WORKBOOK ACTIVE (SELECTED)
      '-------------------------------------------------------
      result = My.Component.PreTest.IsWorkBookActive(Resources _
                                       , cWb)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

      '---------------------------------------------------
      '--- IS WORKSHEETS NUMBER OK 
      '---------------------------------------------------
      result = My.Component.PreTest.IsSheetNumberOK(Resources _
                                      , cWb)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

      '---------------------------------------------------
      '--- IS WORKSHEETS NAME OK 
      '---------------------------------------------------
      result = My.Component.PreTest.IsSheetsNameOK(Resources _
                                     , cWb)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

      '---------------------------------------------------
      '--- IS COMMENT OK 
      '---------------------------------------------------
      '' SHEET 1
      result = My.Component.PreTest.IsCommentOK(Resources _
                                  , cWb _
                                  , 1 _
                                  , "D11")
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

      '' SHEET 2
      result = My.Component.PreTest.IsCommentOK(Resources _
                                  , cWb _
                                  , 2 _
                                  , "D11")
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return result
      End If

    Catch ex As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
      Throw

    Catch ex As Exception

      Dim cWinEx As New WindowsApplicationException( _
                      "Une erreur est survenue durant la phase de pré-test de la classe : " _
                      & Me.GetType.ToString(), ex)
      cWinEx.ErrorNumber = enuExceptionNumber.AU4x5103_PreTest_Error
      Trace.TraceError("Error : " & cWinEx.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
      Throw cWinEx

    Finally
      cWb = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

    ' The base PreTest is reached only when every check above returned OK.
    Return MyBase.PreTest()

  End Function

#End Region

#Region " Mode Test "

  ''' <summary>
  ''' Traite le test 
  ''' </summary>
  ''' <param name="result">Résultat du test</param>
  ''' <returns>ReadyState</returns>
  Public Overrides Function Test(ByRef result As Result) As ReadyState

    Dim cWBSite1 As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Dim cWSIndex2 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim cWSActive As Microsoft.Office.Interop.Excel.Worksheet = Nothing

    ' Any Result the caller passed in is replaced. The caller always receives a fresh object,
    ' whose score and message are set below.
    result = New Result
    cWBSite1 = My.Component.ApplicationManager.Application.ActiveWorkbook

    TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

    Try

      '--------------------------------------------------------------------
      '--- WS INDEX/SHEET 2
      '--------------------------------------------------------------------
      cWSIndex2 = cWBSite1.Worksheets().Item(2)

      '--------------------------------------------------------------------
      '--- WS ACTIVE
      '--------------------------------------------------------------------
      cWSActive = cWBSite1.ActiveSheet

      '--------------------------------------------------------------------
      '--- LA FEUILLE ACTIVE DOIT ETRE LA FEUILLE 2
      '--------------------------------------------------------------------
      If cWSActive.Name.ToLower() <> cWSIndex2.Name.ToLower() Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
        ' A wrong answer still returns an OK ReadyState. The ReadyState only says the test ran;
        ' the grade is carried in result.Score and result.Message.
        Return New ReadyState(ReadyState.EnuReadyState.OK)
      End If

      '--------------------------------------------------------------------
      '--- RESULTAT 
      '--------------------------------------------------------------------
      If My.Component.ApplicationManager.Application.ActiveCell.Column <> 258 _
         Or My.Component.ApplicationManager.Application.ActiveCell.Row <> 66000 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
        Return New ReadyState(ReadyState.EnuReadyState.OK)
      Else
        ' This is the only place that awards a full score. The method then leaves through the
        ' trace tagged "Ok" after the Try block.
        result.Score = 100
        result.Message = Resources.HtmlWellDone
      End If

    Catch ex As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
      Throw

    Catch ex As Exception

      Dim cWinEx As New WindowsApplicationException( _
      "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
      cWinEx.ErrorNumber = enuExceptionNumber.AU4x5103_Test_Error
      Trace.TraceError("Error : " & cWinEx.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
      Throw cWinEx

    Finally
      cWBSite1 = Nothing
      cWSIndex2 = Nothing
      cWSActive = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

    Return New ReadyState(ReadyState.EnuReadyState.OK)

  End Function

#End Region

#Region " Testcomplete "

  ''' <summary>
  ''' Traite le testcomplete 
  ''' </summary>
  ''' <returns>Résultat du testcomplete</returns>
  Public Overrides Function TestComplete() As ReadyState

    TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

    Try

      '------------------------------------------------------
      '--- tâches ordinaires 
      '------------------------------------------------------
      Dim result As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        ' Only None leads to closing every file in the exercise folders, and any other state is
        ' returned without closing. If the close itself fails, its result is returned instead of
        ' the original one.
        If result.ReadyState = ReadyState.EnuReadyState.None Then
          'FERMER TOUS LES FICHIERS 
          Dim result1 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
          Paths(Resources), Paths.TemplateFolder(Resources), Resources)
          If result1.ReadyState <> ReadyState.EnuReadyState.OK Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Return result1
          End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return result
      End If

      '-----------------------------------------------------
      '--- IS IN EDIT MODE 
      '-----------------------------------------------------
      result = My.Component.PreTest.IsInEditMode(Resources)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return result
      End If

      '-----------------------------------------------------
      '--- FERMER LE FICHIER DE TRAVAIL 
      '-----------------------------------------------------
      My.Component.TestComplete.CloseWorkingFile(Resources, 1)

      '-----------------------------------------------------
      '--- FERMER LES AUTRES FICHIERS 
      '-----------------------------------------------------
      result = My.Component.TestComplete.CloseOtherFiles(Resources)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return result
      End If

      '---------------------------------------------------------
      '--- RESTORER LES PARAMETRES "c:\users\.....\excel.xlb"
      '---------------------------------------------------------
      My.Component.TestComplete.RestoreParamUser(Resources _
        , Paths.SourceFilePath _
        , pioUserParameters)

      '-------------------------------------------------------
      '--- FERMER TOUS LES FICHIERS 
      '-------------------------------------------------------
      result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
      If result.ReadyState <> ReadyState.EnuReadyState.OK Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return result
      End If

    Catch ex As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
      Throw

    Catch ex As Exception

      Dim cWinEx As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase du testcomplete de la classe : " _
          & Me.GetType.ToString(), ex)
      cWinEx.ErrorNumber = enuExceptionNumber.AU4x5103_TestComplete_Error
      Trace.TraceError("Error : " & cWinEx.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
      Throw cWinEx

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

    ' The base TestComplete is reached only when the edit-mode check, CloseOtherFiles and the
    ' final close all returned OK.
    Return MyBase.TestComplete()

  End Function

#End Region

End Class
