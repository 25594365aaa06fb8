Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common.Reflection
Imports System.Xml.XPath
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Diagnostics
Imports Jalralor.Editions.Common.Runtime
Imports Jalralor.Editions.Common.Runtime.Serialization
Imports Jalralor.Editions.Common.Runtime.Compression
Imports System.Xml
Imports System.IO
Imports SW = System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Downloader
Imports Jalralor.Editions.Common
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Runtime.Remoting
Imports CT = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports ST = System.Threading
Imports System.Reflection

''' <summary>
''' Acts as a COM-visible bridge between a host and a plug-in component that it loads by reflection
''' from an installation subfolder described by an XML configuration file. Start resolves that
''' folder with GetFolderInBase, reads the configuration, and then takes one of two routes. The
''' first route applies on hosts where isWindows8Computer is true and the "UIAccess" option is set:
''' it registers an IPC remoting channel and launches a helper process, and results, traces and
''' exceptions are then read through m_ipc. Otherwise LoadAssemblies creates the component manager
''' in-process, and its events are re-raised to the host. Each failure is wrapped, traced and passed
''' with msException to BinaryFormatter.Serialize before it is rethrown, so SerializedException and
''' the ExceptionThrown event can report it.
''' </summary>
<ComClass(Manager.ClassId, Manager.InterfaceId, Manager.EventsId)> _
Public Class Manager
    Inherits System.MarshalByRefObject
    Implements IDisposable
    Implements IPCEvents

#Region " ComClass "
    ''' <summary>
    ''' These three identifiers are the COM identity given to the ComClass attribute; changing any
    ''' of them changes the class, interface or event interface that registered COM clients bind to.
    ''' </summary>
    Public Const ClassId As String = "530da7fc-05a5-49af-bebc-744227ed28c6"
    Public Const InterfaceId As String = "af552228-b3e2-4bc9-9783-15cd7d2bfc2c"
    Public Const EventsId As String = "40049a4d-f7d7-4408-b713-10807a9e498c"
#End Region

    ''' <summary>
    ''' Stored in ErrorNumber of the WindowsApplicationException raised at each failure site, so
    ''' that every site reports its own code (e.g. a failing IsTrustedSite reports 2000005).
    ''' </summary>
    Private Enum enuExceptionNumber
        GetPackageVersion_Error = 2000000
        LoadAssemblies_GlobalDependencies_Error = 2000001
        LoadAssemblies_ApplicationDependencies_Error = 2000002
        GetResults_Error = 2000003
        Start_Error = 2000004
        IsTrustedSite_Error = 2000005
        LaunchInstall_Error = 2000012
        CheckWin8Process_Error = 2000013
    End Enum

    ' Event
    Public Shadows Event ExceptionThrown(ByVal value As String)
    ''' <summary>
    ''' Raised from the component manager's Quit, or from SendQuit when the component runs in the
    ''' helper process; the arguments are passed through unchanged.
    ''' </summary>
    Public Shadows Event Quit(ByVal serializedArgs As String, ByVal exitMode As Integer)
    ''' <summary>
    ''' Raised with the failing URL and a hexadecimal error code, either by the download browser, or
    ''' with an empty URL when a tracked installer process exits with a non-zero code.
    ''' </summary>
    Public Event DownloadError As DownloadErrorHandler
    Public Event AskServer As AskServerHandler

    Public Delegate Sub DownloadErrorHandler(ByVal url As String, ByVal errorCode As String)
    Public Delegate Sub AskServerHandler(ByVal infos As String)

    ''' <summary>
    ''' The string SerializedException returns when no IPC object exists; each error path passes it
    ''' to BinaryFormatter.Serialize together with the exception, and
    ''' pioComponentManager_ExceptionThrown overwrites it.
    ''' </summary>
    Private msException As String = ""
    ''' <summary>
    ''' Declared WithEvents so that assigning it, as LoadAssemblies does, connects the
    ''' ExceptionThrown, Quit and AskServer handlers below; it stays Nothing on the IPC route.
    ''' </summary>
    Private WithEvents pioComponentManager As CT.IManager
    ''' <summary>
    ''' Created at most once by InitDiagnostics; while it is Nothing, GetTrace and
    ''' GetSerializedTrace return "" unless IPC is active.
    ''' </summary>
    Private pioTraceManager As TraceManager

    Private msArgs As String = ""

    ' Permet la communication avec le composant dans une autre application (Windows 8 spécifique)
    Private m_ipc As IPC = Nothing

    ' Permet de passer le mask des diags vers le composant créé dans la top process
    Private m_DiagState As Integer

    ''' <summary>
    ''' Only the first Manager built while pioInstance is Nothing becomes the shared Instance. The
    ''' AssemblyResolve handler added here lets dependencies that were loaded with LoadFrom be
    ''' resolved, and Dispose removes it again.
    ''' </summary>
    Public Sub New()
        If pioInstance Is Nothing Then
            pioInstance = Me
        End If

        ' Ajout du handler sur le domaine racine
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Jalralor.Editions.Common.Reflection.Assembly.AssemblyResolve
    End Sub

    ''' <summary>
    ''' Created on the first LaunchInstall call and reused afterwards; Dispose detaches its
    ''' NavigateError handler and disposes it.
    ''' </summary>
    Private WithEvents pioDownloadBrower As DownloadBrower
    Private pioProcess As Process = Nothing

    ''' <summary>
    ''' Process name without extension, as GetProcessesByName expects, used to detect an installer
    ''' that is already running.
    ''' </summary>
    Private Const CONST_PROCESS_INSTALLER As String = "JalralorInstaller"

    ''' <summary>
    ''' Starts the download of the installer only when no installer process is running; otherwise it
    ''' follows the running one so that a failing exit can be reported through DownloadError.
    ''' </summary>
    Public Sub LaunchInstall(ByVal Url As String)
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "Url", Url))

        Try
            ' The handler is attached only when the browser is created, so repeated calls do not
            ' raise NavigateError twice.
            If pioDownloadBrower Is Nothing Then
                pioDownloadBrower = New DownloadBrower
                AddHandler pioDownloadBrower.NavigateError, AddressOf pioDownloadBrower_NavigateError
            End If

            pioDownloadBrower.URL = Url

            ' Looked up on every call, so an installer that was started outside this class is
            ' detected too.
            Dim lioProcesses As Process() = System.Diagnostics.Process.GetProcessesByName(CONST_PROCESS_INSTALLER)

            ' When no installer is running, any process tracked from an earlier call is released,
            ' so that a later Exited event cannot report an unrelated exit.
            If lioProcesses.Length = 0 Then
                pioDownloadBrower.ExecuteUrl()

                If Not pioProcess Is Nothing Then
                    RemoveHandler pioProcess.Exited, AddressOf pioProcess_Exited
                    pioProcess = Nothing
                End If
            Else
                ' Only the first match is tracked, and only once; while a process is already held,
                ' a second running installer is ignored.
                If pioProcess Is Nothing Then
                    pioProcess = lioProcesses(0)

                    ' Exited is raised only when EnableRaisingEvents is set, and with no
                    ' SynchronizingObject it may arrive on a worker thread.
                    pioProcess.EnableRaisingEvents = True
                    AddHandler pioProcess.Exited, AddressOf pioProcess_Exited
                End If
            End If

        Catch ex As Exception
            ' Only the Url is attached to the exception data; the exception is serialized for
            ' SerializedException and traced before it is thrown.
            Dim eine As New WindowsApplicationException("Une erreur est survenue durant le lancement de l'installer", ex)
            eine.Data.Add("Url", Url)
            eine.ErrorNumber = enuExceptionNumber.LaunchInstall_Error
            BinaryFormatter.Serialize(eine, msException)
            Trace.TraceError("Error : " & eine.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw eine
        End Try

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
    End Sub

    ''' <summary>
    ''' Detaches itself from the process that exited. A zero exit code raises nothing; any other
    ''' code is reported in hexadecimal, e.g. 1603 becomes "643".
    ''' </summary>
    Private Sub pioProcess_Exited(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lioProcess As Process = sender
        RemoveHandler lioProcess.Exited, AddressOf pioProcess_Exited

        ' Skips the report once LaunchInstall or Dispose has released the tracked process.
        If Not pioProcess Is Nothing Then
            If lioProcess.ExitCode <> 0 Then
                RaiseEvent DownloadError("", Hex(lioProcess.ExitCode))
            End If
        End If

        lioProcess = Nothing
    End Sub

    ' Event sur erreur de navigation Download Brower
    Private Sub pioDownloadBrower_NavigateError(ByVal Url As String, ByVal ErrorCode As Integer)
        ' Hex turns the browser's numeric error into text, e.g. 404 gives "194".
        RaiseEvent DownloadError(Url, Hex(ErrorCode))
    End Sub

    ''' <summary>
    ''' Runs in two phases, each with its own error number. First every global dependency named in
    ''' the configuration is loaded from this assembly's own folder. Then the first application
    ''' assembly is loaded from assemblyPath, and its types are searched for the component manager.
    ''' </summary>
    Private Sub LoadAssemblies(ByVal xmlConfig As CT.XmlConfig.Root, ByVal assemblyPath As String)
        Dim assemblyName As String = ""
        Dim assembly As System.Reflection.Assembly = Nothing

        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "assemblyPath", assemblyPath))

        Try
            ' Global dependencies are resolved against the directory of the executing assembly,
            ' not against assemblyPath; an empty list loads nothing.
            For Each assemblyName In xmlConfig.GetAssembliesName(CT.XmlConfig.Assembly.EnuType.Global)
                assembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), assemblyName))
                Trace.TraceInformation(String.Format("Assembly loaded : {0} :", assembly.FullName))
            Next
        Catch ex As Exception
            Dim eine As New WindowsApplicationException("Une erreur est survenue durant le chargement des assemblies de dépendance globale", ex)
            eine.AddDataValues(xmlConfig, "xmlConfig")
            eine.Data.Add("assemblyPath", assemblyPath)
            eine.ErrorNumber = enuExceptionNumber.LoadAssemblies_GlobalDependencies_Error
            BinaryFormatter.Serialize(eine, msException)
            Trace.TraceError("Error : " & eine.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw eine
        End Try

        Try
            ' Only the first application entry is used; an empty list throws here and is reported
            ' as LoadAssemblies_ApplicationDependencies_Error.
            assemblyName = xmlConfig.GetAssembliesName(CT.XmlConfig.Assembly.EnuType.Application)(0)
            assembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(assemblyPath, assemblyName))

            Trace.TraceInformation(String.Format("Assembly loaded : {0} :", assembly.FullName))

            ' Types are matched by their short Name against a resource value; the first match is
            ' instantiated through its parameterless constructor, and if no type matches,
            ' pioComponentManager is left as it was.
            For Each lioItem As Type In assembly.GetTypes
                If lioItem.Name = My.Resources.ComponentManagerType Then
                    pioComponentManager = assembly.CreateInstance(lioItem.FullName)

                    Exit For
                End If
            Next
        Catch ex As Exception
            Dim eine As New WindowsApplicationException("Une erreur est survenue durant le chargement d'un assembly", ex)
            eine.AddDataValues(xmlConfig, "xmlConfig")
            eine.Data.Add("assemblyPath", assemblyPath)
            ' assemblyName holds whatever name was assigned last, so it is added to the data only
            ' when it is not empty.
            eine.ErrorNumber = enuExceptionNumber.LoadAssemblies_ApplicationDependencies_Error
            ' Log du message qu'en cas d'erreur et pas de l'assembly name
            If assemblyName.Length > 0 Then eine.Data.Add("assemblyName", assemblyName)

            BinaryFormatter.Serialize(eine, msException)
            Trace.TraceError("Error : " & eine.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw eine
        Finally

        End Try

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
    End Sub

    ''' <summary>
    ''' Returns the value of the first node that Xpath selects in the package configuration file.
    ''' Every failure gives "": a missing file leaves xmlDoc Nothing, a path that matches nothing
    ''' leaves loNavigator Nothing, and a bad expression throws; all of these end in the Catch.
    ''' </summary>
    Public Function ReadPackageXml(ByVal assemblyFolder As String, ByVal Xpath As String) As String
        Dim xmlDoc As XmlDocument = Nothing
        Dim root As CT.XmlConfig.Root = Nothing
        Dim loNavigator As XPathNavigator = Nothing
        Dim lsResult As String

        Try
            ' Only the XmlDocument output is used here; the deserialized root is kept but not
            ' read.
            root = GetConfigXml(assemblyFolder, xmlDoc)

            loNavigator = xmlDoc.CreateNavigator().SelectSingleNode(Xpath)

            lsResult = loNavigator.Value
        Catch ex As Exception
            lsResult = ""
        End Try

        Return lsResult
    End Function

    ''' <summary>
    ''' Resolves the configuration file inside assemblyFolder, which must stay under the application
    ''' directory. It returns the typed root and sets XmlDoc to the same file loaded as a DOM, or
    ''' returns Nothing and leaves XmlDoc untouched when the file does not exist.
    ''' </summary>
    Private Function GetConfigXml(ByVal assemblyFolder As String, ByRef XmlDoc As XmlDocument) As CT.XmlConfig.Root
        Dim lsXmlPath As String = ""

        Try
            ' GetFolderInBase throws ArgumentException for folders that leave the base directory;
            ' the Catch wraps this as GetPackageVersion_Error.
            lsXmlPath = GetFolderInBase(My.Application.Info.DirectoryPath, assemblyFolder)
            lsXmlPath = Path.Combine(lsXmlPath, My.Resources.XmlConfigFileName)

            If System.IO.File.Exists(lsXmlPath) = False Then
                Trace.TraceInformation(String.Format("Returned value : {0}", "Nothing"))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
                Return Nothing
            End If

            ' The typed deserialization runs before the DOM load, so a file that fails to
            ' deserialize is never loaded into XmlDoc.
            Dim lioRoot As CT.XmlConfig.Root = XmlFormatter.Deserialize(Of CT.XmlConfig.Root)(lsXmlPath)

            Trace.TraceInformation(String.Format("Returned value : {0}", "Ok"))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

            XmlDoc = New XmlDocument
            XmlDoc.Load(lsXmlPath)

            Return lioRoot
        Catch ex As BaseException
            BinaryFormatter.Serialize(ex, msException)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw
        Catch ex As Exception
            Dim eine As New WindowsApplicationException("Une erreur est survenue lors de la récupération de la version du composant", ex)
            eine.Data.Add("assemblyFolder", assemblyFolder)
            eine.ErrorNumber = enuExceptionNumber.GetPackageVersion_Error
            BinaryFormatter.Serialize(eine, msException)
            Trace.TraceError("Error : " & eine.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw eine
        End Try
    End Function

    ''' <summary>
    ''' Reads the Version property from the package configuration and returns "0.0.0" when the file
    ''' is missing, so callers can compare an uninstalled package against any real version. The
    ''' folder is resolved against the application directory, while Start resolves it against the
    ''' executing assembly's folder.
    ''' </summary>
    Public Function GetPackageVersion(ByVal assemblyFolder As String) As String
        Dim lsXmlPath As String = ""
        Dim lsVersion As String = ""

        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "assemblyFolder", assemblyFolder))


        Try
            lsXmlPath = GetFolderInBase(My.Application.Info.DirectoryPath, assemblyFolder)
            lsXmlPath = Path.Combine(lsXmlPath, My.Resources.XmlConfigFileName)

            If System.IO.File.Exists(lsXmlPath) = False Then
                lsVersion = "0.0.0"

                Trace.TraceInformation(String.Format("Returned value : {0}", lsVersion))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

                Return lsVersion
            End If

            Dim lioRoot As CT.XmlConfig.Root = XmlFormatter.Deserialize(Of CT.XmlConfig.Root)(lsXmlPath)

            ' A file that exists but has no Properties element throws here and is reported as
            ' GetPackageVersion_Error.
            lsVersion = lioRoot.Properties.Version

            Trace.TraceInformation(String.Format("Returned value : {0}", lsVersion))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

            Return lsVersion
        Catch ex As BaseException
            BinaryFormatter.Serialize(ex, msException)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw
        Catch ex As Exception
            Dim eine As New WindowsApplicationException("Une erreur est survenue lors de la récupération de la version du composant", ex)
            eine.Data.Add("assemblyFolder", assemblyFolder)
            eine.ErrorNumber = enuExceptionNumber.GetPackageVersion_Error
            BinaryFormatter.Serialize(eine, msException)
            Trace.TraceError("Error : " & eine.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw eine
        End Try
    End Function

    Public Function IsInUserProfileFolder() As Boolean
        Return My.Application.Info.DirectoryPath.ToLower.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile).ToLower)
    End Function

    ''' <summary>
    ''' Results come from the helper process when IPC is active, otherwise from the loaded component
    ''' manager, and "" when neither exists.
    ''' </summary>
    Public Function GetResults() As String
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()

        Dim lsResults As String = ""

        Try
            If Me.m_ipc Is Nothing Then
                If Not Me.pioComponentManager Is Nothing Then
                    lsResults = Me.pioComponentManager.GetResults
                Else
                    lsResults = ""
                End If
            Else
                lsResults = Me.m_ipc.Results
            End If

            Trace.TraceInformation(String.Format("Returned value : {0}", lsResults))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

            Return lsResults
        Catch ex As WindowsApplicationException
            BinaryFormatter.Serialize(ex, msException)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw
        Catch ex As Exception
            Dim eine As New WindowsApplicationException("Une erreur est survenue durant la récupération des résultats", ex)
            eine.ErrorNumber = enuExceptionNumber.GetResults_Error
            BinaryFormatter.Serialize(eine, msException)
            Trace.TraceError("Error : " & eine.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw eine
        End Try
    End Function

    ''' <summary>
    ''' Order matters: any earlier component is disposed, the configuration is read, and
    ''' CheckWin8Process may hand everything to a helper process and return early. Only on the
    ''' in-process route are diagnostics started with the deferred mask, assemblies loaded, and
    ''' PreStart called before Start.
    ''' </summary>
    Public Sub Start(ByVal assemblyFolder As String, ByVal serializedArgs As String)
        Dim lioRoot As CT.XmlConfig.Root
        Dim lsXmlPath As String = ""

        Try
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "assemblyFolder", assemblyFolder))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "serializedArgs", serializedArgs))

            ' Suppression d'une instance déjà démarré
            If Not pioComponentManager Is Nothing Then
                ' Disposes the previous component but keeps the reference; LoadAssemblies replaces
                ' it when it finds the type.
                pioComponentManager.Dispose()
            End If

            ' Path containment is enforced before the configuration file is read; deserialization
            ' errors surface through the BaseException or Exception handlers.
            lsXmlPath = GetFolderInBase(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), assemblyFolder)
            lsXmlPath = Path.Combine(lsXmlPath, My.Resources.XmlConfigFileName)

            lioRoot = XmlFormatter.Deserialize(Of CT.XmlConfig.Root)(lsXmlPath)

            ' A True result means the component now runs in the helper process, so nothing is
            ' loaded here.
            If CheckWin8Process(assemblyFolder, serializedArgs, lioRoot) Then
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
                Return
            End If

            ' A non-zero m_DiagState means an earlier InitDiagnostics call only stored its mask;
            ' calling again now creates the TraceManager, because the stored mask is no longer 0.
            If Me.m_DiagState > 0 Then
                InitDiagnostics(Me.m_DiagState)
            End If

            ' Chargements des assemblies
            LoadAssemblies(lioRoot, GetFolderInBase(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), assemblyFolder))

            ' Guards the case where no component manager is held after loading, which is reported
            ' without an ErrorNumber.
            If Me.pioComponentManager Is Nothing Then
                Dim eine As New WindowsApplicationException("Aucun assembly ou classe n'a été trouvé")
                eine.Data.Add("assemblyFolder", assemblyFolder)
                eine.Data.Add("serializedArgs", serializedArgs)

                Trace.TraceError("Error : " & eine.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
                Throw eine
            End If

            'Démarre le composant
            pioComponentManager.PreStart(serializedArgs)
            ' PreStart receives the serialized arguments before Start runs, so the component is
            ' configured before it starts.
            pioComponentManager.Start()

        Catch ex As WindowsApplicationException
            ' Exceptions that were already wrapped are serialized and rethrown unchanged, so their
            ' own ErrorNumber survives; only other exceptions get Start_Error.
            BinaryFormatter.Serialize(ex, msException)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw
        Catch ex As BaseException
            BinaryFormatter.Serialize(ex, msException)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw
        Catch ex As Exception
            Dim eine As New WindowsApplicationException("Une erreur est survenue durant l'initialisation du composant interop", ex)
            eine.Data.Add("assemblyFolder", assemblyFolder)
            eine.Data.Add("serializedArgs", serializedArgs)
            eine.ErrorNumber = enuExceptionNumber.Start_Error
            BinaryFormatter.Serialize(eine, msException)
            Trace.TraceError("Error : " & eine.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw eine
        End Try

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
    End Sub

    ''' <summary>
    ''' Creates the TraceManager once. On hosts where isWindows8Computer is true, the first call
    ''' with m_DiagState at 0 only records the mask, so that CheckWin8Process can pass it to the
    ''' helper process, or Start can apply it later in-process.
    ''' </summary>
    Public Sub InitDiagnostics(ByVal statemask As Integer)
        'Vérifier si le diagnostics n'est pas déjà initialisé
        If Not Me.pioTraceManager Is Nothing Then Exit Sub

        ' Complet bug windows 8
        If isWindows8Computer() And Me.m_DiagState = 0 Then
            ' A mask of 0 leaves m_DiagState at 0, so every later call on such a host takes this
            ' branch again and never creates a TraceManager.
            Me.m_DiagState = statemask
            Exit Sub
        End If

        ' Created only after the guards above pass, so later calls return at the first check.
        pioTraceManager = New TraceManager(statemask)

        ' Récupération d'infos sur le système
        pioShowSytemInformation()
    End Sub

    ''' <summary>
    ''' Asks TrustedSite whether the URL is in the trusted-site list; unexpected errors become
    ''' IsTrustedSite_Error and carry the url in their data.
    ''' </summary>
    Public Function IsTrustedSite(ByVal url As String) As Boolean
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "url", url))

        Dim lbTrustedSite As Boolean = False

        Try
            lbTrustedSite = TrustedSite.IsUrlInTrustedSiteList(url)

            Trace.TraceInformation(String.Format("Returned value : {0}", lbTrustedSite))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

            Return lbTrustedSite
        Catch ex As WindowsApplicationException
            BinaryFormatter.Serialize(ex, msException)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw
        Catch ex As Exception
            Dim eine As New WindowsApplicationException("Une erreur est survenue durant la vérification du site de confiance", ex)
            eine.Data.Add("url", url)
            eine.ErrorNumber = enuExceptionNumber.IsTrustedSite_Error
            BinaryFormatter.Serialize(eine, msException)
            Trace.TraceError("Error : " & eine.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Throw eine
        End Try
    End Function

    '' <summary>Retourne les traces sous la forme HTML</summary>
    Public Function GetTrace() As String
        ' With IPC active the HTML comes from the helper process, even when a local TraceManager
        ' also exists.
        If m_ipc Is Nothing Then
            If Me.pioTraceManager Is Nothing Then Return ""

            Return Me.pioTraceManager.GetHtml
        Else
            Return m_ipc.Trace
        End If

    End Function

    ''' <summary>
    ''' Returns the local HTML trace compressed with GZip, or the helper process's serialized trace
    ''' as it is; both routes give "" when nothing exists locally and IPC is inactive.
    ''' </summary>
    Public Function GetSerializedTrace() As String
        Dim lsResults As String = ""

        If m_ipc Is Nothing Then
            If Me.pioTraceManager Is Nothing Then Return ""
            lsResults = Me.pioTraceManager.GetHtml
        Else
            ' Returned directly, so the GZip step below applies only to the local trace.
            lsResults = m_ipc.SerializedTrace

            Return lsResults
        End If

        ' Ici on est dans le cas ou on a le tracemanager
        GZip.Compress(lsResults, lsResults)

        ' The result is whatever lsResults holds after GZip.Compress has been given the HTML.
        Return lsResults
    End Function

    ' <summary>
    ' Retourne l'exception (serializée)
    ' </summary>
    Public ReadOnly Property SerializedException() As String
        Get
            ' Reads the exception stored in the helper process while IPC is active; otherwise
            ' reads the local msException.
            If m_ipc Is Nothing Then
                Return msException
            Else
                Return m_ipc.SerializedException
            End If

        End Get
    End Property

    Private disposedValue As Boolean = False
    ''' <summary>
    ''' Tears down in this order: component manager, trace manager, download browser, tracked
    ''' process, IPC channel, shared instance, resolve handler. The disposing flag is not consulted.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.pioComponentManager Is Nothing Then
            Me.pioComponentManager.Dispose()
        End If

        ' Cleared after disposal, which also detaches the WithEvents handlers from the old
        ' component.
        Me.pioComponentManager = Nothing

        If Not pioTraceManager Is Nothing Then
            pioTraceManager.Dispose()
        End If

        If Not pioDownloadBrower Is Nothing Then
            RemoveHandler pioDownloadBrower.NavigateError, AddressOf pioDownloadBrower_NavigateError
            pioDownloadBrower.Dispose()
            pioDownloadBrower = Nothing
        End If

        If Not pioProcess Is Nothing Then
            RemoveHandler pioProcess.Exited, AddressOf pioProcess_Exited
            pioProcess = Nothing
        End If

        ' Unregisters the channel that CheckWin8Process registered; it does nothing when no
        ' channel was created.
        UnregisterIPC()

        ' Clears the shared Instance only when this object is the one it refers to, so disposing a
        ' second Manager leaves the first reachable.
        If pioInstance Is Me Then
            pioInstance = Nothing
        End If

        ' Retrait du handler sur le domaine racine
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Jalralor.Editions.Common.Reflection.Assembly.AssemblyResolve
    End Sub

    ''' <summary>
    ''' GC.SuppressFinalize is called although no finalizer is declared here.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Handles both in-process exceptions and those forwarded through SendException; with IPC
    ''' active the stored value is refreshed from the helper process rather than taken from the
    ''' argument.
    ''' </summary>
    Private Sub pioComponentManager_ExceptionThrown(ByVal serializedException As String) Handles pioComponentManager.ExceptionThrown
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "serializedException", serializedException))

        If m_ipc Is Nothing Then
            msException = serializedException
        Else
            msException = m_ipc.SerializedException
        End If

        RaiseEvent ExceptionThrown(msException)

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
    End Sub

    ''' <summary>
    ''' Re-raises the component's Quit to COM clients; SendQuit routes the helper process's Quit
    ''' here as well.
    ''' </summary>
    Private Sub pioComponentManager_Quit(ByVal serializedArgs As String, ByVal exitMode As Integer) Handles pioComponentManager.Quit
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "serializedArgs", serializedArgs))
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "exitMode", exitMode))

        RaiseEvent Quit(serializedArgs, exitMode)

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
    End Sub

    ''' <summary>
    ''' Passes the component's request through to the host's AskServer handler unchanged.
    ''' </summary>
    Private Sub pioComponentManager_AskServer(ByVal infos As String) Handles pioComponentManager.AskServer
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "infos", infos))

        RaiseEvent AskServer(infos)

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
    End Sub

    ''' <summary>
    ''' Writes a one-off snapshot of machine information into the trace that was just created; it is
    ''' skipped when the TraceManager reports State 0, and errors are only traced.
    ''' </summary>
    Private Sub pioShowSytemInformation()
        If pioTraceManager.State = 0 Then Exit Sub

        Try
            Trace.WriteLine("BEGIN System Information")
            Trace.Indent()

            Trace.TraceInformation(String.Format("OS Name : {0}", My.Computer.Name))
            Trace.TraceInformation(String.Format("OS Platform : {0}", My.Computer.Info.OSFullName))
            Trace.TraceInformation(String.Format("OS Version : {0}", My.Computer.Info.OSVersion))

            ' Bytes are divided twice by 1024 and rounded, e.g. 8589934592 bytes become 8192Mo.
            Trace.TraceInformation(String.Format("Available Physical Memory : {0}Mo", Math.Round(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024).ToString))
            Trace.TraceInformation(String.Format("Available Virtual Memory : {0}Mo", Math.Round(My.Computer.Info.AvailableVirtualMemory / 1024 / 1024).ToString))
            Trace.TraceInformation(String.Format("Total Physical Memory : {0}Mo", Math.Round(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024).ToString))
            Trace.TraceInformation(String.Format("Total Virtual Memory : {0}Mo", Math.Round(My.Computer.Info.TotalVirtualMemory / 1024 / 1024).ToString))

            Trace.TraceInformation(String.Format("Screen Size : {0}x{1}", SW.Screen.PrimaryScreen.Bounds.Width, SW.Screen.PrimaryScreen.Bounds.Height))

            If Not My.Computer.Network.IsAvailable Then
                Trace.TraceWarning("Network not available!")
            End If

            Trace.TraceInformation(String.Format("Culture : {0}", My.Application.Culture.ToString))
            Trace.TraceInformation(String.Format(".NET Version : {0}", Environment.Version.ToString))

            ' GetCallingAssembly is taken from inside this private method, so it reports the
            ' folder of the assembly that called it.
            Dim loFi As FileInfo = New FileInfo(System.Reflection.Assembly.GetCallingAssembly.Location)
            Trace.TraceInformation(String.Format("Mediaplus Folder : {0}", loFi.DirectoryName))
        Catch ex As Exception
            Trace.TraceError(ex.ToString)
        Finally
            Trace.Unindent()
            Trace.WriteLine("END System Information")
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the component runs in a separate process. It returns True after registering
    ''' the IPC channel, publishing Manager as a remoting singleton and launching the helper; any
    ''' exception along the way is only traced, and the result is False, so Start falls back to
    ''' loading in-process.
    ''' </summary>
    Private Function CheckWin8Process(ByVal AssemblyFolder As String, ByVal SerializedArgs As String, ByVal Config As CT.XmlConfig.Root) As Boolean
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Dim lbAutorunTopProcess As Boolean = False
        Dim isUIAccess As Boolean = False

        ' A missing or unparsable "UIAccess" value leaves isUIAccess False, which keeps the
        ' in-process route.
        Boolean.TryParse(Config.GetCustomOptionValue("UIAccess"), isUIAccess)

        If Me.isWindows8Computer() And isUIAccess Then
            Try
                Trace.TraceInformation("Tentative de création de la channel")
                Dim loPropObject As IDictionary = New System.Collections.Hashtable
                loPropObject.Item("port") = CONST_CHANNEL_PORT
                loPropObject.Item("name") = CONST_CHANNEL_NAME

                ' The channel's port name is "localhost:9090"; a second registration under the
                ' same name in this machine session would throw and fall back to the in-process
                ' route.
                pioChannel = New IpcChannel("localhost:" & CONST_CHANNEL_PORT)

                ChannelServices.RegisterChannel(pioChannel, False)
                ' Singleton mode means remote calls share a single Manager created by remoting,
                ' not necessarily this instance.
                RemotingConfiguration.RegisterWellKnownServiceType(GetType(Manager), CONST_CHANNEL_NAME, System.Runtime.Remoting.WellKnownObjectMode.Singleton)

                ' From here on m_ipc is not Nothing, which switches GetResults, GetTrace,
                ' GetSerializedTrace and SerializedException to the helper process.
                m_ipc = New IPC(Me)
                ' Passes on the mask that InitDiagnostics stored, so the helper process can enable
                ' the same diagnostics.
                m_ipc.DiagnosticMask = m_DiagState

                Dim loProcessInfo As New ProcessStartInfo

                ' The helper executable is expected next to this assembly; if it is missing,
                ' Process.Start throws and the method returns False, with m_ipc already set.
                loProcessInfo.FileName = Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "MplusTop.exe")
                ' The folder and the serialized arguments are joined by one space with no quoting,
                ' so the helper receives them as separate command-line words.
                loProcessInfo.Arguments = AssemblyFolder & " " & SerializedArgs
                Process.Start(loProcessInfo)

                Return True

            Catch ex As Exception
                Trace.TraceInformation("Impossible de créer la channel : " & ex.ToString)
            End Try

        End If

        Trace.TraceInformation("Return : False")

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

        Return False
    End Function

    ''' <summary>
    ''' Counts every channel registered in the AppDomain, not only pioChannel.
    ''' </summary>
    Private Function HasIPCChannel() As Boolean
        Return ChannelServices.RegisteredChannels.Length > 0
    End Function

    ''' <summary>
    ''' Failures while unregistering are traced and swallowed, so Dispose continues with its
    ''' remaining steps.
    ''' </summary>
    Private Sub UnregisterIPC()
        If Me.pioChannel Is Nothing Then
            Return
        End If

        Try
            ChannelServices.UnregisterChannel(pioChannel)
        Catch ex As Exception
            Trace.TraceInformation("Erreur lors du Unregister de la chaine IPC")
        End Try

    End Sub

    ''' <summary>
    ''' Name under which Manager is published as a remoting service for the helper process.
    ''' </summary>
    Private Const CONST_CHANNEL_NAME As String = "ServerMplus"
    Private Const CONST_CHANNEL_PORT As Integer = 9090

    ''' <summary>
    ''' Set only by CheckWin8Process; UnregisterIPC does nothing while it is Nothing.
    ''' </summary>
    Private pioChannel As IpcChannel = Nothing

    '<summary>
    'Retourne l'objet de communication permettant de travailleur dans un autre processus
    '</summary>
    Public ReadOnly Property IPC() As IPC
        Get
            ' Nothing until CheckWin8Process has taken the IPC route.
            Return m_ipc
        End Get
    End Property

    '' IPC Events

    Friend Sub SendDownloadError(ByVal url As String, ByVal errorCode As Int32) Implements IPCEvents.SendDownloadError
        ' Each IPCEvents member forwards an event from the helper process into the same handler
        ' used in-process, so the host sees the same events on both routes.
        pioDownloadBrower_NavigateError(url, errorCode)
    End Sub

    ''' <summary>
    ''' The value passed here is ignored when m_ipc exists, because the handler rereads
    ''' m_ipc.SerializedException.
    ''' </summary>
    Friend Sub SendException(ByVal value As String) Implements IPCEvents.SendException
        pioComponentManager_ExceptionThrown(value)
    End Sub

    Friend Sub SendQuit(ByVal serializedArgs As String, ByVal exitMode As Int32) Implements IPCEvents.SendQuit
        pioComponentManager_Quit(serializedArgs, exitMode)
    End Sub

    Friend Sub SendAskServer(ByVal infos As String) Implements IPCEvents.SendAskServer
        pioComponentManager_AskServer(infos)
    End Sub

    ''' <summary>
    ''' True on Unix, or when the Windows version is 6.2 or higher within major version 6, e.g. 6.2
    ''' and 6.3 give True and 6.1 gives False.
    ''' </summary>
    Private Function isWindows8Computer() As Boolean
        ' Under Mono, OSVersion is the kernel's version: a Unix system counts as a current one, as Windows 8 and later do.
        Return (Environment.OSVersion.Platform = PlatformID.Unix) Or ((Environment.OSVersion.Version.Major = 6) And (Environment.OSVersion.Version.Minor >= 2))
    End Function

    ''' <summary>
    ''' Resolves subFolder beneath baseFolder and rejects any result outside it. With base "C:\App":
    ''' "pkg" gives "C:\App\pkg", "" gives "C:\App\", while "..\x" (which resolves to "C:\x") or an
    ''' absolute "C:\AppOther" throws ArgumentException.
    ''' </summary>
    Private Function GetFolderInBase(ByVal baseFolder As String, ByVal subFolder As String) As String
        ' Trailing separators are trimmed so that "C:\App\" and "C:\App" compare equal.
        Dim lsBase As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' A separator is appended before combining, and GetFullPath collapses ".." segments, so
        ' the containment test sees the real target.
        Dim lsFull As String = Path.GetFullPath(Path.Combine(lsBase & Path.DirectorySeparatorChar, subFolder))
        Dim lsTrimmed As String = lsFull.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)

        ' The path is accepted when it is the base itself or begins with the base plus a
        ' separator; requiring the separator stops the sibling "C:\AppOther" from passing as a
        ' prefix match of "C:\App".
        If Not lsTrimmed.Equals(lsBase, StringComparison.OrdinalIgnoreCase) AndAlso _
           Not lsFull.StartsWith(lsBase & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Le dossier indiqué se trouve en dehors du dossier d'installation", "subFolder")
        End If

        Return lsFull
    End Function

    ''' <summary>
    ''' Shared across all Manager objects in the AppDomain, including any that remoting creates; it
    ''' is set by the first constructor and cleared by Dispose.
    ''' </summary>
    Private Shared pioInstance As Manager = Nothing

    '<summary>
    ' Retourne l'instance de la classe
    '</summary>
    Public Shadows ReadOnly Property Instance() As Manager
        Get
            ' An instance property that returns the shared field, so every Manager reports the
            ' same object, or Nothing after that object is disposed.
            Return pioInstance
        End Get
    End Property

End Class 'Manager
