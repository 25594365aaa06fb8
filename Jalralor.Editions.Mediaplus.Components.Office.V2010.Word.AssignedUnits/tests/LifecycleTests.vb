Imports System.Diagnostics

''' <summary>
''' Every unit of the component through its six phases, and the PreTest branches that send the
''' learner back: the working document closed, Word closed.
''' </summary>
Public Class LifecycleTests

    ''' <summary>
    ''' Twenty class names, passed to Start in this order. Results(6) further down is therefore the
    ''' seventh, AU3x588001.
    ''' </summary>
    Private Shared ReadOnly AllUnits As String() = {
        "AU3x5104", "AU3x5506", "AU3x5610", "AU3x5713", "AU3x5804", "AU3x5915",
        "AU3x588001", "AU3x588002", "AU3x588003", "AU3x588004", "AU3x588005", "AU3x588006", "AU3x588007",
        "AU3x588008", "AU3x588009", "AU3x588010", "AU3x588011", "AU3x588012", "AU3x588013", "AU3x599016"}

    <Fact>
    Public Sub EveryUnitRunsItsSixPhasesAndTheListEndsWithQuit()
        Using run As New WordRun
            run.Start(AllUnits)
            ' Each cmdNext tests the current unit and moves to the next one. The twentieth click
            ' ends the list, which raises Quit.
            For i As Integer = 1 To AllUnits.Length
                run.Click("cmdNext")
            Next
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            ' No message box opened at any point of the run.
            Assert.Empty(run.Dialogs)
            ' Exactly one AskServer call per unit.
            Assert.Equal(AllUnits.Length, run.Asked.Count)
            Assert.Equal(3, run.QuitMode)
            ' Nothing was done: no unit gives points (the animated units' pages have no browser engine here).
            Assert.All(run.Results, Sub(r) Assert.Equal(0, r.Score))
            ' The seventh unit's first failing message.
            Assert.Equal("La manipulation demandée n'a pas été réalisée.", run.Results(6).Message)
            ' Word is closed with the component.
            Dim word As Process = run.WordProcess
            run.Manager.Dispose()
            Assert.True(word.HasExited)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWorkingDocumentStartsTheUnitAgain()
        Using run As New WordRun
            run.Start("AU3x5104")
            ' Closing the document from outside Word before validating is the case under test.
            run.Document.Close()
            run.Click("cmdNext")
            Assert.Equal({"Le document de travail a été fermé. L'exercice va recommencer."}, run.Dialogs)
            ' Nothing was sent to the server: the closed document gave no result.
            Assert.Empty(run.Asked)
            ' The unit started again on a new copy of its file.
            Assert.Equal("Marques de mise en forme.docx", run.Document.Name)
            run.Word.ActiveWindow.View.ShowAll = True
            run.Click("cmdNext")
            ' Single proves the restart sent no result of its own, only the validated one.
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingWordStartsTheUnitAgainInANewWord()
        Using run As New WordRun
            run.Start("AU3x5915")
            Dim first As Microsoft.Office.Interop.Word.Application = run.Word
            ' A reference to the first Word is kept so the test can check that a different
            ' application object replaced it.
            first.Quit()
            run.Click("cmdNext")
            Assert.Equal({"Word a été fermé. L'exercice va recommencer."}, run.Dialogs)
            Assert.NotSame(first, run.Word)
            Assert.False(run.WordProcess.HasExited)
            ' The new application has its own live WINWORD process.
            Assert.Contains(Process.GetProcessesByName("WINWORD"), Function(p) p.Id = run.WordProcess.Id)
            run.Word.Options.SaveInterval = 5
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub AnotherActiveDocumentMakesTheLearnerWaitThenCloseIt()
        Using run As New WordRun
            run.Start("AU3x5104")
            Dim working As Document = run.Document
            ' Adding a document makes it the active one, so the working document loses that place
            ' without being closed.
            Dim other As Document = run.Word.Documents.Add()
            run.Click("cmdNext")
            Assert.Equal({"Le document de travail n'est plus le document actif. Affichez-le à nouveau avant de valider."}, run.Dialogs)
            Assert.Empty(run.Asked)
            ' The working document is activated again before the learner acts, so the next click
            ' can be scored.
            working.Activate()
            working.ActiveWindow.View.ShowAll = True
            run.Click("cmdNext")
            ' Scored, then held until the learner closes the other document.
            Assert.Equal(100, Assert.Single(run.Results).Score)
            Assert.Equal("Des documents sont encore ouverts dans Word. Fermez-les puis cliquez à nouveau.", run.Dialogs.Last())
            ' The Quit event has not fired yet: the component holds after scoring while other
            ' documents stay open.
            Assert.Equal(-1, run.QuitMode)
            other.Close()
            ' With the other document closed, the same button now lets the component quit.
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(3, run.QuitMode)
        End Using
    End Sub

    <Fact>
    Public Sub ChangingTheHeaderTextStartsTheUnitAgainOnAFreshCopy()
        Using run As New WordRun
            run.Start("AU3x5804")
            ' The header is changed beyond what the unit asks for.
            run.Document.Sections(1).Headers(WdHeaderFooterIndex.wdHeaderFooterPrimary).Range.Text = "Mon rapport"
            run.Click("cmdNext")
            Assert.Equal({"Le document de travail a été modifié au-delà de ce qui était demandé. L'exercice va recommencer."}, run.Dialogs)
            Assert.Empty(run.Asked)
            ' A header range's text ends with its paragraph mark (vbCr). The original text proves
            ' a fresh copy of the file was opened.
            Assert.Equal("Rapport annuel" & vbCr, run.Document.Sections(1).Headers(WdHeaderFooterIndex.wdHeaderFooterPrimary).Range.Text)
        End Using
    End Sub

End Class
