' Runs an Access exercise as a series of lifecycle steps that depend on one another in order.
' PreInit checks the application and saves the user's settings, and Init copies the exercise
' database into the personal folder and opens that copy. InitComplete opens the working table,
' PreTest confirms that the copy is the open database, Test scores the work, and TestComplete
' closes the copy and restores the saved settings. The working-copy path is rebuilt the same way
' in Init, PreTest and TestComplete. Each step closes its trace and wraps unexpected errors in
' WindowsApplicationException, and the abstract base chooses between showing the Access window and
' an HTML container.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Concrete unit for one exercise, with file names and the table name read from Resources; it does
''' not override Type, so it shows and hides the Access application itself.
''' </summary>
Friend Class _AUModel
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Settings captured by PreInit and handed back in TestComplete, so TestComplete relies on
    ''' PreInit having run on the same instance first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Private tInitFieldTable As AssignedUnits.Tools.MyListOfString = New AssignedUnits.Tools.MyListOfString
    Private oTable As Microsoft.Office.Interop.Access.Dao.TableDef = Nothing
    Private iCountRecord As Integer = 0

    ''' <summary>
    ''' L'identifiant unique de la classe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field declared in the base class; it supplies both the source
    ''' folder and the personal folder used to build the working-copy path.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Pré - initialisation de la classe
    ''' </summary>
    ''' <returns>L'état de préparation de la classe</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' Validation comes first; any state other than Ok is returned as is, so the common
            ' tasks, the settings snapshot and the base PreInit are all skipped.
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            'Tasche de pré_initialisation commune
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The snapshot is keyed to the source folder and stored in a field so that
            ' TestComplete can restore exactly these values later.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            Call My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns>L'état de préparation de la classe</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Try

            ' Builds a one-file copy job: the source name in the source folder maps to the
            ' destination name in the personal folder, both taken from Resources.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the database is opened on the next line, because Access
            ' opens the copy and not the original.
            FileSystem.FileCopy(oFolderInfos)

            ' The path is the destination folder joined with the destination name and normalised
            ' with GetFullPath; PreTest and TestComplete rebuild this same path, so all three must
            ' keep using the same resource key. The False argument opens the database without
            ' exclusive access.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False)

            Call My.Component.Init.FinalTasks(Resources)

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWindowsApplicationException
        Finally
            ' The locals are cleared on both success and failure; the error handling is the same
            ' as in PreInit.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim oMyDatabase As Microsoft.Office.Interop.Access.Dao.Database
        Try
            ' Opens the table named by the Var_Table resource in normal view and edit mode, on the
            ' database that Init opened.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            oMyDatabase = My.Component.ApplicationManager.Application.CurrentDb
        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWindowsApplicationException
        Finally
            oMyDatabase = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pré - test de l'unité de travail
    ''' </summary>
    ''' <returns>L'état de préparation de la classe</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'ETAPE 1 : Valider que le document de travail n'est pas figé
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' The application is brought forward before the open-database check runs.
            My.Component.ApplicationManager.Activate()

            ' Checks that the open database is the working copy, whose path is built the same way
            ' as in Init; a non-Ok state is returned to the caller without calling the base
            ' PreTest.
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    ''' <param name="result">Le résultat du test.Deux informations sont requises : 1 - le code de retour
    ''' 2 - Une chaine formatée RTF indiquant les commentaires permettant de débloquer l'activité.
    ''' </param>
    ''' <returns>L'état de préparation de la classe</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDatabase As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        ' The result is created before the Try block, so the caller's reference is already
        ' replaced even if a later step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' The score and message are fixed; nothing in the database is inspected, so any work
            ' reaching this step receives 100 and the Resources success message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Returns Ok directly instead of calling the base Test.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete de la classe
    ''' </summary>
    ''' <returns>L'état de préparation de la classe</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        'Sauvegarder la base courante pour etre sur qu'elle est bien enregistre sur le poste de l't'l've
        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Runs first in the closing sequence; the returned state is kept in a local variable
            ' and does not stop the steps that follow.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Enregistrement du fichier de travail ...

            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Restoration des parametres utilisteur
            My.Component.TestComplete.RestoreParamUser(Resources, Me.pioUserParameters)

            'Touches de raccourci generales qui permettent de finaliser la section courante
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWindowsApplicationException
        Finally
            ' The table field is released on every exit from the closing sequence, successful or
            ' not.
            oTable = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class

''' <summary>
''' Base for the exercise units that decides, through the overridable Type, whether showing and
''' hiding act on the Office application or on an HTML container.
''' </summary>
Friend MustInherit Class AssignedUnitModel
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' L'identifiant unique de la classe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Overrides ReadOnly Property Guid() As System.Guid

#Region " Gestion Affichage "
    ''' <summary>
    ''' Interactive units show the application window and return; every other type shows the HTML
    ''' container instead.
    ''' </summary>
    Public Overrides Sub ShowApplication()
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.ShowApplication()
            Return
        End If
        'Affichage de la classe Html
        My.Component.ApplicationManager.ShowHtmlContainer()
    End Sub

    ''' <summary>
    ''' Mirrors ShowApplication, so a unit is always hidden through the same surface it was shown
    ''' on.
    ''' </summary>
    Public Overrides Sub HideApplication()
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.HideApplication()
            Return
        End If
        'Affichage de la classe Html
        My.Component.ApplicationManager.HideHtmlContainer()
    End Sub

    ''' <summary>
    ''' Interactive is 1 and Html is 2; ShowApplication and HideApplication compare only against
    ''' Interactive, so any other value leads to the HTML container.
    ''' </summary>
    Public Enum enuAuType
        Interactive = 1
        Html = 2
    End Enum

    ''' <summary>
    ''' Defaults to Interactive; a subclass must override this property to get the HTML container
    ''' behaviour.
    ''' </summary>
    Public Overridable ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property
#End Region

End Class
