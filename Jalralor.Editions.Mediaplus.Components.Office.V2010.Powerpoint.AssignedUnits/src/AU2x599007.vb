' Runs one HTML-hosted assigned unit through its lifecycle. Pre-initialisation checks that the
' container page exists and creates the HTML container. Initialisation copies and extracts the
' unit's file, then points the container at the page. Testing reads variables back from the
' embedded "flash" object to score the attempt and build a message. A phase either returns a
' non-Ok ReadyState early or ends in the base implementation; Test alone returns Ok itself. The
' container is reached through My.Component.ApplicationManager across phases and is closed in
' TestComplete only after the unit folder has been deleted.
Option Strict On
Option Explicit On
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Enumerations
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Specialises AssignedUnitModel, whose implementations supply the final result of each phase that
''' succeeds here, except Test.
''' </summary>
Friend Class AU2x599007
    Inherits AssignedUnitModel

#Region "Public methods"
#Region " Overridable properties "
    ''' <summary>
    ''' Fixed to Html, matching the HTML container that every phase of this class works with.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region

#Region " Overridable methods "

    ''' <summary>
    ''' Initialises the unit, checks that its container page exists, then creates the HTML container
    ''' titled with Resources.Title, stopping at the first step that does not return Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim Common As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim rdsReturn As AssignedUnit.ReadyState
        Dim strFileSource As String

        Try

            ' Initialisation de l'UA
            rdsReturn = My.Component.PreInit.initAU(Resources)

            ' A non-Ok state is passed up unchanged, so the file check and container creation
            ' never run after a failed initialisation.
            If Not (rdsReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return rdsReturn
            End If

            ' Builds the page URL from the base animated-unit URI, then the reference folder, then
            ' the container file name, both read from Resources.
            strFileSource = Common.CombineUrl(Paths.BaseAnimatedAusUri, {Resources.GetStringValue("Var_MES_Reference"), Resources.GetStringValue("HtmlContainer_FileName_MES")})

            ' Vérification des fichiers 
            rdsReturn = My.Component.PreInit.IsHtmlFileExist(strFileSource, Resources)

            ' A missing or failed page check stops here, before any container is created.
            If Not (rdsReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return rdsReturn
            End If

            ' Initialisation du plugin flash
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            ' Errors already of this type are rethrown with Throw, which keeps their own error
            ' number and stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped so callers receive one exception type carrying the
            ' PreInit error number, with the original kept as the inner exception.
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x599007_PreInit_Error
            Trace.TraceError("Error : " & ApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ApplicationException
        Finally
            ' Runs on every exit, including the early returns above.
            Common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when both checks returned Ok and the container was created; the base class
        ' decides the final state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the unit's source file into its working folder, extracts it there and loads the
    ''' resulting page into the container created during PreInit.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim Common As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim intImportFileTranslate As Client.Plugin.Base.Component.FileInfos
        Dim SourceFileTranslate As Client.Plugin.Base.Component.FolderInfos

        Try
            ' Copie du fichier
            SourceFileTranslate = New Client.Plugin.Base.Component.FolderInfos
            ' Source is the Anims subfolder of the source file path; destination is the reference
            ' folder under the folder returned by Paths(Resources).
            SourceFileTranslate.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
            SourceFileTranslate.DestinationFolder = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))
            ' A single source/destination name pair, both from Resources, is queued for the copy.
            intImportFileTranslate = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            SourceFileTranslate.FileInfosList.Add(intImportFileTranslate)
            Client.Plugin.Base.Component.FileSystem.FileCopy(SourceFileTranslate, False)

            ' Extraction reads the file from the source folder rather than the copied one, writing
            ' into the same destination folder.
            Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(SourceFileTranslate.SourceFolder, Resources.GetStringValue("File_SourceName_1")), SourceFileTranslate.DestinationFolder, True)

            ' The content URL is built from the same base URI and reference as the page checked in
            ' PreInit, but the file name comes from GetBaseStringValue.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Paths.BaseAnimatedAusUri, {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x599007_Init_Error
            Trace.TraceError("Error : " & ApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ApplicationException
        Finally
            SourceFileTranslate = Nothing
            intImportFileTranslate = Nothing
            Common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Permet d'afficher une notification ou d'exécuter une tâche à la fin du 
    ''' chargement du bloc
    ''' </summary>
    ''' <returns>resultat</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Any exception that escapes is traced and rethrown, so a failure here never reaches the
        ' base InitComplete.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim rdsReturn As AssignedUnit.ReadyState

        Try
            ' Tache à executer avant le chargement de l'UA
            My.Component.InitComplete.testSave = False

            ' testSave is cleared first so FinalTasks runs with it off; a non-Ok result from
            ' FinalTasks is returned in place of the base result.
            rdsReturn = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If Not (rdsReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rdsReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x599007_InitComplete_Error
            Trace.TraceError("Error : " & ApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Adds only tracing and error wrapping around the base PreTest result.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x599007_PreTest_Error
            Trace.TraceError("Error : " & ApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Fills the ByRef result with a score and an HTML message built from variables read from the
    ''' container's "flash" object.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Dim blnNoCheck As Boolean

        Dim strItemsChecked As String

        Try
            ' if test ok
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Score is all or nothing: for example a Bravo value of True gives 100 and False gives
            ' 0, with no partial marks.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"}), Boolean), 100, 0)

            ' NoCheck is read in every case but only used on the failing branch.
            blnNoCheck = CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"NoCheck"}), Boolean)

            ' Bravo
            If result.Score = 100 Then

                ' traiter les items cochés
                strItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsChecked"}).ToString()

                ' On success, the message lists the checked items, HTML-encoded, under the
                ' well-done text.
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(strItemsChecked))

                ' Faux
            Else

                ' traiter les items non cochés
                strItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsNotChecked"}).ToString()

                ' On failure, NoCheck chooses between response A when it is True and response B
                ' otherwise; both list the unchecked items.
                If blnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strItemsChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strItemsChecked))
                End If

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x599007_Test_Error
            Trace.TraceError("Error : " & ApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ApplicationException
        End Try

        ' Returns Ok directly instead of the base Test result, once the result has been filled.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Deletes the unit's working folder and closes the container; if deletion fails, it asks the
    ''' host to show a warning and wait instead.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim Common As New Tools.Common
        Dim MessageBoxContent As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' DeleteComplete targets the same Paths(Resources) folder that Init copied into.
            If Not Common.DeleteComplete(Paths(Resources)) Then

                With MessageBoxContent
                    .Message = Resources.GetStringValue("General_Message_AO")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' The warning content travels inside the ReadyState; the container is left open
                ' and the base TestComplete is not called on this path.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, MessageBoxContent)
            End If

            ' Reached only after a successful delete, so the container is closed after the folder
            ' is gone.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU2x599007_TestComplete_Error
            Trace.TraceError("Error : " & ApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region
#End Region

#Region "Private"
    ''' <summary>
    ''' Shadows the inherited Paths with a typed view of pioPaths; the CType cast fails at run time
    ''' if pioPaths holds a different type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' One error number per phase, used as ErrorNumber on wrapped exceptions.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x599007_PreInit_Error = 2214898
        ''' <summary>
        ''' Each member is one more than the previous one, so TestComplete_Error equals
        ''' PreInit_Error plus 5.
        ''' </summary>
        AU2x599007_Init_Error = enuExceptionNumber.AU2x599007_PreInit_Error + 1
        AU2x599007_InitComplete_Error = enuExceptionNumber.AU2x599007_Init_Error + 1
        AU2x599007_PreTest_Error = enuExceptionNumber.AU2x599007_InitComplete_Error + 1
        AU2x599007_Test_Error = enuExceptionNumber.AU2x599007_PreTest_Error + 1
        AU2x599007_TestComplete_Error = enuExceptionNumber.AU2x599007_Test_Error + 1
    End Enum
#End Region

End Class
