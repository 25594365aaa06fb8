Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.InteropServices

Namespace My.Component

    ''' <summary>
    ''' Holds only Shared members and no fields, so no instance is ever needed and every piece of
    ''' data a check uses arrives through its parameters or through the
    ''' ApplicationManager.Application object.
    ''' </summary>
    Friend NotInheritable Class PreTest

#Region "Methodes"
        ''' <summary>
        ''' Vérifie l'état de l'application avant le pré-test d'une AU
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
            ' State reported by ApplicationManager.IsApplicationAlive; only the Ok value lets this
            ' check pass, and the Select below turns the other values into two different
            ' ReadyState outcomes.
            Dim eApplicationState As ApplicationManager.EnuApplicationSate
            ' Stays Nothing on the Ok path, because the Ok ReadyState returned after the Select is
            ' built without a message.
            Dim oMessageContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing

            TraceHelp.DebutTrace("PreTest", "CommonTasks")

            Try
                ' Three outcomes follow from this value: Ok falls out of the Select to the Ok
                ' return, IsBusy asks the user to act and then continue, and any other value,
                ' including any value added to the enum later, asks the caller to start again.
                eApplicationState = ApplicationManager.IsApplicationAlive()
                Select Case eApplicationState
                    ' Left empty on purpose so that control leaves the Select and reaches the
                    ' shared Ok trace and return after End Select.
                    Case ApplicationManager.EnuApplicationSate.Ok

                    ' A busy application is the one case here that yields
                    ' ShowDialogAndWaitForManualAction rather than a restart, so the caller keeps
                    ' its progress and simply shows the dialog.
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        'L'application est occupée
                        oMessageContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                        With oMessageContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Warning
                        End With
                        TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageContent)
                    ' Catches every state that is neither Ok nor IsBusy, so the method never
                    ' reaches the Ok return with an unknown state.
                    Case Else
                        'L'application n'est pas disponible
                        oMessageContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                        With oMessageContent
                            .Message = resources.GetStringValue("General_Message_AM")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Warning
                        End With
                        TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                End Select
                ' Reached only from the empty Ok case, since both other branches return inside the
                ' Select.
                TraceHelp.FinTrace("PreTest", "CommonTasks", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw
            Catch ex As Exception
                ' Any other exception becomes a WindowsApplicationException with the original as
                ' inner exception, gets a number identifying this check, is logged through
                ' Trace.TraceError, and only then is the trace closed and the new exception
                ' thrown.
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Retourne l'objet PowerPoint.Presentation en cours
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="oPresentation"></param>
        ''' <param name="sPresentationName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetPresentation(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByRef oPresentation As Presentation, ByVal sPresentationName As String) As ReadyState
            ' Created up front because the only failure path here fills it; the success path
            ' returns a ReadyState without it.
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace("PreTest", "GetPresentation")

            Try
                ' The PowerPoint Application object is taken from ApplicationManager; the check
                ' relies on its Presentations collection holding every open presentation.
                Dim oApplication As Microsoft.Office.Interop.PowerPoint.Application = ApplicationManager.Application
                ' The ByRef parameter itself is the loop variable, so the caller's reference is
                ' written directly: Exit For leaves it on the match, and otherwise it is reset to
                ' Nothing before moving on, so a full pass with no match ends with Nothing.
                For Each oPresentation In oApplication.Presentations
                    If oPresentation.FullName.ToLower() = sPresentationName.ToLower() Then Exit For
                    oPresentation = Nothing
                Next
                ' No open presentation had the expected full path, which the caller treats as a
                ' renamed or moved working file and answers with a restart.
                If oPresentation Is Nothing Then
                    'Le nom du Presentation a été modifié
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_C")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "GetPresentation", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    ' Releases only the local reference to the application; the presentation
                    ' reference returned to the caller stays set.
                    oApplication = Nothing
                    TraceHelp.FinTrace("PreTest", "GetPresentation", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "GetPresentation")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au Presentation de travail de l'AU en cours", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_GetPresentation_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "GetPresentation")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si le Presentation de travail est le document actif
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsPresentationActive(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace("PreTest", "IsPresentationActive")

            Try
                ' Compares the working presentation object with PowerPoint's ActivePresentation;
                ' anything other than equality, for example another open presentation having
                ' focus, fails the check.
                If Not oPresentation.Equals(ApplicationManager.Application.ActivePresentation) Then
                    'Le Presentation n'est pas actif
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_A")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    ' Not being the active presentation yields ShowDialogAndWaitForManualAction,
                    ' so the user can switch windows and continue without a restart.
                    TraceHelp.FinTrace("PreTest", "IsPresentationActive", "ShowDialogAndWaitForManualAction")
                    Dim res = New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageContent)
                    Return res
                Else
                    TraceHelp.FinTrace("PreTest", "IsPresentationActive", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsPresentationActive")
                Throw
            Catch ex As Exception
                ' Unlike the sibling handlers, the error is logged before its number is set; the
                ' thrown exception still carries the IsPresentationActive number.
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'état actif du Presentation de travail", ex)
                Trace.TraceError("Error : " & ex2.ToString)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_IsPresentationActive_Error
                TraceHelp.FinTrace("PreTest", "IsPresentationActive")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si le thème de la présentation est le thème Urbain
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="oTheme"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function isUrbainTheme(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As ReadyState
            ' The theme decision is delegated to Tools.OfficeTheme.isUrbainTheme; this method only
            ' maps its Boolean to a ReadyState and message F.
            Dim oTools As New Tools.OfficeTheme
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace("PreTest", "isUrbainTheme")

            Try
                ' Any theme for which the helper answers False fails, and the failure asks for a
                ' restart rather than a manual action.
                If Not oTools.isUrbainTheme(oTheme) Then
                    'Le document n'utilise pas le thème Urbain
                    oMessageContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_F")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "isUrbainTheme", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "isUrbainTheme", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isUrbainTheme")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant le test du thème Urbain de la présentation active", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_isUrbainTheme_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "isUrbainTheme")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si le Presentation de travail contient un nombre de diapositive identique à l'initiale
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iStartSlidesCount">Nombre de diapositive de la présentation originale</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function SlidesOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iStartSlidesCount As Integer) As ReadyState
            ' Tools.Tag performs the slide inspection and returns a Tag.SlideState with TooSlide,
            ' LessSlide and UnorderedSlide flags.
            Dim oTag As New Tools.Tag
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace("PreTest", "SlidesOk")

            ' Called before the Try, so an exception thrown while inspecting the slides is neither
            ' wrapped with the SlidesOk number nor followed by a FinTrace call.
            Dim parPresence As Tag.SlideState = oTag.CheckPresentationSlides(oPresentation, iStartSlidesCount)
            Try
                ' Or evaluates both flags; a count problem in either direction is tested before
                ' order, so a presentation that both lacks a slide and is out of order gets
                ' message B, never message E.
                If parPresence.TooSlide Or parPresence.LessSlide Then
                    'Il y a des diapositives de travail.
                    'OU
                    'Il manque une diapositive sur le Presentation
                    'OU
                    'Le tag du Presentation n'est pas correct
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_B")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "SlidesOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                ElseIf parPresence.UnorderedSlide Then
                    'L'ordre des diapositives est incorrecte
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "SlidesOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "SlidesOk", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "SlidesOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction SlidesOk", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_SlidesOk_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "SlidesOk")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si le Presentation de travail ne possède pas de Tag
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function TagOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "TagOk")
            Try
                ' Only the number of tags is tested: a presentation with at least one tag of any
                ' name or value passes, and only a presentation with none fails.
                If oPresentation.Tags.Count = 0 Then
                    'Le tag du Presentation n'est pas correct
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "TagOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "TagOk", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "TagOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction TagOk", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_TagOk_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "TagOk")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si le Presentation de travail possède le bon nombre de modèles de conception
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="nNumDesign">Nombre de Design attendu dans le Presentation de travail</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function NumberDesignsOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal nNumDesign As Integer) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "NumberDesignsOk")
            Try
                ' Exact equality is required: with nNumDesign = 1, a presentation holding two
                ' designs fails just as one holding none does.
                If oPresentation.Designs.Count <> nNumDesign Then
                    'Le nombre de modèles de conception n'est pas correct
                    With oMessageContent
                        ' NumberDesignsOk shares message D with TagOk and the other tag checks, so
                        ' the user sees the same text for these different failures.
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "NumberDesignsOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "NumberDesignsOk", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "NumberDesignsOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction NumberDesignsOk", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_NumberDesignsOk_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "NumberDesignsOk")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si les Shapes de la Slide Master ont un Tag
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iShapeCount">Nombre de Shapes attendue dans la Slide Master</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function TagShapesDesignsOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iShapeCount As Integer) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            ' Tools.Tag.CheckDesignSM returns a result whose SlideMasterOk flag is the only value
            ' this check reads.
            Dim oTag As New Tools.Tag
            TraceHelp.DebutTrace("PreTest", "TagShapesDesignsOk")
            Try
                ' The expected shape count and 0 are forwarded unchanged to CheckDesignSM, the
                ' same arguments IsSlideMasterOK uses, so both methods judge the slide master
                ' identically.
                If Not oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk Then
                    'Le tag du Presentation n'est pas correct
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "TagShapesDesignsOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "TagShapesDesignsOk", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "TagShapesDesignsOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction TagShapesDesignsOk", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_TagShapesDesignsOk_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "TagShapesDesignsOk")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si les Shapes de la Slide Master possède un Tag
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iNumMaster">Numéro du modèle de conception à tester</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function TagDesignsLayoutSMOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, Optional ByVal iNumMaster As Integer = 0) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oTag As New Tools.Tag
            TraceHelp.DebutTrace("PreTest", "TagDesignsLayoutSMOk")
            Try
                ' iNumMaster is forwarded to CheckDesignLayoutSM as given, including its default
                ' of 0 when the caller omits it.
                If Not oTag.CheckDesignLayoutSM(oPresentation, iNumMaster).SlideMasterOk Then
                    'Le tag du Presentation n'est pas correct
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "TagDesignsLayoutSMOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "TagDesignsLayoutSMOk", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "TagDesignsLayoutSMOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction TagDesignsLayoutSMOk", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_TagDesignsLayoutSMOk_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "TagDesignsLayoutSMOk")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' [CONTROLEUR]
        ''' Indique si le Slide possède le même Layout que l'original
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iSlide">Numéro de la diapositive à tester</param>
        ''' <param name="oLayout">Layout attendu sur la diapositive à tester</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function SlideLayoutOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iSlide As Integer, ByVal oLayout As PpSlideLayout) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "SlideLayoutOk")
            Try
                ' Slides is 1-based; an iSlide outside 1 to Slides.Count raises a COM error that
                ' is wrapped with the SlideLayoutOk number rather than reported as a layout
                ' mismatch.
                If oPresentation.Slides(iSlide).Layout <> oLayout Then
                    'Le Layout est différent
                    With oMessageContent
                        ' A different PpSlideLayout value is answered with message N and a
                        ' restart.
                        .Message = resources.GetStringValue("General_Message_N")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "SlideLayoutOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "SlideLayoutOk", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "SlideLayoutOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction SlideLayoutOk", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_SlideLayoutOk_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "SlideLayoutOk")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si la Shape donnée en argument possède le tag spécifié
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iSlide">Numéro de la Slide à tester</param>
        ''' <param name="sTag">Tag de la Shape à tester</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function TagShapeOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iSlide As Integer, ByVal sTag As String, ByRef oReturn As Tag.ShapeState, Optional ByVal bTextVide As Boolean = False) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oTag As New Tools.Tag
            ' Kept outside the Try so the Finally can release it whether or not a text frame was
            ' read.
            Dim oTextFrame As TextFrame = Nothing

            TraceHelp.DebutTrace("PreTest", "TagShapeOk")

            ' Runs before the Try with bGroup set to False; the ByRef oReturn is filled before any
            ' test, so the caller receives the shape state even when this check fails, and passes
            ' it on to IsFormGrouped and IsFormDeleted.
            oReturn = oTag.CheckPresentationShape(oPresentation, iSlide, sTag, False)

            Try
                ' Built before branching because every failure path here shows the same message D.
                With oMessageContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                ' A LessShape result means the tagged shape was not found on the slide, which
                ' fails at once without touching any text.
                If (oReturn.LessShape) Then
                    TraceHelp.FinTrace("PreTest", "TagShapeOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                ElseIf Not oReturn.LessShape Then
                    ' ShapeIndex from the shape state locates the tagged shape in the slide's
                    ' Shapes collection; its TextFrame is read even when bTextVide is False.
                    oTextFrame = oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).TextFrame
                    ' AndAlso keeps the text untouched unless bTextVide is True; Trim makes
                    ' whitespace-only text count as empty, so "   " fails exactly like "".
                    If (bTextVide = True AndAlso oTextFrame.TextRange.Text.Trim() = "") Then
                        TraceHelp.FinTrace("PreTest", "TagShapeOk", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                    End If
                End If
                TraceHelp.FinTrace("PreTest", "TagShapeOk", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "TagShapeOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction TagShapeOk", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_TagShapeOk_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "TagShapeOk")
                Throw ex2
            Finally
                ' Both references are cleared in Finally so they are dropped on every exit,
                ' including the early returns and the rethrows.
                oTag = Nothing
                oTextFrame = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Indique si la Shape possède le nombre de paragraphes attendu
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iSlide">Numéro de la diapositive à tester</param>
        ''' <param name="iShape">Numéro de la Shape à tester</param>
        ''' <param name="iInitPar">Nombre de paragraphes attendu</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsNumberparagraphOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iSlide As Integer, ByVal iShape As Integer, ByVal iInitPar As Integer) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            ' Tools.Common.CountParagraphs does the counting for the given slide and shape
            ' numbers; this method only compares its result with iInitPar.
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "IsNumberparagraphOK")
            Try
                ' Exact equality is required: with iInitPar = 3, both 2 and 4 paragraphs fail.
                If oCommon.CountParagraphs(oPresentation, iSlide, iShape) <> iInitPar Then
                    'Le nombre de paragraphes est différent
                    With oMessageContent
                        ' The "#1" placeholder in message K is replaced by the slide number, so a
                        ' failure on slide 3 shows "3" in its place.
                        .Message = resources.GetStringValue("General_Message_K").Replace("#1", iSlide.ToString())
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsNumberparagraphOK", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_IsNumberparagraphOK_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK")
                Throw ex2
            Finally
                oCommon = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Indique si toutes les diapositives possèdent le nombre de paragraphes attendu
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="oPresentation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function AllParagraphsCorrect(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation) As ReadyState
            ' Starts True and can only be switched to False, so every slide is examined and a
            ' single message is shown however many slides fail.
            Dim bCorrect As Boolean = True
            Dim oCommon As New Tools.Common
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "AllParagraphsCorrect")
            Try
                ' Slides are numbered from 1; a presentation with no slides skips the loop and
                ' passes.
                For iSlide As Integer = 1 To oPresentation.Slides.Count
                    ' Shapes 1 and 2 of every slide must both have a text frame; Or evaluates both
                    ' sides, and a slide with fewer than two shapes raises an error that is
                    ' wrapped with the AllParagraphsCorrect number.
                    If oPresentation.Slides(iSlide).Shapes(1).HasTextFrame = MsoTriState.msoFalse Or oPresentation.Slides(iSlide).Shapes(2).HasTextFrame = MsoTriState.msoFalse Then
                        bCorrect = False
                    End If
                    ' Shape 1 of every slide must hold exactly one paragraph.
                    If oCommon.CountParagraphs(oPresentation, iSlide, 1) <> 1 Then
                        bCorrect = False
                    End If
                    ' Expected paragraph counts for shape 2 depend on slide position: 1 on slide
                    ' 1, 4 on slide 2, 7 on slide 3 and 8 on every later slide, so a five-slide
                    ' presentation must read 1, 4, 7, 8, 8.
                    Select Case iSlide
                        Case 1
                            If oCommon.CountParagraphs(oPresentation, iSlide, 2) <> 1 Then
                                bCorrect = False
                            End If
                        Case 2
                            If oCommon.CountParagraphs(oPresentation, iSlide, 2) <> 4 Then
                                bCorrect = False
                            End If
                        Case 3
                            If oCommon.CountParagraphs(oPresentation, iSlide, 2) <> 7 Then
                                bCorrect = False
                            End If
                        Case Else
                            If oCommon.CountParagraphs(oPresentation, iSlide, 2) <> 8 Then
                                bCorrect = False
                            End If
                    End Select
                Next
                ' Evaluated once after the loop, which is why one failing slide and several
                ' failing slides produce the same message K1.
                If Not bCorrect Then
                    'Le nombre de paragraphes n'est pas correct
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_K1")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "AllParagraphsCorrect", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "AllParagraphsCorrect", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "AllParagraphsCorrect")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction AllParagraphsCorrect", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_AllParagraphsCorrect_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "AllParagraphsCorrect")
                Throw ex2
            Finally
                oCommon = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Indique si le parent de la Shape ciblée contient un groupe
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iSlide">Indique la diapositive à tester</param>
        ''' <param name="oReturn">Indique si l'objet possède le Tag recherché</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsFormGrouped(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iSlide As Integer, ByVal oReturn As Tag.ShapeState) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "IsFormGrouped")
            Try
                ' Only oReturn.ShapeLevel decides the result; a level above 0 means the shape was
                ' found inside a group and fails, while 0 or less passes.
                If oReturn.ShapeLevel > 0 Then
                    'L'objet est actuellement dans un groupe
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_Z")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "IsFormGrouped", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "IsFormGrouped", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsFormGrouped")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormGrouped", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_IsFormGrouped_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "IsFormGrouped")
                Throw ex2
            End Try
        End Function


        ''' <summary>
        ''' Indique si la forme qui avait le tag donné en argument possède toujours un tag
        ''' </summary>
        ''' <param name="iSlide">Numéro de la diapositive</param>
        ''' <param name="oReturn">Infos sur l'objet du Master</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsFormDeleted(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iSlide As Integer, ByVal oReturn As Tag.ShapeState, Optional ByVal oTypeForm As MsoAutoShapeType = CType(0, MsoAutoShapeType)) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "IsFormDeleted")
            Try
                With oMessageContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                ' LessShape from the earlier TagShapeOk lookup means the tagged shape is gone, so
                ' the check fails before any shape is read.
                If (oReturn.LessShape) Then
                    TraceHelp.FinTrace("PreTest", "IsFormDeleted", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    ' The default CType(0, MsoAutoShapeType) means no type check; AndAlso
                    ' guarantees the shape is only read when a type was given, and then the shape
                    ' at ShapeIndex must have exactly that AutoShapeType.
                    If oTypeForm <> CType(0, MsoAutoShapeType) AndAlso oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType <> oTypeForm Then
                        TraceHelp.FinTrace("PreTest", "IsFormDeleted", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                    Else
                        TraceHelp.FinTrace("PreTest", "IsFormDeleted", "Ok")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsFormDeleted")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_IsFormDeleted_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "IsFormDeleted")
                Throw ex2
            End Try
        End Function


        ''' <summary>
        ''' Indique si on a ajouté ou supprimé un objet de la Presentation
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="oPresentation"></param>
        ''' <param name="iNumSlide"></param>
        ''' <param name="sFrameName"></param>
        ''' <param name="bGroup"></param>
        ''' <param name="initialNumberObject">Nombre d'object initial</param>
        ''' <param name="sObjectName">Nom de l'objet à tester, obligatoirement (l'un des résultat suivant): Graphic, Tableau, SmartArt </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function ObjectDeletedOrAdded(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iNumSlide As Integer, ByVal sFrameName As String, ByVal bGroup As Boolean, ByVal initialNumberObject As Integer, ByVal sObjectName As String) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oCommon As New Tools.Common
            Dim oGraphResult As List(Of Tools.Common.GraphResult) = Nothing
            Dim oTag As New Tools.Tag
            TraceHelp.DebutTrace("PreTest", "ObjectDeletedOrAdded")
            Try
                ' sObjectName is matched case-insensitively against three base strings from the
                ' resources, and the first matching case chooses which Tools.Common counter runs.
                Select Case sObjectName.ToLower()
                    Case resources.GetBaseStringValue("Var_ObjectName1").ToLower()
                        ' All three counters receive the same -1 argument; each returns a list
                        ' whose Count is compared with the expected number of objects.
                        oGraphResult = oCommon.GetGraphCount(oPresentation, -1)
                    Case resources.GetBaseStringValue("Var_ObjectName2").ToLower()
                        oGraphResult = oCommon.GetTableCount(oPresentation, -1)
                    Case resources.GetBaseStringValue("Var_ObjectName3").ToLower()
                        oGraphResult = oCommon.GetSmartArtCount(oPresentation, -1)
                End Select
                'Vérifi si le Graph de travail est toujours présent
                If oGraphResult.Count <> initialNumberObject Or Not oTag.CheckPresentationShape(oPresentation, iNumSlide, sFrameName, bGroup).ShapeFound Then
                    'Le Graph de travail est absent ou son tag n'est plus valide ou le nombre de graph est différent
                    With oMessageContent
                        ' The placeholder "#1" receives sObjectName exactly as the caller passed
                        ' it, before any lowercasing.
                        .Message = resources.GetStringValue("General_Message_L").Replace("#1", sObjectName)
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "ObjectDeletedOrAdded", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "ObjectDeletedOrAdded", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "ObjectDeletedOrAdded")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction ObjectDeletedOrAdded", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_ObjectDeletedOrAdded_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "ObjectDeletedOrAdded")
                Throw ex2
            End Try
        End Function


        ''' <summary>
        ''' Indique si l'on a introduit plus de mot à une Shape
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iSlide">Numéro de la diapositive à tester</param>
        ''' <param name="iShape">Numéro de la Shape à Tester</param>
        ''' <param name="sText">Texte à rechercher dans l'objet</param>
        ''' <param name="iCountWord">Nombre de mot que dois avoir le texte dans la shape</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function MoreWordsOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iSlide As Integer, ByVal iShape As Integer, ByVal sText As String, ByVal iCountWord As Integer) As ReadyState
            Dim bCorrectText As Boolean = True
            Dim iPos As Integer = 0
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oTextRange As TextRange2 = Nothing
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "MoreWordsOK")
            Try
                ' Reads the text through TextFrame2, which gives the Office TextRange2 type that
                ' Tools.Common.FindMoreWords expects.
                oTextRange = oPresentation.Slides(iSlide).Shapes(iShape).TextFrame2.TextRange
                'Determine si l'object de travail contient plus de mot
                If oCommon.FindMoreWords(oTextRange, sText, iCountWord) > 1 Then
                    'Plusieurs mots trouve
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "MoreWordsOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                ElseIf oCommon.FindMoreWords(oTextRange, sText, iCountWord) = 0 Then
                    'Aucun mot trouve
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "MoreWordsOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "MoreWordsOK", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "MoreWordsOK")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_MoreWordsOK_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "MoreWordsOK")
                Throw ex2
            Finally
                oTextRange = Nothing
                oCommon = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Indique si la Shape contient un mot
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iSlide">Numéro de la diapositive à tester</param>
        ''' <param name="iShape">Numéro de la Shape à Tester</param>
        ''' <param name="iParagraph">Numéro du paragraphe à tester</param>
        ''' <param name="sText">Texte à rechercher dans l'objet</param>
        ''' <param name="iPos">Position relative du mot trouvé par rapport au début du paragraphe</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsWordOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iSlide As Integer, ByVal iShape As Integer, ByVal iParagraph As Integer, ByVal sText As String, ByRef iPos As Integer) As ReadyState
            Dim bCorrectText As Boolean = True
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oTextRange As TextRange2 = Nothing
            Dim oCommon As New Tools.Common

            TraceHelp.DebutTrace("PreTest", "IsWordOK")
            Try
                ' Shape indices are 1-based; a missing slide or shape, or a shape without a text
                ' frame, raises an error that is wrapped with the IsWordOK number.
                oTextRange = oPresentation.Slides(iSlide).Shapes(iShape).TextFrame2.TextRange
                'Determine si l'object de travail contient plus de mot
                If oCommon.FindText(oTextRange, sText, False) > 1 Then
                    'Plusieurs mots trouve
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "IsWordOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                End If

                ' The position is written to the ByRef iPos before it is tested, so a failing
                ' check still hands back 0 to the caller; the position is searched within
                ' paragraph iParagraph, with 1 as the last argument.
                iPos = oCommon.GetTextPosition(oTextRange, iParagraph, sText, 1)
                ' A position of 0 means the text was not found in that paragraph, which also fails
                ' with message D.
                If iPos = 0 Then
                    'Il n'y a pas le mot spécifié sur la Shape
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "IsWordOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                End If
                TraceHelp.FinTrace("PreTest", "IsWordOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsWordOK")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_IsWordOK_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "IsWordOK")
                Throw ex2
            Finally
                oTextRange = Nothing
                oCommon = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Indique si l'on a désactivé le mode visible dans les options du document
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function AnimationVisibleOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "AnimationVisibleOk")
            Try
                ' Only msoFalse fails; any other MsoTriState value for ShowWithAnimation passes.
                If oPresentation.SlideShowSettings.ShowWithAnimation = MsoTriState.msoFalse Then
                    'L'animation visible est desactivée
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_M")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    ' One of the three checks that answer with ShowDialogAndWaitForManualAction,
                    ' alongside a busy application and an inactive presentation, since the user
                    ' can change this setting and carry on.
                    TraceHelp.FinTrace("PreTest", "AnimationVisibleOk", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "AnimationVisibleOk", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "AnimationVisibleOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_AnimationVisibleOk_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "AnimationVisibleOk")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Indique si la Shape contient le bon nombre de Shape
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iShapeCount">NMombre de Shape attendu</param>
        ''' <param name="iSlide">Slide a vérifier</param>
        ''' <param name="oCustomLayout">Indique le CustomLayout de travail</param>
        ''' <param name="iShapelayout">Nombre de Shape normalement sur le CustomLayout</param>
        ''' <returns></returns>
        ''' <remarks>Si le test est passé, la variable oCustomLayout contiendra le Layout de la diapositive en cours</remarks>
        Friend Shared Function IsSlideMasterOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iShapeCount As Integer, ByVal iSlide As Integer, ByRef oCustomLayout As CustomLayout, Optional ByVal iShapelayout As Integer = 0, Optional ByVal nNumMaster As Integer = 1) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oTag As New Tools.Tag
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "IsSlideMasterOK")
            Try
                ' Filled once with message N because every failure path of this overload shows the
                ' same text.
                With oMessageContent
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                ' The design-master check uses the same CheckDesignSM arguments as
                ' TagShapesDesignsOk; on failure oCustomLayout keeps whatever value the caller
                ' passed in.
                If Not oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk Then
                    'Le nombre d'objets sur le modèle de conception est différent
                    'OU
                    'Le modèle de conception et différent
                    TraceHelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                End If

                ' The slide's layout is looked up by name inside master nNumMaster (1 by default)
                ' and stored in the ByRef parameter before it is tested, so the caller receives it
                ' whether or not the next check passes.
                oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(iSlide).CustomLayout.Name, oPresentation, nNumMaster)

                ' iShapelayout defaults to 0 and is forwarded as given to
                ' CheckPresentationSlideMasterLayout, which judges the shapes on the resolved
                ' layout.
                If Not oTag.CheckPresentationSlideMasterLayout(oCustomLayout, iShapelayout) Then
                    'Le nombre d'objets n'est pas correct sur le Layout
                    TraceHelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                End If
                TraceHelp.FinTrace("PreTest", "IsSlideMasterOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_IsWordOK_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw ex2
            Finally
                oTag = Nothing
                oCommon = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Indique si la Shape contient le bon nombre de Shape
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="iShapeCount">NMombre de Shape attendu</param>
        ''' <param name="iSlide">Slide a vérifier</param>
        ''' <param name="iParagraph">Numéro de l'itérateur de la sous titre</param>
        ''' <param name="oCustomLayout">Indique le CustomLayout de travail</param>
        ''' <param name="iShapeLayout">Nombre de Shape normalement sur le CustomLayout</param>
        ''' <returns></returns>
        ''' <remarks>Si le test est passé, la variable oCustomLayout contiendra le Layout de la diapositive en cours</remarks>
        Friend Shared Function IsSlideMasterOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iShapeCount As Integer, ByVal iSlide As Integer, ByVal iParagraph As Integer, ByRef oCustomLayout As CustomLayout, ByVal iShapeLayout As Integer) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oTag As New Tools.Tag
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "IsSlideMasterOK")
            Try
                With oMessageContent
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                If Not oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk Then
                    'Le nombre d'objets sur le modèle de conception est différent
                    'OU
                    'Le modèle de conception et différent
                    TraceHelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    ' Master 1 is fixed here, unlike the other overload whose master number can be
                    ' chosen.
                    oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(iSlide).CustomLayout.Name, oPresentation, 1)
                    If Not oTag.CheckPresentationSlideMasterLayout(oCustomLayout, iShapeLayout) Then
                        'Le nombre d'objets n'est pas correct sur le Layout
                        TraceHelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                    Else
                        'On test si la Shape possède le nombre de Paragraphe attendue
                        If oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs.Count <> iParagraph Or oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs.Count <> iParagraph Then
                            'Le nombre d'objets n'est pas correct sur le Layout
                            'OU
                            'Le nombre d'objets n'est pas correct sur le Master
                            TraceHelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                            Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                        End If
                    End If
                End If

                TraceHelp.FinTrace("PreTest", "IsSlideMasterOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_IsWordOK_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw ex2
            Finally
                oTag = Nothing
                oCommon = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Indique si la chart de travail est toujours pareil
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="oPresentation"></param>
        ''' <param name="Paths"></param>
        ''' <returns>Si la référence n'est pas ok, la fonction générera une erreur</returns>
        ''' <remarks></remarks>
        Friend Shared Function SeriesGraph(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal oPresentation As Presentation, ByVal Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths) As ReadyState
            ' This check takes the AssignedUnit ResourceManager rather than the V1 one because the
            ' same object is passed on to Paths inside GetGraphInformation.
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace("PreTest", "SeriesGraph")

            Try
                ' Saving and parsing happen in GetGraphInformation; of its three results, only the
                ' number of data series is used here.
                Dim GraphInformations As GraphInformation = GetGraphInformation(resources, oPresentation, Paths)
                ' Zero series fails; this also covers the case where no chart part was found,
                ' because the structure's counter then keeps its default of 0.
                If GraphInformations.DataSeriesCount = 0 Then
                    'La référence de données n'est plus valide (erreur > #REF!)
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "SeriesGraph", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                Else
                    TraceHelp.FinTrace("PreTest", "SeriesGraph", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "SeriesGraph")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction SeriesGraph", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_SeriesGraph_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "SeriesGraph")
                Throw ex2
            End Try
        End Function

        ''' <summary>
        ''' Result of the chart analysis: GraphType holds the local name of the element reached
        ''' inside the plot area, DataSeriesCount counts c:ser elements and SsGraphType holds the
        ''' first attribute of a c:grouping element; unfilled fields keep their defaults (Nothing,
        ''' 0, Nothing).
        ''' </summary>
        Private Structure GraphInformation
            Public GraphType As String
            Public DataSeriesCount As Integer
            Public SsGraphType As String
        End Structure

        ''' <summary>
        ''' Works on a saved copy rather than on the live object model: the presentation is written
        ''' out as a single flat XML package and the first chart part is read back through XPath and
        ''' an XmlReader.
        ''' </summary>
        Private Shared Function GetGraphInformation(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal oPresentation As Presentation, ByVal Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths) As GraphInformation
            Dim XmlDoc As New XmlDocument
            Dim NsMgr As XmlNamespaceManager = Nothing
            Dim Npg As XPathNavigator = Nothing
            Dim iter As XPathNodeIterator = Nothing
            Dim iterChart As XPathNodeIterator = Nothing
            ' Fixed file name inside the folder given by Paths(resources), so every call
            ' overwrites the copy left by the previous one.
            Dim sPath As String = Paths(resources) & "\PowerPoint.xml"
            Dim oReturn As New GraphInformation

            TraceHelp.DebutTrace("PreTest", "GetGraphInformation")

            Try
                'Sauvegarde le présnetation de travail
                oPresentation.SaveCopyAs(sPath, PpSaveAsFileType.ppSaveAsXMLPresentation, MsoTriState.msoTrue)

                ' Create the doc and load the xml
                XmlDoc.XmlResolver = Nothing
                XmlDoc.Load(sPath)
                NsMgr = New XmlNamespaceManager(XmlDoc.NameTable)

                'Add the root namespace with a prefix (default guid.)
                NsMgr.AddNamespace("pkg", XmlDoc.DocumentElement.NamespaceURI)

                Npg = XmlDoc.CreateNavigator()

                'Select all the part that contains xml data. You can customize this
                iter = Npg.Select("/pkg:package/pkg:part[@pkg:name='/ppt/charts/chart1.xml']/pkg:xmlData", NsMgr)

                ' Loop over the selected elements and add some data to specific spots of the return xml:
                While iter.MoveNext()
                    ' Make the current node a child of Invoice
                    iter.Current.MoveToChild(XPathNodeType.Element)

                    'Add a prefix for the another namespace.
                    NsMgr.AddNamespace("c", iter.Current.GetNamespace("c"))

                    'Get all the plotartea 
                    iterChart = iter.Current.Select("c:chart/c:plotArea", NsMgr)

                    'Loop over the reply
                    While iterChart.MoveNext()

                        'Here I select directly the Element of the xml search. 
                        Dim r As Xml.XmlReader = iterChart.Current.ReadSubtree
                        ' The first Read lands on the c:plotArea element itself; a reader that
                        ' cannot read jumps to finWhile and skips the analysis.
                        If Not r.Read() Then
                            GoTo finWhile
                        End If
                        ' Two further Reads step forward: for a plot area whose first child is an
                        ' empty c:layout element, the first lands on c:layout and the second on
                        ' the chart-type element, so a bar chart yields GraphType "barChart".
                        r.Read()
                        r.Read()
                        oReturn.GraphType = r.LocalName
                        ' Reads the rest of the subtree; names are compared with their prefix, so
                        ' they match only when the document writes them as c:grouping and c:ser.
                        While r.Read()
                            ' Each c:grouping element with attributes overwrites SsGraphType with
                            ' its first attribute value, so with several chart groups the last one
                            ' read wins.
                            If r.Name = "c:grouping" And r.NodeType = Xml.XmlNodeType.Element AndAlso r.HasAttributes Then
                                oReturn.SsGraphType = r.GetAttribute(0)
                            End If

                            ' Every c:ser start element adds one series, across all chart groups
                            ' of the plot area; a chart with three series returns 3.
                            If r.Name = "c:ser" And r.NodeType = Xml.XmlNodeType.Element Then
                                oReturn.DataSeriesCount += 1
                            End If
finWhile:
                        End While
                    End While
                End While

                TraceHelp.FinTrace("PreTest", "GetGraphInformation", "oReturnInfo")
                Return oReturn
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "GetGraphInformation")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_GetGraphInformation_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "GetGraphInformation")
                Throw ex2
            Finally
                ' Releases the document, navigators and iterators on every exit; the XML file
                ' written by SaveCopyAs stays on disk.
                XmlDoc = Nothing
                NsMgr = Nothing
                Npg = Nothing
                iter = Nothing
                iterChart = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Indique si de nouvelles Shapes sont ajoutées dans le Master pour la Slide en cours. Evite d'avoir des Shapes Zombie
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="oPresentation"></param>
        ''' <param name="iSlide">Numéro de la Slide à tester</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function NewShapeInMask(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal nNumMaster As Integer, ByVal oPresentation As Presentation, ByVal iSlide As Integer, Optional ByVal iShapeDM As Integer = 0, Optional ByVal iShapeDispo As Integer = 0) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oCommon As New Tools.Common
            ' Filled only after every slide-master shape has passed the tag test; Finally clears
            ' it on every exit.
            Dim oCustomLayout As CustomLayout

            TraceHelp.DebutTrace("PreTest", "NewShapeInMask")

            Dim IterShape As Integer
            ' Counts slide-master shapes that passed the tag test; after a full loop it equals
            ' SlideMaster.Shapes.Count, because any shape failing the test returns first.
            Dim Shape_layout As Integer = 0

            Try
                ' Message N is shared by all three failure paths and is also attached to the Ok
                ' result returned at the end.
                With oMessageContent
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                For IterShape = 1 To oPresentation.Designs(nNumMaster).SlideMaster.Shapes.Count

                    ' Each shape on the chosen design's slide master must carry a non-empty
                    ' "Identite" tag; PowerPoint's Tags returns an empty string for a missing
                    ' name, so an untagged shape added by the user fails here.
                    If oPresentation.Designs(nNumMaster).SlideMaster.Shapes(IterShape).Tags("Identite") = "" Then
                        'le design Master a été modifié ce qui pose problème.
                        TraceHelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                    End If
                    Shape_layout += 1
                Next

                ' The slide's layout is found by name within the same master nNumMaster used
                ' above.
                oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(iSlide).CustomLayout.Name, oPresentation, nNumMaster)

                For IterShape = 1 To oCustomLayout.Shapes.Count

                    ' The same "Identite" rule applies to every shape on that layout.
                    If oCustomLayout.Shapes(IterShape).Tags("Identite") = "" Then
                        'le design du Layout a été modifié ce qui pose problème.
                        TraceHelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                    End If
                Next

                ' si le nombre de Shape sur le design master ou sur le layout dépasse le nombre attendu
                If (iShapeDM <> 0 Or iShapeDispo <> 0) AndAlso (Shape_layout > iShapeDM Or oCustomLayout.Shapes.Count > iShapeDispo) Then
                    'il y a des shapes en plus en zombie dans le layout ou le design master.
                    TraceHelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                End If
                TraceHelp.FinTrace("PreTest", "NewShapeInMask", "Ok")
                ' Unlike the other checks, the Ok result here carries the prepared message content
                ' along with it.
                Return New ReadyState(ReadyState.EnuReadyState.Ok, oMessageContent)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "NewShapeInMask")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
                ex2.ErrorNumber = enuExceptionNumber.PreTest_NewShapeInMask_Error
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "NewShapeInMask")
                Throw ex2
            Finally
                oCommon = Nothing
                oCustomLayout = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Indique si le document à le bon tableau sur la Slide à tester
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="oPresentation">Indique le prénotation de travail</param>
        ''' <param name="iNumSlide">Numéro de la diapo</param>
        ''' <param name="iShapeIndex">Indique le numéro de la Shape à tester</param>
        ''' <param name="iCountColumn">Indique le nombre de colonne que dois avoir le tableau</param>
        ''' <param name="iCountRow">Indique le nombre de ligne que dois avoir le tableau</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function isTableOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal iNumSlide As Integer, ByVal iShapeIndex As Integer, ByVal iCountColumn As Integer, ByVal iCountRow As Integer) As ReadyState
            Dim oMessageContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim oColumn As Column = Nothing
            Dim oTable As Table = Nothing
            Dim bCorrectTable As Boolean = True

            TraceHelp.DebutTrace("PreTest", "isTableOk")

            Try
                ' Replaces the instance created by the declaration, so both failure paths below
                ' fill a fresh MessageBoxContent.
                oMessageContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                Try
                    'Si le tableau n'existe pas
                    oTable = oPresentation.Slides(iNumSlide).Shapes(iShapeIndex).Table
                Catch ex As COMException
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                End Try
                ' Column and row counts must match exactly; Or evaluates both comparisons, and a
                ' mismatch only sets the flag so that the single failure return further down
                ' handles it.
                If oPresentation.Slides(iNumSlide).Shapes(iShapeIndex).Table.Columns.Count <> iCountColumn Or oPresentation.Slides(iNumSlide).Shapes(iShapeIndex).Table.Rows.Count <> iCountRow Then
                    'Le tableau comporte moins ou plus de ligne ou colonne par rapport au tableau attendue
                    bCorrectTable = False
                End If
                ' Every column from 1 to iCountColumn is read; with iCountColumn = 4 and a
                ' three-column table, reading column 4 throws, and any exception in this loop
                ' marks the table as incorrect instead of propagating.
                Try
                    For iColumn As Integer = 1 To iCountColumn
                        oColumn = oPresentation.Slides(iNumSlide).Shapes(iShapeIndex).Table.Columns(iColumn)
                    Next
                Catch ex As Exception
                    'Lorsque la colonne n'existe pas, cela déclenche une erreur => on la gére
                    bCorrectTable = False
                End Try
                ' Collects both the count mismatch and the column-access failure into one restart
                ' with message D.
                If bCorrectTable = False Then
                    'Le tableau n'est pas correct donc on lui redemande de le rémodifier sur une autre slide
                    With oMessageContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    TraceHelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageContent)
                End If
                TraceHelp.FinTrace("PreTest", "isTableOk", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isTableOk")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant le test sur le tableau du document", ex)
                Trace.TraceError("Error : " & ex2.ToString)
                TraceHelp.FinTrace("PreTest", "isTableOk")
                Throw ex2
            Finally
                ' Only the column reference is cleared; the table reference is left to go out of
                ' scope.
                oColumn = Nothing
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Numbers assigned to ErrorNumber by the catch blocks that wrap unexpected exceptions, so
        ''' a logged or rethrown error identifies the check that raised it; the values are fixed
        ''' constants and need not be consecutive.
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            PreTest_CommonTasks_Error = 2214009
            PreTest_GetPresentation_Error = 2214010
            PreTest_IsPresentationActive_Error = 2214011
            PreTest_IsNumberparagraphOK_Error = 2214012
            PreTest_isUrbainTheme_Error = 2214013
            PreTest_SlidesOk_Error = 2214014
            PreTest_TagOk_Error = 2214015
            PreTest_NumberDesignsOk_Error = 2214016
            PreTest_TagShapesDesignsOk_Error = 2214017
            PreTest_TagDesignsLayoutSMOk_Error = 2214018
            PreTest_AllParagraphsCorrect_Error = 2214074
            PreTest_SlideLayoutOk_Error = 2214712
            PreTest_TagShapeOk_Error = 2214713
            PreTest_IsFormGrouped_Error = 2214714
            PreTest_IsFormDeleted_Error = 2214715
            PreTest_ObjectDeletedOrAdded_Error = 2214716
            PreTest_MoreWordsOK_Error = 2214717
            PreTest_IsWordOK_Error = 2214718
            PreTest_AnimationVisibleOk_Error = 2214719
            PreTest_IsSlideMasterOK_Error = 2214844
            PreTest_GetGraphInformation_Error = 2214854
            PreTest_SeriesGraph_Error = 2214855
            PreTest_NewShapeInMask_Error = 2214857
        End Enum

    End Class

End Namespace
