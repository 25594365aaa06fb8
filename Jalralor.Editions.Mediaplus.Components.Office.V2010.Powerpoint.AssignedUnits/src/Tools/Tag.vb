' Writes an "Identite" tag that records position on a PowerPoint presentation and its slides,
' slide shapes and group members, slide-master shapes, custom layouts and handout-master shapes.
' It later reads those tags back to detect slides or shapes that were added, removed or moved. The
' Tag methods write the values, and several return how many they wrote. The Check, Count and
' FindShape methods rebuild the expected value for each current position and compare it, mostly
' through the two CheckTag overloads, so each tagging method and the check that reads its output
' must build the value the same way. Results come back as counts, Booleans or the ShapeState,
' SlideMasterState and SlideState structures. Each method calls TraceHelp.DebutTrace on entry and
' TraceHelp.FinTrace on its exits, and turns unexpected exceptions into a
' WindowsApplicationException numbered from enuExceptionNumber.
Imports Microsoft
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common.Exceptions

Namespace Tools

    ''' <summary>
    ''' Writes "Identite" tags that record each object's position at tagging time, and later
    ''' compares current positions with them. Tagging and checking must use the same numbering:
    ''' slides and top-level shapes get "JALRALOR&lt;n&gt;", master shapes get
    ''' "JALRALOR&lt;design&gt;-&lt;shape&gt;", the first shape of each custom layout gets
    ''' "JALRALOR&lt;layout&gt;", and group members get
    ''' "&lt;level&gt;JALRALOR&lt;item&gt;:&lt;path&gt;". All indexes are 1-based, as in the
    ''' PowerPoint collections.
    ''' </summary>
    Public Class Tag

#Region " CONST "
        ''' <summary>
        ''' Error codes set on the wrapping WindowsApplicationException, one per method; the two
        ''' CheckTag overloads get separate codes (CheckTag1 for slides, CheckTag2 for shapes), so a
        ''' logged number names both the failing method and the overload.
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            Tag_TagShape_Error = 2214658
            Tag_TagTree_Error = 2214659
            Tag_CountTag_Error = 2214660
            Tag_CheckPresentationSlides_Error = 2214661
            Tag_CheckPresentationShape_Error = 2214662
            Tag_FindShape_Error = 2214663
            Tag_TagPresentationSlides_Error = 2214664
            Tag_TagDesignSM_Error = 2214665
            Tag_TagDesignLayoutSM_Error = 2214666
            Tag_TagSlideMasterLayout_Error = 2214667
            Tag_TagHandoutMaster_Error = 2214668
            Tag_CheckDesignSM_Error = 2214669
            Tag_CheckPresentationSlideMasterLayout_Error = 2214670
            Tag_CountTagShape_Error = 2214671
            Tag_CountTaginCustomLayout_Error = 2214672
            Tag_CheckDesignLayoutSM_Error = 2214673
            Tag_CheckTag1_Error = 2214674
            Tag_CheckTag2_Error = 2214675
        End Enum
#End Region

#Region " STRUCTURE "
        ''' <summary>
        ''' Result of CheckPresentationShape and FindShape. LessShape is set when no top-level shape
        ''' or searched group member matched. ShapeIndex is the top-level position of the match, or
        ''' of the group that holds it. ShapeLevel stays 0 for a top-level hit and otherwise holds
        ''' the depth reported by FindShape.
        ''' </summary>
        Public Structure ShapeState
            Public LessShape As Boolean
            Public ShapeFound As Boolean
            Public ShapeLevel As Integer
            Public ShapeIndex As Integer
            ''' <summary>
            ''' Set only by FindShape, and only for the shape that call received: 1 when sName is
            ''' "msoFreeform" (or "msoShapeHorizontalScroll") and that shape is of that kind, else
            ''' 0. Counts from nested calls are not carried up.
            ''' </summary>
            Public ShapeFreeFormCount As Integer
            Public ShapeHorizontalScrollCount As Integer
            ''' <summary>
            ''' Copied from the top-level shape at ShapeIndex when CheckPresentationShape finds a
            ''' match; for a match inside a group this is the group's own value.
            ''' </summary>
            Public AutoShapeType As Microsoft.Office.Core.MsoAutoShapeType
        End Structure
        ''' <summary>
        ''' Result of CheckDesignSM and CheckDesignLayoutSM. ValidSlide counts master or layout
        ''' shapes, not slides, whose tag equals the value for their current position.
        ''' UnorderedShape is set when fewer shapes are in place than carry a tag. SlideMasterOk is
        ''' cleared by that, or by too few tagged shapes.
        ''' </summary>
        Public Structure SlideMasterState
            Public UnorderedShape As Boolean
            Public ValidSlide As Integer
            Public SlideMasterOk As Boolean
        End Structure
        ''' <summary>
        ''' Result of CheckPresentationSlides. That method returns at the first problem it finds, so
        ''' at most one of TooSlide, LessSlide and UnorderedSlide is set, and ConfigurationOk is
        ''' True only when none is.
        ''' </summary>
        Public Structure SlideState
            Public TooSlide As Boolean
            Public LessSlide As Boolean
            Public UnorderedSlide As Boolean
            Public ConfigurationOk As Boolean
        End Structure
#End Region

#Region " TAG "
        Public Function TagPresentationSlides(ByRef oPresentation As Presentation) As Integer
            TraceHelp.DebutTrace(Me.GetType().ToString(), "TagPresentationSlides")
            Try
                ' The presentation-level value has no index; CountTag and CheckPresentationSlides
                ' look only at slides, so they never count it.
                oPresentation.Tags.Add("Identite", "JALRALOR")
                For i As Integer = 1 To oPresentation.Slides.Count
                    oPresentation.Slides(i).Tags.Add("Identite", "JALRALOR" & CStr(i))
                Next
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagPresentationSlides", "Count")
                ' Tagging does not change the slide count, so this equals the number of slides
                ' just tagged. It is the same quantity CheckPresentationSlides compares against as
                ' iStartSlidesCount.
                TagPresentationSlides = oPresentation.Slides.Count
            Catch exTechnic As WindowsApplicationException
                ' A WindowsApplicationException already carries its number, for example one raised
                ' by a nested call, so it is rethrown with a bare Throw that keeps its stack
                ' instead of being wrapped a second time.
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagPresentationSlides")
                Throw

            Catch ex As Exception
                ' Any other exception is wrapped with this method's number, logged and thrown, so
                ' callers only ever see WindowsApplicationException from here.
                Dim exApp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la fonction " & _
                    "TagPresentationSlides de la classe Tag", ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_TagPresentationSlides_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagPresentationSlides")
                Throw exApp
            End Try
        End Function
        ''' <summary>
        ''' Tags every shape on slide nNumSlide with its 1-based position. With bDetail set, each
        ''' group's members are also tagged through TagTree, starting at level 1 with the top-level
        ''' index as the path. Example: shape 3 is a group, and its item 1 gets "1JALRALOR1:3".
        ''' </summary>
        Public Sub TagShape(ByRef oPresentation As Presentation, ByVal nNumSlide As Integer, ByVal bDetail As Boolean)
            Dim oShape As Shape = Nothing
            TraceHelp.DebutTrace(Me.GetType().ToString(), "TagShape")
            Try
                Try
                    For i As Integer = 1 To oPresentation.Slides(nNumSlide).Shapes.Count
                        oPresentation.Slides(nNumSlide).Shapes(i).Tags.Add("Identite", "JALRALOR" & CStr(i))
                        If bDetail Then
                            ' Only groups are descended; every other shape keeps just its
                            ' top-level tag.
                            If oPresentation.Slides(nNumSlide).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                                oShape = oPresentation.Slides(nNumSlide).Shapes(i)
                                ' The index string starts the ascendant path, so every member's
                                ' tag names the top-level shape it sits under.
                                TagTree(oShape, i.ToString(), 1)
                            End If
                        End If
                    Next
                Catch exTechnic As WindowsApplicationException
                    TraceHelp.FinTrace(Me.GetType().ToString(), "TagShape")
                    Throw

                Catch ex As Exception
                    Dim exApp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
                    exApp.ErrorNumber = enuExceptionNumber.Tag_TagShape_Error
                    Trace.TraceError("Error : " & exApp.ToString())
                    TraceHelp.FinTrace(Me.GetType().ToString(), "TagShape")
                    Throw exApp
                End Try
            Finally
                ' oShape is only a loop-local handle; clearing it in Finally drops the reference
                ' on every exit path, including a throw.
                oShape = Nothing
            End Try
        End Sub
#End Region

#Region " TAG TREE "
        ''' <summary>
        ''' Tags every member of the group with its depth, its index inside the group, and the
        ''' comma-separated indexes of the enclosing groups. Example: top-level shape 3 is a group,
        ''' and its item 2 is also a group; item 4 of that inner group gets "2JALRALOR4:3,2".
        ''' </summary>
        Private Sub TagTree(ByVal oShape As Shape, ByVal sAscendant As String, ByVal Level As Integer)
            ' Rebuilt from sAscendant for each nested group, so siblings don't carry each other's
            ' indexes. Example: items 2 and 5 of group 3 are both groups, giving paths "3,2" and
            ' "3,5", not "3,2,5".
            Dim ssAscendant As String = ""
            TraceHelp.DebutTrace(Me.GetType().ToString(), "TagTree")
            Try
                For i As Integer = 1 To oShape.GroupItems.Count
                    ' The tag is written before recursing, so a group member keeps its own tag
                    ' even if tagging its children then fails.
                    oShape.GroupItems.Item(i).Tags.Add("Identite", CStr(Level) + "JALRALOR" + CStr(i) + ":" + sAscendant)
                    If oShape.GroupItems.Item(i).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        ssAscendant = sAscendant + "," + CStr(i)
                        ' Each level down adds one to Level and appends one index to the path. The
                        ' recursion ends at members that aren't groups.
                        TagTree(oShape.GroupItems.Item(i), ssAscendant, Level + 1)
                    End If
                Next
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagTree")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_TagTree_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagTree")
                Throw exApp
            End Try
        End Sub
#End Region

#Region " TAG DESIGN SLIDEMASTER "
        ' AJOUTE UN TAG ON RENVOIE LE NOMBRE DE TAGS 
        Public Function TagDesignSM(ByRef oPresentation As Presentation, Optional ByVal nNumMaster As Integer = 0) As Integer
            ' The return value counts every master shape tagged: across all designs when
            ' nNumMaster is 0, otherwise only in that 1-based design. CheckDesignSM compares its
            ' own tagged count against this figure as iShapeCount. Example: designs with 4 and 3
            ' master shapes give 7, and shape 2 of design 2 gets "JALRALOR2-2".
            Dim oShape As Shape = Nothing
            TraceHelp.DebutTrace(Me.GetType().ToString(), "TagDesignSM")
            ' Starts at 0, so a presentation with no designs, or a design whose master has no
            ' shapes, returns 0.
            TagDesignSM = 0
            Try
                If nNumMaster = 0 Then
                    For i As Integer = 1 To oPresentation.Designs.Count
                        For j As Integer = 1 To oPresentation.Designs(i).SlideMaster.Shapes.Count
                            TraceHelp.FinTrace(Me.GetType().ToString(), "TagDesignSM", "TagDesignSM")
                            TagDesignSM = TagDesignSM + 1
                            ' The design index is part of the value, so shapes at the same
                            ' position on different masters still get distinct tags.
                            oPresentation.Designs(i).SlideMaster.Shapes(j).Tags.Add("Identite", "JALRALOR" & CStr(i) & "-" & CStr(j))
                        Next
                    Next
                Else
                    ' A nonzero nNumMaster is used directly as a 1-based Designs index.
                    For j As Integer = 1 To oPresentation.Designs(nNumMaster).SlideMaster.Shapes.Count
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TagDesignSM", "TagDesignSM")
                        TagDesignSM = TagDesignSM + 1
                        oPresentation.Designs(nNumMaster).SlideMaster.Shapes(j).Tags.Add("Identite", "JALRALOR" & CStr(nNumMaster) & "-" & CStr(j))
                    Next
                End If
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagDesignSM")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la vérification de la fonction TagDesignSM de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_TagDesignSM_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagDesignSM")
                Throw exApp
            Finally
                oShape = Nothing
            End Try
        End Function
        'AJOUTE UN TAG
        Public Sub TagDesignLayoutSM(ByRef oPresentation As Presentation, Optional ByVal nNumMaster As Integer = 0)
            ' Tags only the first shape of each custom layout, with the layout's position alone
            ' and not the design's. CheckDesignLayoutSM and CountTaginCustomLayout read the same
            ' shape. Layouts at the same position in two designs therefore carry equal values.
            Dim oShape As Shape = Nothing
            TraceHelp.DebutTrace(Me.GetType().ToString(), "TagDesignLayoutSM")
            Try
                If nNumMaster = 0 Then
                    For i As Integer = 1 To oPresentation.Designs.Count
                        For j As Integer = 1 To oPresentation.Designs(i).SlideMaster.CustomLayouts.Count
                            ' Precondition: every custom layout has at least one shape, because
                            ' Shapes(1) is read without checking the count.
                            oPresentation.Designs(i).SlideMaster.CustomLayouts(j).Shapes(1).Tags.Add("Identite", "JALRALOR" & CStr(j))
                        Next
                    Next
                Else
                    For k As Integer = 1 To oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts.Count
                        oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts(k).Shapes(1).Tags.Add("Identite", "JALRALOR" & CStr(k))
                    Next
                End If
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagDesignLayoutSM")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la vérification de la fonction TagDesignLayoutSM de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_TagDesignLayoutSM_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagDesignLayoutSM")
                Throw exApp
            Finally
                oShape = Nothing
            End Try
        End Sub
        'AJOUTE UN TAG
        Public Function TagSlideMasterLayout(ByVal oCustomLayout As CustomLayout) As Integer
            ' Tags every shape of one custom layout with its 1-based position and returns how many
            ' were tagged. CheckPresentationSlideMasterLayout compares against that kind of count
            ' as iShapeLayout. On shape 1 this writes the same tag name that TagDesignLayoutSM
            ' uses.
            Dim iCountTag As Integer = 0
            TraceHelp.DebutTrace(Me.GetType().ToString(), "TagSlideMasterLayout")
            Try
                For i As Integer = 1 To oCustomLayout.Shapes.Count
                    oCustomLayout.Shapes(i).Tags.Add("Identite", "JALRALOR" & CStr(i))
                    iCountTag = iCountTag + 1
                Next
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagSlideMasterLayout", "iCountTag")
                TagSlideMasterLayout = iCountTag
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagSlideMasterLayout")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la vérification de la fonction TagSlideMasterLayout de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_TagSlideMasterLayout_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagSlideMasterLayout")
                Throw exApp
            End Try
        End Function
#End Region

#Region " TAG HANDOUT "
        ''' <summary>
        ''' Tags the handout master's shapes by 1-based position, in the same "JALRALOR&lt;n&gt;"
        ''' form as slide shapes.
        ''' </summary>
        Public Sub TagHandoutMaster(ByVal oPresentation As Presentation)
            TraceHelp.DebutTrace(Me.GetType().ToString(), "TagHandoutMaster")
            Try
                For i As Integer = 1 To oPresentation.HandoutMaster.Shapes.Count
                    oPresentation.HandoutMaster.Shapes(i).Tags.Add("Identite", "JALRALOR" & CStr(i))
                Next
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagHandoutMaster")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la vérification de la fonction TagHandoutMaster de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_TagHandoutMaster_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "TagHandoutMaster")
                Throw exApp
            End Try
        End Sub
#End Region

#Region " COUNT TAG "
        ''' <summary>
        ''' Counts slides whose tag starts with "JALRALOR". The position part is ignored, so
        ''' reordered slides still count. A value shorter than eight characters makes Substring
        ''' throw ArgumentOutOfRangeException; this is caught per slide, so that slide is skipped
        ''' instead of the count ending.
        ''' </summary>
        Public Function CountTag(ByVal oPresentation As Presentation) As Integer
            ' Left at Visual Basic's default of 0, so a presentation without slides returns 0.
            Dim iCount As Integer
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CountTag")
            Try
                For i As Integer = 1 To oPresentation.Slides.Count
                    Try
                        If CStr(oPresentation.Slides(i).Tags("Identite").Substring(0, 8)) = "JALRALOR" Then
                            iCount = iCount + 1
                        End If
                    Catch exTechnic As ArgumentOutOfRangeException
                    End Try
                Next
                Trace.TraceInformation("Retour" & iCount)
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTag", "iCount")
                CountTag = iCount
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTag")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la phase de vérification de la fonction CountTag du point : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CountTag_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTag")
                Throw exApp
            End Try
        End Function
#End Region

#Region " CHECK "

#Region " CHECK PRESENTATION "
        ''' <summary>
        ''' Compares the slides with iStartSlidesCount, the count at tagging time, in three steps
        ''' that each return on failure. It checks first for more slides than at the start, then for
        ''' too few slides carrying the prefix, then for a slide whose tag differs from its
        ''' position.
        ''' </summary>
        Public Function CheckPresentationSlides(ByVal oPresentation As Presentation, ByVal iStartSlidesCount As Integer) As SlideState
            Dim iSlidesCount As Integer = 0
            Dim iTagSlidesCount As Integer = 0
            Dim oSlideState As New SlideState
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckPresentationSlides")
            Try
                oSlideState.ConfigurationOk = True

                iSlidesCount = oPresentation.Slides.Count
                ' Example: 5 slides were tagged and there are now 6, which gives TooSlide at once,
                ' before any tag is read.
                If iSlidesCount > iStartSlidesCount Then
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlides", "diapo ajoutée")
                    Return oSlideState
                End If

                Try
                    ' Counts down from the starting number once per tagged slide, so what remains
                    ' is how many tagged slides are missing. Example: start 5, now 5 slides, one
                    ' of them without a prefixed tag, leaves 1, so a replaced slide shows up as
                    ' LessSlide.
                    iTagSlidesCount = iStartSlidesCount
                    For i As Integer = 1 To iSlidesCount
                        Try
                            ' Only the "JALRALOR" prefix is tested here; position is checked in
                            ' the last loop. A value shorter than eight characters throws
                            ' ArgumentOutOfRangeException in Substring, and that slide just isn't
                            ' counted.
                            If CStr(oPresentation.Slides(i).Tags("Identite").Substring(0, 8)) = "JALRALOR" Then
                                iTagSlidesCount = iTagSlidesCount - 1
                            End If
                        Catch exTechnic As ArgumentOutOfRangeException
                        End Try
                    Next
                Catch exTechnic As ArgumentOutOfRangeException
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlides", "présence diapo non taguée")
                    Return oSlideState
                End Try

                ' Reached only when there are no more slides than at the start. Example: start 5,
                ' one slide deleted and 4 tagged slides remain, leaving 1.
                If iTagSlidesCount > 0 Then
                    oSlideState.LessSlide = True
                    oSlideState.ConfigurationOk = False
                    TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlides", "diapo supprimée")
                    Return oSlideState
                End If

                ' A negative remainder means more prefixed slides than the starting count; it is
                ' reported as TooSlide.
                If iTagSlidesCount < 0 Then
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlides", "oSlideState")
                    Return oSlideState
                End If

                ' Slide i must carry "JALRALOR" & i. If slides 1 and 2 are swapped, slide 1
                ' carries "JALRALOR2", so the loop stops at i = 1.
                For i As Integer = 1 To iSlidesCount
                    Try
                        ' Here every slide carries the prefix and the count equals the start, so a
                        ' mismatch means a slide sits at a position other than the one it was
                        ' tagged at.
                        If Not CheckTag(oPresentation.Slides(i), "JALRALOR" & CStr(i)) Then
                            oSlideState.UnorderedSlide = True
                            oSlideState.ConfigurationOk = False
                            TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlides", "diapo désordonnées")
                            Return oSlideState
                        End If
                    Catch exTechnic As ArgumentOutOfRangeException
                    End Try
                Next
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlides")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationSlides_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlides")
                Throw exApp
            End Try
            ' Reached only when all three checks pass, so the returned state has ConfigurationOk
            ' True and no other flag set.
            TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlides")
            Return oSlideState
        End Function
        ''' <summary>
        ''' nNumMaster 0 checks every design; any other value checks only that 1-based design. iTAg
        ''' counts master shapes whose tag contains "JALRALOR". ValidSlide counts the shapes whose
        ''' tag equals the value for their current position.
        ''' </summary>
        Public Function CheckDesignSM(ByVal oPresentation As Presentation, ByVal iShapeCount As Integer, Optional ByVal nNumMaster As Integer = 0) As SlideMasterState
            ' Counted apart from ValidSlide so that shapes that are present but moved can be told
            ' apart from shapes that are missing.
            Dim iTAg As Integer = 0
            Dim oReturn As New SlideMasterState
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckDesignSM")
            Try
                oReturn.SlideMasterOk = True
                If nNumMaster = 0 Then
                    For i As Integer = 1 To oPresentation.Designs.Count
                        For j As Integer = 1 To oPresentation.Designs(i).SlideMaster.Shapes.Count
                            Try
                                ' IndexOf accepts the prefix anywhere in the value, so any tagged
                                ' shape counts here, while CheckTag below needs the exact
                                ' "JALRALOR<design>-<shape>" for the current position.
                                If oPresentation.Designs(i).SlideMaster.Shapes(j).Tags("Identite").IndexOf("JALRALOR") <> -1 Then
                                    iTAg = iTAg + 1
                                End If
                            Catch exTechnic As ArgumentOutOfRangeException
                            End Try
                            If CheckTag(oPresentation.Designs(i).SlideMaster.Shapes(j), "JALRALOR" & CStr(i) & "-" & CStr(j)) Then
                                oReturn.ValidSlide = oReturn.ValidSlide + 1
                            End If
                        Next
                    Next
                Else
                    For j As Integer = 1 To oPresentation.Designs(nNumMaster).SlideMaster.Shapes.Count
                        Try
                            If oPresentation.Designs(nNumMaster).SlideMaster.Shapes(j).Tags("Identite").IndexOf("JALRALOR") <> -1 Then
                                iTAg = iTAg + 1
                            End If
                        Catch exTechnic As ArgumentOutOfRangeException
                        End Try
                        If CheckTag(oPresentation.Designs(nNumMaster).SlideMaster.Shapes(j), "JALRALOR" & CStr(nNumMaster) & "-" & CStr(j)) Then
                            oReturn.ValidSlide = oReturn.ValidSlide + 1
                        End If
                    Next
                End If

                ' Example: TagDesignSM tagged 6 shapes on a single master and shape 2 is then
                ' deleted. Shapes 3 to 6 move to positions 2 to 5, so iTAg is 5 but only shape 1
                ' still matches. ValidSlide is 1, which gives UnorderedShape.
                If oReturn.ValidSlide < iTAg Then
                    oReturn.UnorderedShape = True
                    Trace.TraceInformation("Retour UnorderedShape : True")
                    oReturn.SlideMasterOk = False
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                End If
                ' In the same example, 5 tagged shapes against an iShapeCount of 6 also clear
                ' SlideMasterOk. A new untagged shape at the last position leaves iTAg and every
                ' earlier match unchanged, so it passes both tests.
                If iTAg < iShapeCount Then
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                    oReturn.SlideMasterOk = False
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDesignSM", "oReturn")
                CheckDesignSM = oReturn
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDesignSM")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la phase la fonction CheckDesignSM de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CheckDesignSM_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDesignSM")
                Throw exApp
            End Try
        End Function
        ''' <summary>
        ''' Checks the first shape of each custom layout against "JALRALOR&lt;layout&gt;", the value
        ''' TagDesignLayoutSM writes. Unlike CheckDesignSM it takes no expected count: every layout
        ''' must be tagged, so a layout without the prefix, such as one added since tagging, clears
        ''' SlideMasterOk.
        ''' </summary>
        Public Function CheckDesignLayoutSM(ByRef oPresentation As Presentation, Optional ByVal nNumMaster As Integer = 0) As SlideMasterState
            Dim iTAg As Integer = 0
            Dim iTAgStart As Integer = 0
            Dim oReturn As New SlideMasterState
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckDesignLayoutSM")
            Try
                oReturn.SlideMasterOk = True
                If nNumMaster = 0 Then
                    For i As Integer = 1 To oPresentation.Designs.Count
                        ' Remembers the running total so that the test after the inner loop counts
                        ' only this design's tagged layouts. Example: design 1 has 3 layouts, all
                        ' tagged; design 2 has 4, one of them untagged. Design 1 gives 3 - 0 = 3
                        ' and passes; design 2 gives 6 - 3 = 3, which is less than 4, so it fails.
                        iTAgStart = iTAg
                        For j As Integer = 1 To oPresentation.Designs(i).SlideMaster.CustomLayouts.Count
                            Try
                                If oPresentation.Designs(i).SlideMaster.CustomLayouts(j).Shapes(1).Tags("Identite").IndexOf("JALRALOR") <> -1 Then
                                    iTAg = iTAg + 1
                                End If
                            Catch exTechnic As ArgumentOutOfRangeException
                            End Try
                            ' Position only, without the design index, as TagDesignLayoutSM writes
                            ' it. Example: layouts tagged 1, 2, 3 reordered to 3, 1, 2 match
                            ' nowhere, so ValidSlide stays 0 against iTAg 3 and UnorderedShape is
                            ' set below.
                            If CheckTag(oPresentation.Designs(i).SlideMaster.CustomLayouts(j).Shapes(1), "JALRALOR" & CStr(j)) Then
                                oReturn.ValidSlide = oReturn.ValidSlide + 1
                            End If
                        Next
                        If iTAg - iTAgStart < oPresentation.Designs(i).SlideMaster.CustomLayouts.Count Then
                            Trace.TraceInformation("Retour SlideMasterOk : False")
                            oReturn.SlideMasterOk = False
                        End If
                    Next
                Else
                    For j As Integer = 1 To oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts.Count
                        Try
                            If oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts(j).Shapes(1).Tags("Identite").IndexOf("JALRALOR") <> -1 Then
                                iTAg = iTAg + 1
                            End If
                        Catch exTechnic As ArgumentOutOfRangeException
                        End Try
                        If CheckTag(oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts(j).Shapes(1), "JALRALOR" & CStr(j)) Then
                            oReturn.ValidSlide = oReturn.ValidSlide + 1
                        End If
                    Next
                    ' With one design checked, iTAg holds only that design's layouts, so no start
                    ' offset is needed.
                    If iTAg < oPresentation.Designs(nNumMaster).SlideMaster.CustomLayouts.Count Then
                        Trace.TraceInformation("Retour SlideMasterOk : False")
                        oReturn.SlideMasterOk = False
                    End If
                End If

                ' Applies to both branches: ValidSlide and iTAg are totals over every design
                ' checked.
                If oReturn.ValidSlide < iTAg Then
                    oReturn.UnorderedShape = True
                    Trace.TraceInformation("Retour UnorderedShape : True")
                    oReturn.SlideMasterOk = False
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                End If
                Trace.TraceInformation("Retour SlideMasterOk : True")
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDesignLayoutSM", "oReturn")
                CheckDesignLayoutSM = oReturn
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDesignLayoutSM")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la vérification de la fonction CheckDesignLayoutSM de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CheckDesignLayoutSM_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDesignLayoutSM")
                Throw exApp
            End Try
        End Function
        ''' <summary>
        ''' Counts the shapes of one custom layout whose tag equals their current position, and
        ''' returns False when fewer than iShapeLayout match. Example: iShapeLayout 4 and shape 2
        ''' removed, so shapes 3 and 4 move down and only shape 1 matches; 1 is less than 4, so the
        ''' result is False.
        ''' </summary>
        Public Function CheckPresentationSlideMasterLayout(ByVal oCustomLayout As CustomLayout, ByVal iShapeLayout As Integer) As Boolean
            Dim iTAg As Integer = 0
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckPresentationSlideMasterLayout")
            Try
                For i As Integer = 1 To oCustomLayout.Shapes.Count
                    If CheckTag(oCustomLayout.Shapes(i), "JALRALOR" & CStr(i)) Then
                        iTAg = iTAg + 1
                    End If
                Next
                If iTAg < iShapeLayout Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlideMasterLayout", "False")
                    Return False
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlideMasterLayout", "True")
                Return True
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlideMasterLayout")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la phase la fonction CheckPresentationSlideMasterLayout de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationSlideMasterLayout_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationSlideMasterLayout")
                Throw exApp
            End Try
        End Function
        '  CheckPresentationShape CONTROLE LA PRESENCE D'UNE SHAPE
        Public Function CheckPresentationShape(ByVal oPresentation As Presentation, ByVal iNumSlide As Integer, ByVal sFrameName As String, Optional ByVal bGroup As Boolean = False) As ShapeState
            ' Looks on slide iNumSlide for a shape whose tag equals sFrameName exactly. It
            ' searches the top level first and, with bGroup set, the members of each group at any
            ' depth through FindShape. The search stops at the first hit in top-level order.
            Dim iSize As Integer
            ' Declared outside the loop so its value survives it: after an Exit For it holds the
            ' matching index, and after a full pass it holds iSize + 1.
            Dim i As Integer
            Dim oShape As Shape = Nothing
            Dim oShapeState As New ShapeState
            Dim oShapeLocalState As New ShapeState
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckPresentationShape")
            Try
                iSize = oPresentation.Slides(iNumSlide).Shapes.Count
                For i = 1 To iSize
                    ' A top-level match leaves ShapeLevel at its default of 0.
                    If CheckTag(oPresentation.Slides(iNumSlide).Shapes(i), sFrameName) Then
                        Exit For
                    End If
                    If bGroup Then
                        If oPresentation.Slides(iNumSlide).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                            oShape = oPresentation.Slides(iNumSlide).Shapes(i)
                            For j As Integer = 1 To oShape.GroupItems.Count
                                ' Direct members of a group start at level 1; FindShape descends
                                ' further on its own.
                                oShapeLocalState = FindShape(oShape.GroupItems(j), sFrameName, 1)
                                If oShapeLocalState.ShapeFound = True Then
                                    oShapeState.ShapeFound = True
                                    oShapeState.ShapeLevel = oShapeLocalState.ShapeLevel
                                    Exit For
                                End If
                            Next
                        End If
                        ' Leaves the outer loop with i still on the group, so ShapeIndex and
                        ' AutoShapeType below describe the group, not the member that matched.
                        If oShapeState.ShapeFound Then
                            Exit For
                        End If
                    End If
                Next i
                ' Example: with 4 shapes and no match the loop ends with i = 5, so LessShape is
                ' set. An empty slide gives iSize 0 and i 1, with the same outcome.
                If iSize < i Then
                    oShapeState.LessShape = True
                    oShapeState.ShapeLevel = 0
                Else
                    oShapeState.ShapeFound = True
                    oShapeState.ShapeIndex = i
                    oShapeState.AutoShapeType = oPresentation.Slides(iNumSlide).Shapes(i).AutoShapeType
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationShape", "oReturn")
                CheckPresentationShape = oShapeState
            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationShape")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationShape_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckPresentationShape")
                Throw exApp
            Finally
                oShape = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns True only when the slide's Identite tag equals sTagSlide exactly. An
        ''' ArgumentOutOfRangeException while reading the tag means no match rather than an error,
        ''' so callers can test every position without guarding each call.
        ''' </summary>
        Public Function CheckTag(ByVal oSlide As Slide, ByVal sTagSlide As String) As Boolean
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckTag")
            Try
                If oSlide.Tags("Identite") = sTagSlide Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag", "True")
                    Return True
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag", "False")
                Return False
            Catch exTechnic As ArgumentOutOfRangeException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag", "False")
                Return False

            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la phase de vérification de la fonction CheckTag de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CheckTag1_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag")
                Throw exApp
            End Try
        End Function
        ''' <summary>
        ''' Shape counterpart of the overload above, with the same rules. TagShape, TagTree and the
        ''' master, layout and handout methods write the values it reads.
        ''' </summary>
        Public Function CheckTag(ByVal oShape As Shape, ByVal sTagShape As String) As Boolean
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckTag")
            Try
                If oShape.Tags("Identite") = sTagShape Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag", "True")
                    Return True
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag", "False")
                Return False
            Catch exTechnic As ArgumentOutOfRangeException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag", "False")
                Return False

            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la phase de vérification de la fonction CheckTag de la classe : " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CheckTag2_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CheckTag")
                Throw exApp
            End Try
        End Function

#End Region

#Region " RECURSIVE FIND SHAPE "
        ' CETTE FONCTION RECHERCHE RECURSIVE UNE SHAPE A PARTIR D'UN TAG SANS CONNAITRE SON INDEX DANS 
        ' LES GROUPITEMS
        ' FONCTION RECURSIVE
        Private Function FindShape(ByVal oShape As Shape, ByVal sName As String, ByVal iLevel As Integer) As ShapeState
            ' Depth-first: oShape itself is tested first. If it is a group, each member is then
            ' searched in order at iLevel + 1, stopping at the first member under which a match
            ' was found.
            Dim i As Integer
            Dim oReturnState As New ShapeState
            TraceHelp.DebutTrace(Me.GetType().ToString(), "FindShape")
            Try
                If CheckTag(oShape, sName) Then
                    oReturnState.ShapeFound = True
                    Trace.TraceInformation("Retour ShapeFound : True")
                    ' A direct hit reports the level this call was given; CheckPresentationShape
                    ' passes 1 for a group's direct members.
                    oReturnState.ShapeLevel = iLevel
                    TraceHelp.FinTrace(Me.GetType().ToString(), "FindShape", "oReturn")
                    Return oReturnState
                End If
                ' When sName is one of these type names it has still been compared as a tag above.
                ' The counters only record whether oShape itself is of that type, 0 or 1, because
                ' the children's counts are not added to this result.
                If sName = "msoFreeform" Then
                    If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoFreeform Then
                        oReturnState.ShapeFreeFormCount = oReturnState.ShapeFreeFormCount + 1
                    End If
                End If
                If sName = "msoShapeHorizontalScroll" Then
                    If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape And oShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeHorizontalScroll Then
                        oReturnState.ShapeHorizontalScrollCount = oReturnState.ShapeHorizontalScrollCount + 1
                    End If
                End If
                If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                    For i = 1 To oShape.GroupItems.Count
                        Dim oReturnLocal As ShapeState = FindShape(oShape.GroupItems(i), sName, iLevel + 1)
                        ' Overwritten by each child in turn, so it ends True only if the loop
                        ' stopped on a match.
                        oReturnState.ShapeFound = oReturnLocal.ShapeFound
                        If oReturnState.ShapeFound Then
                            ' Reports one level below this call, whatever depth the match lay at,
                            ' because each caller replaces the level returned to it. Example: a
                            ' match three levels down under a level-1 member comes back as 2.
                            oReturnState.ShapeLevel = iLevel + 1
                            Exit For
                        End If
                    Next
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "FindShape", "oReturn")
                Return oReturnState
            Catch exTechnic As ArgumentOutOfRangeException
                ' An ArgumentOutOfRangeException here ends this branch of the search as not found
                ' instead of failing the caller's search.
                oReturnState.ShapeFound = False
                Trace.TraceInformation("Retour ShapeFound : False")
                TraceHelp.FinTrace(Me.GetType().ToString(), "FindShape", "oReturn")
                Return oReturnState

            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "FindShape")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                                                           Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_FindShape_Error
                Trace.TraceError("Error : " & exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "FindShape")
                Throw exApp
            End Try
        End Function
#End Region

#Region " COUNT TAG SHAPE "
        ''' <summary>
        ''' Counts top-level shapes on slide iNumSlide whose tag equals sName exactly, without
        ''' looking inside groups. oShape is written only on a match: with no match it keeps what
        ''' the caller passed, and with several matches it ends as the highest-indexed one.
        ''' </summary>
        Public Function CountTagShape(ByVal oPresentation As Presentation, ByVal iNumSlide As Integer, ByVal sName As String, Optional ByRef oShape As Shape = Nothing) As Integer
            Dim iCount As Integer
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CountTagShape")
            Try
                For i As Integer = 1 To oPresentation.Slides(iNumSlide).Shapes.Count
                    If CheckTag(oPresentation.Slides(iNumSlide).Shapes(i), sName) Then
                        iCount = iCount + 1
                        oShape = oPresentation.Slides(iNumSlide).Shapes(i)
                    End If
                Next i
                Trace.TraceInformation("Retour " & iCount)
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTagShape", "iCount")
                CountTagShape = iCount

            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTagShape")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la vérification de la fonction CountTagShape de la class " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CountTagShape_Error
                Trace.TraceError("Error : " + exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTagShape")
                Throw exApp
            End Try

        End Function
#End Region

#Region " COUNT TAG CUSTOM NEW LAYOUT "
        ''' <summary>
        ''' Counts the custom layouts of one design whose first shape's tag starts with "JALRALOR".
        ''' bNewCustomLayout is only ever set to True here, when a value is shorter than eight
        ''' characters and Substring throws, so the caller must pass False to learn about this call
        ''' alone.
        ''' </summary>
        Public Function CountTaginCustomLayout(ByVal oMaster As Design, Optional ByRef bNewCustomLayout As Boolean = False) As Integer
            Dim iCount As Integer
            TraceHelp.DebutTrace(Me.GetType().ToString(), "CountTaginCustomLayout")
            Try
                For i As Integer = 1 To oMaster.SlideMaster.CustomLayouts.Count
                    Try
                        If CStr(oMaster.SlideMaster.CustomLayouts(i).Shapes(1).Tags("Identite").Substring(0, 8)) = "JALRALOR" Then
                            iCount = iCount + 1
                        End If
                    Catch exTechnic As ArgumentOutOfRangeException
                        bNewCustomLayout = True
                    End Try
                Next
                Trace.TraceInformation("Retour " & iCount)
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTaginCustomLayout", "iCount")
                CountTaginCustomLayout = iCount

            Catch exTechnic As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTaginCustomLayout")
                Throw

            Catch ex As Exception
                Dim exApp As WindowsApplicationException = New WindowsApplicationException(
                "Une erreur est survenue durant la vérification de la fonction CountTaginCustomLayout de la class " & Me.GetType().ToString(), ex)
                exApp.ErrorNumber = enuExceptionNumber.Tag_CountTaginCustomLayout_Error
                Trace.TraceError("Error : " + exApp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "CountTaginCustomLayout")
                Throw exApp
            End Try
        End Function
#End Region

#End Region

    End Class

End Namespace
