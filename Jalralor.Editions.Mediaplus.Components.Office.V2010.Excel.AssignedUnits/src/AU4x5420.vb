Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Friend Class AU4x5420
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set only by SaveParamUser in PreInit and read only by RestoreParamUser in TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Each lifecycle phase tags the exceptions it wraps with its own number. The values run
    ''' consecutively, one per phase, in phase order.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5420_PreInit_Error = 2179982
        AU4x5420_Init_Error = 2179983
        AU4x5420_InitComplete_Error = 2179984
        AU4x5420_PreTest_Error = 2179985
        AU4x5420_Test_Error = 2179986
        AU4x5420_TestComplete_Error = 2179987
    End Enum

#Region "Subs & Functions"

#Region "Overrides"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member only when it is called through this type. Code that uses
    ''' the base type still reaches the base Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' Vérifie que l'application Excel est installée
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim objreadystate As Client.Plugin.Base.AssignedUnit.ReadyState

            objreadystate = My.Component.PreInit.IsValidApplication(Me.Resources)
            If objreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Every exit, whether a normal return, an early return or a throw, calls
                ' FinTrace, so each DebutTrace has a matching end trace.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objreadystate
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            ' The user's settings are captured here, before Init opens any file, and are
            ' restored in TestComplete. If PreInit returns early above, this line never runs
            ' and pioUserParameters stays Nothing.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack and the ErrorNumber set lower down.
            ' Wrapping it again would hide that number behind this phase's number.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped so that callers only ever receive a
            ' WindowsApplicationException, tagged with the number of the phase that failed.
            Dim EnvAppExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            EnvAppExc.ErrorNumber = enuExceptionNumber.AU4x5420_PreInit_Error
            Trace.TraceError("Error : " & EnvAppExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw EnvAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim wkbObj As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos

        Try
            'Création de l'object FileinfosList qui va permettre de déclarer les fichiers à copier et leurs chemins
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The destination name key File_DestinationName_1 is also used to open the copy
            ' here and to find and check it in PreTest. All three places must use the same
            ' key.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            'On ouvre le fichier à mettre à jour 
            wkbObj = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the copy makes it the ActiveWorkbook. InitComplete and Test both read
            ' ActiveWorkbook instead of reopening the file by path.
            wkbObj.Activate()

            'On maximise la fenêtre de manière à avoir le fichier Excel en plein écran
            If wkbObj IsNot Nothing Then _
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            'On fait les tâches finales
            'Pour plus de détails, voir la DLL : "My.Component.Init"
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim EnvAppExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            EnvAppExc.ErrorNumber = enuExceptionNumber.AU4x5420_Init_Error
            Trace.TraceError("Error : " & EnvAppExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw EnvAppExc
        Finally
            'Libération de mémoire
            wkbObj = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim wkbObj As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            'Classeur de travaille dans lequel on va travailler
            wkbObj = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ajout d'un commentaire : [Numéro de la feuille, cellule]
            Dim values(0, 1) As Object
            ' Sheet 1 and K9 must match the IsCommentOK(…, 1, "K9") call in PreTest, otherwise
            ' PreTest rejects the comment this step created.
            values(0, 0) = 1 'Numéro de la feuille 
            values(0, 1) = "K9"
            My.Component.InitComplete.CreateComment(Resources, wkbObj, values)

            'Positionnement du curseur sur la cellule désirée : [Numéro de la feuille, cellule]
            Dim values2(0, 1) As Object
            ' This is the same 1-row array shape as above: [sheet number, cell address].
            values2(0, 0) = 1 'Numéro de la feuille 
            values2(0, 1) = "G2"
            My.Component.InitComplete.ActiveCell(Resources, wkbObj, values2)

            'On sauvegarde le fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim EnvAppExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            ' The message text is the same as in Init, so only this number tells the two
            ' phases apart.
            EnvAppExc.ErrorNumber = enuExceptionNumber.AU4x5420_InitComplete_Error
            Trace.TraceError("Error : " & EnvAppExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw EnvAppExc
        Finally
            ' This only drops the local reference. The workbook itself stays open.
            wkbObj = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim excAppWBX As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            'Vérifie si il y a au moins un classeur ouvert
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The checks run in order and the first non-Ok state is returned as is. The checks
            ' that follow need the workbook obtained by GetWorkBook.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Permet de mettre l'application au premier plan
            My.Component.ApplicationManager.Activate()

            'Vérifie si l'utilisateur est en mode "Modification"
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Récupère le classeur
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, excAppWBX, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.Item(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Vérifie si le classeur est masqué
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Vérifie si le classeur de travail est actif
            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, excAppWBX)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Vérifie si le nombre de feuilles est le bon
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, excAppWBX)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Vérification si les Sheets ont toujours le bon nom 
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, excAppWBX)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Vérifie si dans la cellule K9 de la feuille 1, il y a toujours le commentaire
            objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, excAppWBX, 1, "K9")
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Vérifie si la Textbox existe encore sur la feuille 1
            objReadyState = My.Component.PreTest.IsTextBoxOK(Me.Resources, excAppWBX, 1)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim EnvAppExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            EnvAppExc.ErrorNumber = enuExceptionNumber.AU4x5420_PreTest_Error
            Trace.TraceError("Error : " & EnvAppExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw EnvAppExc
        Finally
            excAppWBX = Nothing
        End Try

        'Fin des tests
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is always replaced by a new Result, whatever the caller passed in.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        'Classe dans laquelle se trouve l'objet que l'on veut vérifier  
        'Où se trouve l'objet à vérifier (fichier, feuille...) 
        Dim wkbObj As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wksObj As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim shpObj As Microsoft.Office.Interop.Excel.Shape = Nothing

        'Résultat du test avec le score de l'apprenant et le message de fin
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Définit le classeur de travail qui va contenir les données
        wkbObj = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' ActiveWorkbook is read before tracing starts and outside the Try block.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Sheet indexes start at 1. If no workbook was active, wkbObj is Nothing here, and
            ' the resulting error is wrapped with the Test error number.
            wksObj = wkbObj.Sheets(1)
            ' The shape is fetched by name with no existence check. Shapes.Item throws if the
            ' name is missing, and that error is wrapped with the Test error number rather
            ' than scored. The PreTest TextBox check is what keeps this from happening.
            shpObj = wksObj.Shapes.Item(Me.Resources.GetStringValue("Var_NameTextBox"))
            'Le Shape a bien été récupéré : inutile de faire des tests sur son existance
            'car le shape était récupéré à l'étape PreTest

            If shpObj.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotchedRightArrow Then
                ' A wrong shape type is a scoring outcome, not a failure. The state is still
                ' Ok, with a score of 0 and the Html_Response_A message. Only two scores are
                ' possible, 0 or 100.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' The Finally block still runs on this early return.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim EnvAppExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            EnvAppExc.ErrorNumber = enuExceptionNumber.AU4x5420_Test_Error
            Trace.TraceError("Error : " & EnvAppExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw EnvAppExc
        Finally
            'Libération mémoire de l'objet
            wkbObj = Nothing
            wksObj = Nothing
            shpObj = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Fait les vérifications normales avant de valider l'UI/EI
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' None is the only non-Ok state that closes the exercise files before
                ' returning. If that close also fails, its state is returned in place of the
                ' original one. Every other non-Ok state returns with the files left open.
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objReadyStateCloseFiles As Client.Plugin.Base.AssignedUnit.ReadyState
                    objReadyStateCloseFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If objReadyStateCloseFiles.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objReadyStateCloseFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            'Vérifie si l'utilisateur est en mode "Modification"
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            'ferme le classeur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer tous les autres fichiers
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            'Restaure les options et paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'Fermer tous les fichiers EXCEL qui continenne le chemin "Jalralor Exercice"
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' This final close runs only after the settings have been restored. Any failure
            ' before this point leaves the user's settings unrestored.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim EnvAppExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            EnvAppExc.ErrorNumber = enuExceptionNumber.AU4x5420_TestComplete_Error
            Trace.TraceError("Error : " & EnvAppExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw EnvAppExc
        End Try

        'Fin des tests
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#End Region

End Class
