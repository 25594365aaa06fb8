' Creates an Outlook mail profile for the current Windows user when the registry shows none
' exists. MustInitialize looks in the HKCU profiles key for a DefaultProfile value.
' InitializeContext reads its options and may silently import a .reg file. It then fills a
' template .prf with the mailbox and server, and launches Outlook with /importprf. It waits until
' Outlook runs in this session, attaches through interop, quits Outlook once logon completes, and
' releases the COM object. The app field and the bInteropExit flag are shared between the wait
' loop and the logon event handler.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component

Public Class Outlook2013Context
  Implements IContextInitializer

#Region " Variables / Constantes "

  ''' <summary>
  ''' CheckIfConfigRequired searches this key's own value names, not its subkeys, for
  ''' CONST_SUBKEY_TO_FIND.
  ''' </summary>
  Private Const CONST_PROFIL_KEY As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
  Private Const CONST_SUBKEY_TO_FIND As String = "DefaultProfile"

  ''' <summary>
  ''' Set once in the constructor to the executing assembly's folder, and the template and .reg
  ''' paths are built from it.
  ''' </summary>
  Private assemblyPath As String = ""
  Private app As Microsoft.Office.Interop.Outlook.Application = Nothing
  ''' <summary>
  ''' Set by either the polling loop in WaitForExitOutlook or the LogonComplete handler, whichever
  ''' sees logon finish first, and it ends that loop.
  ''' </summary>
  Private bInteropExit As Boolean = False

#End Region

#Region " Proprietes "

  Private ReadOnly Property BaseProfileFile() As String
    Get
      Return assemblyPath & "\Outlook_Files\Outlook_2013_Model.txt"
    End Get
  End Property

  Private ReadOnly Property BaseRegFile() As String
    Get
      Return assemblyPath & "\Outlook_Files\Outlook2013.reg"
    End Get
  End Property

  Private ReadOnly Property TmpProfileDirectory() As String
    Get
      Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Editions JALRALOR")
    End Get
  End Property

  Private ReadOnly Property TmpProfileFile() As String
    Get
      Return IO.Path.Combine(TmpProfileDirectory, Environment.UserName & ".prf")
    End Get
  End Property

#End Region

#Region " Constructeur "

  ' Contructeur
  Public Sub New()

    assemblyPath = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
  End Sub

#End Region

#Region " Méthodes Privees "

  ''' <summary>
  ''' Returns True when the profiles key is missing or has no value named DefaultProfile, compared
  ''' case-insensitively. A registry error is rethrown as an ApplicationException carrying no inner
  ''' exception.
  ''' </summary>
  Private Function CheckIfConfigRequired() As Boolean
    Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing

    Try
      oRegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CONST_PROFIL_KEY)
      If oRegistryKey Is Nothing Then
        Return True
      End If

      For Each KeyName In oRegistryKey.GetValueNames()
        If KeyName.ToLower() = CONST_SUBKEY_TO_FIND.ToLower() Then
          Return False
        End If
      Next

      Return True
    Catch ex As Exception
      Throw New ApplicationException("Erreur lors de la vérification si Outlook est déjà configuré")
    Finally
      ' Runs on the early Return paths too, so the key is closed whichever way the function exits.
      If Not oRegistryKey Is Nothing Then
        oRegistryKey.Close()
        oRegistryKey = Nothing
      End If
    End Try
  End Function

  ' Lance une serie d'action afin de creer un profil Messagerie
  Private Sub ConfigureOutlookProfile(ByVal MailAdress As String, ByVal ENIUID As String, ByVal SrvExchange As String, ByVal OutlookPath As String)
    Dim oProcess As New System.Diagnostics.Process()
    Dim oProcessLogs() As Process
    Dim lProcess As Integer

    Try

      ' The .reg import is optional. StartCmd blocks until regedit exits, so the imported settings
      ' are in place before Outlook starts.
      If IO.File.Exists(BaseRegFile) Then
        Trace.TraceInformation("Generation fichier Reg : " & BaseRegFile)
        Me.StartCmd("regedit.Exe", String.Concat("/s """, BaseRegFile, """"))
      End If

      ' Generation du profil dans le repertoire Temp
      Trace.TraceInformation("Generation profil")
      ' The mailbox placeholder gets the Windows user name directly followed by the MailAdress
      ' option; for example, user "u1" and option "x" give "u1x".
      GenerateProfileFile(String.Concat(ENIUID, MailAdress), SrvExchange)

      ' Execution du fichier de profil
      Trace.TraceInformation("Ouverture Outlook")
      oProcess.StartInfo.FileName = OutlookPath
      oProcess.StartInfo.Arguments = String.Concat("/importprf """, TmpProfileFile, """")
      oProcess.Start()

      ' Attente demarage Outlook
      Do
        Threading.Thread.Sleep(500)
        oProcessLogs = System.Diagnostics.Process.GetProcessesByName("OUTLOOK", ".")
        lProcess = CountProcess(oProcessLogs)
        For Each p As Process In oProcessLogs
          p.Dispose()
        Next p
      Loop While lProcess <= 0

      ' Attente de la fin d'Outlook
      Me.WaitForExitOutlook()

    Catch ex As Exception
      ' Errors are only traced, so InitializeContext returns normally even when profile creation
      ' fails.
      Trace.TraceError("An error has occured : " & ex.ToString)
    Finally
      oProcess.Dispose()
    End Try
  End Sub

  Private Sub GenerateProfileFile(ByVal Username As String, ByVal ServerName As String)
    Dim writer As System.IO.StreamWriter
    Dim fileContent As String
    Dim fileName As String

    Try
      If IO.File.Exists(TmpProfileFile) Then IO.File.Delete(TmpProfileFile)
      If Not IO.Directory.Exists(TmpProfileDirectory) Then IO.Directory.CreateDirectory(TmpProfileDirectory)

      fileName = BaseProfileFile
      fileContent = Microsoft.VisualBasic.FileIO.FileSystem.ReadAllText(fileName)
      fileContent = fileContent.Replace("%USERMAILBOX%", Username)
      fileContent = fileContent.Replace("%SERVERNAME%", ServerName)

      If IO.File.Exists(TmpProfileFile) Then IO.File.Delete(TmpProfileFile)
      ' Spins until the deleted file is really gone before StreamWriter recreates it with
      ' overwrite mode.
      While IO.File.Exists(TmpProfileFile)
        Threading.Thread.Sleep(50)
      End While

      writer = New IO.StreamWriter(TmpProfileFile, False)
      writer.Write(fileContent)
      writer.Flush()
      writer.Close()

      ' Returns only once the written file is visible, so the /importprf argument points at an
      ' existing file.
      Do
        Threading.Thread.Sleep(100)
      Loop While Not IO.File.Exists(TmpProfileFile)
    Catch ex As Exception
      Throw New ApplicationException("Erreur lors de la génération du profil." & vbCrLf & ex.Message)
    End Try
  End Sub

  ' Attente de la FIN d'outlook
  Private Sub WaitForExitOutlook()
    Try
      ' Attaches to the running Outlook, and the MAPILogonComplete handler can end the wait below.
      app = New Microsoft.Office.Interop.Outlook.Application()
      ' Event call when configuration is complete
      AddHandler app.MAPILogonComplete, New Microsoft.Office.Interop.Outlook.ApplicationEvents_11_MAPILogonCompleteEventHandler(AddressOf LogonComplete)

      ' Checks every 100 ms and also quits when the session's CurrentUser resolves, in case the
      ' logon event is not seen. Every exception path below still calls ReleaseInterop.
      Do
        Threading.Thread.Sleep(100)

        If Not app.Session Is Nothing Then
          If Not app.Session.CurrentUser Is Nothing Then
            ' The loop also ends once the current user resolves. On that path Outlook is
            ' closed here.
            If app.Session.CurrentUser.Resolved AndAlso Not bInteropExit Then
              DirectCast(app, Microsoft.Office.Interop.Outlook._Application).Quit()
              bInteropExit = True
            End If
          End If
        End If
      Loop Until Me.bInteropExit = True

      Me.ReleaseInterop()
    Catch ex As System.Runtime.InteropServices.COMException
      Trace.TraceInformation("com : " & ex.Message)
      Me.ReleaseInterop()
    Catch ex As System.Reflection.TargetException
      Trace.TraceInformation("target : " & ex.Message)
      Me.ReleaseInterop()
    Catch ex As Exception
      Trace.TraceInformation("general : " & ex.Message)
      Me.ReleaseInterop()
    End Try
  End Sub

  ' Event appelé quand outlook est lancé et qu'il est configuré
  Private Function LogonComplete()

    Try
      DirectCast(app, Microsoft.Office.Interop.Outlook._Application).Quit()
      bInteropExit = True

      Return Nothing
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ' Liberation des objets utilisés pour l'interop
  Private Sub ReleaseInterop()
    Try
      If Not app Is Nothing Then
        ' FinalReleaseComObject drops every runtime reference to the Outlook object. The two
        ' Collect and WaitForPendingFinalizers passes let finalizers of any remaining COM wrappers
        ' run.
        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(app)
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
  ''' Case-insensitive lookup where the first match wins. It returns "" when the key is absent, so
  ''' missing options reach ConfigureOutlookProfile as empty strings.
  ''' </summary>
  Private Function GetCustomOptionValue(ByVal KeyName As String, ByVal List As List(Of CustomOption)) As String
    For Each cur As CustomOption In List
      If cur.Key.ToLower = KeyName.ToLower Then
        Return cur.Value
      End If
    Next

    Return ""
  End Function

#End Region

#Region " Methodes Utilitaires "

  ''' <summary>
  ''' Runs the command without a window and blocks, checking HasExited once per second.
  ''' </summary>
  Private Overloads Sub StartCmd(ByVal siCmd As String, ByVal siArg As String)
    Dim vCmd As New System.Diagnostics.Process
    vCmd.StartInfo.FileName = siCmd
    vCmd.StartInfo.Arguments = siArg
    vCmd.StartInfo.CreateNoWindow = True
    vCmd.Start()
    Do Until vCmd.HasExited
      Threading.Thread.Sleep(1000)
    Loop
    vCmd.Close()
  End Sub

  ''' <summary>
  ''' Counts only processes in this process's Windows session, so an Outlook run by another
  ''' logged-on user does not end the wait.
  ''' </summary>
  Private Function CountProcess(ByVal ProcList() As System.Diagnostics.Process) As Integer
    Dim Cpt As Integer = 0
    For Each p As Process In ProcList
      If p.SessionId = Process.GetCurrentProcess.SessionId Then
        Cpt += 1
      End If
    Next p
    Return Cpt
  End Function

#End Region

#Region " Implementation de IContext "

  Public Sub InitializeContext(Parameters As System.Collections.Generic.List(Of CustomOption)) Implements IContextInitializer.InitializeContext
    ' Reads the MailAdress, SrvExchange and OutlookPath options, and passes the Windows user name
    ' as ENIUID.
    Me.ConfigureOutlookProfile(GetCustomOptionValue("MailAdress", Parameters), Environment.UserName, GetCustomOptionValue("SrvExchange", Parameters), GetCustomOptionValue("OutlookPath", Parameters))
  End Sub

  Public Function MustInitialize(Parameters As System.Collections.Generic.List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.CustomOption)) As Boolean Implements IContextInitializer.MustInitialize
    ' The answer depends only on the registry check, not on the options passed in.
    Return Me.CheckIfConfigRequired()
  End Function

#End Region

End Class
