' Runs one HTML-hosted Flash exercise through the host's lifecycle phases. PreInit checks the
' unit's resources and the exercise's HTML page, then opens the HTML container. Init copies and
' extracts the player file into the working folder and points the container at the page. Test
' reads Flash variables from the container to set a score and a feedback message. TestComplete
' deletes the working folder and either closes the container or asks the user to act. Every phase
' traces its start and end, rethrows WindowsApplicationException unchanged, wraps any other error
' with its own error number, and on success ends by calling the base class method.
Imports System.Windows.Forms

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools


Friend Class AU2x599005
    Inherits AssignedUnitModel

#Region "Enums"

    ''' <summary>
    ''' Error numbers per phase: PreInit is 2214886 and each later member adds one, so Init is
    ''' 2214887, InitComplete 2214888, PreTest 2214889, Test 2214890 and TestComplete 2214891.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x599005_PreInit_Error = 2214886
        AU2x599005_Init_Error
        AU2x599005_InitComplete_Error
        AU2x599005_PreTest_Error
        AU2x599005_Test_Error
        AU2x599005_TestComplete_Error
    End Enum

#End Region

#Region "Properties"
    ''' <summary>
    ''' type d'AU
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Guid de l'AU
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' The parameterless constructor gives the default Guid, so every call returns the same
            ' value, not a fresh one.
            Dim myGuid As New System.Guid

            Return myGuid
        End Get
    End Property


    ''' <summary>
    ''' Acces aux chemins
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Reads and writes pioPaths; PreInit, Init, InitComplete and TestComplete all take
            ' their folders and URLs from this object.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes"

    ''' <summary>
    ''' Traitement pour le pré-initialisation de l'AU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Test de la validité des ressources de l'AU
        Dim resultState As AssignedUnit.ReadyState
        Dim ausPath As String
        Dim commonTools As New Tools.Common
        Dim jalralorExcept As WindowsApplicationException

        ' Debut traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' A non-Ok state from initAU is returned straight to the caller; that path skips the
        ' closing trace and MyBase.PreInit, though Finally still runs.
        Try
            resultState = My.Component.PreInit.initAU(Me.Resources)
            If (resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return resultState
            End If

            ' Vérifie la mise à jour de l'AUS signalétique

            ausPath = commonTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName_MES")})

            ' ausPath joins BaseAnimatedAusUri with the Var_MES_Reference and
            ' HtmlContainer_FileName_MES resource strings; Init builds the same URL but reads the
            ' file name with GetBaseStringValue.
            resultState = My.Component.PreInit.IsHtmlFileExist(ausPath, Me.Resources)
            If (resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return resultState
            End If

            ' Reached only when both checks returned Ok, so the container is never opened for a
            ' unit whose resources or page failed.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException
            ' Erreur Jalralor
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack and the error number set where the exception
            ' was first raised.
            Throw
        Catch ex As Exception
            ' Erreur normale

            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                       ex)
            ' Any other exception becomes a WindowsApplicationException numbered 2214886, with the
            ' original error kept as inner exception.
            exError.ErrorNumber = enuExceptionNumber.AU2x599005_PreInit_Error
            Trace.TraceError("Error : " & exError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exError
        Finally

            ' Finally runs on every exit, including the early returns and both rethrows.
            commonTools = Nothing

        End Try

        ' Fin traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")


        ' Appel méthode de la classe mère
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim AnimFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim fileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim commonTools As New Tools.Common

        ' Debut traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            AnimFolder = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            ' Source files are read from the Anims subfolder of SourceFilePath.
            AnimFolder.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")

            ' The destination is the folder that Paths gives for these resources, plus a subfolder
            ' named by Var_MES_Reference; TestComplete deletes that same base folder later.
            AnimFolder.DestinationFolder = IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))
            ' Informations du Player HTML
            fileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' The list holds a single entry, so FileCopy moves only the file named by
            ' File_SourceName_1, renamed to File_DestinationName_1.
            AnimFolder.FileInfosList.Add(fileInfo)

            ' Copie du fichier Player.swf.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(AnimFolder, False)

            ' This runs after the copy and reads the same source file from the Anims folder,
            ' extracting it into the destination folder; the container's content path is set only
            ' once both steps have succeeded.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(IO.Path.Combine(AnimFolder.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), AnimFolder.DestinationFolder, True)

            'define container source location whithout specified file name
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(commonTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch ex As WindowsApplicationException
            ' Erreur Jalralor
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Erreur normale

            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                       ex)
            exError.ErrorNumber = enuExceptionNumber.AU2x599005_Init_Error
            Trace.TraceError("Error : " & exError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exError
        Finally

            ' Clearing the locals in Finally also covers the case where an exception left them
            ' unassigned.
            AnimFolder = Nothing
            fileInfo = Nothing
            commonTools = Nothing

        End Try

        ' Fin traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Appel méthode de la classe mère
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Traitement de fin d'initialisation de l'AU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim resultState As AssignedUnit.ReadyState

        ' Debut traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Reset to False each time, before FinalTasks runs.
            My.Component.InitComplete.testSave = False

            ' Unlike PreInit, a non-Ok result here closes the trace before it is returned early;
            ' MyBase.InitComplete is not called on that path.
            resultState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If (resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return resultState
            End If


        Catch ex As WindowsApplicationException
            ' Erreur Jalralor
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Erreur normale

            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                       ex)
            exError.ErrorNumber = enuExceptionNumber.AU2x599005_InitComplete_Error
            Trace.TraceError("Error : " & exError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exError
        End Try


        ' Fin traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Appel méthode de la classe mère
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Traitement pour le pré-test de l'AU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Debut traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The Try block is empty, so the catch handlers cannot fire and PreTest only traces and
        ' then returns MyBase.PreTest().
        Try

        Catch ex As WindowsApplicationException
            ' Erreur Jalralor
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Erreur normale

            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                       ex)
            ' Number 2214889, for consistency with the other phases.
            exError.ErrorNumber = enuExceptionNumber.AU2x599005_PreTest_Error
            Trace.TraceError("Error : " & exError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exError
        End Try


        ' Fin traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Appel méthode de la classe mère
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test de l'Assigned Unit appelé à la soumission de la page
    ''' </summary>  
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim itemsNotChecked As String
        Dim isView As Boolean

        ' Debut traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Result is ByRef, so the caller gets this new object even if a later step throws
            ' before Score or Message is set.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            ' The Flash "Bravo" variable decides the score: True gives 100, False gives 0. A value
            ' that CBool cannot convert throws, and the generic catch wraps it as error 2214890.
            ' The NoCheck value read next is converted to Boolean by the implicit assignment.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            'get state of the NoCheck variable 
            isView = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck")

            ' A score of 100 happens only when Bravo was True, so this branch means the answer is
            ' correct.
            If result.Score = 100 Then
                'correct answer
                itemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                ' In this branch itemsNotChecked actually holds the ItemsChecked list. It is
                ' HTML-encoded before CreateMESItems merges it into the Html_WellDone_MES
                ' template.
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
            Else
                'wrong answer
                itemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString

                ' For a wrong answer the template depends on NoCheck: True picks
                ' Html_Response_A_MES, False picks Html_Response_B_MES, and both get the encoded
                ' ItemsNotChecked list.
                If isView Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
                End If

            End If

        Catch ex As WindowsApplicationException
            ' Erreur Jalralor
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Erreur normale
            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _
                                                                ex)
            exError.ErrorNumber = enuExceptionNumber.AU2x599005_Test_Error
            Trace.TraceError("Error : " & exError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exError
        End Try

        ' Fin traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Whether the answer was right or wrong, a run without exceptions returns Ok; the outcome
        ' travels only through result. MyBase.Test is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Traitement pour le test complete de l'AU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim commonTools As Tools.Common
        ' msg is filled in and used only when the delete fails.
        Dim msg As New MessageBoxContent

        commonTools = New Tools.Common
        ' Debut traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try


            ' Deletes the same Paths-for-resources folder that Init copied into. On failure the
            ' container stays open and the base method is skipped.
            If Not commonTools.DeleteComplete(Me.Paths(Me.Resources)) Then
                With msg
                    .Message = Me.Resources.GetStringValue("General_Message_AO")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                ' Fin traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")

                ' Hands a warning dialog (OK button, exclamation icon) to the host; the host waits
                ' for the user instead of going on to the next step.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
            Else
                ' The container is closed only after a successful delete, and only then does
                ' execution reach MyBase.TestComplete.
                My.Component.ApplicationManager.CloseHtmlContainer()
            End If


        Catch ex As WindowsApplicationException
            ' Erreur Jalralor
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Erreur normale

            Dim exError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                       ex)
            ' Number 2214891, the last one in enuExceptionNumber.
            exError.ErrorNumber = enuExceptionNumber.AU2x599005_TestComplete_Error
            Trace.TraceError("Error : " & exError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exError
        End Try

        ' Fin traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Appel méthode de la classe mère
        Return MyBase.TestComplete()
    End Function

#End Region
End Class
