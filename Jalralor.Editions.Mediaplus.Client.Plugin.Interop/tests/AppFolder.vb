''' <summary>
''' The Manager reads packages from the program's folder, which is its entry assembly's folder:
''' under the test runner, the runner's. Here it runs in a domain of its own based on this test
''' folder, which has no entry assembly, so the program's folder is the Interop assembly's.
''' </summary>
Friend NotInheritable Class AppFolder
    Implements IDisposable

    Private ReadOnly pioDomain As AppDomain
    Public ReadOnly Manager As Manager

    Public Shared ReadOnly Property Path() As String
        Get
            Return IO.Path.GetDirectoryName(GetType(Manager).Assembly.Location)
        End Get
    End Property

    Public Sub New()
        pioDomain = AppDomain.CreateDomain("AppFolder", Nothing, New AppDomainSetup With {.ApplicationBase = Path})
        Manager = CType(pioDomain.CreateInstanceAndUnwrap(GetType(Manager).Assembly.FullName, GetType(Manager).FullName), Manager)
    End Sub

    ''' <summary>Writes a config.xml into a folder of the program's folder.</summary>
    Public Shared Sub WriteConfig(ByVal folder As String, ByVal xml As String)
        Dim lsFolder As String = IO.Path.Combine(Path, folder)
        Directory.CreateDirectory(lsFolder)
        File.WriteAllText(IO.Path.Combine(lsFolder, "config.xml"), xml)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Manager.Dispose()
        AppDomain.Unload(pioDomain)
    End Sub

End Class
