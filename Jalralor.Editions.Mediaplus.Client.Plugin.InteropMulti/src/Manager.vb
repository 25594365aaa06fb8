Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' ComClass exposes the class to COM under these three GUIDs, with the public events as its COM
''' event interface. MarshalByRefObject lets a Manager created in another AppDomain be used through
''' a proxy.
''' </summary>
<ComClass(Manager.ClassId, Manager.InterfaceId, Manager.EventsId)> _
Public Class Manager
    Inherits MarshalByRefObject
    Implements IManager
    Implements IDisposable
    Implements IHehServer

#Region "Constants"
    ''' <summary>
    ''' These GUIDs are the COM identity registered clients look up; changing them breaks existing
    ''' registrations.
    ''' </summary>
    Public Const ClassId As String = "BBF557E1-36CB-4894-9152-0F18782F757E"
    Public Const InterfaceId As String = "BBC574B3-9E4E-48E6-9B22-0401F1889228"
    Public Const EventsId As String = "BB004DEB-0D83-4FAE-AF70-850973BE7326"
#End Region

#Region "ComEvents"
    Public Delegate Sub AskServerHandler(ByVal infos As String)
    Public Delegate Sub DownloadErrorHandler(ByVal url As String, ByVal errorCode As String)

    ''' <summary>
    ''' Each event is raised together with the matching IHehServer listener call, so .NET
    ''' subscribers and the COM listener get the same notifications. DownloadError from an installer
    ''' exit is the one case sent only to .NET subscribers.
    ''' </summary>
    Public Event ExceptionThrown(ByVal value As String)
    Public Event Quit(ByVal serializedArgs As String, ByVal exitMode As Integer)
    Public Event DownloadError As DownloadErrorHandler
    Public Event AskServer As AskServerHandler
#End Region

#Region "Declaration"
    ''' <summary>
    ''' Holds the last failure as serialized text. It is written by the catch blocks that wrap or
    ''' rethrow and by the component's ExceptionThrown. It stays "" until the first failure and a
    ''' later success never clears it.
    ''' </summary>
    Private pisSerializedException As String = ""
    ''' <summary>
    ''' WithEvents: assigning this field moves the Handles-bound handlers below to the new
    ''' component, and setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents pioComponentManager As Component.IManager
    ''' <summary>
    ''' Created by InitDiagnostics. While it is Nothing, GetTrace and GetSerializedTrace return "".
    ''' </summary>
    Private pioTraceManager As Interop.Diagnostics.TraceManager
    Private pisSerializedArgs As String = ""
    ''' <summary>
    ''' Download window created on the first LaunchInstall and then reused; its NavigateError feeds
    ''' DownloadError.
    ''' </summary>
    Private pioDownloadBrower As Interop.Downloader.DownloadBrower
    ''' <summary>
    ''' Installer process watched for its exit. It is set only when LaunchInstall finds one already
    ''' running.
    ''' </summary>
    Private pioProcess As System.Diagnostics.Process = Nothing
    ''' <summary>
    ''' Process name without extension, as GetProcessesByName expects.
    ''' </summary>
    Private Const CONST_PROCESS_INSTALLER As String = "JalralorInstaller"
#End Region

#Region "IDispose Support"
    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants
#End Region

#Region "Listeners"
    ''' <summary>
    ''' Single COM listener set by AddListener. Each Raise*Event call does nothing while it is
    ''' Nothing.
    ''' </summary>
    Public m_listeners As IHEhServerEvents = Nothing
#End Region

#Region "Enum"
    ''' <summary>
    ''' Values put on WindowsApplicationException.ErrorNumber so a caller can tell which step
    ''' failed; for example, a refused folder in GetPackageVersion reports 2000000.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        GetPackageVersion_Error = 2000000
        LoadAssemblies_GlobalDependencies_Error = 2000001
        LoadAssemblies_ApplicationDependencies_Error = 2000002
        GetResults_Error = 2000003
        Start_Error = 2000004
        IsTrustedSite_Error = 2000005
        LaunchInstall_Error = 2000012
        CheckWin8Process_Error = 2000013
    End Enum
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Registers the common resolver on this domain's AssemblyResolve for the life of the instance.
    ''' Dispose removes one registration, so each Manager must be disposed to take its own handler
    ''' off.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Jalralor.Editions.Common.Reflection.Assembly.AssemblyResolve
    End Sub
#End Region

#Region "ComEvents"
    ''' <summary>
    ''' Either navigates the download window to Url or, if an installer process is already running,
    ''' watches that process instead. Navigation errors arrive later through NavigateError; an
    ''' installer's non-zero exit arrives through pioProcess_Exited.
    ''' </summary>
    Public Sub LaunchInstall(ByVal Url As String) Implements IManager.LaunchInstall
#Region "Log"
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "Url", Url))
#End Region
        Try
            ' The window is created once so its NavigateError handler is attached a single time;
            ' later calls only change URL.
            If pioDownloadBrower Is Nothing Then
                pioDownloadBrower = New Interop.Downloader.DownloadBrower
                AddHandler pioDownloadBrower.NavigateError, AddressOf pioDownloadBrower_NavigateError
            End If
            ' URL is set on every call, even when an installer is running and no navigation
            ' follows.
            pioDownloadBrower.URL = Url

            ' Get the Launcher Process 
            Dim arrProcess() As Process
            ' An empty array means no installer is running. When several match, only the first one
            ' is watched.
            arrProcess = Process.GetProcessesByName(CONST_PROCESS_INSTALLER)

            If arrProcess.Length = 0 Then
                ' With no installer running, the URL is navigated and any process watched from an
                ' earlier call is dropped with its handler, so its late exit raises nothing.
                pioDownloadBrower.ExecuteUrl()
                If Not pioProcess Is Nothing Then
                    RemoveHandler pioProcess.Exited, AddressOf pioProcess_Exited
                    pioProcess = Nothing
                End If
            Else
                ' A process is attached only once: while one is watched, later calls leave it
                ' alone. EnableRaisingEvents must be set, or Exited never fires.
                If pioProcess Is Nothing Then
                    pioProcess = arrProcess(0)
                    pioProcess.EnableRaisingEvents = True
                    AddHandler pioProcess.Exited, AddressOf pioProcess_Exited
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as creating the window or listing processes, is wrapped with the
            ' Url and error number 2000012 and recorded in pisSerializedException. The trace is
            ' unindented before the throw so BEGIN/END nesting stays balanced, since Trace
            ' indentation is shared by the whole process.
            Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant le lancement de l'installer", ex)
            eapp.Data.Add("Url", Url)
            eapp.ErrorNumber = enuExceptionNumber.LaunchInstall_Error
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.TraceError("Error : " & eapp.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw eapp
        End Try
#Region "Log"
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread when the watched installer ends. The handler is removed first
    ''' so one process cannot report twice. A non-zero exit raises DownloadError with an empty URL
    ''' and the code in hex, e.g. 31 gives "1F". Exit code 0 raises nothing.
    ''' </summary>
    Private Sub pioProcess_Exited(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim dp As Process = DirectCast(sender, Process)
        RemoveHandler dp.Exited, AddressOf pioProcess_Exited
        ' pioProcess is Nothing once LaunchInstall or Dispose has stopped watching, and then the
        ' exit is ignored.
        If Not pioProcess Is Nothing AndAlso dp.ExitCode <> 0 Then
            RaiseEvent DownloadError("", Hex(dp.ExitCode))
        End If
        dp = Nothing
    End Sub

    ''' <summary>
    ''' The window's error code is turned into hex, e.g. HTTP 404 gives "194", and sent both to .NET
    ''' subscribers and to the COM listener.
    ''' </summary>
    Private Sub pioDownloadBrower_NavigateError(ByVal Url As String, ByVal ErrorCode As Integer)
        RaiseEvent DownloadError(Url, Hex(ErrorCode))
        RaiseDownloadErrorEvent(Url, Hex(ErrorCode))
    End Sub

#End Region

#Region "Publics"
    ''' <summary>
    ''' Works in two stages with separate error numbers. Each Global assembly is loaded from this
    ''' assembly's own folder, then the first IHM assembly is loaded from assemblyPath and scanned
    ''' for the component manager type. The result is left in pioComponentManager, which stays
    ''' Nothing when no type name matches; Start checks for that.
    ''' </summary>
    Private Sub LoadAssemblies(ByVal xmlConfig As Component.XmlConfig.Root, ByVal assemblyPath As String)
        Dim assemblyName As String = ""
        Dim oAssembly As System.Reflection.Assembly = Nothing
        ' Log
#Region "Log"
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "assemblyPath", assemblyPath))
#End Region
        Try
            ' Global parts
            For Each assemblyName In xmlConfig.GetAssembliesName(Component.XmlConfig.Assembly.EnuType.Global)
                ' Global dependencies come from the folder of the executing assembly, not from the
                ' component folder.
                oAssembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), assemblyName))
                Trace.TraceInformation(String.Format("Assembly loaded : {0} :", oAssembly.FullName))
            Next
        Catch ex As Exception
            ' A failed Global load stops before the application stage and reports 2000001.
            Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant le chargement des assemblies de dépendance globale", ex)
            eapp.AddDataValues(Of Component.XmlConfig.Root)(xmlConfig, "xmlConfig")
            eapp.Data.Add("assemblyPath", assemblyPath)
            eapp.ErrorNumber = enuExceptionNumber.LoadAssemblies_GlobalDependencies_Error
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.TraceError("Error : " & eapp.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw eapp
        End Try

        ' Application Part
        Try
            ' Only the first IHM entry is used. With none, the (0) index throws and the failure
            ' reports 2000002.
            assemblyName = xmlConfig.GetAssembliesName(Component.XmlConfig.Assembly.EnuType.IHM)(0)
            oAssembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(assemblyPath, assemblyName))
            Trace.TraceInformation(String.Format("Assembly loaded : {0} :", oAssembly.FullName))
            For Each oType As Type In oAssembly.GetTypes
                ' Types are matched only by simple name against a name from resources, and the
                ' first match wins.
                If oType.Name = My.Resources.ComponentManagerType Then
                    ' CreateInstance returns Object, and the assignment converts it at run time,
                    ' so a type that does not implement Component.IManager fails here with
                    ' 2000002. The assignment also attaches the Handles handlers.
                    Me.pioComponentManager = oAssembly.CreateInstance(oType.FullName)
                    Exit For
                End If
            Next oType
        Catch ex As Exception
            Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant le chargement d'un assembly", ex)
            eapp.AddDataValues(Of Component.XmlConfig.Root)(xmlConfig, "xmlConfig")
            eapp.Data.Add("assemblyPath", assemblyPath)
            eapp.ErrorNumber = enuExceptionNumber.LoadAssemblies_ApplicationDependencies_Error
            ' assemblyName is non-empty either from the IHM lookup or, when that lookup itself
            ' failed, from the last Global entry of the loop above.
            If assemblyName.Length > 0 Then
                eapp.Data.Add("assemblyName", assemblyName)
            End If
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.TraceError("Error : " & eapp.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw eapp
        End Try
#Region "Log"
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
    End Sub

    ''' <summary>
    ''' Evaluates Xpath on the raw config.xml loaded by GetConfigXml and returns the node's value;
    ''' "/Root/Properties/Name" on &lt;Name&gt;Office Test&lt;/Name&gt; gives "Office Test". Every
    ''' failure yields "": a missing config leaves xmlDoc Nothing, a node that is not found gives
    ''' Nothing, and a folder outside the program folder throws, each ending in an exception caught
    ''' here. Failures inside GetConfigXml still update SerializedException before they are
    ''' swallowed.
    ''' </summary>
    Public Function ReadPackageXml(ByVal assemblyFolder As String, ByVal Xpath As String) As String Implements IManager.ReadPackageXml
        Dim xmlDoc As Xml.XmlDocument = Nothing
        Dim xmlNodeVersion As Xml.XPath.XPathNavigator = Nothing
        Try
            Dim config As Component.XmlConfig.Root = GetConfigXml(assemblyFolder, xmlDoc)
            xmlNodeVersion = xmlDoc.CreateNavigator().SelectSingleNode(Xpath)
            Return xmlNodeVersion.Value
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the typed config and, through XmlDoc, the same file as a raw XmlDocument for XPath.
    ''' When config.xml is absent it returns Nothing and leaves XmlDoc untouched. The folder is
    ''' resolved against My.Application.Info.DirectoryPath through CombineInsideFolder, so a path
    ''' escaping it is wrapped as 2000000.
    ''' </summary>
    Private Function GetConfigXml(ByVal assemblyFolder As String, ByRef XmlDoc As System.Xml.XmlDocument) As Component.XmlConfig.Root
        Dim xmlConfigPath As String = ""
        Dim xmlConfig As Component.XmlConfig.Root
#Region "Log"
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
#End Region

        Try
            ' Get the content of the XMLConfig
            xmlConfigPath = CombineInsideFolder(My.Application.Info.DirectoryPath, assemblyFolder)
            xmlConfigPath = IO.Path.Combine(xmlConfigPath, My.Resources.XmlConfigFileName)
            If Not IO.File.Exists(xmlConfigPath) Then
                ' Log
#Region "Log"
                Trace.TraceInformation(String.Format("Returned value : {0}", "Nothing"))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
                Return Nothing
            End If

            ' The file is deserialized before the raw load, so a file that does not fit the config
            ' type fails first.
            xmlConfig = Runtime.Serialization.XmlFormatter.Deserialize(Of Component.XmlConfig.Root)(xmlConfigPath)
            ' Log
#Region "Log"
            XmlDoc = New Xml.XmlDocument()
            XmlDoc.Load(xmlConfigPath)
            Trace.TraceInformation(String.Format("Returned value : {0}", "Ok"))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Return xmlConfig
        Catch ebase As Exceptions.BaseException
            Runtime.Serialization.BinaryFormatter.Serialize(ebase, pisSerializedException)
#Region "Log"
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw
        Catch ex As Exception
            Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue lors de la récupération de la version du composant", ex)
            eapp.Data.Add("assemblyFolder", assemblyFolder)
            eapp.ErrorNumber = enuExceptionNumber.GetPackageVersion_Error
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.TraceError("Error : " & eapp.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw eapp
        End Try
    End Function

    ''' <summary>
    ''' Returns "0.0.0" when the folder has no config.xml, otherwise Properties.Version as written,
    ''' e.g. "2.5.1". It resolves folders the same way as GetConfigXml but throws on failure where
    ''' ReadPackageXml returns "".
    ''' </summary>
    Public Function GetPackageVersion(ByVal assemblyFolder As String) As String Implements IManager.GetPackageVersion
        Dim retVal As String = ""
        Dim xmlConfigPath As String = ""
        Dim xmlConfig As Component.XmlConfig.Root
        ' Log
#Region "Log"
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "assemblyFolder", assemblyFolder))
#End Region
        Try
            ' Get the content of the XMLConfig
            xmlConfigPath = CombineInsideFolder(My.Application.Info.DirectoryPath, assemblyFolder)
            xmlConfigPath = IO.Path.Combine(xmlConfigPath, My.Resources.XmlConfigFileName)
            If Not IO.File.Exists(xmlConfigPath) Then
                retVal = "0.0.0"
                ' Log
#Region "Log"
                Trace.TraceInformation(String.Format("Returned value : {0}", retVal))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
                Return retVal
            End If

            xmlConfig = Runtime.Serialization.XmlFormatter.Deserialize(Of Component.XmlConfig.Root)(xmlConfigPath)
            ' A config without Properties throws here and is also reported as 2000000.
            retVal = xmlConfig.Properties.Version
            ' Log
#Region "Log"
            Trace.TraceInformation(String.Format("Returned value : {0}", retVal))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Return retVal
        Catch ebase As Exceptions.BaseException
            Runtime.Serialization.BinaryFormatter.Serialize(ebase, pisSerializedException)
#Region "Log"
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw
        Catch ex As Exception
            Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue lors de la récupération de la version du composant", ex)
            eapp.Data.Add("assemblyFolder", assemblyFolder)
            eapp.ErrorNumber = enuExceptionNumber.GetPackageVersion_Error
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.TraceError("Error : " & eapp.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw eapp
        End Try
    End Function

    Public Function IsInUserProfileFolder() As Boolean Implements IManager.IsInUserProfileFolder
        Return My.Application.Info.DirectoryPath.ToLower.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile).ToLower)
    End Function

    ''' <summary>
    ''' Returns "" while no component is loaded: before Start, after Dispose, after a failed Start,
    ''' or when Start returned early for the UIAccess message. A WindowsApplicationException passes
    ''' through recorded; any other failure is wrapped as 2000003.
    ''' </summary>
    Public Function GetResults() As String Implements IManager.GetResults
        Dim retVal As String = ""
        ' Log
#Region "Log"
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
#End Region
        Try
            If Not pioComponentManager Is Nothing Then
                retVal = pioComponentManager.GetResults()
            Else
                retVal = ""
            End If
            ' Log
#Region "Log"
            Trace.TraceInformation(String.Format("Returned value : {0}", retVal))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Return retVal
        Catch eapp As Exceptions.WindowsApplicationException
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
            ' Log
#Region "Log"
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw
        Catch ex As Exception
            Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la récupération des résultats", ex)
            eapp.ErrorNumber = enuExceptionNumber.GetResults_Error
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.TraceError("Error : " & eapp.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw eapp
        End Try
    End Function

    ''' <summary>
    ''' Replaces any running component. It disposes the old one, reads config.xml from
    ''' assemblyFolder under this assembly's folder, then either shows the Windows 8 UIAccess
    ''' message and quits, or loads the component and calls PreStart then Start. Events the
    ''' component raises synchronously during its Start reach subscribers through the handlers below
    ''' before this returns.
    ''' </summary>
    Public Sub Start(ByVal assemblyFolder As String, ByVal serializedArgs As String) Implements IManager.Start
        Dim xmlConfigPath As String = ""
        Dim xmlConfig As Component.XmlConfig.Root
        Try
#Region "Log"
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "assemblyFolder", assemblyFolder))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "serializedArgs", serializedArgs))
#End Region

            ' The old component is disposed before anything that can fail, so a failed Start
            ' leaves no component and GetResults returns "".
            If Not pioComponentManager Is Nothing Then
                pioComponentManager.Dispose()
            End If
            pioComponentManager = Nothing

            ' Récupération de la config
            xmlConfigPath = CombineInsideFolder(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), assemblyFolder)
            xmlConfigPath = IO.Path.Combine(xmlConfigPath, My.Resources.XmlConfigFileName)
            xmlConfig = Runtime.Serialization.XmlFormatter.Deserialize(Of Component.XmlConfig.Root)(xmlConfigPath)

            ' Check Win8 Process for  UAC tool 
            If CheckWin8Process(xmlConfig, xmlConfigPath) Then
#Region "Log"
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
                Return
            End If

            ' The folder check runs again for the assembly path. Errors from LoadAssemblies are
            ' WindowsApplicationException, so the first catch rethrows them unchanged with 2000001
            ' or 2000002.
            LoadAssemblies(xmlConfig, CombineInsideFolder(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), assemblyFolder))

            ' No matching type was found. This exception gets no ErrorNumber and is caught by the
            ' WindowsApplicationException catch of this same Try, which records and rethrows it.
            If pioComponentManager Is Nothing Then
                Dim eapp As New Exceptions.WindowsApplicationException("Aucun assembly ou classe n'a été trouvé")
                eapp.Data.Add("assemblyFolder", assemblyFolder)
                eapp.Data.Add("serializedArgs", serializedArgs)
#Region "Log"
                Trace.TraceError("Error : " & eapp.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
                Throw eapp
            End If

            ' The args go in through PreStart and only then is Start called; a component reads
            ' them from what PreStart stored.
            pioComponentManager.PreStart(serializedArgs)
            pioComponentManager.Start()
        Catch eapp As Exceptions.WindowsApplicationException
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw
        Catch ebase As Exceptions.BaseException
            Runtime.Serialization.BinaryFormatter.Serialize(ebase, pisSerializedException)
#Region "Log"
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw
        Catch ex As Exception
            Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'initialisation du composant interop", ex)
            eapp.Data.Add("assemblyFolder", assemblyFolder)
            eapp.Data.Add("serializedArgs", serializedArgs)
            eapp.ErrorNumber = enuExceptionNumber.Start_Error
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.TraceError("Error : " & eapp.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw eapp
        End Try
#Region "Log"
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
    End Sub

    ''' <summary>
    ''' Each call replaces the trace manager with a new one built from statemask. Unless its State
    ''' is None, it then writes the system-information block to Trace; GetTrace later shows this as
    ''' the "BEGIN System Information" section.
    ''' </summary>
    Public Sub InitDiagnostics(ByVal statemask As Integer) Implements IManager.InitDiagnostics
        pioTraceManager = New Interop.Diagnostics.TraceManager(statemask)
        pioShowSytemInformation()
    End Sub

    ''' <summary>
    ''' Returns TrustedSite.IsUrlInTrustedSiteList's answer. A WindowsApplicationException passes
    ''' through recorded; any other failure is wrapped with the url as 2000005.
    ''' </summary>
    Public Function IsTrustedSite(ByVal url As String) As Boolean Implements IManager.IsTrustedSite
#Region "Log"
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "url", url))
#End Region
        Dim retVal As Boolean = False
        Try
            retVal = Interop.Diagnostics.TrustedSite.IsUrlInTrustedSiteList(url)
            ' Log
#Region "Log"
            Trace.TraceInformation(String.Format("Returned value : {0}", retVal))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Return retVal
        Catch eapp As Exceptions.WindowsApplicationException
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw
        Catch ex As Exception
            Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du site de confiance", ex)
            eapp.Data.Add("url", url)
            eapp.ErrorNumber = enuExceptionNumber.IsTrustedSite_Error
            Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
            Trace.TraceError("Error : " & eapp.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
            Throw eapp
        End Try
    End Function

    Public Function GetTrace() As String Implements IManager.GetTrace
        ' Without InitDiagnostics there is no trace to show.
        If pioTraceManager Is Nothing Then Return ""
        Return pioTraceManager.GetHtml()
    End Function

    Public Function GetSerializedTrace() As String Implements IManager.GetSerializedTrace
        Dim serializedTrace As String = ""
        If pioTraceManager Is Nothing Then Return ""
        serializedTrace = pioTraceManager.GetHtml()
        ' Same HTML as GetTrace, GZip-compressed by the common library. Compress writes its result
        ' back into serializedTrace, replacing the HTML, and GZip.Decompress restores it.
        Runtime.Compression.GZip.Compress(serializedTrace, serializedTrace)
        Return serializedTrace
    End Function

    Public ReadOnly Property SerializedException() As String Implements IManager.SerializedException
        Get
            ' A caller reads this after a failed call to get that failure in serialized form.
            Return pisSerializedException
        End Get
    End Property

    ''' <summary>
    ''' Releases the component, trace manager, download window and watched process, then removes the
    ''' resolver added in the constructor. Every part is released whatever disposing says.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not pioComponentManager Is Nothing Then
            pioComponentManager.Dispose()
        End If
        pioComponentManager = Nothing

        If Not Me.pioTraceManager Is Nothing Then
            Me.pioTraceManager.Dispose()
        End If

        If Not pioDownloadBrower Is Nothing Then
            RemoveHandler pioDownloadBrower.NavigateError, AddressOf pioDownloadBrower_NavigateError
            pioDownloadBrower.Dispose()
            pioDownloadBrower = Nothing
        End If

        ' The watched installer is only forgotten, with its Exited handler removed; the process
        ' itself keeps running.
        If Not pioProcess Is Nothing Then
            RemoveHandler pioProcess.Exited, AddressOf pioProcess_Exited
            pioProcess = Nothing
        End If

        'remove the custom resolver we added when this object was constructed
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Jalralor.Editions.Common.Reflection.Assembly.AssemblyResolve
    End Sub

    ' Ce code a été ajouté par Visual Basic pour correctement implémenter le modèle Disposable.
    Public Sub Dispose() Implements IManager.Dispose, IDisposable.Dispose
        ' Ne changez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Event Handlers"

    ' ExceptionThrown
    Private Sub pioComponentManager_ExceptionThrown(ByVal serializedException As String) Handles pioComponentManager.ExceptionThrown
#Region "Log"
        ' Stores the component's serialized exception so SerializedException returns it, then
        ' relays it to .NET subscribers and the COM listener. CheckWin8Process also calls this for
        ' its own failure.
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "serializedException", serializedException))
#End Region
        Me.pisSerializedException = serializedException
        RaiseEvent ExceptionThrown(pisSerializedException)
        RaiseExceptionThrownEvent(pisSerializedException)
#Region "Log"
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
    End Sub

    ' Quit
    Private Sub pioComponentManager_Quit(ByVal serializedArgs As String, ByVal exitMode As Integer) Handles pioComponentManager.Quit
#Region "Log"
        ' Relays the component's Quit unchanged to both sides. CheckWin8Process also calls this
        ' directly with empty args and exit mode 7.
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "serializedArgs", serializedArgs))
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "exitMode", exitMode))
#End Region
        RaiseEvent Quit(serializedArgs, exitMode)
        RaiseQuitEvent(serializedArgs, exitMode)
#Region "Log"
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
    End Sub

    ' AskServer
    Private Sub pioComponentManager_AskServer(ByVal infos As String) Handles pioComponentManager.AskServer
#Region "Log"
        ' Relays the component's request text unchanged, e.g. "asked by SERIALIZEDARGS".
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
        Trace.TraceInformation(String.Format("Parameter {0} : {1}", "infos", infos))
#End Region
        RaiseEvent AskServer(infos)
        RaiseAskServerEvent(infos)
#Region "Log"
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Writes machine facts to Trace so they land in the trace manager's output. The first failing
    ''' read logs its error and ends the block early, and Finally keeps Indent and Unindent
    ''' balanced.
    ''' </summary>
    Private Sub pioShowSytemInformation()
        If pioTraceManager.State = Interop.Diagnostics.TraceManager.enuState.None Then
            Return
        End If
        Try
            Trace.WriteLine("BEGIN System Information")
            Trace.Indent()

            If pioTraceManager.State = Interop.Diagnostics.TraceManager.enuState.None Then Exit Try
            Trace.TraceInformation(String.Format("OS Name : {0}", My.Computer.Name))
            Trace.TraceInformation(String.Format("OS Platform : {0}", My.Computer.Info.OSFullName))
            Trace.TraceInformation(String.Format("OS Version : {0}", My.Computer.Info.OSVersion))
            ' Bytes are divided by 1048576 and rounded to whole megabytes, e.g. 8589934592 bytes
            ' gives 8192Mo.
            Trace.TraceInformation(String.Format("Available Physical Memory : {0}Mo", (Math.Round(My.Computer.Info.AvailablePhysicalMemory / 1048576)).ToString))
            Trace.TraceInformation(String.Format("Available Virtual Memory : {0}Mo", (Math.Round(My.Computer.Info.AvailableVirtualMemory / 1048576)).ToString))
            Trace.TraceInformation(String.Format("Total Physical Memory : {0}Mo", (Math.Round(My.Computer.Info.TotalPhysicalMemory / 1048576)).ToString))
            Trace.TraceInformation(String.Format("Total Virtual Memory : {0}Mo", (Math.Round(My.Computer.Info.TotalVirtualMemory / 1048576)).ToString))
            ' Only the primary screen is reported.
            Trace.TraceInformation(String.Format("Screen Size : {0}x{1}", System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width, System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height))
            ' Network
            If My.Computer.Network.IsAvailable = False Then
                Trace.TraceWarning("Network not available!")
            End If
            Trace.TraceInformation(String.Format("Culture : {0}", My.Application.Culture.ToString))
            Trace.TraceInformation(String.Format(".NET Version : {0}", Environment.Version.ToString))
            Trace.TraceInformation(String.Format("Mediaplus Folder : {0}", New System.IO.FileInfo(System.Reflection.Assembly.GetCallingAssembly().Location).DirectoryName))
        Catch ex As Exception
            Trace.TraceError(ex.ToString)
        Finally
            Trace.Unindent()
            Trace.WriteLine("END System Information")
        End Try
    End Sub
#End Region

#Region "Listeners"
    ''' <summary>
    ''' Forwards Quit to the single COM listener if one is set, on the caller's thread. Only
    ''' AccessViolationException is caught and shown; any other exception propagates to the caller,
    ''' so also to the component that raised Quit.
    ''' </summary>
    Public Sub RaiseQuitEvent(ByVal serializedArgs As String, ByVal ExitCode As Integer) Implements IHehServer.RaiseQuitEvent
        Try
            If Not m_listeners Is Nothing Then
                m_listeners.QuitEvent(serializedArgs, ExitCode)
            End If
        Catch ex As AccessViolationException
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same as RaiseQuitEvent for AskServer: only AccessViolationException is caught.
    ''' </summary>
    Public Sub RaiseAskServerEvent(ByVal infos As String) Implements IHehServer.RaiseAskServerEvent
        Try
            If Not m_listeners Is Nothing Then
                m_listeners.AskServerEvent(infos)
            End If
        Catch ex As AccessViolationException
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike Quit and AskServer, any exception from the listener is caught and shown in a message
    ''' box, so it never reaches the caller.
    ''' </summary>
    Public Sub RaiseExceptionThrownEvent(ByVal value As String) Implements IHehServer.RaiseExceptionThrownEvent
        Try
            If Not m_listeners Is Nothing Then
                m_listeners.ExceptionThrownEvent(value)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Catches every exception from the listener like RaiseExceptionThrownEvent, so the download
    ''' error path cannot fail on the listener.
    ''' </summary>
    Public Sub RaiseDownloadErrorEvent(ByVal url As String, ByVal errorCode As String) Implements IHehServer.RaiseDownloadErrorEvent
        Try
            If Not m_listeners Is Nothing Then
                m_listeners.DownloadErrorEvent(url, errorCode)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces rather than adds: only the last listener gets events, and passing Nothing stops
    ''' forwarding.
    ''' </summary>
    Public Sub AddListener(ByVal evt As IHEhServerEvents) Implements IHehServer.AddListener
        m_listeners = evt
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Returns True only on Windows 8 or 8.1 when the config's UIAccess option parses as True. It
    ''' then shows a message loaded from the component's Ressource assembly and raises Quit with
    ''' empty args and exit mode 7. Any failure in that branch is recorded, sent out through
    ''' ExceptionThrown, and returns False, so Start goes on to load the component normally.
    ''' </summary>
    Private Function CheckWin8Process(ByVal Config As Component.XmlConfig.Root, ByVal ComponentPath As String) As Boolean
#Region "Log"
        Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        Trace.Indent()
#End Region

        Dim UsesUiAccess As Boolean = False
        ' TryParse accepts "True" or "false" in any case. A value such as "1", "yes" or Nothing
        ' fails and leaves False.
        Boolean.TryParse(Config.GetCustomOptionValue("UIAccess"), UsesUiAccess)

        If IsWindows8Computer() = True And UsesUiAccess = True Then
            Try
                ' Get the file of the component ressource in the folder
                Dim assemblyNames As List(Of String) = Config.GetAssembliesName(Component.XmlConfig.Assembly.EnuType.Ressource)
                ' Without a Ressource entry the message text cannot be loaded. Throwing here lands
                ' in the catch below, which returns False.
                If assemblyNames.Count = 0 Then
                    ' If there is no file path
                    ' Ressource is not existing
                    ' so there should be an exception
                    Throw New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Impossible de trouver l'assembly ressource du composant")
                End If

                ' Case of ressource exist
                ' Creation of the MessageBox
                Dim Ressource As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
                Dim FrmManager As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxManager
                Dim resourceAssembly As System.Reflection.Assembly = Nothing
                ' ComponentPath is the config.xml path, so its DirectoryName is the component
                ' folder where the resource assembly is looked up.
                Dim fldRessource As New IO.FileInfo(ComponentPath)
                ' Load the ressource assembly 
                resourceAssembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(fldRessource.DirectoryName, assemblyNames(0)))
                Dim rmanager As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager("", resourceAssembly)

                ' Initialization of the messagebox values
                Ressource = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
                ' The message text comes from key "General_MediaPlus_E" of the component's
                ' resource assembly.
                Ressource.Message = rmanager.GetBaseStringValue("General_MediaPlus_E")
                Ressource.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                Ressource.Icon = System.Windows.Forms.MessageBoxIcon.Information

                ' Creation of the MessageBox manager
                FrmManager = New Base.V1.Forms.MessageBoxManager(resourceAssembly)
                FrmManager.ShowDialog(Ressource)

                ' Raised as if the component had quit, with empty args and exit mode 7, reaching
                ' both .NET subscribers and the COM listener.
                pioComponentManager_Quit("", 7)

                Return True
            Catch ex As Exception
                Dim eapp As New Exceptions.WindowsApplicationException("Une erreur est survenue dans la vérification du système Windows 8 - CheckWin8Process", ex)
                eapp.Data.Add("componentPath", ComponentPath)
                eapp.ErrorNumber = enuExceptionNumber.CheckWin8Process_Error
                Runtime.Serialization.BinaryFormatter.Serialize(eapp, pisSerializedException)
#Region "Log"
                Trace.TraceError("Error : " & eapp.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
                ' Besides being stored, the failure goes out through ExceptionThrown; returning
                ' False then lets Start continue.
                pioComponentManager_ExceptionThrown(pisSerializedException)
                Return False
            End Try
        End If

#Region "Log"
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
#End Region
        Return False
    End Function

    ''' <summary>
    ''' Resolves subFolder under baseFolder and refuses any result outside it. With base "C:\App\",
    ''' trimmed to "C:\App", "Pkg" gives "C:\App\Pkg", while "..\Outside" gives "C:\Outside" and
    ''' throws ArgumentException.
    ''' </summary>
    Private Function CombineInsideFolder(ByVal baseFolder As String, ByVal subFolder As String) As String
        Dim fullBase As String = IO.Path.GetFullPath(baseFolder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(fullBase, subFolder))
        ' Comparing with fullBase plus a separator stops a sibling such as "C:\AppData" from
        ' passing for base "C:\App". The equality case lets "" or "." mean the base itself. A
        ' rooted subFolder such as "D:\X" is kept as-is by Combine and is refused, and case is
        ' ignored.
        If Not fullPath.Equals(fullBase, StringComparison.OrdinalIgnoreCase) AndAlso _
           Not fullPath.StartsWith(fullBase & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("The component folder must be located inside the application folder.", "assemblyFolder")
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Versions 6.2 and 6.3 give True; 6.1 and 10.0 give False, because Major must be 6.
    ''' </summary>
    Private Function IsWindows8Computer() As Boolean
        ' Windows 8 is version 6.2
        Return (Environment.OSVersion.Version.Major = 6) And (Environment.OSVersion.Version.Minor >= 2)
    End Function
#End Region

End Class
