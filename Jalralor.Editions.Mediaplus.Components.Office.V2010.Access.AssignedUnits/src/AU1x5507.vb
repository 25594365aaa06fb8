Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Microsoft.VisualBasic
Imports System.Globalization
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' Code source pour classe AU1x5507.
''' </summary>
Friend Class AU1x5507
    Inherits AssignedUnitModel

   ''' <summary>
   ''' Liste les différents numéros d'exceptions de cette classe
   ''' </summary>
   ''' <remarks>Les codes proposés sont uniques, vous devez les conserver même si vous supprimez une erreur, ceci dans
   ''' le but de pouvoir faire un suivi des exceptions.</remarks>
   Private Enum enuExceptionNumber As Integer
      ' Les numéros d'exceptions "génériques" se trouvent dans la classe BaseException
      AU1x5507_PreInit_Error = 2247238
      AU1x5507_Init_Error = 2247239
      AU1x5507_InitComplete_Error = 2247240
      AU1x5507_PreTest_Error = 2247241
      AU1x5507_Test_Error = 2247242
      AU1x5507_TestComplete_Error = 2247243
   End Enum

     ''' <summary>
     ''' Filled in PreInit and read again in InitComplete and TestComplete. These phases must run
     ''' on the same instance.
     ''' </summary>
     Private pioUserParameters As Tools.UserParameters
     ''' <summary>
     ''' Appended to in InitComplete and compared in PreTest.
     ''' </summary>
     Private tInitFieldTable As New Tools.MyListOfString

   Public Overrides ReadOnly Property Guid() As System.Guid
      Get
         Return System.Guid.Empty
      End Get

   End Property

#Region "Propriétés publiques "
   ''' <summary>
   ''' Shadows the base Paths property and reads the same pioPaths field as Component.Paths. The
   ''' setter writes that field too, so the base class sees the same object.
   ''' </summary>
   Protected Shadows Property Paths() As Component.Paths
      Get
         Return CType(pioPaths, Component.Paths)
      End Get
      Set(ByVal value As Component.Paths)
         pioPaths = value
      End Set
   End Property
#End Region

#Region "Methodes publiques de la classe"

   ''' <summary>
   ''' Runs the environment checks in order: application, common tasks, then printer. The first
   ''' non-OK state is returned at once, and the user's settings are saved only once those checks
   ''' pass.
   ''' </summary>
   Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
      ' Début du Trace
      TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

      Try
         ' Rechercher l'état du modèle de document
         Dim oEtat As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)

         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Retourner le résultat 
            Return oEtat
         End If
         ' Tache communes d'intialisation
         My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
         ' rechercher si au moins une imprimante d'est installée
         oEtat = My.Component.ApplicationManager.IsPrinterExist(Resources)

         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Retourner le résultat 
            Return oEtat
         End If

         ' sauvegarder les parametres paramétrables par l'utilisateur 
         pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

         ' sauvegarder les parametres concernant les marges créées 
         ' par l'utilisateur ( non presente sur les differentes machines )
         ' par défaut la valeur de la clé est égale â -1 
         pioUserParameters.regCustomLeftMargin_Value = getCustomMarginValue("CustomLeftMargin", Resources)
         ' These four reads must happen before InitComplete changes any margin value. They are
         ' the only copy that TestComplete can restore from.
         pioUserParameters.regCustomRightMargin_Value = getCustomMarginValue("CustomRightMargin", Resources)
         pioUserParameters.regCustomTopMargin_Value = getCustomMarginValue("CustomTopMargin", Resources)
         pioUserParameters.regCustomBottomMargin_Value = getCustomMarginValue("CustomBottomMargin", Resources)

         'effectuer les taches finales de préinit
         My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

      Catch ex As WindowsApplicationException
         ' Fin du Trace
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         ' Relancer l'exception
         Throw

      Catch ex As Exception
         ' Transforme l'exception standard en exception "WindowsApplicationException"
         Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString, ex)
         ' Utilisation du numéro d'erreur prévu
         oExcept.ErrorNumber = CInt(enuExceptionNumber.AU1x5507_PreInit_Error)
         ' Sauvegarde de l'erreur dans les fichiers de trace
         Trace.TraceError("Error : " & oExcept.ToString)
         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
         ' Relancer l'exception
         Throw oExcept
      End Try

      ' Fin du trace
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

      Return MyBase.PreInit()

   End Function

   ''' <summary>
   ''' Copies the practice database into the learner's personal folder and opens the copy. The
   ''' learner always works on that copy and never on the source file.
   ''' </summary>
   Public Overrides Function Init() As Base.AssignedUnit.ReadyState
      ' Début du Trace
      TraceHelp.DebutTrace(Me.GetType.ToString, "Init")


      Dim oFilesInfos As Base.Component.FileInfos
      Dim oFoldersInfos As Base.Component.FolderInfos
      Try
         ' Copier le fichier Access 
         oFoldersInfos = New Base.Component.FolderInfos()
         oFoldersInfos.SourceFolder = Paths.SourceFilePath
         oFoldersInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

         ' The destination name read here is also used by PreTest, Test's setup and
         ' TestComplete to find the working file.
         oFilesInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                    Resources.GetStringValue("File_DestinationName_1"))
         oFoldersInfos.FileInfosList.Add(oFilesInfos)

         ' The copy must finish before OpenCurrentDatabase, which opens the destination path
         ' built from the same resource name. The second argument False opens it
         ' non-exclusively.
         Base.Component.FileSystem.FileCopy(oFoldersInfos)
         ' ouvrir le fichier access
         My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False)


         ' Effectuer les taches finales d'intialisation 
         My.Component.Init.FinalTasks(Resources)

      Catch ex As WindowsApplicationException
         ' Fin du Trace
         TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         ' Relancer l'exception
         Throw

      Catch ex As Exception
         ' Transforme l'exception standard en exception "WindowsApplicationException"
         Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
         ' Utilisation du numéro d'erreur prévu
         oExcept.ErrorNumber = CInt(enuExceptionNumber.AU1x5507_Init_Error)
         ' Sauvegarde de l'erreur dans les fichiers de trace
         Trace.TraceError("Error : " & oExcept.ToString)
         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
         ' Relancer l'exception
         Throw oExcept

      Finally
         ' libérer l'espace mémoire 
         oFilesInfos = Nothing
         oFoldersInfos = Nothing
      End Try

      ' Fin du trace
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

      Return MyBase.Init()

   End Function

   ''' <summary>
   ''' Selects the report, records the structure of the customers table, opens the report in
   ''' design view, and then adjusts the stored custom margins.
   ''' </summary>
   Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
      ' Début du Trace
      TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


      Try

         ' ouvrir le rapport Clients par département 
         My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources.GetStringValue("var_ReportClientsDep_Name"), True)

         ' enregistrer les champs de la table clients
         Dim iField As Int32
         ' The field names captured here are the reference that FieldTableOK compares against
         ' in PreTest. It must run before the learner can edit the table.
         For iField = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
             tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(iField).Name)

         Next


         ' ouvrir le rapt 
         My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign)

         ' changer la valeur des marges sur le rapport crée ( objectif de l'exercice )
         If pioUserParameters.regCustomLeftMargin_Value <> -1 Then
             ' Only a stored value of exactly 1080135 is replaced, with 720090. Any other
             ' value, and the absent marker -1, is left unchanged. PreInit has already saved
             ' what was there, and TestComplete restores it.
             If pioUserParameters.regCustomLeftMargin_Value = 1080135 Then

                 ' The write goes straight to the current user's registry path taken from
                 ' resources.
                 setCustomMarginValue("CustomLeftMargin", 720090, Resources)
             End If
         End If
         If pioUserParameters.regCustomRightMargin_Value <> -1 Then

             If pioUserParameters.regCustomRightMargin_Value = 360045 Then

                 setCustomMarginValue("CustomRightMargin", 720090, Resources)
             End If
         End If


     Catch ex As WindowsApplicationException
         ' Fin du Trace
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         ' Relancer l'exception
         Throw

     Catch ex As Exception
         ' Transforme l'exception standard en exception "WindowsApplicationException"
         Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
         ' Utilisation du numéro d'erreur prévu
         oExcept.ErrorNumber = CInt(enuExceptionNumber.AU1x5507_InitComplete_Error)
         ' Sauvegarde de l'erreur dans les fichiers de trace
         Trace.TraceError("Error : " & oExcept.ToString)
         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
         ' Relancer l'exception
         Throw oExcept
     End Try

     ' Fin du trace
     TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

     Return MyBase.InitComplete()


 End Function

   ''' <summary>
   ''' Each gate returns the first non-OK state and stops. The order matters: the database must
   ''' be open before any object can be looked up, and the object must exist before its open
   ''' state, activation and mode are checked.
   ''' </summary>
   Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
      ' Début du Trace
      TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
      Try
         ' Rechercher l'état du modèle de document
         Dim oEtat As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If

         ' faire passer l'application au premier plan avant la vérification 
         My.Component.ApplicationManager.Activate()

         ' regarder si le fichier azcess est ouvert 
         oEtat = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))

         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If


         ' vérifier si l'objet clients existe bien 
         oEtat = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)


         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If


         ' vérifier si le rapport Clients par département existe 
         oEtat = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)


         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If

         'vérifier s'il est ouvert 
         oEtat = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)


         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If

         'vérifier si le rapport est activé 
         oEtat = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)


         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If

         'vérifier si l'objet est en mode création 
         oEtat = My.Component.PreTest.IsInEditMode(Resources, False)


         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If


         'vérifier le mode de la table 
         oEtat = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)


         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If

         'vérifier le mode du rapt 
         oEtat = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_ReportClientsDep_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)


         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If

         ' vérifier les champs de la table clients 
         oEtat = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Resources)
         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If

         ' vérifier la valeur de RecordSource
         oEtat = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("var_ReportClientsDep_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)
         ' This is the last gate. It requires the report's record source to be the customers
         ' table before the margins are tested.
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            ' Retourner le résultat 
            Return oEtat
         End If

      Catch ex As WindowsApplicationException
         ' Fin du Trace
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         ' Relancer l'exception
         Throw

      Catch ex As Exception
         ' Transforme l'exception standard en exception "WindowsApplicationException"
         Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString, ex)
         ' Utilisation du numéro d'erreur prévu
         oExcept.ErrorNumber = CInt(enuExceptionNumber.AU1x5507_PreTest_Error)
         ' Sauvegarde de l'erreur dans les fichiers de trace
         Trace.TraceError("Error : " & oExcept.ToString)
         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
         ' Relancer l'exception
         Throw oExcept

      End Try

      ' Fin du trace
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

      Return MyBase.PreTest()

   End Function

   ''' <summary>
   ''' The feedback goes into result. The returned state is OK whenever the check itself
   ''' completes.
   ''' </summary>
   Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
      ' Result is replaced before anything else, so the caller never sees a result left over
      ' from a previous call, even when an exception is thrown.
      result = New Interfaces.AssignedUnit.Result()

      ' Début du Trace
      TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

      Dim oReport As Microsoft.Office.Interop.Access.Report


      ' variables pour stocler les valeurs attendues par le test 
      Dim iLeftMarginC1 As Integer
      Dim iLeftMarginC2 As Integer
      Dim iRightMarginC1 As Integer
      Dim iRightMarginC2 As Integer

      Try


         ' Access's Reports collection holds only open reports. PreTest has already made sure
         ' this one is open, active and in a valid mode.
         oReport = My.Component.ApplicationManager.Application.Reports(Resources.GetStringValue("var_ReportClientsDep_Name"))


         ' recupere les valeurs attendus par le test
          If Globalization.RegionInfo.CurrentRegion.IsMetric = True Then
              ' CType throws if a resource value is not numeric, and the catch below turns that
              ' into AU1x5507_Test_Error.
              iLeftMarginC1 = CType(Resources.GetStringValue("Var_LeftMargin1Cm"), Integer)
              iLeftMarginC2 = CType(Resources.GetStringValue("Var_LeftMargin2Cm"), Integer)
              iRightMarginC1 = CType(Resources.GetStringValue("Var_RightMargin1Cm"), Integer)
             iRightMarginC2 = CType(Resources.GetStringValue("Var_RightMargin2Cm"), Integer)
         Else
              iLeftMarginC1 = CType(Resources.GetStringValue("Var_LeftMargin1P"), Integer)
              iLeftMarginC2 = CType(Resources.GetStringValue("Var_LeftMargin2P"), Integer)
              iRightMarginC1 = CType(Resources.GetStringValue("Var_RightMargin1P"), Integer)
             iRightMarginC2 = CType(Resources.GetStringValue("Var_RightMargin2P"), Integer)
         End If

         ' PrtMip is the report's raw print-margin block: the left margin is a 32-bit
         ' little-endian twip value at bytes 0 to 3, and the right margin is at bytes 8 to 11.
         ' Only the two low bytes are compared, so this matches only while the margin stays
         ' under 65536 twips. For example, 1 cm is 567 twips (0x0237), which gives byte 0 = 55
         ' and byte 1 = 2.
         If CType(oReport.PrtMip, Byte())(0) <> iLeftMarginC1 Or CType(oReport.PrtMip, Byte())(1) <> iLeftMarginC2 Then
            result.Message = Resources.GetStringValue("Html_Response_A")
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
             ' The state is OK even though the answer is wrong. ReadyState only says the check
             ' ran, and the verdict is carried by result.Message.
             Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)
         End If

         ' Bytes 8 and 9 are the two low bytes of the right margin. This check runs only after
         ' the left margin has passed, so the learner gets one piece of feedback at a time.
         If CType(oReport.PrtMip, Byte())(8) <> iRightMarginC1 Or CType(oReport.PrtMip, Byte())(9) <> iRightMarginC2 Then
             result.Message = Resources.GetStringValue("Html_Response_B")
             ' Fin du trace
             TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
             Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)
         End If

         ' Only a full pass reaches this line. Both feedback branches return before Score is
         ' set.
         result.Score = 100

         result.Message = Resources.HtmlWellDone

      Catch ex As WindowsApplicationException
         ' Fin du Trace
         TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         ' Relancer l'exception
         Throw

      Catch ex As Exception
         ' Transforme l'exception standard en exception "WindowsApplicationException"
         Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, ex)
         ' Utilisation du numéro d'erreur prévu
         oExcept.ErrorNumber = CInt(enuExceptionNumber.AU1x5507_Test_Error)
         ' Sauvegarde de l'erreur dans les fichiers de trace
         Trace.TraceError("Error : " & oExcept.ToString)
         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
         ' Relancer l'exception
         Throw oExcept

      Finally

      End Try

      ' Fin du trace
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
      Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)


 End Function

   ''' <summary>
   ''' Closes the working database, restores the general user settings, then restores or removes
   ''' the four custom margin values. Finally it runs the closing tasks on the copied file.
   ''' </summary>
   Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
      ' Début du Trace
      TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")


      Try
         ' Rechercher l'état du modèle de document
         Dim oEtat As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

         ' Vérifier l'état du modèle de document
         If oEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
            ' Fin du trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            ' Retourner le résultat 
            Return oEtat
         End If
         ' fermer le fichier Access 
         My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

         ' restor the user parameter
         My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
         ' restaurer les anciens valeurs des marges si elles existaint 
         If pioUserParameters.regCustomLeftMargin_Value = -1 Then
             ' RegistryKey.DeleteValue throws when the value is missing, so it is only called
             ' after a read that returned something other than -1.
             If getCustomMarginValue("CustomLeftMargin", Resources) <> -1 Then
                 deleteCustomMarginKey("CustomLeftMargin", Resources)
             End If
         End If
         If pioUserParameters.regCustomRightMargin_Value = -1 Then
             If getCustomMarginValue("CustomRightMargin", Resources) <> -1 Then
                 deleteCustomMarginKey("CustomRightMargin", Resources)
             End If
         End If
         If pioUserParameters.regCustomTopMargin_Value = -1 Then
             If getCustomMarginValue("CustomTopMargin", Resources) <> -1 Then
                 deleteCustomMarginKey("CustomTopMargin", Resources)
             End If
         End If
         If pioUserParameters.regCustomBottomMargin_Value = -1 Then
             If getCustomMarginValue("CustomBottomMargin", Resources) <> -1 Then
                 deleteCustomMarginKey("CustomBottomMargin", Resources)
             End If
         End If
         ' After the deletions, a value that was absent at the start reads -1 on both sides, so
         ' only values that existed before and have since changed are rewritten here.
         If pioUserParameters.regCustomLeftMargin_Value <> getCustomMarginValue("CustomLeftMargin", Resources) Then
             setCustomMarginValue("CustomLeftMargin", pioUserParameters.regCustomLeftMargin_Value, Resources)
         End If
         If pioUserParameters.regCustomRightMargin_Value <> getCustomMarginValue("CustomRightMargin", Resources) Then
             setCustomMarginValue("CustomRightMargin", pioUserParameters.regCustomRightMargin_Value, Resources)
         End If
         If pioUserParameters.regCustomTopMargin_Value <> getCustomMarginValue("CustomTopMargin", Resources) Then
             setCustomMarginValue("CustomTopMargin", pioUserParameters.regCustomTopMargin_Value, Resources)
         End If
         If pioUserParameters.regCustomBottomMargin_Value <> getCustomMarginValue("CustomBottomMargin", Resources) Then
             setCustomMarginValue("CustomBottomMargin", pioUserParameters.regCustomBottomMargin_Value, Resources)
         End If

         ' effectuer les taches finales du test complete 
         My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

      Catch ex As WindowsApplicationException
         ' Fin du Trace
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         ' Relancer l'exception
         Throw

      Catch ex As Exception
         ' Transforme l'exception standard en exception "WindowsApplicationException"
         Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType.ToString, ex)
         ' Utilisation du numéro d'erreur prévu
         oExcept.ErrorNumber = CInt(enuExceptionNumber.AU1x5507_TestComplete_Error)
         ' Sauvegarde de l'erreur dans les fichiers de trace
         Trace.TraceError("Error : " & oExcept.ToString)
         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
         ' Relancer l'exception
         Throw oExcept

      End Try

      ' Fin du trace
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Return MyBase.TestComplete()


   End Function

#End Region

#Region "Fonctions  utiles pour la classe "

   ''' <summary>
   ''' Reads sections 0 to 8 in turn. iCount is set before each access, so if Section(3) throws,
   ''' the catch returns 3. If every access succeeds, the result is 8.
   ''' </summary>
   Private Function countSections(ByVal sNameReport As String) As Integer
      Dim rApport1 As Microsoft.Office.Interop.Access.Report

      ' Début du Trace
      TraceHelp.DebutTrace(Me.GetType.ToString, "countSections")

      Dim iCount As Integer
      Dim iSection2 As Integer
      Dim oSection As Microsoft.Office.Interop.Access.Section

      Try
         rApport1 = My.Component.ApplicationManager.Application.Reports(sNameReport)

         ' The upper bound 8 is fixed and does not depend on the report.
         For iSection2 = 0 To 8
            iCount = iSection2
            oSection = rApport1.Section(iSection2)
         Next iSection2
         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "countSections")
         Return iCount
     Catch ex As Exception
         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "countSections")
         Return iCount
     End Try

 End Function
 ''' <summary>
 ''' lire la valeur de customMargin sur la registry
 ''' </summary>
 ''' <param name="sNameCustomMargin">nom  de customMargin </param>
 ''' <param name="resources"></param>
 Public Function getCustomMarginValue(ByVal sNameCustomMargin As String, ByVal resources As Base.V1.AssignedUnit.ResourceManager) As Integer
     Dim keyAccessSettings As RegistryKey = Nothing



     ' Début du Trace
     TraceHelp.DebutTrace(Me.GetType.ToString, "getCustomMarginValue")

     ' ouvrir la registry 
     keyAccessSettings = Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_AccessSettings"), False)
     Try
     ' A missing key or a missing value both give -1. -1 is therefore the "absent" marker used
     ' by PreInit, InitComplete and TestComplete, and a stored value of -1 cannot be told apart
     ' from absence.
     If Not (keyAccessSettings Is Nothing) Then
         ' vérifier si cette sous clé existe 
         If Not (keyAccessSettings.GetValue(sNameCustomMargin) Is Nothing) Then
             ' Fin du trace
             TraceHelp.FinTrace(Me.GetType().ToString(), "getCustomMarginValue")
             ' The value is read as text and converted, so a non-numeric stored value throws
             ' here. There is no catch in this method, so the exception reaches the calling
             ' phase, which wraps it in that phase's error number.
             Return CType(keyAccessSettings.GetValue(sNameCustomMargin).ToString(), Integer)
         Else

             ' Fin du trace
             TraceHelp.FinTrace(Me.GetType().ToString(), "getCustomMarginValue")
             Return -1
         End If

     Else

         ' Fin du trace
         TraceHelp.FinTrace(Me.GetType().ToString(), "getCustomMarginValue")
         Return -1
     End If
     Finally
         If Not (keyAccessSettings Is Nothing) Then
             keyAccessSettings.Close()
         End If
     End Try

 End Function
 ''' <summary>
 ''' changer la valeur de customMargin sur la registry
 ''' </summary>
 ''' <param name="sNameCustomMargin">nom  de customMargin </param>
 ''' <param name="resources"></param>
 Public Sub setCustomMarginValue(ByVal sNameCustomMargin As String, ByVal lValue As Integer, ByVal resources As Base.V1.AssignedUnit.ResourceManager)
     Dim keyAccessSettings As RegistryKey = Nothing

     ' Début du Trace
     TraceHelp.DebutTrace(Me.GetType.ToString, "setCustomMarginValue")

     ' ouvrir la registry 
     keyAccessSettings = Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_AccessSettings"), True)
     ' If the settings key does not exist, nothing is written and no error is raised.
     If Not (keyAccessSettings Is Nothing) Then
         ' Values are always written as DWord, whatever kind the value had before.
         keyAccessSettings.SetValue(sNameCustomMargin, lValue, RegistryValueKind.DWord)
         keyAccessSettings.Close()
     End If

     ' Fin du trace
     TraceHelp.FinTrace(Me.GetType().ToString(), "setCustomMarginValue")

 End Sub
 ''' <summary>
 ''' supprimer la sous clé de la registry
 ''' </summary>
 ''' <param name="sNameCustomMargin"></param>
 ''' <param name="resources"></param>
 Public Sub deleteCustomMarginKey(ByVal sNameCustomMargin As String, ByVal resources As Base.V1.AssignedUnit.ResourceManager)
     ' If the key is missing, nothing is deleted and no error is raised.
     Dim keyAccessSettings As RegistryKey = Nothing

     ' Début du Trace
     TraceHelp.DebutTrace(Me.GetType.ToString, "deleteCustomMarginKey")

     ' ouvrir la registry 
     keyAccessSettings = Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_AccessSettings"), True)
     ' The key is opened writable because DeleteValue needs write access.
     If Not (keyAccessSettings Is Nothing) Then
         keyAccessSettings.DeleteValue(sNameCustomMargin)
         keyAccessSettings.Close()
     End If

     ' Fin du trace
     TraceHelp.FinTrace(Me.GetType().ToString(), "deleteCustomMarginKey")

 End Sub

#End Region

End Class
