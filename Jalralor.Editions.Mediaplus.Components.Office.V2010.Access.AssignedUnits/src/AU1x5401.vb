' Runs one graded Access exercise as a fixed sequence of lifecycle phases. PreInit saves the
' user's settings. Init copies the source database into a personal working folder and opens the
' copy. InitComplete opens the configured form in design view and records the configured table's
' field names. PreTest checks that Access is in the expected state, Test grades the form, and
' TestComplete closes the copy and restores the settings. Two fields carry state between phases:
' the user parameters go from PreInit to TestComplete, and the field-name list goes from
' InitComplete to PreTest.
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Component_Interface = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Friend Class AU1x5401
  Inherits AssignedUnitModel
#Region " Codes Erreurs "
  ''' <summary>
  ''' Each phase's wrapper exception gets one of these numbers, so a logged failure shows which
  ''' phase raised it.
  ''' </summary>
  Private Enum enuExceptionNumber As Integer
    AU1x5401_PreInit_Error = 2247202
    AU1x5401_Init_Error = 2247203
    AU1x5401_InitComplete_Error = 2247204
    AU1x5401_PreTest_Error = 2247205
    AU1x5401_Test_Error = 2247206
    AU1x5401_TestComplete_Error = 2247207
  End Enum
#End Region

#Region " Variable(s) Module "
  ''' <summary>
  ''' Assigned only in PreInit and read only in TestComplete. If PreInit returns early or fails
  ''' before saving, it stays Nothing when passed to RestoreParamUser.
  ''' </summary>
  Private pioUserParameters As UserParameters

  ''' <summary>
  ''' Names are only ever appended here and the list is never cleared. Calling InitComplete twice on
  ''' the same instance therefore adds every field name a second time.
  ''' </summary>
  Private tInitFieldTable As New MyListOfString
#End Region

#Region "GUID"
  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return Nothing
    End Get
  End Property
#End Region

#Region " Propriétés "
  ''' <summary>
  ''' Shadows hides the base member and exposes the Access-component Paths type over the pioPaths
  ''' field. Code that holds this object through a base-class reference still reaches the base
  ''' member, not this one.
  ''' </summary>
  Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths

    Get
      Return pioPaths
    End Get
    Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
      pioPaths = value
    End Set
  End Property
#End Region

#Region " PreInit "
  ''' <summary>
  ''' PreInit
  ''' <list type="number">
  '''    <item>Sauvegarde des paramètres utilisateurs</item>
  ''' </list>
  ''' </summary>
  ''' <returns>ReadyState</returns>
  ''' <remarks>
  ''' Utilise teamleader Common V3.1
  ''' </remarks>
  Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
    DebutTrace(Me.GetType().ToString(), "PreInit")
    Try

      Dim retReadyState As Base.AssignedUnit.ReadyState
      ' The application check runs first. Any non-Ok state is returned as is, and the user
      ' settings are then not saved.
      retReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreInit")
        Return retReadyState
      End If

      My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

      ' Sauvegarde des parametres utilisateurs
      pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

      My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)


    Catch ex As WindowsApplicationException

      ' Errors already wrapped are passed up unchanged. Throw without an argument keeps their
      ' stack trace and error number, and every phase below handles them the same way.
      FinTrace(Me.GetType().ToString(), "PreInit")
      Throw

    Catch ex As Exception
      ' Any other exception is wrapped with this phase's number, logged through Trace, and thrown
      ' in its place, with the original kept as the inner exception.
      Const enuNumber As enuExceptionNumber = enuExceptionNumber.AU1x5401_PreInit_Error
      Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
      ex2.ErrorNumber = enuNumber
      Trace.TraceError("Error : " & ex2.ToString())
      FinTrace(Me.GetType().ToString(), "PreInit")

      Throw ex2

    End Try

    FinTrace(Me.GetType().ToString(), "PreInit")
    ' The base result is only reached when every step above succeeded.
    Return MyBase.PreInit()

  End Function

#End Region

#Region " INIT "
  ''' <summary>
  ''' INIT
  ''' <list type="number">
  '''    <item>Copy Mediaplus\Source > working folder</item>
  '''    <item>Ouverture du formulaire et de la table à analyser.</item>
  ''' </list>
  ''' </summary>
  ''' <returns>ReadyState</returns>
  ''' <remarks>
  ''' Utilise teamleader Common V3.1
  ''' </remarks>
  Public Overrides Function Init() As Base.AssignedUnit.ReadyState
    DebutTrace(Me.GetType().ToString(), "Init")
    Dim fileInfo As Base.Component.FileInfos
    Dim folderInfo As Base.Component.FolderInfos
    Try

      ' Clean et backup 
      folderInfo = New Base.Component.FolderInfos

      '-copy source dans personnel
      folderInfo.SourceFolder = Me.Paths.SourceFilePath

      ' The copy goes to the user's personal working folder, so the source database itself is
      ' never opened or changed.
      folderInfo.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

      ' The source and destination names come from separate resource keys, so the copy can be
      ' renamed on the way. PreTest and TestComplete rebuild the working path from the same
      ' destination key, so that key must stay the same in all three places.
      fileInfo = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

      folderInfo.FileInfosList.Add(fileInfo)

      Base.Component.FileSystem.FileCopy(folderInfo)

      ' The copy is opened, not the source. GetFullPath turns the combined folder and file name
      ' into an absolute path before it is handed to Access.
      My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(Path.Combine(folderInfo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
      ' TRAITEMENT COMMUN FINAL

      My.Component.Init.FinalTasks(Me.Resources)

    Catch ex As WindowsApplicationException

      FinTrace(Me.GetType().ToString(), "Init")
      Throw

    Catch ex As Exception
      Const enuNumber As enuExceptionNumber = enuExceptionNumber.AU1x5401_Init_Error
      Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
      ex2.ErrorNumber = enuNumber
      Trace.TraceError("Error : " & ex2.ToString())
      FinTrace(Me.GetType().ToString(), "Init")
      Throw ex2

    Finally
      ' Only drops the local references. It runs on success and on failure alike.
      fileInfo = Nothing
      folderInfo = Nothing
    End Try
    FinTrace(Me.GetType().ToString(), "Init")
    Return MyBase.Init()

  End Function
#End Region

#Region "InitComplete"

  Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
    Dim db As DAO.Database = Nothing

    DebutTrace(Me.GetType().ToString(), "InitComplete")

    Try
      Dim i As Integer

      With My.Component.ApplicationManager.Application

        ' The final True selects the form in the database window before it is opened.
        .DoCmd.SelectObject(AcObjectType.acForm, Me.Resources.GetStringValue("Var_Form"), True)

        ' The form is opened in design view, and PreTest's mode checks later run against this
        ' form.
        .DoCmd.OpenForm(Me.Resources.GetStringValue("Var_Form"), AcFormView.acDesign)

        db = .CurrentDb

        ' Reads the configured table's fields in order. For a table with three fields, i runs 0, 1
        ' and 2, and three names are appended. A missing table name makes TableDefs throw, which
        ' is then wrapped with the InitComplete number.
        For i = 0 To db.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1
          tInitFieldTable.Add(db.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(i).Name)
        Next
      End With

    Catch ex As WindowsApplicationException

      FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw

    Catch ex As Exception
      Const enuNumber As enuExceptionNumber = enuExceptionNumber.AU1x5401_InitComplete_Error
      Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
      ex2.ErrorNumber = enuNumber
      Trace.TraceError("Error : " & ex2.ToString())
      FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw ex2

    Finally
      db = Nothing
    End Try
    FinTrace(Me.GetType().ToString(), "InitComplete")
    Return MyBase.InitComplete()
  End Function

#End Region

#Region " PreTest "
  ''' <summary>
  ''' PreTest
  ''' </summary>
  ''' <returns>ReadyState</returns>
  ''' <remarks>
  ''' Utilise teamleader Common V3.1
  ''' </remarks>
  Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
    DebutTrace(Me.GetType().ToString(), "PreTest")
    Try

      Dim retReadyState As Base.AssignedUnit.ReadyState

      ' The checks run in a fixed order. The first non-Ok state is returned at once, and every
      ' later check is skipped.
      retReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      ' Access is brought to the front before any check inspects its state.
      My.Component.ApplicationManager.Activate()

      ' Verifie si la base Access est ouverte
      retReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      ' La table existe t'elle?
      retReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources)

      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      ' Le formulaire existe t'il?
      retReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)

      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      ' Le formulaire est il ouvert ?
      retReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)

      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      ' Le formulaire est il actif ?
      retReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)

      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      ' Controle en mode edition?
      retReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)

      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      ' The form and the table are each checked for a valid view mode, the form first.
      retReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Me.Resources)
      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      retReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Me.Resources)
      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      retReadyState = My.Component.PreTest.SourceFormOK(Me.Resources.GetStringValue("Var_Form"), Me.Resources.GetStringValue("Var_Table"), Me.Resources)
      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

      ' Receives the field names captured in InitComplete. If InitComplete did not run on this
      ' instance, the list passed is empty.
      retReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), tInitFieldTable, Me.Resources, "")
      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return retReadyState
      End If

    Catch ex As WindowsApplicationException

      FinTrace(Me.GetType().ToString(), "PreTest")
      Throw
    Catch ex As Exception
      Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
      ex2.ErrorNumber = enuExceptionNumber.AU1x5401_PreTest_Error
      Trace.TraceError("Error : " & ex2.ToString())
      FinTrace(Me.GetType().ToString(), "PreTest")
      Throw ex2

    End Try

    FinTrace(Me.GetType().ToString(), "PreTest")
    Return MyBase.PreTest()

  End Function

#End Region

#Region " TEST "
  ''' <summary>
  ''' Test
  ''' <list type="number">
  '''    <item>Ouverture de chaque élément </item>
  ''' </list>
  ''' </summary>
  ''' <remarks>Utilise teamleader Common V1.6</remarks>
  Public Overrides Function Test(ByRef result As Component_Interface.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

    Dim oForm As Form = Nothing

    Dim tmpTools As New MyForm

    ' The caller's result is replaced with a new one. Score is only set when both checks pass, and
    ' otherwise keeps the new object's default.
    result = New Component_Interface.AssignedUnit.Result

    DebutTrace(Me.GetType().ToString(), "Test")

    Try

      ' Access's Forms collection holds only open forms. If the configured form is closed, this
      ' lookup throws, and the error is wrapped with the Test number.
      oForm = My.Component.ApplicationManager.Application.Forms(Me.Resources.GetStringValue("Var_Form"))

      ' A wrong answer is not an error. The state is still Ok, and the outcome is carried only by
      ' result.Message and result.Score.
      If tmpTools.FindControlNameType(oForm, Me.Resources.GetStringValue("Var_FieldName"), AcControlType.acTextBox) = False Then
        result.Message = Me.Resources.GetStringValue("Html_Response_A")
        FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' The text box must be named after the field and also bound to it, compared without regard
      ' to case. For example, ControlSource "Price" passes for field "price", but "Cost" gives
      ' response B. If the named control is not a text box, the cast throws.
      If CType(oForm.Controls(Me.Resources.GetStringValue("Var_FieldName")), TextBox).ControlSource.ToLower <> Me.Resources.GetStringValue("Var_FieldName").ToLower Then
        result.Message = Me.Resources.GetStringValue("Html_Response_B")
        FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Full marks are awarded only after both the presence check and the binding check have
      ' passed.
      result.Score = 100
      result.Message = Resources.HtmlWellDone

    Catch ex As WindowsApplicationException

      FinTrace(Me.GetType().ToString(), "Test")
      Throw
    Catch ex As Exception
      Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
      ex2.ErrorNumber = enuExceptionNumber.AU1x5401_Test_Error
      Trace.TraceError("Error : " & ex2.ToString())
      FinTrace(Me.GetType().ToString(), "Test")
      Throw ex2


    Finally
      ' libere la memoire des objets interops utilises
      oForm = Nothing
      tmpTools = Nothing

    End Try

    FinTrace(Me.GetType().ToString(), "Test", "Ok")
    ' Unlike the other phases, Test returns its own Ok state instead of the base result.
    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

  End Function

#End Region

#Region " TestComplete "

  Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
    DebutTrace(Me.GetType().ToString(), "TestComplete")
    Try

      Dim retReadyState As Base.AssignedUnit.ReadyState
      ' If the common tasks report a non-Ok state, closing the working copy and restoring the
      ' settings are both skipped.
      retReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

      If retReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        FinTrace(Me.GetType().ToString(), "TestComplete")
        Return retReadyState
      End If

      ' TRAITEMENT PROPRE A LA UNITE
      My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

      ' Restauration des parametres utilisateurs
      My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

      ' finalTasks receives the paths together with the destination file name of the working copy.
      My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

    Catch ex As WindowsApplicationException

      FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw

    Catch ex As Exception
      Const enuNumber As enuExceptionNumber = enuExceptionNumber.AU1x5401_TestComplete_Error
      Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
      ex2.ErrorNumber = enuNumber
      Trace.TraceError("Error : " & ex2.ToString())
      FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw ex2

    End Try

    FinTrace(Me.GetType().ToString(), "TestComplete")
    ' The base TestComplete result is returned only after every step above has finished without an
    ' exception.
    Return MyBase.TestComplete()

  End Function

#End Region

End Class
