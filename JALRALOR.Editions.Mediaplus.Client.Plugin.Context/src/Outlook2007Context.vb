' Prepares an Outlook 2007 mail profile for the current Windows user when the plugin host asks for
' one. MustInitialize checks the current user's registry for a DefaultProfile value under the
' messaging profiles key. If it is missing, InitializeContext reads the mail address, Exchange
' server and Outlook path from the option list, silently merges a .reg file kept beside the
' assembly, and fills a profile template into a per-user .prf file. It then starts Outlook with
' /importprf on that file and blocks until an Outlook process appears in this session. Finally it
' attaches through COM, quits Outlook once logon completes and releases the COM object.
Imports System.Reflection
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft
Imports Microsoft.Office.Interop

Public Class Outlook2007Context
    Implements Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer

    ''' <summary>
    ''' Key under HKEY_CURRENT_USER that CheckIfConfigRequired opens; the code compares the key's
    ''' value names with CONST_SUBKEY_TO_FIND and does not look at its subkeys.
    ''' </summary>
    Const CONST_PROFIL_KEY As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
    Const CONST_SUBKEY_TO_FIND As String = "DefaultProfile"

    Dim assemblyPath As String = ""
    ''' <summary>
    ''' COM handle to Outlook, set in WaitForExitOutlook and shared with LogonComplete and
    ''' ReleaseInterop, which sets it back to Nothing.
    ''' </summary>
    Dim app As Office.Interop.Outlook.Application = Nothing
    ''' <summary>
    ''' Stop flag for the polling loop in WaitForExitOutlook, set by that loop or by LogonComplete;
    ''' nothing resets it to False, so a later wait on the same instance ends after one pass without
    ''' calling Quit.
    ''' </summary>
    Dim bInteropExit As Boolean = False

#Region "Initialisation"

    Public Sub New()
        ' Template and .reg files are looked up beside this assembly's file, not in the current
        ' directory.
        assemblyPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    End Sub

    Private ReadOnly Property BaseProfileFile() As String
        Get
            Return assemblyPath & "\Outlook_Files\Outlook_2007_Model.txt"
        End Get
    End Property

    Private ReadOnly Property BaseRegFile() As String
        Get
            Return assemblyPath & "\Outlook_Files\Outlook2007.reg"
        End Get
    End Property

    Private ReadOnly Property TmpProfileDirectory() As String
        Get
            ' Folder under the user's local application data that holds the generated .prf; its
            ' name contains a space, hence the quoting of paths passed to Outlook.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Editions JALRALOR")
        End Get
    End Property

    Private ReadOnly Property TmpProfileFile() As String
        Get
            ' One .prf per Windows user name, e.g. user abc gives abc.prf, rewritten on each
            ' generation.
            Return Path.Combine(TmpProfileDirectory, Environment.UserName & ".prf")
        End Get
    End Property

#End Region

#Region "Detection Outlook"

    ''' <summary>
    ''' Returns True when a profile is still needed: either the key is absent or none of its value
    ''' names equals DefaultProfile, compared case-insensitively. Any registry error is rethrown as
    ''' an ApplicationException carrying only a fixed message.
    ''' </summary>
    Private Function CheckIfConfigRequired() As Boolean
        Dim sk As Microsoft.Win32.RegistryKey = Nothing
        Try
            sk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CONST_PROFIL_KEY)
            If sk Is Nothing Then
                ' Pas de clée configuré
                Return True
            Else
                For Each tmpValueName As String In sk.GetValueNames()
                    If tmpValueName.ToLower = CONST_SUBKEY_TO_FIND.ToLower Then
                        ' Clé déjà existante : Outlook est considéré comme configuré
                        Return False
                    End If
                Next
                ' Clé non trouvé : Pas de définition du profil par défaut de trouvé
                Return True
            End If
        Catch ex As Exception
            Throw New ApplicationException("Erreur lors de la vérification si Outlook est déjà configuré")
        Finally
            If sk IsNot Nothing Then
                ' Runs on every path, including the early returns inside the loop.
                sk.Close()
                sk = Nothing
            End If
        End Try
    End Function

#End Region

#Region "Configuration Profile Outlook"

    ''' <summary>
    ''' Runs the steps in order: registry merge, profile file, Outlook launch, then waiting for
    ''' logon and quit. Any exception is only traced, so InitializeContext returns normally even
    ''' when configuration failed.
    ''' </summary>
    Private Sub ConfigureOutlookProfile(MailAdress As String, ENIUID As String, SrvExchange As String, OutlookPath As String)
        Dim p As New Process
        Try
            ' Fusion du fichier du registre
            If System.IO.File.Exists(BaseRegFile) = True Then
                Trace.TraceInformation("Generation fichier Reg : " & BaseRegFile)
                ' regedit /s imports without prompting; StartCmd blocks until regedit exits, so
                ' the merge is done before Outlook starts.
                StartCmd("regedit.Exe", "/s """ & BaseRegFile & """")
            End If

            ' The mailbox placeholder receives the user name and mail address joined with nothing
            ' between, e.g. user abc and address def give abcdef.
            Trace.TraceInformation("Generation profil")
            ' Création de la branche de registre
            GenerateProfileFile(ENIUID & MailAdress, SrvExchange)

            Trace.TraceInformation("Ouverture Outlook")
            ' Réinitialisation d'Outlook
            p.StartInfo.FileName = OutlookPath
            ' /importprf makes Outlook build the profile from the generated file; the path is
            ' quoted because it contains spaces.
            p.StartInfo.Arguments = "/importprf """ & Me.TmpProfileFile & """"
            p.Start()

            Dim i As Integer
            ' Attendre le démarrage du Process outlook.exe
            Do
                ' Checks every 500 ms for an OUTLOOK process in this session and disposes each
                ' Process handle on every pass; there is no time limit, so if Outlook never starts
                ' this loop never ends.
                Thread.Sleep(500)
                Dim outlookProcesses As Process() = System.Diagnostics.Process.GetProcessesByName("OUTLOOK", ".")
                i = Me.CountProcess(outlookProcesses)
                For Each proc As Process In outlookProcesses
                    proc.Dispose()
                Next
            Loop Until i > 0
            ' Reached only once Outlook runs in this session, so the COM object created next finds
            ' it already started.
            WaitForExitOutlook()
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("An error has occured : " & ex.ToString)
        Finally
            p.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces %USERMAILBOX% and %SERVERNAME% in the template and writes the result to
    ''' TmpProfileFile, creating its folder first if needed. Any failure, including a missing
    ''' template, is rethrown as an ApplicationException with the original message appended.
    ''' </summary>
    Private Sub GenerateProfileFile(Username As String, ServerName As String)
        ' Fonction de génération de la branche de profil pour Outlook
        Try
            If System.IO.File.Exists(Me.TmpProfileFile) = True Then
                System.IO.File.Delete(Me.TmpProfileFile)
            End If
            If System.IO.Directory.Exists(Me.TmpProfileDirectory) = False Then
                System.IO.Directory.CreateDirectory(Me.TmpProfileDirectory)
            End If

            Dim FileContent As String = FileIO.FileSystem.ReadAllText(Me.BaseProfileFile)
            FileContent = FileContent.Replace("%USERMAILBOX%", Username).Replace("%SERVERNAME%", ServerName)
            If System.IO.File.Exists(Me.TmpProfileFile) = True Then
                System.IO.File.Delete(Me.TmpProfileFile)
            End If
            ' Waits until the earlier delete has really removed the file before it is written
            ' again.
            Do While System.IO.File.Exists(Me.TmpProfileFile) = True
                Thread.Sleep(50)
            Loop
            Dim w As New StreamWriter(Me.TmpProfileFile, False)
            w.Write(FileContent)
            w.Flush()
            w.Close()
            ' Waits until the new file is visible before Outlook is told to import it.
            Do
                Thread.Sleep(100)
            Loop Until System.IO.File.Exists(Me.TmpProfileFile) = True
        Catch ex As Exception
            Throw New ApplicationException("Erreur lors de la génération du profil." & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Connects to the Outlook started above through COM and polls every 100 ms until its session
    ''' user resolves, then closes it, or until bInteropExit is set. Any exception is traced and the
    ''' COM object released.
    ''' </summary>
    Private Sub WaitForExitOutlook()
        Try
            app = New Microsoft.Office.Interop.Outlook.ApplicationClass()
            ' The event gives a second way to end the wait if logon completes before the polled
            ' CurrentUser reports Resolved.
            AddHandler app.MAPILogonComplete, AddressOf LogonComplete
            Do
                Thread.Sleep(100)
                If app.Session IsNot Nothing AndAlso app.Session.CurrentUser IsNot Nothing Then
                    ' The flag check keeps Quit from running a second time when LogonComplete
                    ' already quit Outlook between passes.
                    If app.Session.CurrentUser.Resolved AndAlso Not bInteropExit Then
                        app.Quit()
                        bInteropExit = True
                    End If
                End If
            Loop Until bInteropExit = True
            ReleaseInterop()
        Catch com As Runtime.InteropServices.COMException
            System.Diagnostics.Trace.TraceInformation("com : " + com.Message)
            Me.ReleaseInterop()
        Catch t As Reflection.TargetException
            System.Diagnostics.Trace.TraceInformation("target : " + t.Message)
            Me.ReleaseInterop()
        Catch ex As Exception
            System.Diagnostics.Trace.TraceInformation("general : " + ex.Message)
            Me.ReleaseInterop()
        End Try
    End Sub

    ''' <summary>
    ''' Handler for MAPILogonComplete: quits Outlook and sets the flag that ends the polling loop;
    ''' any error is swallowed so nothing propagates back from the event.
    ''' </summary>
    Private Function LogonComplete()
        Try
            app.Quit()
            bInteropExit = True
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Drops every runtime reference to the Outlook COM object, then runs two collection and
    ''' finalizer rounds so leftover wrappers are freed before the caller continues.
    ''' </summary>
    Private Sub ReleaseInterop()
        Try
            If app IsNot Nothing Then
                Marshal.FinalReleaseComObject(app)
            End If
            app = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value of the first option whose key matches case-insensitively, or an empty
    ''' string when none matches, so a missing option reaches ConfigureOutlookProfile as empty text.
    ''' </summary>
    Private Function GetCustomOptionValue(KeyName As String, List As System.Collections.Generic.List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption)) As String
        ' Récupération d'un valeur de contexte depuis la liste passée en paramètre
        For Each Item As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption In List
            If Item.Key.ToLower = KeyName.ToLower Then
                Return Item.Value
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Starts the command without a console window and checks once a second until it exits; its
    ''' exit code is not examined.
    ''' </summary>
    Private Sub StartCmd(ByVal siCmd As String, ByVal siArg As String)
        Dim p As New Process()
        p.StartInfo.FileName = siCmd
        p.StartInfo.Arguments = siArg
        p.StartInfo.CreateNoWindow = True
        p.Start()
        While Not p.HasExited
            Thread.Sleep(1000)
        End While
        p.Close()
    End Sub

    ''' <summary>
    ''' Counts only processes in the same Windows session as this one, so another logged-on user's
    ''' Outlook does not end the wait.
    ''' </summary>
    Private Function CountProcess(ProcList As Process()) As Integer
        Dim i As Integer = 0
        For Each proc As Process In ProcList
            If proc.SessionId = Process.GetCurrentProcess.SessionId Then
                i += 1
            End If
        Next
        Return i
    End Function

#End Region

#Region "Interface IPluginContext"

    ''' <summary>
    ''' Reads the MailAdress, SrvExchange and OutlookPath options; the Windows user name becomes the
    ''' prefix of the mailbox value.
    ''' </summary>
    Public Sub InitializeContext(Parameters As System.Collections.Generic.List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption)) Implements Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer.InitializeContext
        ' Configuration du profil Outlook à partir des variables d'environnements
        ConfigureOutlookProfile(GetCustomOptionValue("MailAdress", Parameters), Environment.UserName, GetCustomOptionValue("SrvExchange", Parameters), GetCustomOptionValue("OutlookPath", Parameters))
    End Sub

    ''' <summary>
    ''' The Parameters list is not used; the answer comes from the registry alone.
    ''' </summary>
    Public Function MustInitialize(ByVal Parameters As System.Collections.Generic.List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption)) As Boolean Implements Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.IContextInitializer.MustInitialize
        ' L'initialisation est nécessaire si le profil n'est pas déjà configuré
        Return CheckIfConfigRequired()
    End Function

#End Region

End Class
