' Grades one Access exercise through six overridden lifecycle phases. PreInit checks the
' application and saves the user's settings. Init copies the exercise database into the personal
' folder and opens it, and InitComplete opens the table and records its field names. PreTest
' checks the database, the table and its structure, Test scores the table's contents, and
' TestComplete closes the file and puts the saved settings back. State is shared across phases:
' the settings saved in PreInit are needed by TestComplete, and the field list from InitComplete
' is read by PreTest. Each phase rethrows WindowsApplicationException as is and wraps any other
' exception with its own error number.
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Actions = Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component

Imports Dao = Microsoft.Office.Interop.Access.Dao

Class AU1x5110
	Inherits AssignedUnitModel

#Region " VARIABLES GLOBALES "

   ''' <summary>
   ''' Holds one error number per phase, put on the wrapping exception so the caller can tell which
   ''' phase failed without parsing the message.
   ''' </summary>
   Private Enum enuExceptionNumber
     AU1x5110_PreInit_Error = 2246998
     AU1x5110_Init_Error = 2246999
     AU1x5110_InitComplete_Error = 2247000
     AU1x5110_PreTest_Error = 2247001
     AU1x5110_Test_Error = 2247002
     AU1x5110_TestComplete_Error = 2247003
   End Enum


   ''' <summary>
   ''' Filled by PreInit step 2 and handed back to RestoreParamUser in TestComplete; it stays
   ''' Nothing if PreInit returned early or failed before that step.
   ''' </summary>
   Private pioUserParameters As Tools.UserParameters
	''' <summary>
	''' Field names of the exercise table as they were right after the file was opened; PreTest
	''' passes them to FieldTableOK. The list is only appended to, never cleared.
	''' </summary>
	Private tInitFieldTable As Tools.MyListOfString
#End Region

#Region " MACRO COMPLEMENTAIRES "

	''' <summary>
	''' Creates the list here so it exists before InitComplete adds names to it.
	''' </summary>
	Public Sub New()
		Me.tInitFieldTable = New Tools.MyListOfString
	End Sub


	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			'Attention, cet identifiant doit être identique à celui renseigné dans la base de données Mediaplus
		End Get
	End Property

#End Region

#Region " AUTOMATE "

	''' <summary>
	''' Casts the base field pioPaths to this component's Paths type, and the setter writes back
	''' into that same field, so both views share one object. If the base field holds an object of
	''' another type, CType throws InvalidCastException.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(MyBase.pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			MyBase.pioPaths = value
		End Set
	End Property


   ''' <summary>
   ''' Runs the setup steps only when IsValidApplication reports Ok. A non-Ok state is returned as
   ''' is, before the user's settings are saved.
   ''' </summary>
   Public Overrides Function PreInit() As AssignedUnit.ReadyState
     TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

     Try

       'Vérifie la présence de office 
       Dim rReadyState As AssignedUnit.ReadyState = Actions.PreInit.IsValidApplication(Me.Resources)
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Return rReadyState
       End If

       '1) Paramétrage de base
       Actions.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

       '2) Sauvegarde des paramètres de l'utilisateur
       Me.pioUserParameters = Actions.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

       '3) Actions finales
       Actions.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)

     Catch objEx As WindowsApplicationException
       '(Fonctionnement normal à ne pas mettre dans le catch)
       TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
       ' A bare Throw keeps the original stack trace; only the trace is closed first.
       Throw
     Catch objEx As Exception
       ' Any other failure is wrapped once here, with the PreInit error number and the class name
       ' in the message.
       Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objEx)
       objNewEx.ErrorNumber = enuExceptionNumber.AU1x5110_PreInit_Error
       Trace.TraceError("Error : " & objNewEx.ToString)
       TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
       Throw objNewEx
     End Try

     TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
     ' The base PreInit runs only after every step above has succeeded.
     Return MyBase.PreInit()
   End Function

   Public Overrides Function Init() As AssignedUnit.ReadyState
     TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

     Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
     Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos

     Try

       '1) Copie du fichier de l'exercice dans le dossier de travail
       pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
       pioFolderInfos.SourceFolder = Paths.SourceFilePath
       pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)
       ' Pairs the source and destination file names from resources. File_DestinationName_1 is
       ' also used in Init, PreTest and TestComplete to find the working copy, so all of them
       ' depend on that one resource.
       pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
       pioFolderInfos.FileInfosList.Add(pioFileInfos)
       ' The copy must finish before the database is opened from the destination folder.
       ' GetFullPath on the combined path gives OpenCurrentDatabase an absolute file name.
       Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

       '3) Ouverture du fichier Source
       Actions.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

       '4) Affichage de la fenêtre principale de l'application
       Actions.Init.FinalTasks(Me.Resources)

     Catch objEx As WindowsApplicationException
       '(Fonctionnement normal à ne pas mettre dans le catch)
       TraceHelp.FinTrace(Me.GetType.ToString, "Init")
       Throw
     Catch objEx As Exception
       Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
       objNewEx.ErrorNumber = enuExceptionNumber.AU1x5110_Init_Error
       Trace.TraceError("Error : " & objNewEx.ToString)
       TraceHelp.FinTrace(Me.GetType.ToString, "Init")
       Throw objNewEx
     Finally
       ' Runs on success and on failure and only drops the local references.
       pioFileInfos = Nothing
       pioFolderInfos = Nothing
     End Try

     TraceHelp.FinTrace(Me.GetType.ToString, "Init")
     Return MyBase.Init()
   End Function

	''' <summary>
	''' Selects and then opens the table in normal view with edit mode, so it is the active object
	''' that PreTest later checks. It then reads the table's definition through DAO.
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
     TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

     Dim db As Dao.Database

     Try
       Dim i As Integer

       Try
         '1) Sélection de la table
         Actions.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources.GetStringValue("Var_Table"), True)

         '2) Ouverture de la table 
         Actions.ApplicationManager.Application.DoCmd.OpenTable(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

         ' CurrentDb is read after OpenTable, so the database the learner works on is the one that
         ' was just opened.
         db = Actions.ApplicationManager.Application.CurrentDb

         '3) mémoriser la liste des champs de l'objet
         For i = 0 To db.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1
           ' Adds each field name in definition order. For example, a table with three fields
           ' gives i = 0, 1, 2 and three names; a table with no fields runs the loop zero times
           ' and leaves the list empty.
           Me.tInitFieldTable.Add(db.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(i).Name)
         Next

       Catch objEx As WindowsApplicationException
         '(Fonctionnement normal à ne pas mettre dans le catch)
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw
       Catch objEx As Exception
         Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
         objNewEx.ErrorNumber = enuExceptionNumber.AU1x5110_InitComplete_Error
         Trace.TraceError("Error : " & objNewEx.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw objNewEx
       End Try
     Finally
       ' The outer Finally runs after the inner Catch has rethrown, so the reference is dropped in
       ' every case.
       db = Nothing
     End Try

     TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
     Return MyBase.InitComplete()
   End Function

	''' <summary>
	''' Runs the checks in a fixed order and returns the first non-Ok state, skipping the rest. Each
	''' check relies on the ones before it: the database must be open before the table can exist,
	''' and the table must exist before it can be open, active, in datasheet view or compared.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try
			'0) Tâches génériques 
			Dim rReadyState As AssignedUnit.ReadyState = Actions.PreTest.CommonTasks(Me.Resources)
			If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return rReadyState
			End If

			'1) Si l'application est fermé, il faut l'activer et la maximiser, sinon le code de test ne fonctionne pas
			Actions.ApplicationManager.Activate()

       'Vérification que la base est bien ouverte
       rReadyState = Actions.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
       ' The path is built the same way as in Init so it names the same opened file.
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Return rReadyState
       End If

			'2) Vérification de la présence de l'objet
       rReadyState = Actions.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Return rReadyState
       End If

       '3) Vérification que l'objet est ouvert 
       rReadyState = Actions.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Return rReadyState
       End If

			'4) Vérification que l'objet est activé 
       rReadyState = Actions.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Return rReadyState
       End If

       '5) Vérification que l'objet est en saisie
       rReadyState = Actions.PreTest.IsInEditMode(Me.Resources, False)
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Return rReadyState
       End If

       '6) Vérification que le mode de la table est bien en mode table
       rReadyState = Actions.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Return rReadyState
       End If

       '7) Vérification de l'affichage de la table
       rReadyState = Actions.PreTest.isTableViewOk(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, Me.Resources)
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Return rReadyState
       End If

       '8) Vérification de la structure de la table.
       rReadyState = Actions.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), Me.tInitFieldTable, Me.Resources, "")
       ' FieldTableOK receives the names captured in InitComplete. If InitComplete did not fill
       ' the list, the comparison is made against an empty list.
       If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Return rReadyState
       End If
     Catch objEx As WindowsApplicationException
       'Génération de l'exception personnalisé de la classe AU
       '(Fonctionnement normal à ne pas mettre dans le catch)
       TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Throw
     Catch objEx As Exception
       Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objEx)
       objNewEx.ErrorNumber = enuExceptionNumber.AU1x5110_PreTest_Error
       Trace.TraceError("Error : " & objNewEx.ToString)
       TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Throw objNewEx
     End Try

     TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
     ' The base PreTest is reached only when every check returned Ok.
     Return MyBase.PreTest()
   End Function

	''' <summary>
	''' A fresh Result is created before anything else, so the caller gets an object even when an
	''' exception is thrown. Every path that finishes returns an Ok state; whether the exercise
	''' passed is carried by result.Score and result.Message.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
     Dim db As Dao.Database = Nothing
     Dim rs As Dao.Recordset = Nothing
     Dim tb As Dao.TableDef = Nothing
     result = New Client.Plugin.Interfaces.AssignedUnit.Result
     TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

     Try

       Try
         '0) définition des objets
         db = Actions.ApplicationManager.Application.CurrentDb
         ' RecordCount is compared with Var_CountRecord converted by CType. A non-numeric resource
         ' value throws, and the exception is wrapped with the Test error number.
         tb = db.TableDefs(Me.Resources.GetStringValue("Var_Table"))

         '1) Vérification du nombre d'enregistement trouvé
         If tb.RecordCount <> CType(Me.Resources.GetStringValue("Var_CountRecord"), Integer) Then
           ' Example: if Var_CountRecord is "5" and the table holds 6 rows, "#1" in
           ' Html_Response_A becomes "6". The score is left unset and the phase still returns Ok.
           result.Message = Me.Resources.GetStringValue("Html_Response_A").Replace("#1", tb.RecordCount.ToString)
           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If

         '2) ouverture de la table par un recordset
         rs = db.OpenRecordset(Me.Resources.GetStringValue("Var_Table"), Dao.RecordsetTypeEnum.dbOpenTable)

         '3) recherche de l'enreistement correspondant
         rs.Index = "PrimaryKey" 'nom de la clé primaire de la table
         ' Seek works only on a table-type recordset, which is why dbOpenTable is used, and the
         ' Index must be set before Seek is called. The record is searched for in the PrimaryKey
         ' index by the Var_Code value.
         rs.Seek("=", Me.Resources.GetStringValue("Var_Code"))

         '4) vérification si le code existe 
         If Not rs.NoMatch Then
           '4.1) l'enregistement existe 
           result.Message = Me.Resources.GetStringValue("Html_Response_B")
           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
           ' The code was found, so the exercise fails with Html_Response_B and no score.
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If

         '5) Réussite de l'exercice
         result.Score = 100
         ' The score reaches 100 only when the row count matched and the code was not found in the
         ' primary key.
         result.Message = Resources.HtmlWellDone

       Catch objEx As WindowsApplicationException
         '(Fonctionnement normal à ne pas mettre dans le catch)
         TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         Throw
       Catch objEx As Exception
         Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du " & _
                 "test de la classe : " & Me.GetType.ToString, objEx)
         objNewEx.ErrorNumber = enuExceptionNumber.AU1x5110_Test_Error
         Trace.TraceError("Error : " & objNewEx.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         Throw objNewEx
       End Try
     Finally
       'Libérer tous les types objets créés
       db = Nothing
       tb = Nothing
       ' The Finally also runs on the early Returns. After a count mismatch the recordset was
       ' never opened, so rs is Nothing and Close is skipped.
       If rs IsNot Nothing Then rs.Close()
       rs = Nothing
     End Try

     TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
     ' This line is reached only after the success branch, because both failure branches return
     ' from inside the Try.
     Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
   End Function


   ''' <summary>
   ''' If CommonTasks reports a non-Ok state, this phase returns it before closing the file or
   ''' restoring the user's settings.
   ''' </summary>
   Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			'0) Tâches génériques
			Dim rReadyState As AssignedUnit.ReadyState = Actions.TestComplete.CommonTasks(Me.Resources)
			If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return rReadyState
       End If

       '1) Fermer le fichier de travail
       Actions.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

       '2) Restauration des paramètres de l'utilisateur
       Actions.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

       '3) Tâches finales
       Actions.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

     Catch objEx As WindowsApplicationException
       '(Fonctionnement normal à ne pas mettre dans le catch)
       TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Throw
     Catch objEx As Exception
       Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objEx)
       objNewEx.ErrorNumber = enuExceptionNumber.AU1x5110_TestComplete_Error
       Trace.TraceError("Error : " & objNewEx.ToString)
       TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Throw objNewEx
     End Try

     TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
     ' The base TestComplete runs only after the file has been closed and the settings restored
     ' without error.
     Return MyBase.TestComplete()
   End Function

#End Region
End Class
