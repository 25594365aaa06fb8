' A test form that starts a plugin component through the interop Manager and reads its results
' back. On load it lists package folders, and choosing one lists that package's component folders;
' both are subfolders holding a config.xml. Start builds a serialized SharedArgs, either in code
' from the first tab or as text pasted into the second tab, then replaces MyApp.Interop with a new
' Manager and starts the chosen component. Button1 asks the same MyApp.Interop for results and
' shows one line per unit, so it only reports on the Manager that Start created last.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.Sources
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Common.Runtime.Serialization
Imports Jalralor.Editions.Common.Exceptions

Namespace Forms
Public Class Main

    ''' <summary>
    ''' Values start at 1, so MES is 2 and Animation_Complementaire is 3. The model picks both the
    ''' class-name infix in SetAuRange and the form states in SetAuSharedArgsStates.
    ''' </summary>
    Private Enum AUStateModel
        Interactif_Scorable = 1
        MES
        Animation_Complementaire
    End Enum

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GetPackageFolderList()

    End Sub

    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStart.Click
        Dim sArgs As String = ""

        Try
            ' Any tab other than the first two leaves sArgs empty, and the component is started
            ' with empty arguments.
            Select Case TabControl1.SelectedIndex
                Case 0
                    ' Errors from range parsing or from reading config.xml are shown below,
                    ' before any component is started.
                    sArgs = InitManualMode()

                Case 1
                    ' Trim runs before the CR and LF removal, so text pasted over several lines
                    ' becomes one string.
                    sArgs = txtSerializedArgs.Text.Trim().Replace(ChrW(13), "").Replace(ChrW(10), "")
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return
        End Try

        Try
            'Init interop
            If Not MyApp.Interop Is Nothing Then
                MyApp.Interop.Dispose()
            End If

            MyApp.Interop = New Manager

            ' The Manager is used in this order: package XML, then diagnostics, then Start.
            MyApp.Interop.ReadPackageXml("", "/Root/Properties/Name")

            MyApp.Interop.InitDiagnostics(5)
            ' The component path is the package folder name joined to the component folder name,
            ' both taken from the combo boxes.
            MyApp.Interop.Start(IO.Path.Combine(cboPackageFolder.SelectedItem.ToString(), cboComponentFolder.SelectedItem.ToString()), sArgs)

        Catch ex As WindowsApplicationException
            ' Both library exception types show the Manager's SerializedException rather than ex
            ' itself.
            MyApp.ExceptionExplorer.ShowException(MyApp.Interop.SerializedException)

        Catch ex As BaseException
            MyApp.ExceptionExplorer.ShowException(MyApp.Interop.SerializedException)

        Catch ex As Exception
            ' Any other failure, such as a missing folder or a constructor error, only shows its
            ' message.
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Form states are set first and the unit list second, and then the whole object is serialized.
    ''' sArgs is passed to receive the serialized form and is returned as it comes back.
    ''' </summary>
    Private Function InitManualMode() As String
        Dim sArgs As String = ""
        Dim jalralorSharedArgs As New V1.Component.SharedArgs

        'On définit les SharedArgs (states, etc...)
        SetCptSharedArgsStates(jalralorSharedArgs)

        'Add AU ranges
        SetAuList(jalralorSharedArgs)

        BinaryFormatter.Serialize(Of V1.Component.SharedArgs)(jalralorSharedArgs, sArgs)

        Return sArgs
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Récupération des SharedArgs sérialisés 
        'et dans ByRef jalralorSharedArgs vous trouvez la mise à jour du client
        Dim jalralorSharedArgs As New V1.Component.SharedArgs
        Dim sResults As String

        ' With no component running (none started, its start failed or it has quit) the results
        ' are empty, and the box lists no unit.
        sResults = If(MyApp.Interop Is Nothing, "", MyApp.Interop.GetResults)

        ' Deserialize fills the fresh object passed in. With empty results that object is left
        ' untouched.
        If sResults <> "" Then BinaryFormatter.Deserialize(Of V1.Component.SharedArgs)(jalralorSharedArgs, sResults)

        Dim sText As String = ""
        For Each jalralorAu As V1.AssignedUnit.SharedArgs In jalralorSharedArgs.AuList
            ' Each unit gives a line such as "name : score message", ending with a newline.
            sText &= String.Format("{0} : {1} {2}", jalralorAu.ClasseName, jalralorAu.Result.Score, jalralorAu.Result.Message) & vbNewLine
        Next
        MsgBox(sText, MsgBoxStyle.Information, "Résultats")
    End Sub

    ''' <summary>
    ''' Each box holds ';'-separated items, and each item is either a single number or a
    ''' "first-last" range. Split of an empty box yields one empty element, which the sList(0) check
    ''' skips. An empty item inside a non-empty list, as from a trailing ';', reaches CInt and
    ''' throws. That exception is reported by cmdStart_Click.
    ''' </summary>
    Private Sub SetAuList(ByRef sharedArgs As V1.Component.SharedArgs)
        Dim sList() As String
        Dim sItem As String

        sList = Strings.Split(txtAuList.Text, ";")
        If sList(0) <> "" Then
            For Each sItem In sList
                SetAuRange(sItem, sharedArgs, AUStateModel.Interactif_Scorable)
            Next
        End If

        sList = Strings.Split(txtAuListMES.Text, ";")
        If sList(0) <> "" Then
            For Each sItem In sList
                SetAuRange(sItem, sharedArgs, AUStateModel.MES)
            Next
        End If

        sList = Strings.Split(txtAuListComp.Text, ";")
        If sList(0) <> "" Then
            For Each sItem In sList
                SetAuRange(sItem, sharedArgs, AUStateModel.Animation_Complementaire)
            Next
        End If

    End Sub

    Private Sub SetAuRange(ByVal sAuRange As String, ByRef sharedArgs As V1.Component.SharedArgs, ByVal enuStateModel As AUStateModel)
        Dim sBounds() As String
        Dim nFirstAu As Integer, nLastAu As Integer, nNbAu As Integer
        Dim nIndex As Integer
        Dim jalralorAuSharedArgs As V1.AssignedUnit.SharedArgs
        Dim sAuClassPrefix As String
        Dim sInteractifId As String = ""

        ' The first and last pieces are used as bounds. "5" gives 5 to 5 (one unit), and "3-5"
        ' gives nNbAu = 2, so the loop makes units 3, 4 and 5. When first is greater than last,
        ' nNbAu is negative and no unit is added.
        sBounds = Strings.Split(sAuRange, "-")
        nFirstAu = CInt(sBounds(sBounds.GetLowerBound(0)).Trim)
        nLastAu = CInt(sBounds(sBounds.GetUpperBound(0)).Trim)

        nNbAu = nLastAu - nFirstAu

        ' config.xml is read again for every range item.
        sAuClassPrefix = GetAuClassPrefix()

        For nIndex = 0 To nNbAu
            jalralorAuSharedArgs = New V1.AssignedUnit.SharedArgs

            ' The infix depends only on the model: none for Interactif_Scorable, "99" for MES and
            ' "88" otherwise.
            sInteractifId = IIf(enuStateModel = AUStateModel.Interactif_Scorable, "", IIf(enuStateModel = AUStateModel.MES, "99", "88")).ToString

            ' The number is padded to at least three digits. With prefix "X", MES item "7" gives
            ' "X99007", and 1234 keeps all four digits.
            jalralorAuSharedArgs.ClasseName = sAuClassPrefix & sInteractifId & (nFirstAu + nIndex).ToString("000")
            jalralorAuSharedArgs.Result.State = AssignedUnit.Result.EnuState.Visited

            SetAuSharedArgsStates(enuStateModel, jalralorAuSharedArgs)

            sharedArgs.AuList.Add(jalralorAuSharedArgs)
        Next
    End Sub

    Private Sub SetAuSharedArgsStates(ByVal stateModel As AUStateModel, ByRef sharedArgs As V1.AssignedUnit.SharedArgs)
        With (sharedArgs)
            'Configuration selon modèles de situations
            Select Case stateModel
                Case AUStateModel.MES, AUStateModel.Animation_Complementaire

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.AllBookmarksPageDisplayed)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.CopyrightDisplayed)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.LegalNoticeDisplayed)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.BookmarksPageDisplayed)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.AllPointsDisplayed)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.cmdTest_Visible)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.cmdQuit_Visible)

                ' Only this model adds page navigation behaviour, page number and title, printing,
                ' valuation, the start-again button and both count displays.
                Case AUStateModel.Interactif_Scorable

                    .MainFormStates.AddComportementState(V1.Forms.Parameters.MainFormStates.EnuComportementState.PageNavigationDisplayed)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.AllPageDisplayed)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.AllBookmarksPageDisplayed)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.CurrentPageNumberDisplayed)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.CopyrightDisplayed)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.LegalNoticeDisplayed)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.CurrentPageTitleDisplayed)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.PrintEnabled)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.BookmarksPageDisplayed)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.AllPointsDisplayed)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.ValuationEnabled)

                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.cmdTest_Visible)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.cmdStartAgain_Visible)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.cmdQuit_Visible)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.AuCount_Visible)
                    .MainFormStates.AddItemState(V1.Forms.Parameters.MainFormStates.EnuItemsState.AuCorrectAnswerCount_Visible)

                ' An unlisted model adds no states.
                Case Else

            End Select
        End With
    End Sub

    ''' <summary>
    ''' These timer, path and web-service settings are fixed. Every manual start sends the same
    ''' values, whatever the selected package.
    ''' </summary>
    Private Sub SetCptSharedArgsStates(ByRef sharedArgs As V1.Component.SharedArgs)
        With sharedArgs

            .Timer.Mode = V1.Component.Timer.EnuTimerMode.Manual
            .Timer.GlobalTimeAllocated = 120

            .Paths.BaseVideoUri = "http://www.media-downloads.example/mediaplus66/download/414F/pdf"
            .Paths.BaseComponentUri = "http://www.media-downloads.example/mediaplus66/Download/614F/"
            .Paths.BaseAnimatedAusUri = "http://srv-content.example/mediaplus670/Download/Interactive/Office_2010_fr/Excel_2010_fr/AnimatedAus/"
            .Paths.UseCDRomForVideos = False

            .WebServices.URL = "http://srv-content.example/mediaplus670/ws/"
            .WebServices.Login = "default"
            .WebServices.Password = "<password>"

        End With
    End Sub

    ''' <summary>
    ''' The path is rooted in the application directory, then the selected package and component
    ''' folders. A missing or malformed file throws from Deserialize.
    ''' </summary>
    Private Function GetAuClassPrefix() As String
        Dim jalralorConfig As Component.XmlConfig.Root
        Dim sConfigFile As String = ""

        sConfigFile = IO.Path.Combine(My.Application.Info.DirectoryPath, cboPackageFolder.SelectedItem.ToString())
        sConfigFile = IO.Path.Combine(sConfigFile, cboComponentFolder.SelectedItem.ToString())
        sConfigFile = IO.Path.Combine(sConfigFile, "config.xml")

        jalralorConfig = XmlFormatter.Deserialize(Of Component.XmlConfig.Root)(sConfigFile)

        Return jalralorConfig.Debug.AuClassPrefix

    End Function

    Private Sub GetPackageFolderList()
        Dim sFolder As String

        cboPackageFolder.Items.Clear()
        cmdStart.Enabled = False

        ' Only direct subfolders of the application directory are scanned.
        For Each sFolder In IO.Directory.GetDirectories(My.Application.Info.DirectoryPath)

            If IO.File.Exists(IO.Path.Combine(sFolder, "config.xml")) Then
                ' Removing the directory path plus one separator character leaves the bare folder
                ' name, which is later rejoined with Path.Combine.
                cboPackageFolder.Items.Add(sFolder.Remove(0, My.Application.Info.DirectoryPath.Length + 1))
            End If

        Next

        If cboPackageFolder.Items.Count > 0 Then
            ' Selecting the first package raises SelectedIndexChanged, which fills the component
            ' list and may enable Start. With no package, Start stays disabled.
            cboPackageFolder.SelectedIndex = 0
        End If

    End Sub

    Private Sub GetComponentList()
        Dim sFolder As String
        Dim sBaseFolder As String

        cboComponentFolder.Items.Clear()
        ' Start is disabled while the list is rebuilt. It is enabled again only when the new
        ' package has at least one component.
        cmdStart.Enabled = False

        sBaseFolder = IO.Path.Combine(My.Application.Info.DirectoryPath, cboPackageFolder.SelectedItem.ToString())

        For Each sFolder In IO.Directory.GetDirectories(sBaseFolder)
            If IO.File.Exists(IO.Path.Combine(sFolder, "config.xml")) Then
                cboComponentFolder.Items.Add(sFolder.Remove(0, sBaseFolder.Length + 1))
            End If
        Next

        If cboComponentFolder.Items.Count > 0 Then
            ' The first component is preselected, so SelectedItem is set whenever Start is
            ' enabled.
            cboComponentFolder.SelectedIndex = 0
            cmdStart.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Every package change rebuilds the component list, so a component from another package can't
    ''' stay selected.
    ''' </summary>
    Private Sub cboPackageFolder_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPackageFolder.SelectedIndexChanged
        GetComponentList()
    End Sub

End Class
End Namespace
