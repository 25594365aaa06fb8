Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Assigned unit for one exercise. Each phase logs its start and end, lets
''' WindowsApplicationException through unchanged, and wraps any other exception in one that
''' carries that phase's own error number. State passes between phases through two fields: the
''' user parameters saved in PreInit and restored in TestComplete, and the table's field names
''' recorded in InitComplete and compared in PreTest.
''' </summary>
Friend Class AU1x5417
    Inherits AssignedUnitModel


#Region "Membres"

    ''' <summary>
    ''' Définition du manager pour la gestion des paramètres utilisateurs
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Variable contenant la liste des champs initiaux de la table
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString
#End Region

#Region "Propriétés"

    ''' <summary>
    '''     Le Guid de l'unité associée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' The setter writes the inherited pioPaths field, so this property and the base class
    ''' always share one value. The getter casts that field to Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' There is one number per phase, so a wrapped exception shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5417_PreInit_Error = 2247345
        AU1x5417_Init_Error = 2247346
        AU1x5417_InitComplete_Error = 2247347
        AU1x5417_PreTest_Error = 2247348
        AU1x5417_Test_Error = 2247349
        AU1x5417_TestComplete_Error = 2247350
    End Enum


    ''' <summary>
    ''' Pré initialisation
    ''' </summary>
    ''' <returns>L'état de l'unité associée</returns>
    Public Overrides Function PreInit() As ReadyState

#Region "Declaration log4net"

        ' Debut trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

#End Region

        ' Order matters here. The application is validated first, then closed, then the user
        ' parameters are saved, then the application is launched again. If validation fails,
        ' the method returns early, pioUserParameters stays Nothing and MyBase.PreInit() is
        ' never called.
        Try

            'Code de la phase de la pré-initialisation

            Dim roResult As ReadyState

#Region "Conditions Obligatoires devant être présentées à la pré-initialisation de l'UA"

            'Test OS	        Windows
            'Test application	Access

            'On definit l'état de l'UA
            roResult = My.Component.PreInit.IsValidApplication(Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return roResult   'On retourne l'état de l'UA
            End If

#End Region

            ' Initialisation des taches communes
            ' - Fermer l'application
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des parametres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            ' Finalisation des taches 
            ' - Lancer l'application
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch exApp As WindowsApplicationException
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Envoi l'exception à l'appelant
            Throw
        Catch exp As Exception
            ' Nouvelle exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), exp)
            ' Only exceptions that are not already WindowsApplicationException reach this
            ' point, so an exception is never wrapped twice.
            newException.ErrorNumber = enuExceptionNumber.AU1x5417_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString())
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Envoi l'exception à l'appelant
            Throw newException
        End Try

        ' Fin trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Retour de la fonction
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <returns>L'état de l'unité associée</returns>
    Public Overrides Function Init() As ReadyState

#Region "Declaration log4net"

        ' Debut trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

#End Region

        Dim AddedFile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim infos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            'Code de la phase de l'initialisation
            infos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            infos.SourceFolder = Paths.SourceFilePath
            infos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The File_DestinationName_1 key also finds the working copy in PreTest and
            ' TestComplete, so all of these uses must point to the same name.
            AddedFile = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            infos.FileInfosList.Add(AddedFile)

            ' The copy must exist before the database is opened from the destination folder.
            ' The learner works on this copy, not on the source file.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(infos)

            'Ouverture du fichier pour manipulation dans l'application
            '################################################################################

            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(infos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' This runs only after the database has opened. An exception before this point
            ' skips it.
            My.Component.Init.FinalTasks(Resources)

        Catch exApp As WindowsApplicationException
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            ' Envoi l'exception à l'appelant
            Throw
        Catch exp As Exception
            ' Nouvelle exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x5417_Init_Error
            Trace.TraceError("Error : " & newException.ToString())
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            ' Envoi l'exception à l'appelant
            Throw newException
        Finally
            ' This clears the references on every path, including when an exception is thrown.
            AddedFile = Nothing
            infos = Nothing
        End Try

        ' Fin trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Retour de la fonction
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Finalisation de l'initialisation
    ''' </summary>
    ''' <returns>L'état de l'unité associée</returns>
    Public Overrides Function InitComplete() As ReadyState

#Region "Declaration log4net"

        ' Debut trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

#End Region

        Dim myDB As Microsoft.Office.Interop.Access.Dao.Database

        ' The report opens in design view so the learner can edit the line control. The
        ' table's field names are recorded here as the reference for the check in PreTest.
        Try

            'Code de la fin de la phase de l'initialisation

            Dim i As Integer


                ' The third argument selects the report in the database window, not in an open
                ' view.
                My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)
                My.Component.ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)
                ' This Database object is used only to read the table definition. It is
                ' released in the Finally block.
                myDB = My.Component.ApplicationManager.Application.CurrentDb

                'On remet à l'etat initial
                For i = 0 To myDB.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count() - 1
                    ' Names are only appended here, never cleared. If the table has no fields,
                    ' the list stays empty.
                    tInitFieldTable.Add(myDB.TableDefs(Resources.GetStringValue("Var_Table")).Fields(i).Name)
                Next


        Catch exApp As WindowsApplicationException
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            ' Envoi l'exception à l'appelant
            Throw
        Catch exp As Exception
            ' Nouvelle exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x5417_InitComplete_Error
            Trace.TraceError("Error : " & newException.ToString())
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            ' Envoi l'exception à l'appelant
            Throw newException
        Finally
            myDB = Nothing
        End Try

        ' Fin trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        ' Retour de la fonction
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Pré test
    ''' </summary>
    ''' <returns>L'état de l'unité associée</returns>
    Public Overrides Function PreTest() As ReadyState

#Region "Declaration log4net"

        ' Debut trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

#End Region

        ' The checks run in dependency order. The database must be open before objects can be
        ' found, an object must exist before it can be open, active and in design mode, and
        ' the section must exist before its control is looked up. The first failure returns
        ' its state, skips the remaining checks and MyBase.PreTest(). Test relies on these
        ' checks having passed, because it reads the report, section and line without checking
        ' them again.
        Try

            Dim roResult As ReadyState

            'code pour vérifier les taches commmunes
            roResult = My.Component.PreTest.CommonTasks(Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Activation de l'appli
            My.Component.ApplicationManager.Activate()

            'Code pour vérifier la fermeture du fichier de destination ou du modèle de base.
            roResult = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test existance Table
            roResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test existance Report
            roResult = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test ouverture Report
            roResult = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test activation Report
            roResult = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test d'edition OFF
            'Si on autorise l'edition
            roResult = My.Component.PreTest.IsInEditMode(Resources, False)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test valide Mode de la Table (Design)
            roResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test valide Mode du Report (Design)
            roResult = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test	Source du Report est liée à la table
            roResult = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test existance de l'en-tête de groupe de niveau 1 du Report
            roResult = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, Resources)
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            'Test existence controle
            roResult = My.Component.PreTest.isControlExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, Resources.GetStringValue("Var_ControlName"), Microsoft.Office.Interop.Access.AcControlType.acLine, Resources)
            ' This check confirms the control is a line. Test later treats the same control as
            ' an Access Line.
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If

            ' Test consistance des champ par rapport a ceux contenus a l'initialisation
            roResult = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return roResult
            End If


        Catch exApp As WindowsApplicationException
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            ' Envoi l'exception à l'appelant
            Throw
        Catch exp As Exception
            ' Nouvelle exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x5417_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString())
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            ' Envoi l'exception à l'appelant
            Throw newException
        End Try
        ' Fin trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Retour de la fonction
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result">Resultat : Score de réussite et message</param>
    ''' <returns>L'état de l'unité associée</returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' result is replaced at the start, so nothing from an earlier run carries over. The
        ' score is set only when both checks pass.
        Dim myReport As Microsoft.Office.Interop.Access.Report = Nothing

        Dim mySection As Microsoft.Office.Interop.Access.Section = Nothing

        Dim myLine As Microsoft.Office.Interop.Access.Line = Nothing

#Region "Declaration log4net"

        ' Nouveau resultat
        result = New Result()
        ' Debut de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

#End Region

        Try

#Region "Mise en place du code du test"

            With My.Component.ApplicationManager.Application

                ' The Reports collection contains only open reports. This lookup depends on
                ' the open and design-mode checks in PreTest.
                myReport = .Reports(Resources.GetStringValue("Var_Report"))
                mySection = myReport.Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header)
                ' The width is checked before the colour. A width other than exactly 2 gives
                ' response A even if the colour was also changed.
                myLine = mySection.Controls(Resources.GetStringValue("Var_ControlName"))

            End With

#End Region

#Region "Reponses possibles"

            'Réponse A
            If myLine.BorderWidth <> 2 Then
                ' A failed answer still returns Ok. The outcome reaches the caller only
                ' through result.Message and the unset score.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Réponse B
            If myLine.BorderColor = CType(Resources.GetStringValue("Var_ControlColor"), Integer) Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Réponse C
            result.Score = 100
            ' Only this path sets the score to 100.
            result.Message = Resources.HtmlWellDone

#End Region

        Catch exApp As WindowsApplicationException
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            ' Envoi de l'exception à l'appelant
            Throw
        Catch exp As Exception
            ' Nouvelle exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x5417_Test_Error
            Trace.TraceError("Error : " & newException.ToString())
            ' Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            ' Envoi de l'exception à l'appelant
            Throw newException
        Finally
            ' Libération des variables objet
            myReport = Nothing
            ' The COM references are dropped whether the test returned early, succeeded or
            ' threw.
            mySection = Nothing
            myLine = Nothing
        End Try


        ' Fin trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Retour de la fonction
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Finalisation du test
    ''' </summary>
    ''' <returns>L'état de l'unité associée</returns>
    Public Overrides Function TestComplete() As ReadyState

#Region "Declaration Log4Net"

        ' Début de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

#End Region

        ' The working file is closed before the user parameters are restored and before
        ' finalTasks receives the same file name.
        Try

#Region "Mise en place du code"

            Dim roResult As ReadyState

            'Verification des taches communes à toutes les unités d'apprentissage
            roResult = My.Component.TestComplete.CommonTasks(Resources)

            ' An early return here leaves the working file open and the user parameters not
            ' restored. MyBase.TestComplete() is not called either.
            If roResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return roResult
            End If

            'Fermer fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Mettre à jour les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            'Appel de la méthode pour effectuer les taches obligatoires
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
#End Region

        Catch exApp As WindowsApplicationException
            ' Fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            ' envoi l'exception à l'appelant
            Throw
        Catch exp As Exception
            ' nouvelle exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x5417_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString())
            ' Fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            ' Envoi l'exception à l'appelant
            Throw newException

        End Try

        ' Fin de trace
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Retour de la fonction
        Return MyBase.TestComplete()


    End Function
#End Region

End Class
