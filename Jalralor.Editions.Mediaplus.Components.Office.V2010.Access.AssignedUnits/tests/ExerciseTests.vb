Imports Microsoft.Office.Interop.Access

''' <summary>
''' Each group of Access exercises run twice in a row: the first time the learner's action is made on
''' the Access stand-in and the unit gives 100 with its well-done message; the second time nothing is
''' done and it gives 0 with its first failing message.
''' </summary>
Public Class ExerciseTests

    ''' <summary>
    ''' Passing the unit twice gives the component a two-unit list in which both entries are the
    ''' same class, so one run covers both cases: the first copy is tested after learnerAction and
    ''' the second with nothing done, and firstFailure must equal the second result's message
    ''' exactly.
    ''' </summary>
    Private Shared Sub DoneThenNotDone(unit As String, learnerAction As Action(Of AccessRun), firstFailure As String)
        Using run As New AccessRun
            ' AccessRun.Start builds one UnitArgs per name, so the same class name appears twice,
            ' with Reference "1x5101" and so on for each.
            run.Start(unit, unit)
            learnerAction(run)
            ' The first click tests the copy the action was done on and starts the second copy;
            ' the second click tests that copy and, since it is the last unit, ends with the
            ' component quitting.
            run.Click("cmdNext")
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            ' A message box here would mean a PreTest branch stopped a unit instead of grading it,
            ' so the list must stay empty.
            Assert.Empty(run.Dialogs)
            ' Results takes, from each AskServer call, the last unit whose state is Result, so the
            ' two clicks give exactly two scores in order.
            Assert.Equal({100, 0}, run.Results.Select(Function(r) r.Score))
            Assert.StartsWith("Bravo", run.Results(0).Message)
            Assert.Equal(firstFailure, run.Results(1).Message)
            ' The Quit event must have fired after the last unit; LifecycleTests expects the same
            ' mode 3 after the full list.
            Assert.Equal(3, run.QuitMode)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseOpenedAU1x5101()
        ' The database is opened from the Access2010 subfolder of the temporary personal folder
        ' that AccessRun creates and deletes.
        DoneThenNotDone("AU1x5101",
                        Sub(run) run.Access.OpenCurrentDatabase(Path.Combine(run.PersonalFolder, "Access2010", "AU1x5101.accdb")),
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub ClientsFilteredOnTheCityAU1x5112()
        DoneThenNotDone("AU1x5112",
                        Sub(run)
                            Dim sheet As Form = run.Access.Screen.ActiveDatasheet
                            ' The filter uses bracketed [Table].[Field] syntax, and the doubled
                            ' quotes put the literal Lyon inside the Visual Basic string.
                            sheet.Filter = "([Clients].[Ville]=""Lyon"")"
                            sheet.FilterOn = True
                        End Sub,
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub OrdersTableRedesignedAU1x5202()
        DoneThenNotDone("AU1x5202",
                        Sub(run)
                            ' The design is changed through DAO on the learner's open database,
                            ' and the unit reads these changes when Test runs.
                            Dim fields As Dao.Fields = run.Database.TableDefs("Commandes").Fields
                            fields.Delete("CodeClient")
                            fields.Delete("Vendeur")
                            fields("Reglement").Type = Dao.DataTypeEnum.dbBoolean
                        End Sub,
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub FormControlsDisabledAU1x5304()
        DoneThenNotDone("AU1x5304",
                        Sub(run)
                            For Each control As Control In run.Access.Forms("FormSaisie").Controls
                                ' Every control on FormSaisie is cast to TextBox, so this action
                                ' needs a form that holds only text boxes; any other control
                                ' throws InvalidCastException.
                                CType(control, TextBox).Enabled = False
                            Next
                        End Sub,
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub MarkedLabelDeletedAU1x5402()
        DoneThenNotDone("AU1x5402",
                        Sub(run) run.Access.DeleteControl("FormClients", "Nom_Etiquette"),
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub ThreeOfTheFourLabelsSelectedAU1x5420()
        ' This unit runs once because selecting three of the four labels is only part of the task,
        ' and only the failure message of the single result is checked.
        Using run As New AccessRun
            run.Start("AU1x5420")
            ' The labels are looked up in the header section of the report's first grouping level.
            Dim header As Section = run.Access.Reports("EtatClients").Section(AcSection.acGroupLevel1Header)
            For Each name As String In {"Etiquette2", "Etiquette3", "Etiquette4"}
                CType(header.Controls(name), Label).InSelection = True
            Next
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal("Réponse A : la manipulation demandée n'a pas été réalisée.", Assert.Single(run.Results).Message)
        End Using
    End Sub

    <Fact>
    Public Sub ReportPreviewedAU1x5502()
        DoneThenNotDone("AU1x5502",
                        Sub(run) run.Access.DoCmd.OpenReport("EtatClients", AcView.acViewPreview),
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub QueryRunAU1x5604()
        DoneThenNotDone("AU1x5604",
                        Sub(run) run.Access.DoCmd.OpenQuery("ReqClients", AcView.acViewNormal),
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub ClientsCountedByDepartmentAU1x5610()
        ' For this unit the first failing message is response B, not response A as for the other
        ' units.
        DoneThenNotDone("AU1x5610",
                        Sub(run) run.Database.QueryDefs("ReqCompteDept").SQL = "SELECT Clients.Departement, Count(Clients.CodeClient) AS NbClients FROM Clients GROUP BY Clients.Departement;",
                        "Réponse B : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub DuplicateClientsFoundByALaterQueryAU1x5614()
        DoneThenNotDone("AU1x5614",
                        Sub(run)
                            ' A first grouped query with a count filter but no subquery, then the right one.
                            run.Database.QueryDefs("ReqClients").SQL = "SELECT Clients.Ville, Count(*) AS Nb FROM Clients GROUP BY Clients.Ville HAVING Count(*)>1;"
                            ' The subquery is correlated on Adresse, so a name counts only when
                            ' both Nom and Adresse repeat; the earlier ReqClients query, which is
                            ' grouped on Ville with no subquery, must not keep the unit from
                            ' finding this one.
                            run.Database.QueryDefs("ReqSupClients").SQL = "SELECT Clients.Nom, Clients.Adresse FROM Clients WHERE Clients.Nom In (SELECT Nom FROM Clients As Tmp GROUP BY Nom,Adresse HAVING Count(*)>1 And Adresse = Clients.Adresse);"
                        End Sub,
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

    <Fact>
    Public Sub PivotColumnsGroupedByWeeksAU1x5620()
        DoneThenNotDone("AU1x5620",
                        Sub(run)
                            ' PivotTable is held as Object, so the lowercase member names below
                            ' are resolved late, at run time.
                            Dim pivot As Object = run.Access.Screen.ActiveDatasheet.PivotTable
                            ' 5: by weeks, in the pivot table's own numbering
                            pivot.activedata.columnaxis.fields.item(0).groupon = 5
                        End Sub,
                        "Réponse A : la manipulation demandée n'a pas été réalisée.")
    End Sub

End Class
