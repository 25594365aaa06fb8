Imports Microsoft.Office.Core

''' <summary>
''' Each group of Word exercises run twice in a row: the first time the learner's action is made on
''' the Word stand-in and the unit gives 100 with its well-done message; the second time nothing is
''' done and it gives 0 with its first failing message.
''' </summary>
Public Class ExerciseTests

    ''' <summary>
    ''' Lists the unit twice, so the first cmdNext tests the first copy after the learner's action,
    ''' and the second tests the second copy with nothing done. Results follow the order of the
    ''' AskServer calls, so index 0 is the done run and index 1 is the not-done run. The expected 0
    ''' holds only if the second copy does not carry over the first copy's change.
    ''' </summary>
    Private Shared Sub DoneThenNotDone(unit As String, learnerAction As Action(Of WordRun), firstFailure As String)
        Using run As New WordRun
            run.Start(unit, unit)
            learnerAction(run)
            run.Click("cmdNext")
            run.Click("cmdNext")
            ' The message joins every exception the component reported, so a failing assert shows
            ' all of them and not just the first.
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal({100, 0}, run.Results.Select(Function(r) r.Score))
            ' Only the opening word of the well-done message is fixed. The rest of that message is
            ' not checked.
            Assert.StartsWith("Bravo", run.Results(0).Message)
            Assert.Equal(firstFailure, run.Results(1).Message)
            ' QuitMode stays at -1 until the component raises Quit. So 3 here also proves the
            ' component quit once the two-unit list was used up.
            Assert.Equal(3, run.QuitMode)
        End Using
    End Sub

    <Fact>
    Public Sub FormattingMarksShownAU3x5104()
        ' ShowAll is the window view's setting for showing every formatting mark.
        DoneThenNotDone("AU3x5104", Sub(run) run.Word.ActiveWindow.View.ShowAll = True,
                        "Les marques de mise en forme ne sont pas toutes affichées.")
    End Sub

    <Fact>
    Public Sub FirstRowBottomBorderAndShadingAU3x5506()
        DoneThenNotDone("AU3x5506",
                        Sub(run)
                            ' Word collections are 1-based, so this is the first row of the first
                            ' table. Every cell of that row loses its top, left and right lines
                            ' and gets a bottom border with only its width set.
                            For Each cell As Cell In run.Document.Tables(1).Rows(1).Cells
                                cell.Borders(WdBorderType.wdBorderTop).LineStyle = WdLineStyle.wdLineStyleNone
                                cell.Borders(WdBorderType.wdBorderLeft).LineStyle = WdLineStyle.wdLineStyleNone
                                cell.Borders(WdBorderType.wdBorderRight).LineStyle = WdLineStyle.wdLineStyleNone
                                cell.Borders(WdBorderType.wdBorderBottom).LineWidth = WdLineWidth.wdLineWidth300pt
                                cell.Shading.BackgroundPatternColor = CType(-704577537, WdColor)
                            Next
                        End Sub,
                        "La bordure inférieure de 3 pt manque sous une cellule de la première ligne.")
    End Sub

    <Fact>
    Public Sub PageNumberBoxBelowThePictureAU3x5610()
        DoneThenNotDone("AU3x5610",
                        Sub(run)
                            Dim picture As Shape = run.Document.Shapes(1)
                            ' The arguments are orientation 1 (horizontal text), left 500, top,
                            ' width 40 and height 30, in points. The top is 20 points below the
                            ' picture's bottom edge: a picture at top 100 with height 200 puts the
                            ' box at 320.
                            Dim box As Shape = run.Document.Sections(1).Footers(WdHeaderFooterIndex.wdHeaderFooterPrimary).Shapes.AddTextbox(1, 500, picture.Top + picture.Height + 20, 40, 30)
                            box.TextFrame.TextRange.Text = "1 | Album"
                        End Sub,
                        "Aucun numéro de page n'a été inséré.")
    End Sub

    <Fact>
    Public Sub IfThenElseMergeRuleAU3x5713()
        DoneThenNotDone("AU3x5713",
                        Sub(run)
                            Dim doc As Document = run.Document
                            ' With wdFieldEmpty, Word takes the field type from the code text,
                            ' here IF. The field replaces the range of the third paragraph.
                            doc.Fields.Add(doc.Paragraphs(3).Range, WdFieldType.wdFieldEmpty, "IF { MERGEFIELD Jour } = 1 ""Vendredi"" ""Samedi""")
                        End Sub,
                        "Aucune règle Si...Alors...Sinon n'a été insérée.")
    End Sub

    <Fact>
    Public Sub OddAndEvenHeadersAU3x5804()
        DoneThenNotDone("AU3x5804",
                        Sub(run)
                            Dim doc As Document = run.Document
                            ' Word's integer booleans: 0 is False and -1 is True. The expected
                            ' failure message shows that the unit reports the first-page setting
                            ' first when nothing is done.
                            doc.PageSetup.DifferentFirstPageHeaderFooter = 0
                            doc.PageSetup.OddAndEvenPagesHeaderFooter = -1
                            ' Unlinking gives the second section's even-page header its own
                            ' content instead of the first section's.
                            doc.Sections(2).Headers(WdHeaderFooterIndex.wdHeaderFooterEvenPages).LinkToPrevious = False
                        End Sub,
                        "La première page est encore différente.")
    End Sub

    <Fact>
    Public Sub AutoRecoverEveryFiveMinutesAU3x5915()
        ' SaveInterval is the AutoRecover period in minutes.
        DoneThenNotDone("AU3x5915", Sub(run) run.Word.Options.SaveInterval = 5,
                        "L'enregistrement automatique n'est pas activé.")
    End Sub

End Class
