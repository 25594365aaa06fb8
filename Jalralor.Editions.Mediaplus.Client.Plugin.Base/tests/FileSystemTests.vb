Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' How the units lay out the learner's working files: a copy of the exercise's source files into
''' the learner's folder, and the unzipping of an archive.
''' </summary>
Public Class FileSystemTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, so tests running in parallel never share
    ''' files.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "PluginBaseTests." & Guid.NewGuid().ToString("N"))
    Private ReadOnly source As String = Path.Combine(root, "Sources")
    Private ReadOnly learner As String = Path.Combine(root, "Learner")

    Public Sub New()
        Directory.CreateDirectory(source)
        ' The Old subfolder lets the copy test check that folders in the learner's folder are
        ' removed.
        Directory.CreateDirectory(Path.Combine(learner, "Old"))
    End Sub

    ''' <summary>
    ''' A recursive delete fails on a read-only file, which is why the copy test clears that
    ''' attribute at its end.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub TheExerciseFilesReplaceTheLearnersFolderAndCanBeWorkedOn()
        File.WriteAllText(Path.Combine(source, "model.xlsx"), "exercise")
        ' The source is read-only so the test can check that the copy is not.
        File.SetAttributes(Path.Combine(source, "model.xlsx"), FileAttributes.ReadOnly)
        File.WriteAllText(Path.Combine(learner, "previous.xlsx"), "previous unit")
        ' The dot-named file is expected to survive the copy while previous.xlsx and Old are
        ' removed.
        File.WriteAllText(Path.Combine(learner, ".settings"), "hidden: kept")
        Dim folder As New FolderInfos(source, learner)
        ' model.xlsx is copied under the name work.xlsx.
        folder.FileInfosList.Add(New FileInfos("model.xlsx", "work.xlsx"))

        FileSystem.FileCopy(folder)

        ' Ordinal order puts ".settings" before "work.xlsx".
        Assert.Equal({".settings", "work.xlsx"}, Directory.GetFiles(learner).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Empty(Directory.GetDirectories(learner))
        Assert.Equal("exercise", File.ReadAllText(Path.Combine(learner, "work.xlsx")))
        Assert.False(File.GetAttributes(Path.Combine(learner, "work.xlsx")).HasFlag(FileAttributes.ReadOnly))
        File.SetAttributes(Path.Combine(source, "model.xlsx"), FileAttributes.Normal)
    End Sub

    <Fact>
    Public Sub AnArchiveIsUnzippedOverTheLearnersFilesUnlessTheyAreToBeKept()
        File.WriteAllText(Path.Combine(source, "data.txt"), "from the archive")
        Dim archive As String = Path.Combine(root, "exercise.zip")
        ' The archive is written outside Sources so it does not zip itself.
        Compression.ZipFile.CreateFromDirectory(source, archive)
        File.WriteAllText(Path.Combine(learner, "data.txt"), "changed by the learner")

        ' With overwrite False the learner's existing file is kept; the default call below
        ' replaces it.
        FileSystem.ExtractFile(archive, learner, overwrite:=False)
        Assert.Equal("changed by the learner", File.ReadAllText(Path.Combine(learner, "data.txt")))

        FileSystem.ExtractFile(archive, learner)
        Assert.Equal("from the archive", File.ReadAllText(Path.Combine(learner, "data.txt")))
    End Sub

End Class
