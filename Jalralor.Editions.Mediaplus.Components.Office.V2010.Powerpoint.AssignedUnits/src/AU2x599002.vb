' Runs one assigned unit through its lifecycle phases: it prepares and checks an HTML page, copies
' and extracts animation files into a working folder, scores the learner from variables read out
' of the embedded page, and then cleans up. PreInit must run before Init, because PreInit creates
' the HTML container through ApplicationManager and Init then points that container at the
' extracted page. Every phase traces its start and end, and passes WindowsApplicationException on
' unchanged. Any other exception is wrapped with a phase-specific error number and logged. On
' success each phase returns the base class result, except Test, which builds its own OK state.
' All phases share the Paths object and Resources.
#Region " Imports "

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.ApplicationManager
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports WinForms = System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.TraceHelp
Imports System.IO

#End Region

''' <summary>
''' Assigned unit whose content is an HTML page, driven phase by phase by the base
''' AssignedUnitModel.
''' </summary>
Friend Class AU2x599002

    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers for the wrapped exceptions; members after the first count up by one, so
    ''' Init_Error is 2214869 and TestComplete_Error is 2214873.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x599002_PreInit_Error = 2214868
        AU2x599002_Init_Error
        AU2x599002_InitComplete_Error
        AU2x599002_PreTest_Error
        AU2x599002_Test_Error
        AU2x599002_TestComplete_Error
    End Enum

#End Region

    ''' <summary>
    ''' Returns the type of the assignedUnit
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Fixed value for this unit, so callers always treat it as an HTML unit.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Returns the GUID of the assignedUnit
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region " Methods "

    ''' <summary>
    ''' Permet d'accèder à l'objet Paths
    ''' </summary>
    Protected Property Paths As Paths
        Get
            ' Reads the inherited pioPaths field cast to Paths, and the setter writes the same
            ' field, so base and derived code share one object; CType throws InvalidCastException
            ' if the field holds an object of another type.
            Return CType(pioPaths, Paths)
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

#Region " PreInit "

    ''' <summary>
    ''' Resets the unit through initAU, checks that the HTML file exists at its URL, then creates
    ''' the HTML container titled with Resources.Title; any non-OK state is returned as-is, before
    ''' the container exists and without calling base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Used only to build the URL; released in Finally on every exit path, early returns
        ' included.
        Dim cm As New Tools.Common

        ' --- Trace
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' --- Réinitialisation de l'application
            Dim readyStateInit As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If readyStateInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then Return readyStateInit

            ' --- Verification que le fichier id existe
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(cm.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetStringValue("HtmlContainer_FileName_MES")), Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then Return readyState

            ' --- Initialisation du composant Html()
            ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException

            ' --- Trace
            FinTrace(Me.GetType.ToString, "PreInit")

            ' Rethrowing keeps the original stack and avoids wrapping an already wrapped exception
            ' a second time.
            Throw

        Catch ex As Exception

            ' Any other failure becomes a WindowsApplicationException carrying the phase error
            ' number and the original as inner exception, and is logged before propagating.
            Dim noMapiException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            noMapiException.ErrorNumber = enuExceptionNumber.AU2x599002_PreInit_Error
            Trace.TraceError("Error : " & noMapiException.ToString)

            ' --- Trace
            FinTrace(Me.GetType.ToString, "PreInit")
            ' --- Propagation de l'erreur sur la couche supérieur
            Throw noMapiException
        Finally
            cm = Nothing
        End Try

        ' --- Trace
        FinTrace(Me.GetType.ToString, "PreInit")

        ' --- Si aucun erreur n'est survenue
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the listed source file from the Anims source folder into a per-reference working
    ''' folder, extracts it there, and points the container created in PreInit at the extracted HTML
    ''' page.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' --- Trace
        DebutTrace(Me.GetType.ToString, "Init")

        Dim cm As New Tools.Common

        Try

            Dim folderToCopy As New FolderInfos()
            ' Source is the Anims subfolder of the source path; the destination is the folder
            ' Paths yields for Resources, plus a subfolder named by the reference value.
            folderToCopy.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
            folderToCopy.DestinationFolder = Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

            ' A single file entry, with source and destination names taken from resources; it is
            ' the only item in the copy list.
            Dim myClip As New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderToCopy.FileInfosList.Add(myClip)
            FileSystem.FileCopy(folderToCopy, False)

            ' Extracts the same source archive into the destination folder that the copy just
            ' filled.
            FileSystem.ExtractFile(Path.Combine(folderToCopy.SourceFolder, Resources.GetStringValue("File_SourceName_1")), folderToCopy.DestinationFolder, True)

            ' --- Changer le path du swf
            ApplicationManager.HtmlContainer.SetContentPath(cm.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As WindowsApplicationException

            ' --- Trace
            FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim noMapiException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            noMapiException.ErrorNumber = enuExceptionNumber.AU2x599002_Init_Error
            Trace.TraceError("Error : " & noMapiException.ToString)

            ' --- Trace
            FinTrace(Me.GetType.ToString, "Init")
            ' --- Propagation de l'erreur sur la couche supérieur
            Throw noMapiException
        Finally
            cm = Nothing
        End Try

        ' --- Trace
        FinTrace(Me.GetType.ToString, "Init")

        ' --- Si aucun erreur n'est survenue
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' --- Trace
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Shared flag on the InitComplete module, reset here so FinalTasks starts from a known
            ' value on each run.
            My.Component.InitComplete.testSave = False

            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                ' --- Trace
                FinTrace(Me.GetType.ToString, "InitComplete")

                ' A non-OK state from FinalTasks ends the phase without calling base InitComplete.
                Return readyState
            End If
        Catch ex As WindowsApplicationException

            ' --- Trace
            FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim noMapiException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            noMapiException.ErrorNumber = enuExceptionNumber.AU2x599002_InitComplete_Error
            Trace.TraceError("Error : " & noMapiException.ToString)

            ' --- Trace
            FinTrace(Me.GetType.ToString, "InitComplete")
            ' --- Propagation de l'erreur sur la couche supérieur
            Throw noMapiException
        End Try

        ' --- Trace
        FinTrace(Me.GetType.ToString, "InitComplete")

        ' --- Si aucun erreur n'est survenue
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Adds only tracing and the common exception wrapping around base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' --- Trace
        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch ex As WindowsApplicationException

            ' --- Trace
            FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim noMapiException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            noMapiException.ErrorNumber = enuExceptionNumber.AU2x599002_PreTest_Error
            Trace.TraceError("Error : " & noMapiException.ToString)

            ' --- Trace
            FinTrace(Me.GetType.ToString, "PreTest")
            ' --- Propagation de l'erreur sur la couche supérieur
            Throw noMapiException
        End Try

        ' --- Trace
        FinTrace(Me.GetType.ToString, "PreTest")

        ' --- Si aucun erreur n'est survenue
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Replaces the ByRef result with a new Result and always returns OK when no exception occurs,
    ''' whatever the score; the outcome travels through result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' --- Instanciation de l'objet Result
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' --- Initialisation du nombre de points attribués
            result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' Read before the branch, although only the failure branch uses it to choose between
            ' two message templates.
            Dim optionNoCheck As Boolean = CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            If result.Score = 100 Then
                ' On success the message lists the checked items, HTML-encoded before they are
                ' inserted into the template; ToString on a Nothing value throws, and that is
                ' wrapped as Test_Error.
                Dim itemsChecked As String = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(itemsChecked))
            Else
                Dim itemsNotChecked As String = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString

                ' Failure message: template A when NoCheck is true, template B otherwise; both
                ' list the unchecked items, HTML-encoded.
                If optionNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
                End If
            End If

        Catch ex As WindowsApplicationException

            ' --- Trace
            FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim noMapiException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            noMapiException.ErrorNumber = enuExceptionNumber.AU2x599002_Test_Error
            Trace.TraceError("Error : " & noMapiException.ToString)

            ' --- Trace
            FinTrace(Me.GetType.ToString, "Test")
            ' --- Propagation de l'erreur sur la couche supérieur
            Throw noMapiException
        End Try


        ' --- Trace
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' --- Si aucun erreur n'est survenue
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Deletes the working folder that Init filled; if the deletion fails, it returns a warning
    ''' dialog request instead of closing the container or calling base TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim message As New MessageBoxContent()
        Dim cm As New Tools.Common

        ' --- Trace
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' --- Tache final : Suppression des fichiers temporaires
            If Not cm.DeleteComplete(Paths(Resources)) Then
                ' Warning text and title come from resources, shown with a single OK button and a
                ' warning icon.
                With message
                    .Message = Resources.GetStringValue("General_Message_AO")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = WinForms.MessageBoxButtons.OK
                    .Icon = WinForms.MessageBoxIcon.Warning
                End With

                ' --- Trace
                FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")

                ' The caller shows this message and waits for the user to act; the HTML container
                ' stays open on this path.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, message)
            End If

            ' Reached only after the temporary files were deleted, so the container is closed once
            ' the cleanup has succeeded.
            ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            ' --- Trace
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim noMapiException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            noMapiException.ErrorNumber = enuExceptionNumber.AU2x599002_TestComplete_Error
            Trace.TraceError("Error : " & noMapiException.ToString)

            ' --- Trace
            FinTrace(Me.GetType.ToString, "TestComplete")
            ' --- Propagation de l'erreur sur la couche supérieur
            Throw noMapiException
        End Try

        ' --- Trace
        FinTrace(Me.GetType.ToString, "TestComplete")

        ' --- Si aucun erreur n'est survenue
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
