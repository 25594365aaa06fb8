' The INI reads go through kernel32's GetPrivateProfileString/GetPrivateProfileSectionNames,
' answered under Mono by the native stand-in in stubs/native.
Public Class IniTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh folder named by a GUID
    ''' and never reads another test's INI files. Dispose deletes it.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "langue-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' Section Langue_N holds the language with ID N. The second Titre is padded with spaces to
        ' check that values come back trimmed.
        File.WriteAllText(Path.Combine(folder, "langue.ini"),
            "[Langue_1]" & vbCrLf & "System_Globalization_CultureInfo_Code=fr-FR" & vbCrLf & "Titre=Bonjour" & vbCrLf & "Suivant=Suivant" & vbCrLf &
            "[Langue_2]" & vbCrLf & "System_Globalization_CultureInfo_Code=en-GB" & vbCrLf & "Titre=  Hello  " & vbCrLf)
        ' The custom file overrides Titre only, so Suivant must still come from langue.ini.
        File.WriteAllText(Path.Combine(folder, "custom.ini"), "[Langue_1]" & vbCrLf & "Titre=Salut" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Langue_ReadsCultureAndTexts_CustomFileFirst()
        Dim langue As New Langue(folder, "langue.ini", 1)
        Assert.Equal("fr-FR", langue.GlobalizationCultureInfoCode)
        Assert.Equal("Bonjour", langue.GetLNGValue("Titre"))

        ' With CustomFileName set, GetLNGValue looks in the custom file first and falls back to
        ' the main file for the keys it lacks.
        langue.CustomFileName = "custom.ini"
        Assert.Equal("Salut", langue.GetLNGValue("Titre"))
        Assert.Equal("Suivant", langue.GetLNGValue("Suivant"))

        ' Changing ID switches the section that is read, from Langue_1 to Langue_2.
        langue.ID = 2
        Assert.Equal("en-GB", langue.GlobalizationCultureInfoCode)
        Assert.Equal("Hello", langue.GetLNGValue("Titre"))
    End Sub

    <Fact>
    Public Sub Langue_ListsTheLanguagesOfTheFile()
        Dim ids = New Langue(folder, "langue.ini").GetLNGListe().Select(Function(l) l.ID).ToArray()
        Assert.Equal(New Integer() {1, 2}, ids)
    End Sub

    <Fact>
    Public Sub MissingFileSectionOrKey_GiveEmptyText()
        Dim file As String = Path.Combine(folder, "langue.ini")
        ' A missing section, key or file reads as an empty string rather than raising an error.
        Assert.Equal("", Main.GetPrivateProfileString("Langue_9", "Titre", file))
        Assert.Equal("", Main.GetPrivateProfileString("Langue_1", "Absent", file))
        Assert.Equal("", Main.GetPrivateProfileString("Langue_1", "Titre", Path.Combine(folder, "absent.ini")))
        Assert.Equal("", New Langue(Path.Combine(folder, "absent.ini"), 1).GlobalizationCultureInfoCode)
    End Sub

End Class
