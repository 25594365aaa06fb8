' Runs one Word exercise through the base class lifecycle of PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. The preparation steps check that Word is installed, empty the templates
' folder, copy the source document into the working folder, open it maximized, and save it.
' PreTest then returns the first non-Ok state from a chain of readiness checks on the open
' document. Test scores the footers, headers and page setup at 0 or 100, and TestComplete restores
' settings, closes files and empties the folders. The field pioUserParameters carries saved Word
' settings from PreInit through Init to TestComplete, so these calls depend on running in that
' order. Every phase brackets its work with DebutTrace/FinTrace, rethrows
' WindowsApplicationException unchanged, and wraps any other exception with its own
' enuExceptionNumber code.
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports System.Runtime.InteropServices.Marshal
Imports System.Math


''' <summary>
''' One exercise unit whose document checks all index Sections(1) and Sections(2). They therefore
''' depend on PreTest's CountSectionOk having confirmed exactly two sections.
''' </summary>
Friend Class AU3x5804
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Converts the pioPaths value with CType on each read. Paths(Resources) gives the folder the
    ''' working copy is written to, opened from and cleaned up in, and
    ''' Paths.FullTemplatePath(Resources) gives the templates folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Members with no explicit value take the previous value plus one. So Init_Error is 2203977,
    ''' InitComplete_Error 2203978, PreTest_Error 2203979, Test_Error 2203980 and TestComplete_Error
    ''' 2203981.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x5804_PreInit_Error = 2203976
        AU3x5804_Init_Error
        AU3x5804_InitComplete_Error
        AU3x5804_PreTest_Error
        AU3x5804_Test_Error
        AU3x5804_TestComplete_Error
        ''' <summary>
        ''' RecupHeader_Error follows RecupFooter_Error by one, so it is 2204272.
        ''' </summary>
        AU3x5804_RecupFooter_Error = 2204271
        AU3x5804_RecupHeader_Error
        AU3x5804_ContentHeaderOK_Error = 2204275
        AU3x5804_TextChangeHeaderOK_Error = 2204237
        AU3x5804_TextAlignOK_Error = 2204238
    End Enum

#Region "Methodes"


#Region "Interface"

    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication, then handed to SaveParamDocument in Init and to
    ''' RestoreParamDocument and RestoreParamApplication in TestComplete. It stays Nothing if
    ''' PreInit returned early or threw before that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#Enable Warning BC42105 ' Function ne renvoie pas toutes les valeurs
#Enable Warning BC42105 ' Function ne renvoie pas toutes les valeurs


    ''' <summary>
    ''' Each step runs only if the previous one succeeded. A failed installation check returns
    ''' before any folder is touched, and the base PreInit result is returned only after all steps
    ''' pass.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            '--------------------------------------------------- 
            ' Vérification de l'existence de l'application
            '--------------------------------------------------- 
            Dim ioReadyState As AssignedUnit.ReadyState
            ' A non-Ok state is passed straight back to the caller so it can report the missing
            ' application. The templates folder and Word settings are left untouched in that case.
            ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' FinTrace is called before every return and rethrow so each DebutTrace entry is
                ' closed exactly once, whichever path leaves the method.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            '--------------------------------------------------- 
            ' Supprimer tous les répertoires du contenu du dossier Templates ' Elimine la problématique des espaces dans les noms de dossier
            '--------------------------------------------------- 
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            '--------------------------------------------------- 
            ' Modif V1.00.02
            ' Effectuer les actions suivantes, communes à plusieurs points techniques
            '--------------------------------------------------- 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' V1.00.03--------------------------------------------------- 
            ' Sauvegarder les paramètres de Word
            '--------------------------------------------------- 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A bare Throw keeps the original ErrorNumber and stack of an exception already raised
            ' by the shared component code. Only foreign exceptions reach the wrapping branch
            ' below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Foreign exceptions are wrapped with this class name in the message and the
            ' PreInit_Error code, logged through Trace.TraceError, and then thrown.
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw bex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above completed without returning early.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies one file described by the resource keys File_SourceName_1 and File_DestinationName_1
    ''' from SourceFilePath into the working folder. It then opens that copy in the shared Word
    ''' instance, maximizes its window, and records the document settings.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Objet de type FileInfos pour la copie du fichier de base
        Dim ioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing

        ' Objet de type FolderInfos pour la copie du fichier de base
        Dim ioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        Try

            ' Instanciation de l'objet qui concerne la copie du fichier

            ioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            ' Alimentation de l'objet de type FolderInfos
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ' This is the same folder PreTest searches and TestComplete empties, so the three
            ' phases agree on where the working copy lives.
            ioFolderInfos.DestinationFolder = Paths(Resources)

            ' The FolderInfos carries a single FileInfos, so FileCopy handles only this one
            ' source-to-destination pair.
            ioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileInfos)

            ' Copie du fichier de base
            FileSystem.FileCopy(ioFolderInfos)

            Dim oDocuments As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents
            ' The full path is combined from the destination folder and File_DestinationName_1.
            ' PreTest builds the same combination, so it looks up the document opened here.
            oDocument = oDocuments.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()
            ' Maximizing goes through Application.ActiveWindow, which relies on the Activate call
            ' just above having made this document's window the active one.
            If oDocument IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            '---------------------------------------------------
            ' Modif V1.00.03
            ' Sauvegarder les paramètres du document
            '---------------------------------------------------
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' FinalTasks runs after the document settings are saved, so those settings are
            ' recorded as they stood right after opening.
            My.Component.Init.FinalTasks(resources, Paths)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw bex
        Finally
            ' Clearing the locals only drops these references. The document is not closed and
            ' stays open in Word for InitComplete and the later phases.
            ioFolderInfos = Nothing
            ioFileInfos = Nothing
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves whatever document Word reports as active. With zero open documents the save is
    ''' skipped, and the base result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Sauvegarde le document actif
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw bex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check runs only while the previous one returned Ok, and the first non-Ok state is
    ''' returned unchanged. The order is common tasks, Word activation, document lookup, activation
    ''' of the document, bookmark, section count, header content, header text, then alignment.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim ioReadyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        Try
            ioReadyState = My.Component.PreTest.CommonTasks(Resources) 'Si application installée, fermée, dossier créé, fichier existant, document interdit/verrouillé, document déjà ouvert... Renvoie status alerte
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Word is brought forward before the document lookup; the document found there is the
            ' variable oDoc, which every later check receives.
            My.Component.ApplicationManager.Activate()

            ' ------------------------------------------------------------------------------------------------------------------------
            ' Récupération du  document
            ioReadyState = My.Component.PreTest.GetDocument(resources, oDoc, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Si le document n'est pas le document actif, le rendre actif
            ioReadyState = My.Component.PreTest.IsDocumentActive(resources, oDoc)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If


            ' Renvoie un readystate suivant exist ou non.
            Dim sSignet() As String = New String(0) {}
            ' The bookmark list holds one name, so only the bookmark e01 is required to exist.
            sSignet(0) = "e01"
            ioReadyState = My.Component.PreTest.IsBookmarkOK(resources, oDoc, sSignet)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Requiring exactly two sections protects RecupHeader, RecupFooter,
            ' TextChangeHeaderOK, TextAlignOK and Test, which all index Sections(1) and
            ' Sections(2) directly.
            ioReadyState = My.Component.PreTest.CountSectionOk(resources, oDoc, 2) ' Assure qu'il y a deux sections dans le document
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Header checks run after the section check because they read headers of both
            ' sections.
            ioReadyState = ContentHeaderOK(resources, oDoc)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If


            ioReadyState = TextChangeHeaderOK(resources, oDoc)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ' Alignment is checked last; it reads only the first paragraph of each range, and
            ' TextChangeHeaderOK has just required the section 1 primary header to hold exactly
            ' one paragraph.
            ioReadyState = TextAlignOK(resources, oDoc)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw bex
        Finally
            ' Only the local reference is cleared; the document remains open for Test, which reads
            ' ActiveDocument rather than this variable.
            oDoc = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The result is always replaced with a new object and the returned state is Ok on every scored
    ''' path. The verdict lives only in result.Score (0 or 100) and result.Message, and the first
    ''' failing check decides which message is set.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim bEtat As Boolean
        Dim rFooter As Microsoft.Office.Interop.Word.HeaderFooter
        Dim rFooter2 As Microsoft.Office.Interop.Word.HeaderFooter
        Dim EtatTextFooterString As String = ""
        Dim EtatTextFooter As Microsoft.Office.Interop.Word.Range = Nothing
        Dim FooterChange As Boolean = False

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result


        ' ------------------------------------------------------------------------------------------------------------------------
        ' Récupération du  document
        oDoc = My.Component.ApplicationManager.Application.ActiveDocument
        ' These calls sit before the Try. An exception from RecupFooter arrives already wrapped by
        ' that method, while one from the two Sections lookups leaves without the Test_Error
        ' wrapping.
        Dim listfooter As List(Of Microsoft.Office.Interop.Word.HeaderFooter) = RecupFooter(oDoc)

        ' The section 1 primary footer is meant to carry the text and field. The section 2
        ' even-page footer is meant to stay empty.
        rFooter = oDoc.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
        rFooter2 = oDoc.Sections(2).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)

        Try
            For Each FieldFooter As Microsoft.Office.Interop.Word.HeaderFooter In listfooter
                ' Or evaluates all three counts for each footer. More than one field, any content
                ' control or any shape in any listed footer scores 0. With odd and even pages off,
                ' only the two primary footers are in the list.
                If FieldFooter.Range.Fields.Count > 1 Or FieldFooter.Range.ContentControls.Count > 0 Or FieldFooter.Shapes.Count > 0 Then
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Récupère l'état des codes de champs dans le pied de page
            If rFooter.Range.Fields.Count = 1 Then
                ' The user's ShowFieldCodes setting is saved so it can be put back at once. With
                ' field codes shown, Range.Text includes the field code between its delimiters
                ' instead of the field result.
                bEtat = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes

                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True
                EtatTextFooterString = rFooter.Range.Text
                EtatTextFooter = rFooter.Range.Fields(1).Code

                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = bEtat

                ' Both sides are lowercased, so case is ignored. With Var_TextFooter "T" and a
                ' field code " C ", the footer text must equal "t " & Chr(19) & " c " & Chr(21) &
                ' vbCr. Any extra character, including a missing space after the text, sets
                ' FooterChange.
                If EtatTextFooterString.ToLower <> (resources.GetStringValue("Var_TextFooter").ToLower & " " & Chr(19) & EtatTextFooter.Text.ToLower & Chr(21) & vbCr) Then
                    FooterChange = True
                End If
            End If

            ' Stripping every vbCr makes a footer holding only paragraph marks count as blank. The
            ' conditions fail the section 1 primary footer if it is blank, not one paragraph,
            ' without a field, or altered. They fail the section 2 even-page footer if it has
            ' text, more than one paragraph, or any field.
            If rFooter.Range.Text.Replace(vbCr, "") = "" _
        Or rFooter.Range.Paragraphs.Count <> 1 _
        Or rFooter.Range.Fields.Count = 0 _
        Or FooterChange = True _
        Or rFooter2.Range.Text.Replace(vbCr, "") <> "" _
        Or rFooter2.Range.Paragraphs.Count <> 1 _
        Or rFooter2.Range.Fields.Count > 0 Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' il n' y a pas de tête de pages différentes
            If oDoc.PageSetup.DifferentFirstPageHeaderFooter <> 0 Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Il y a des pages paires et impaires
            If oDoc.PageSetup.OddAndEvenPagesHeaderFooter = False Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Les en-têt que pied de pages sont différents
            If oDoc.Sections(2).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages).LinkToPrevious = True Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Si tout est Ok, validation des actions.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw bex
        Finally
            oDoc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Order matters here. Document settings are restored while the working file is still open.
    ''' The files are closed next, then Word settings are restored, and last the Jalralor
    ''' folders are emptied.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ioReadyState As AssignedUnit.ReadyState
            ' The CommonTasks state decides whether the restore-and-close sequence below runs at
            ' all.
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A Nothing state still empties the Jalralor folders before returning; any
                ' other non-Ok state returns with no cleanup. If the cleanup itself fails, its
                ' state is returned instead.
                If ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Supprimer le fichier de travail de l'utilisateur et le modèle dans le dossier Jalralor
                    Dim ioCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            '---------------------------------------------------
            ' Modif V1.00.03
            '---------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Fermer uniquement le fichier de travail de l'utilisateur
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer les autres fichiers de l'utilisateur
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(resources)

            ' A non-Ok state from closing the other files returns before Word settings are
            ' restored and before the folders are emptied.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            '---------------------------------------------------
            ' Modif V1.00.03
            ' Rétablie les paramètres
            '---------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            ' Supprimer le fichier de travail de l'utilisateur et le modèle dans le dossier Jalralor
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            ' A cleanup failure is returned in place of the base result. On success the method
            ' falls through to MyBase.TestComplete.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
            '--------------------------------------------------------------


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw bex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function


#End Region

#Region "Fonctions Propres"

    ''' <summary>
    ''' Builds the list as section 1 primary, section 2 primary, and then, only when odd and even
    ''' pages are on, section 1 even and section 2 even. The result therefore holds 2 or 4 headers,
    ''' and an exception is raised if the document has fewer than two sections.
    ''' </summary>
    Private Function RecupHeader(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As List(Of Microsoft.Office.Interop.Word.HeaderFooter)
        Dim rHeader As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim rHeader2 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim rHeader3 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim rHeader4 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim listOfheader As New List(Of Microsoft.Office.Interop.Word.HeaderFooter)

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "RecupHeader")

        Try

            rHeader = oDocument.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            rHeader3 = oDocument.Sections(2).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            listOfheader.Add(rHeader)
            listOfheader.Add(rHeader3)

            ' Even-page headers are included only while odd and even pages are on, so a document
            ' with the setting off has them ignored here.
            If oDocument.PageSetup.OddAndEvenPagesHeaderFooter Then
                rHeader2 = oDocument.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                rHeader4 = oDocument.Sections(2).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                listOfheader.Add(rHeader2)
                listOfheader.Add(rHeader4)
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupHeader")

            Return listOfheader
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupHeader")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupFooter du point : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_RecupHeader_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupHeader")
            Throw bex
        End Try
    End Function

    ''' <summary>
    ''' Mirrors RecupHeader for footers, with the same 2-or-4 order and the same switch on odd and
    ''' even pages. Test walks this list to reject extra fields, content controls and shapes.
    ''' </summary>
    Private Function RecupFooter(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As List(Of Microsoft.Office.Interop.Word.HeaderFooter)
        Dim rFooter As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim rFooter2 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim rFooter3 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim rFooter4 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim listOfFooter As New List(Of Microsoft.Office.Interop.Word.HeaderFooter)

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "RecupFooter")

        Try

            rFooter = oDocument.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            rFooter3 = oDocument.Sections(2).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            listOfFooter.Add(rFooter)
            listOfFooter.Add(rFooter3)

            If oDocument.PageSetup.OddAndEvenPagesHeaderFooter Then
                rFooter2 = oDocument.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                rFooter4 = oDocument.Sections(2).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                listOfFooter.Add(rFooter2)
                listOfFooter.Add(rFooter4)
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupFooter")

            Return listOfFooter
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupFooter")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupFooter du point : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_RecupFooter_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupFooter")
            Throw bex
        End Try
    End Function

    ''' <summary>
    ''' Stricter than the footer rule in Test. A single field, content control or shape in any
    ''' listed header stops the loop at that header and returns ShowDialogAndStartAgain with the
    ''' General_Message_D warning.
    ''' </summary>
    Private Function ContentHeaderOK(ByVal oResources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' The message box content is filled only on the failing path. The Ok path returns a state
        ' without it.
        Dim ioMessageBoxContent As New V1.Forms.MessageBoxContent
        Dim listOfHeaders As List(Of Microsoft.Office.Interop.Word.HeaderFooter) = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ContentHeaderOK")
        Try
            listOfHeaders = RecupHeader(oDocument)

            For Each Header As Microsoft.Office.Interop.Word.HeaderFooter In listOfHeaders

                If Header.Range.Fields.Count >= 1 Or Header.Range.ContentControls.Count >= 1 Or Header.Shapes.Count >= 1 Then
                    With ioMessageBoxContent
                        .Message = oResources.GetStringValue("General_Message_D")

                        .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, ioMessageBoxContent)
                End If

            Next

            Trace.TraceInformation("Retour : Ok")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentHeaderOK du point : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_ContentHeaderOK_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")
            Throw bex
        End Try
    End Function


    ''' <summary>
    ''' Reads the section 1 primary header and the section 2 even-page header directly, whatever the
    ''' odd and even setting is. Any mismatch returns the same warning state as ContentHeaderOK.
    ''' </summary>
    Private Function TextChangeHeaderOK(ByVal oResources As V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioMessageBoxContent As New V1.Forms.MessageBoxContent
        Dim rHeader As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim rHeader2 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TextChangeHeaderOK")
        Try

            rHeader = oDocument.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            rHeader2 = oDocument.Sections(2).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
            ' After all vbCr are removed, the section 1 primary header must equal Var_TextHeader
            ' exactly, with case counted unlike the footer check. For example "Title" & vbCr
            ' becomes "Title". Two paragraphs "Ti" and "tle" would also strip to "Title", which is
            ' why the paragraph count must be 1 as well.
            If rHeader.Range.Text.Replace(vbCr, "") = "" Or rHeader.Range.Text.Replace(vbCr, "") <> Resources.GetStringValue("Var_TextHeader") Or rHeader.Range.Paragraphs.Count <> 1 Or rHeader2.Range.Text.Replace(vbCr, "") <> "" Or rHeader2.Range.Paragraphs.Count <> 1 Then
                With ioMessageBoxContent
                    .Message = oResources.GetStringValue("General_Message_D")

                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, ioMessageBoxContent)

            End If

            Trace.TraceInformation("Retour : Ok")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentHeaderOK du point : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_TextChangeHeaderOK_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK")
            Throw bex
        End Try
    End Function

    ''' <summary>
    ''' Compares only the first paragraph of the section 1 primary header and footer. The header
    ''' must be right-aligned and the footer left-aligned, and any other alignment returns the
    ''' warning state.
    ''' </summary>
    Private Function TextAlignOK(ByVal oResources As V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioMessageBoxContent As New V1.Forms.MessageBoxContent
        Dim rHeader As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim rFooter As Microsoft.Office.Interop.Word.HeaderFooter = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TextAlignOK")
        Try

            rHeader = oDocument.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            rFooter = oDocument.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            If rHeader.Range.Paragraphs(1).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight Or rFooter.Range.Paragraphs(1).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphLeft Then

                With ioMessageBoxContent
                    .Message = oResources.GetStringValue("General_Message_D")

                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, ioMessageBoxContent)
            End If
            Trace.TraceInformation("Retour : Ok")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentHeaderOK du point : " + Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU3x5804_TextAlignOK_Error
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK")
            Throw bex
        End Try
    End Function
#End Region

#End Region

    Private Enum TypeObjet
        Aucun
        ContentControl
        Field
        Shape
    End Enum

End Class
