Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions
Imports System.IO
Imports Jalralor.Editions.Common.Runtime
Imports Assembly = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.Assembly
Imports Folder = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig.Folder

Namespace V1.Component

    ''' <summary>
    ''' Base class of a component plugin. The host calls PreStart with the serialized SharedArgs,
    ''' then Start, and later reads GetResults. The manager walks SharedArgs.AuList, creating each
    ''' assigned unit by class name, running its init and test phases, and reacting to the forms
    ''' manager's buttons (next, start again, videos, help, quit, timer end). Non-Ok ReadyState
    ''' values from a unit decide whether to show a dialog, restart, skip, wait or exit. Results
    ''' reach the host as serialized SharedArgs through AskServer and Quit. Errors reach it through
    ''' ExceptionThrown or a thrown WindowsApplicationException.
    ''' </summary>
    Public MustInherit Class Manager
        Implements Interfaces.Component.IManager
        Implements IDisposable

        ' *********************************
        ' **** Private + Shared fields ****
        ' *********************************

        ' Shared field which contains the path of the xml configuration file
        Const _xmlConfigFile = "config.xml"

        ' ******************
        ' *** Exceptions ***
        ' ******************

        Private Enum enuExceptionNumber

            ' PreStart 200160X
            PreStart_Error = 2001602

            ' Start 200160X
            Start_Error = 2001606

            ' GetResults 200160X
            GetResults_Error = 2001607

            ' ManageInitCurrentAU 200160X
            ManageInitCurrentAU_Error = 2001608

            ' ManageGoToNextAU 200160X
            ManageGoToNextAU_Error = 2001609

            ' ManageTestCurrentAU 200161X
            ManageTestCurrentAU_Error = 2001610

            ' ManageTestCompleteCurrentAU 200161X
            ManageTestCompleteCurrentAU_Error = 2001611

            ' GetNextAU 200161X
            GetNextAU_Error = 2001612

            ' InitCurrentAU 200161X
            InitCurrentAU_Error = 2001613

            ' LoadDepedencies 200161X
            LoadDepedencies_Resource_Assembly_Error = 2001614
            ''' <summary>
            ''' LoadDepedencies uses two numbers so the error tells which step failed: the resource
            ''' assembly (2001614) or a local dependency (2001615).
            ''' </summary>
            LoadDepedencies_Depends_Assemblies_Error = 2001615

            ' CreateAU 200161X
            CreateAU_Error = 2001616

            ' GetConfiguration 200161X
            GetConfiguration_Error = 2001617

            ' CheckFoVideoFile 200161X
            CheckForVideoFile_Error = 2001618

            ' FormsManagerOnNext 200161X
            FormsManagerOnNext_Error = 2001619

            ' FormsManagerOnStartAgain 200162X
            FormsManagerOnStartAgain_Error = 2001620

            ' FormsManagerOnQuit 200163X
            FormsManagerOnQuit_Error = 2001632
            ''' <summary>
            ''' ManageExit has no separate catch for WindowsApplicationException. Any failure inside
            ''' it, including one from its TestComplete step, is therefore wrapped under this
            ''' number.
            ''' </summary>
            ManageExit_Error = 2001633

        End Enum

        ' ******************
        ' *** Enumérations ***
        ' ******************

        Public Enum EnuShowFormsAction
            ''' <summary>
            ''' ShowForms does nothing for None. The lesson, solution and help values show the
            ''' player with a path. ShowMainFormAndApplication brings back the main form and the
            ''' exercise application.
            ''' </summary>
            None
            ShowVideoLesson
            ShowVideoSolution
            ShowHelp
            ShowMainFormAndApplication
        End Enum

        ''' <summary>
        ''' The values 0 to 4, in declaration order, reach the host as quitModeNumber with Quit:
        ''' User 1, TimerFinished 2, AuListCompleted 3, ShowDialogAndExit 4. Reordering them changes
        ''' what the host receives. No call in this class passes None.
        ''' </summary>
        Private Enum enuExitMode
            None
            User
            TimerFinished
            AuListCompleted
            ShowDialogAndExit
        End Enum

        ' Call by HTML when an AU has finished with potential result
        Public Event AskServer(ByVal serializedResults As String) Implements Interfaces.Component.IManager.AskServer

        ' Called when a client exit (leaving or final result time elapsed....)
        ' Provide serialized form of SharedArgs Object
        Public Event Quit(ByVal serializedArgs As String, ByVal quitModeNumber As Integer) Implements Interfaces.Component.IManager.Quit

        ' Raised when a non managed exception occured
        Public Event ExceptionThrown(ByVal ex As String) Implements Interfaces.Component.IManager.ExceptionThrown

        ''' <summary>
        ''' Created in PreStart: V1.Forms.Manager when the site reports version 6.9.0,
        ''' V1.Forms.Manager67 otherwise. Dispose sets it to Nothing, which is why several handlers
        ''' check disposedValue before touching it.
        ''' </summary>
        Private pioFormsManager As V1.Forms.ManagerBase

        ''' <summary>
        ''' Filled by deserializing PreStart's argument. It holds the AU list with each unit's
        ''' result, the timer settings and the paths. It is the only state handed back: GetResults,
        ''' ManageExit and the timer-end handler all serialize it whole.
        ''' </summary>
        Private pioSharedArgs As Interfaces.V1.Component.SharedArgs

        ''' <summary>
        ''' Read from config.xml beside the plugin assembly in GetConfiguration. LoadDepedencies,
        ''' SetPaths, CheckForInitContext and every unit depend on it, so it must be loaded first.
        ''' </summary>
        Private pioConfig As Interfaces.Component.XmlConfig.Root

        ''' <summary>
        ''' Replaced by CreateAU each time a unit is initialised, restarts included. A restarted
        ''' unit is therefore a new instance.
        ''' </summary>
        Private pioCurrentAu As AssignedUnit.Manager

        ''' <summary>
        ''' Resource assembly loaded in LoadDepedencies. It backs the component's Base strings, each
        ''' unit's strings and the forms manager.
        ''' </summary>
        Private pioResourceAssembly As System.Reflection.Assembly

        ''' <summary>
        ''' Typed as the interface, but the Paths property casts it to the concrete Paths class. A
        ''' derived class that assigns it must therefore use a Paths instance. SetPaths only creates
        ''' one when none was assigned.
        ''' </summary>
        Protected pioPaths As Interfaces.V1.Component.IPaths

        ' This flag indicates if the Dispose method has already been called
        Private disposedValue As Boolean = False


        ' *******************************
        ' **** Protected properties   ***
        ' *******************************

        Private pioResources As ResourceManager

        Protected Overridable Property Paths() As Paths
            Get
                Return CType(pioPaths, Paths)
            End Get
            Set(ByVal value As Paths)
                pioPaths = value
            End Set
        End Property

        ''' <summary>
        ''' Component-level strings from the Base table (quit confirmation, time-out notice,
        ''' missing-video warning, dialog titles), created in PreStart once the resource assembly is
        ''' loaded.
        ''' </summary>
        Protected Overridable ReadOnly Property Resources() As ResourceManager
            Get
                Return pioResources
            End Get
        End Property

        Protected Overridable Property SharedArgs() As Interfaces.V1.Component.SharedArgs
            Get
                Return pioSharedArgs
            End Get
            Set(ByVal value As Interfaces.V1.Component.SharedArgs)
                pioSharedArgs = value
            End Set
        End Property

        Protected Overridable Property Config() As Interfaces.Component.XmlConfig.Root
            Get
                Return pioConfig
            End Get
            Set(ByVal value As Interfaces.Component.XmlConfig.Root)
                pioConfig = value
            End Set
        End Property

        Protected Overridable Property CurrentAU() As AssignedUnit.Manager
            Get
                Return pioCurrentAu
            End Get
            Set(ByVal value As AssignedUnit.Manager)
                pioCurrentAu = value
            End Set
        End Property

        Protected Overridable ReadOnly Property ResourceAssembly() As System.Reflection.Assembly
            Get
                Return pioResourceAssembly
            End Get
        End Property

        ' ****************************************************************************************
        ' *** Properties with virtual implementation to override in derived class             ***
        ' ****************************************************************************************

        Private _isNewInterface As Boolean = False
        ''' <summary>
        ''' The event wiring in PreStart and its removal in Dispose both go through this property,
        ''' so an override must return the same instance every time.
        ''' </summary>
        Public Overridable ReadOnly Property FormsManager() As V1.Forms.ManagerBase
            Get
                Return Me.pioFormsManager
            End Get
        End Property

        ' Core IManager method implementation
        ' These members provide basic implementation. To customize the plugin behaviours, you can override them in your derived class

        ' ******************************************************
        ' *** Core IManager methods virtual implementation  ***
        ' ******************************************************

        Public Overridable Sub PreStart(ByVal serializedArgs As String) Implements Interfaces.Component.IManager.PreStart
            ' Every method opens with a BEGIN line and an indent, and closes each exit path with
            ' an unindent and an END line, so nested calls show as nested blocks in the trace. Any
            ' new return path must unindent as well, or later output shifts right.
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            ' The whole serialized argument string is traced as received.
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "serializedArgs", serializedArgs))

            ' The steps run in dependency order: SharedArgs, config.xml, the assemblies it names,
            ' the Base strings from the resource assembly, then paths from SharedArgs and config.
            ' Next come the OnPluginStart hook and the optional context initializer, and only then
            ' the forms manager. Moving a step before the data it reads breaks start-up.
            Try

                ' Deserialize the SharedArgs object
                Serialization.BinaryFormatter.Deserialize(pioSharedArgs, serializedArgs)

                ' Try to get the component configuration
                Me.GetConfiguration()

                ' Load local and Remote assemblies required for the plugin
                Me.LoadDepedencies()

                ' Create a ressource manager which linked to a specify component assembly which contains ressources file
                pioResources = New ResourceManager("Base", Me.ResourceAssembly)

                ' SetPaths needs both SharedArgs and Config. OnPluginStart runs after it, so
                ' overrides can rely on Paths and Resources.
                Me.SetPaths()

                OnPluginStart()

                ' Check if the component has to run a context initializer
                Me.CheckForInitContext()

                ' Only a site whose SiteInformation is present with a version of exactly 6.9.0
                ' gets the newer forms manager. A missing SiteInformation or any other version
                ' selects Manager67. FormsManagerOnQuit applies the same test.
                If (pioSharedArgs.SiteInformation IsNot Nothing AndAlso
                    Not String.IsNullOrEmpty(pioSharedArgs.SiteInformation.Version) _
                    AndAlso pioSharedArgs.SiteInformation.Version = "6.9.0") Then
                    _isNewInterface = True
                End If

                If (_isNewInterface) Then

                    ' Instanciate forms manager
                    pioFormsManager = New V1.Forms.Manager(Me.ResourceAssembly)
                Else
                    pioFormsManager = New V1.Forms.Manager67(Me.ResourceAssembly)

                End If

                ' Declare forms manager events
                AddHandler Me.FormsManager.OnQuit, AddressOf Me.FormsManagerOnQuit
                ' Dispose removes exactly these handlers. Add or remove a handler in both places,
                ' or the forms manager keeps a reference to this object.
                AddHandler Me.FormsManager.OnNext, AddressOf Me.FormsManagerOnNext
                AddHandler Me.FormsManager.OnHelp, AddressOf Me.FormsManagerOnHelp
                AddHandler Me.FormsManager.OnStartAgain, AddressOf Me.FormsManagerOnStartAgain
                AddHandler Me.FormsManager.OnLessonVideo, AddressOf Me.FormsManagerOnLessonVideo
                AddHandler Me.FormsManager.OnSolutionVideo, AddressOf Me.FormsManagerOnSolutionVideo
                AddHandler Me.FormsManager.OnHtmlPlayerQuit, AddressOf Me.FormsManagerOnHtmlPlayerQuit
                AddHandler Me.FormsManager.OnTimerFinished, AddressOf Me.FormsManagerOnTimerFinished

                ' The message box hooks call overridable no-ops, for derived classes that need to
                ' react when a dialog opens or closes.
                AddHandler Me.FormsManager.MessageBox.Form.Shown, AddressOf Me.MessageBoxOnShown
                AddHandler Me.FormsManager.MessageBox.Form.FormClosed, AddressOf Me.MessageBoxOnClosed

                ' Pre init forms
                Me.pioFormsManager.PreInitForms()
            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                ' A WindowsApplicationException was already numbered by the method that created
                ' it, so it is rethrown unchanged. Every other exception is wrapped with this
                ' method's number. The same pattern runs through the class.
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                ' Throw without an operand keeps the original stack trace.
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation du composant", ex)
                ' PreStart_Error (2001602) marks any unexpected failure during start-up, with the
                ' original kept as InnerException.
                newEx.ErrorNumber = enuExceptionNumber.PreStart_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        Public Overridable Sub Start() Implements Interfaces.Component.IManager.Start
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Start initialises a Global timer, then moves to and displays the first unit through
            ' ManageGoToNextAU, then starts the timer. If the list had no unit or the unit asked
            ' to exit, ManageExit has already raised Quit. If Dispose ran during that call,
            ' FormsManager is Nothing, hence the disposedValue check before starting the timer.
            Try

                ' Init common timer
                If Me.SharedArgs.Timer.Mode = Interfaces.V1.Component.Timer.EnuTimerMode.Global And Me.SharedArgs.Timer.GlobalTimeAllocated > 0 Then
                    ' Only a Global timer with a positive allocation is initialised here. PerAU
                    ' timers are set for each unit in ManageInitCurrentAU.
                    Me.FormsManager.InitTimer(Me.SharedArgs.Timer.GlobalTimeAllocated)
                End If

                ' Manage the first AU
                Me.ManageGoToNextAU()

                ' Start timer
                If Not Me.disposedValue AndAlso Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Start()

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("", ex)
                ' Start wraps unexpected errors with an empty message and Start_Error (2001606).
                newEx.ErrorNumber = enuExceptionNumber.Start_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        Public Overridable Function GetResults() As String Implements Interfaces.Component.IManager.GetResults
            ' Stays empty unless serialization succeeds. The value returned is the serialized
            ' SharedArgs with all units' results, not only the current unit's.
            Dim returnedValue As String = ""
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try

                ' Serialize the SharedArgs object
                Serialization.BinaryFormatter.Serialize(Me.SharedArgs, returnedValue)

                ' The serialized text is traced in full.
                Trace.TraceInformation(String.Format("Returned value : {0}", returnedValue))

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                Return returnedValue

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la sérialisation des résultats", ex)
                newEx.ErrorNumber = enuExceptionNumber.GetResults_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try
        End Function

        ' **************************************************
        ' *** Methods that call plugin-specific methods ***
        ' **************************************************

        Protected Overridable Sub ManageInitCurrentAU(ByVal fromStartAgain As Boolean)
            ' Filled through InitCurrentAU's ByRef argument with the state of the unit phase that
            ' stopped. It stays Nothing only if InitCurrentAU throws.
            Dim currentAuReadyState As Base.AssignedUnit.ReadyState = Nothing
            ' Component-level outcome: Ok, or AUError when one of the unit's init phases returned
            ' a non-Ok state.
            Dim readyState As Base.Component.ReadyState = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "fromStartAgain", fromStartAgain))

            ' Layout is suspended while the unit is created and initialised. Each normal path
            ' below calls ResumeApplicationLayout once, before its dialog or after the forms are
            ' shown.
            Try

                ' Init current AU
                Me.SuspendApplicationLayout()

                ' InitCurrentAU creates the unit and runs PreInit, Init and InitComplete. A state
                ' other than Ok means one phase returned a non-Ok unit state, now held in
                ' currentAuReadyState.
                readyState = Me.InitCurrentAU(currentAuReadyState)

                ' Only four unit states are handled. Any other non-Ok value, such as
                ' ShowDialogAndWaitForManualAction, matches no case, and initialisation carries on
                ' to the display steps as if it were Ok.
                If readyState.ReadyState <> Base.Component.ReadyState.EnuReadyState.Ok Then

                    ' Manage the state when the init of the current AU has failed `
                    Select Case currentAuReadyState.ReadyState

                        ' Recreates the unit and reruns all init phases with the same
                        ' fromStartAgain flag, recursing until the unit stops asking for a
                        ' restart.
                        Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain
                            Me.ResumeApplicationLayout()
                            Me.FormsManager.MessageBox.ShowDialog(currentAuReadyState.MessageBoxContent)
                            ManageInitCurrentAU(fromStartAgain)
                            Trace.Unindent()
                            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                            Exit Sub

                        ' ShowDialogAndExit runs the unit's TestComplete before quitting, because
                        ' ManageExit gets True. ShowDialogAndImmediateExit below passes False and
                        ' skips it.
                        Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit
                            Me.ResumeApplicationLayout()
                            Me.FormsManager.MessageBox.ShowDialog(currentAuReadyState.MessageBoxContent)
                            Me.ManageExit(True, enuExitMode.ShowDialogAndExit)
                            Trace.Unindent()
                            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                            Exit Sub

                        Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU
                            Me.ResumeApplicationLayout()
                            ' The skipped unit's result is given the Complete flag before the
                            ' dialog and before the list advances. No score is set.
                            Me.SharedArgs.AuList.CurrentAU.Result.SetState(Interfaces.AssignedUnit.Result.EnuState.Complete)
                            Me.FormsManager.MessageBox.ShowDialog(currentAuReadyState.MessageBoxContent)

                            ' Go to next AU
                            Me.ManageGoToNextAU()
                            Trace.Unindent()
                            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                            Exit Sub

                        Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit
                            Me.ResumeApplicationLayout()
                            Me.FormsManager.MessageBox.ShowDialog(currentAuReadyState.MessageBoxContent)
                            Me.ManageExit(False, enuExitMode.ShowDialogAndExit)
                            Trace.Unindent()
                            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                            Exit Sub

                    End Select

                End If

                ' DateBegin is stamped only on a first start, so a restart keeps the time the unit
                ' was first reached.
                If Not fromStartAgain Then
                    Me.SharedArgs.AuList.CurrentAU.Result.DateBegin = Now
                End If


                ' Init forms
                Me.InitDisplay(fromStartAgain)

                ' Display forms according to the main form state
                If Me.SharedArgs.AuList.CurrentAU.MainFormStates.IsComportement(Interfaces.V1.Forms.Parameters.MainFormStates.EnuComportementState.VideoAuto) Then
                    ' With the VideoAuto behaviour the lesson video is shown first instead of the
                    ' main form. Layout is resumed here because this branch returns early.
                    Me.ResumeApplicationLayout()

                    ' Check for the existence of a video file

                    Dim videoPath As String = ""
                    ' When the video is missing, the check has already shown a warning, and the
                    ' method returns with neither the player nor the main form shown.
                    If Not Me.CheckVideoAndGetPath(EnuShowFormsAction.ShowVideoLesson, videoPath) Then
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Exit Sub
                    End If
                    ' This branch returns before the PerAU timer initialisation below, so that
                    ' step does not run for a VideoAuto unit.
                    Me.ShowForms(EnuShowFormsAction.ShowVideoLesson, videoPath)

                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                    Exit Sub
                Else
                    ' Without VideoAuto the player is hidden, and the main form and the exercise
                    ' application are shown.
                    Me.ShowForms(EnuShowFormsAction.ShowMainFormAndApplication)
                End If

                ' Init AU timer
                If Me.SharedArgs.Timer.Mode = Interfaces.V1.Component.Timer.EnuTimerMode.PerAU And Not fromStartAgain Then
                    ' A PerAU timer gets the unit's own allocation on a first start only. A
                    ' restart leaves the timer as it was.
                    Me.pioFormsManager.InitTimer(Me.SharedArgs.AuList.CurrentAU.TimeAllocated)
                End If

                Me.ResumeApplicationLayout()

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("", ex)
                newEx.ErrorNumber = enuExceptionNumber.ManageInitCurrentAU_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        Protected Overridable Sub ManageGoToNextAU()
            Dim readyState As Base.Component.ReadyState = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try

                ' GetNextAU advances SharedArgs.AuList. AUListComplete means no unit is left.
                readyState = Me.GetNextAU()

                Select Case readyState.ReadyState

                    Case Base.Component.ReadyState.EnuReadyState.AUListComplete
                        ' At the end of the list, ManageExit raises Quit without calling
                        ' TestComplete (False). The exit mode sent is AuListCompleted, value 3.
                        Me.ManageExit(False, enuExitMode.AuListCompleted)

                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Exit Sub

                End Select

                ' Otherwise the new current unit is created, initialised and displayed as a first
                ' start. ManageInitCurrentAU can call back into this method for a unit that asks
                ' to be skipped, so consecutive skips nest these calls.
                Me.ManageInitCurrentAU(False)

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("", ex)
                newEx.ErrorNumber = enuExceptionNumber.ManageGoToNextAU_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Runs PreTest then Test on the current unit. Returns True only when Test ends Ok and its
        ''' result has been copied into SharedArgs. False means the flow was already handled here
        ''' (dialog, exit, restart, next unit, or waiting for the learner), so the caller must not
        ''' advance on its own.
        ''' </summary>
        Protected Overridable Function ManageTestCurrentAU() As Boolean
            Dim readyState As Base.AssignedUnit.ReadyState = Nothing
            ' Passed ByRef to Test. The base Test replaces Nothing with an empty Result (score 0,
            ' no message). An override that returns Ok must leave it set, or copying its score
            ' below fails and is reported as ManageTestCurrentAU_Error.
            Dim result As Interfaces.AssignedUnit.Result = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try

                ' Layout stays suspended during PreTest and Test. Each branch resumes it before
                ' its dialog or before returning True.
                Me.SuspendApplicationLayout()

                ' PreTest
                readyState = Me.CurrentAU.PreTest()
                ' Ok, and any state with no case here such as ShowDialogAndCallTestComplete, falls
                ' to Case Else and goes on to Test.
                Select Case readyState.ReadyState

                    Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit
                        Me.ResumeApplicationLayout()
                        Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)

                        ' The exit variant runs TestComplete first through ManageExit(True). The
                        ' immediate variant below passes False and skips it.
                        Me.ManageExit(True, enuExitMode.ShowDialogAndExit)

                        Trace.TraceInformation(String.Format("Returned value : {0}", False))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Return False

                    Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit
                        Me.ResumeApplicationLayout()
                        Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)

                        Me.ManageExit(False, enuExitMode.ShowDialogAndExit)

                        Trace.TraceInformation(String.Format("Returned value : {0}", False))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Return False

                    Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain
                        Me.ResumeApplicationLayout()
                        Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                        ' StartAgain and GoToNextAU both run TestComplete before moving on. If
                        ' TestComplete took its own route and returned False, the move is dropped
                        ' here.
                        If Not Me.ManageTestCompleteCurrentAU Then
                            Return False
                        End If
                        ' The unit is reinitialised as a restart (True), so DateBegin and the
                        ' PerAU timer are left as they were.
                        Me.ManageInitCurrentAU(True)
                        Trace.TraceInformation(String.Format("Returned value : {0}", False))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Return False

                    ' The unit stays current and the application regains focus, so the learner can
                    ' keep working and press next again later.
                    Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction
                        Me.ResumeApplicationLayout()
                        Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                        Me.SetFocusApplication()
                        Trace.TraceInformation(String.Format("Returned value : {0}", False))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Return False

                    Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU
                        Me.ResumeApplicationLayout()
                        Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                        If Not Me.ManageTestCompleteCurrentAU Then
                            Return False
                        End If
                        Me.ManageGoToNextAU()

                        Trace.TraceInformation(String.Format("Returned value : {0}", False))
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Return False

                    Case Else
                        ' The states returned by Test get the same handling as the PreTest states
                        ' above.
                        readyState = Me.CurrentAU.Test(result)
                        Select Case readyState.ReadyState

                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                                Me.ManageExit(True, enuExitMode.ShowDialogAndExit)
                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                                Me.ManageExit(False, enuExitMode.ShowDialogAndExit)
                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                                If Not Me.ManageTestCompleteCurrentAU Then
                                    Return False
                                End If
                                Me.ManageInitCurrentAU(True)
                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                                Me.SetFocusApplication()
                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                                If Not Me.ManageTestCompleteCurrentAU Then
                                    Return False
                                End If
                                Me.ManageGoToNextAU()

                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            Case Else
                                ' Reached only on Ok. The unit's score and message go into the
                                ' shared result, the Complete and Result flags are set, and the
                                ' end time is stamped. FormsManagerOnNext later reads the Complete
                                ' flag to decide whether the next press tests again or moves on.
                                With Me.SharedArgs.AuList.CurrentAU.Result
                                    .Score = result.Score
                                    .Message = result.Message
                                    .SetState(Interfaces.AssignedUnit.Result.EnuState.Complete)
                                    .SetState(Interfaces.AssignedUnit.Result.EnuState.Result)
                                    .DateEnd = Now
                                End With
                                Me.ResumeApplicationLayout()
                                Trace.TraceInformation(String.Format("Returned value : {0}", True))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return True

                        End Select

                End Select

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("", ex)
                newEx.ErrorNumber = enuExceptionNumber.ManageTestCurrentAU_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try


        End Function

        ''' <summary>
        ''' Calls the current unit's TestComplete, repeating it while the unit answers
        ''' ShowDialogAndCallTestComplete and showing that dialog each time. Returns True when the
        ''' unit ends Ok or with a state that has no case here, or when there is no current unit.
        ''' Returns False when a dialog led to exit, restart, next unit or waiting, which this
        ''' method has already carried out.
        ''' </summary>
        Protected Overridable Function ManageTestCompleteCurrentAU() As Boolean
            Dim readyState As Base.AssignedUnit.ReadyState = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try

                ' With no current unit there is nothing to complete, and the result is True.
                If Me.CurrentAU IsNot Nothing Then
                    Do
                        readyState = Me.CurrentAU.TestComplete()
                        Select Case readyState.ReadyState
                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndExit
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)

                                Me.ManageExit(True, enuExitMode.ShowDialogAndExit)
                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)

                                Me.ManageExit(False, enuExitMode.ShowDialogAndExit)
                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                                ' A restart from TestComplete goes straight to
                                ' ManageInitCurrentAU(True). Callers see False and stop their own
                                ' flow.
                                Me.ManageInitCurrentAU(True)
                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False
                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                                Me.SetFocusApplication()

                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)
                                ' The move to the next unit happens here, and the False return
                                ' keeps the caller from making a second move of its own.
                                Me.ManageGoToNextAU()

                                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return False

                            ' The loop condition reads readyState again, so this dialog is shown
                            ' and TestComplete is called again until another state comes back.
                            Case Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndCallTestComplete
                                Me.ResumeApplicationLayout()
                                Me.FormsManager.MessageBox.ShowDialog(readyState.MessageBoxContent)

                        End Select
                    Loop While readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndCallTestComplete
                End If

                Trace.TraceInformation(String.Format("Returned value : {0}", True))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Return True

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("", ex)
                newEx.ErrorNumber = enuExceptionNumber.ManageTestCompleteCurrentAU_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

        End Function

        ''' <summary>
        ''' exitMode is an enuExitMode value sent to the host as an integer with Quit.
        ''' executeTestComplete chooses whether the unit's TestComplete runs first.
        ''' </summary>
        Protected Overridable Sub ManageExit(ByVal executeTestComplete As Boolean, ByVal exitMode As Integer)
            Dim returnedValue As String

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "executeTestComplete", executeTestComplete))

            Try

                returnedValue = ""

                ' Execute test complete for the current AU
                If executeTestComplete Then
                    ' Step 1 : Execute TestComplete
                    If Not Me.ManageTestCompleteCurrentAU Then
                        ' If TestComplete chose another route (restart, next unit or waiting), the
                        ' exit is abandoned and Quit is not raised.
                        Exit Sub
                    End If
                End If

                ' OnPluginEnd runs before serialization, so a derived class can still change the
                ' SharedArgs the host receives.
                Me.OnPluginEnd()

                ' Serialize the SharedArgs object 
                Serialization.BinaryFormatter.Serialize(Me.SharedArgs, returnedValue)

                ' Raise the Quit event
                RaiseEvent Quit(returnedValue, exitMode)

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("", ex)
                newEx.ErrorNumber = enuExceptionNumber.ManageExit_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub


        ' ******************************************************
        ' *** Core IManager methods abstract implementation  ***
        ' ******************************************************

        Protected MustOverride Sub ShowApplication()

        ''' <summary>
        ''' ShowForms calls HideApplication before showing the player, and ShowApplication after
        ''' showing the main form.
        ''' </summary>
        Protected MustOverride Sub HideApplication()

        ''' <summary>
        ''' Suspend and resume bracket unit creation, initialisation and testing in
        ''' ManageInitCurrentAU and ManageTestCurrentAU. Each dialog there is shown after a resume.
        ''' </summary>
        Protected MustOverride Sub SuspendApplicationLayout()

        Protected MustOverride Sub ResumeApplicationLayout()

        ''' <summary>
        ''' Called after a dialog that leaves the learner on the same unit, and when a quit is
        ''' cancelled. The base does nothing.
        ''' </summary>
        Protected Overridable Sub SetFocusApplication()

        End Sub

        ''' <summary>
        ''' Hook run in PreStart after paths and resources are set, before the context initializer
        ''' and the forms manager exist.
        ''' </summary>
        Protected Overridable Sub OnPluginStart()

        End Sub

        ''' <summary>
        ''' Hook run by ManageExit just before SharedArgs is serialized for Quit. The Global
        ''' timer-end path raises Quit without calling it.
        ''' </summary>
        Protected Overridable Sub OnPluginEnd()

        End Sub

        ''' <summary>
        ''' Last veto on a user quit. Returning False cancels the quit, and the ByRef msgboxContent
        ''' is then shown, so an override that returns False must fill it. It arrives holding the
        ''' confirmation dialog's content, or Nothing when no confirmation was shown.
        ''' </summary>
        Protected MustOverride Function BeforeQuit(ByRef msgboxContent As V1.Forms.MessageBoxContent) As Boolean

        ' ***************************************************************************
        ' *** Methods that set default behaviours performed during the plugin    ***
        ' *** execution. These methods can be overrided in your derived class    ***
        ' *** to adapt the plugin behaviours.                                     ***
        ' ***************************************************************************

        Protected Overridable Sub ShowForms(ByVal action As EnuShowFormsAction)
            ' Overload for actions that need no path.
            Me.ShowForms(action, Nothing)
        End Sub

        ''' <summary>
        ''' Switches between two views: the main form with the exercise application, or the player
        ''' with the exercise application hidden. path is used only by the player actions.
        ''' </summary>
        Protected Overridable Sub ShowForms(ByVal action As EnuShowFormsAction, ByVal path As String)
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "action", action))
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "path", path))

            Select Case action

                Case EnuShowFormsAction.None
                    ' Nothing to do here

                Case EnuShowFormsAction.ShowMainFormAndApplication
                    ' The player is hidden first, then the main form is hidden and shown again,
                    ' and the application is shown last.
                    Me.FormsManager.HidePlayer()
                    Me.FormsManager.HideMainForm()
                    Me.FormsManager.ShowMainForm()
                    Me.ShowApplication()

                ' Lesson, solution and help all use the same player, each with its own path.
                Case EnuShowFormsAction.ShowVideoLesson, EnuShowFormsAction.ShowVideoSolution, EnuShowFormsAction.ShowHelp
                    Me.HideApplication()
                    Me.FormsManager.HideMainForm()
                    Me.FormsManager.ShowPlayer(path)

            End Select

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub


        ' ************************************************
        ' *** Methods that do the job in the AU list ***
        ' ************************************************

        Protected Overridable Function GetNextAU() As Base.Component.ReadyState
            Dim returnedvalue As Base.Component.ReadyState = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try
                ' Go to the next AU
                Me.SharedArgs.AuList.GoNextAu(Interfaces.AssignedUnit.Result.EnuState.Started)

                ' Check if the AU list is complete
                If Me.SharedArgs.AuList.CurrentAU Is Nothing Then
                    ' A list with no current unit after advancing is reported as AUListComplete.
                    ' Any other outcome is Ok.
                    returnedvalue = New Base.Component.ReadyState(Base.Component.ReadyState.EnuReadyState.AUListComplete)

                    Trace.TraceInformation(String.Format("Returned value : {0}", returnedvalue.ReadyState))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                    Return returnedvalue
                End If

                returnedvalue = New Base.Component.ReadyState(Base.Component.ReadyState.EnuReadyState.Ok)

                Trace.TraceInformation(String.Format("Returned value : {0}", returnedvalue.ReadyState))

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Return returnedvalue

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("", ex)
                newEx.ErrorNumber = enuExceptionNumber.GetNextAU_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try


        End Function

        ''' <summary>
        ''' Creates the unit named by the current list entry and runs PreInit, Init and InitComplete
        ''' in that order, stopping at the first non-Ok state. That state is handed back through
        ''' auReadyState and the return value is AUError, so the caller picks the dialog and the
        ''' next step. Three Ok phases give Ok.
        ''' </summary>
        Protected Overridable Function InitCurrentAU(ByRef auReadyState As Base.AssignedUnit.ReadyState) As Base.Component.ReadyState
            Dim returnedvalue As Base.Component.ReadyState = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try

                ' Create the new AU
                Me.CreateAU(Me.SharedArgs.AuList.CurrentAU.ClasseName)

                ' PreInit
                auReadyState = Me.CurrentAU.PreInit()
                ' A later phase never runs after an earlier one failed. For example, Init is not
                ' called after a non-Ok PreInit.
                If auReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    returnedvalue = New Base.Component.ReadyState(Base.Component.ReadyState.EnuReadyState.AUError)

                    Trace.TraceInformation(String.Format("Returned value : {0}", returnedvalue.ReadyState))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                    Return returnedvalue
                End If

                ' Init
                auReadyState = Me.CurrentAU.Init()
                If auReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    returnedvalue = New Base.Component.ReadyState(Base.Component.ReadyState.EnuReadyState.AUError)

                    Trace.TraceInformation(String.Format("Returned value : {0}", returnedvalue.ReadyState))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                    Return returnedvalue
                End If

                ' InitComplete
                auReadyState = Me.CurrentAU.InitComplete
                If auReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    returnedvalue = New Base.Component.ReadyState(Base.Component.ReadyState.EnuReadyState.AUError)

                    Trace.TraceInformation(String.Format("Returned value : {0}", returnedvalue.ReadyState))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                    Return returnedvalue
                End If

                returnedvalue = New Base.Component.ReadyState(Base.Component.ReadyState.EnuReadyState.Ok)

                Trace.TraceInformation(String.Format("Returned value : {0}", returnedvalue.ReadyState))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                Return returnedvalue

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("", ex)
                newEx.ErrorNumber = enuExceptionNumber.InitCurrentAU_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try


        End Function

        ''' <summary>
        ''' Loads the assemblies listed in config.xml from the folder of the derived class's
        ''' assembly. The resource assembly comes first and is kept; each local dependency is then
        ''' only loaded. Each step has its own error number and records the path that failed.
        ''' </summary>
        Protected Overridable Sub LoadDepedencies()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()


            Dim fileName As String = ""
            Dim dependencyAssembly As System.Reflection.Assembly

            ' Declared outside the Try blocks so the catches can record the path that was being
            ' loaded.
            Dim rootPath As String = ""
            Try
                ' Load assembly for resources file
                rootPath = System.IO.Path.GetDirectoryName(Me.GetType.Assembly.Location)
                ' Only the first Ressources entry is used. An empty list makes the index fail, and
                ' that failure is reported with the resource-assembly number.
                fileName = pioConfig.GetAssembliesName(Assembly.EnuType.Ressources)(0)
                pioResourceAssembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(rootPath, fileName))

                Trace.TraceInformation(String.Format("Assembly loaded : {0} :", pioResourceAssembly.FullName))

            Catch ex As System.Exception
                ' Raise exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue lors du chargement de l'assembly de ressource", ex)
                newEx.Data.Add("ResourceAssemblyFilePath", System.IO.Path.Combine(rootPath, fileName))
                newEx.ErrorNumber = enuExceptionNumber.LoadDepedencies_Resource_Assembly_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

            ' Reset so the second catch never reports the resource file name.
            fileName = ""
            Try
                ' Load all local assemblies
                For Each fileName In Me.Config.GetAssembliesName(Assembly.EnuType.DependsLocal)
                    ' The For Each reuses fileName as its loop variable, so a failure leaves it
                    ' holding the file being loaded, and the Data entry names that file.
                    dependencyAssembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(rootPath, fileName))

                    Trace.TraceInformation(String.Format("Assembly loaded : {0} :", dependencyAssembly.FullName))
                Next

            Catch ex As System.Exception
                ' Raise exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue lors du chargement d'un assembly de dépendance locale", ex)
                newEx.Data.Add("AssemblyFilePath", System.IO.Path.Combine(rootPath, fileName))
                newEx.ErrorNumber = enuExceptionNumber.LoadDepedencies_Depends_Assemblies_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Builds the unit's full type name from the derived manager's namespace and looks it up in
        ''' the manager's own assembly. A manager in namespace Plugins.Sample with className
        ''' AU1x5109 gives Plugins.Sample.AssignedUnits.AU1x5109.
        ''' </summary>
        Protected Overridable Sub CreateAU(ByVal className As String)
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "className", className))

            Try
                ' CreateInstance returns Nothing for an unknown name. The next line then fails,
                ' and the error is reported as CreateAU_Error with the namespace and class name in
                ' Data. A type that is not an AssignedUnit.Manager fails the CType and is reported
                ' the same way.
                Me.CurrentAU = CType(Me.GetType.Assembly.CreateInstance(Me.GetType.Namespace & ".AssignedUnits." & className), AssignedUnit.Manager)
                ' Resources, config and paths are handed over before any phase runs, since the
                ' unit looks up its own strings in the resource assembly by its class name.
                Me.CurrentAU.SetResource(Me.ResourceAssembly)
                Me.CurrentAU.SetXmlConfigFile(Me.Config)
                Me.CurrentAU.SetPaths(Me.Paths)

            Catch ex As System.Exception
                ' Raise new the exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'exécution de la méthode piCreateAu", ex)
                newEx.Data.Add("Me.GetType.Namespace", Me.GetType.Namespace)
                newEx.Data.Add("Param_className", className)
                newEx.ErrorNumber = enuExceptionNumber.CreateAU_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx
            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Reads config.xml from the folder of the derived class's assembly into pioConfig.
        ''' XmlFormatter failures arrive as BaseException, already numbered and carrying the input
        ''' file, and are rethrown unchanged. Anything else gets GetConfiguration_Error with the
        ''' file name and full path.
        ''' </summary>
        Protected Overridable Sub GetConfiguration()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim folderPath As String = ""
            Try
                ' Deserialize xml file
                folderPath = System.IO.Path.GetDirectoryName(Me.GetType.Assembly.Location)
                ' _xmlConfigFile holds a file name only. The folder comes from the assembly
                ' location, not from the working directory.
                pioConfig = Serialization.XmlFormatter.Deserialize(Of Interfaces.Component.XmlConfig.Root)(System.IO.Path.Combine(folderPath, Manager._xmlConfigFile))


            Catch ex As Common.Exceptions.BaseException
                ' Ignore exception
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Erreur de chargement du fichier de configuration")
                newEx.Data.Add("My.Resources.XmlConfigFileName", _xmlConfigFile)
                newEx.Data.Add("FullFilePath", System.IO.Path.Combine(folderPath, _xmlConfigFile))
                newEx.ErrorNumber = enuExceptionNumber.GetConfiguration_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Fills MainFormArgs for the current unit and passes them to the forms manager.
        ''' IsStartAgain is ByVal, so promoting it below does not affect the caller.
        ''' </summary>
        Protected Overridable Sub InitDisplay(ByVal IsStartAgain As Boolean)
            Dim args As New V1.Forms.Parameters.MainFormArgs

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            With args
                ' Command parameters
                .HtmlQuery = Me.CurrentAU.Resources.HtmlQuery
                .Title = Me.CurrentAU.Resources.Title

                ' Context parameters
                .States = Me.SharedArgs.AuList.CurrentAU.MainFormStates
                ' CurrentIndex is zero-based and the display one-based: index 2 of 5 units shows
                ' as 3 of 5.
                .AuNumber = Me.SharedArgs.AuList.CurrentIndex + 1
                .AuCount = Me.SharedArgs.AuList.Count
                ' Number of units whose score is at least Successful.
                .AuCorrectAnswerCount = Me.SharedArgs.AuList.TotalScoreAtLeast(Interfaces.AssignedUnit.Result.eScoreResult.Successful)
                .Reference = Me.SharedArgs.AuList.CurrentAU.Reference
            End With

            ' Check if the AU was entirely success once, set startagain to true if true
            If Not IsStartAgain And Me.SharedArgs.AuList.CurrentAU.Result.Score = Interfaces.AssignedUnit.Result.eScoreResult.Successful Then
                ' A unit already scored Successful is displayed as a restart, even on a first
                ' start.
                IsStartAgain = True
            End If

            ' The forms manager receives the flag, possibly promoted above.
            Me.FormsManager.InitForms(args, IsStartAgain)

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Copies paths from SharedArgs into Paths, fills defaults, derives the sources folder from
        ''' config and normalises the base URIs. It runs in PreStart before any unit is created, so
        ''' every unit gets the finished Paths.
        ''' </summary>
        Protected Overridable Sub SetPaths()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Get all the paths in the configuration file
            If Me.pioPaths Is Nothing Then
                ' A Paths already assigned by a derived class is kept and overwritten field by
                ' field.
                Me.pioPaths = New Paths
            End If
            With Me.Paths
                .BaseVideoUri = Me.SharedArgs.Paths.BaseVideoUri
                .UseCDRomForVideos = Me.SharedArgs.Paths.UseCDRomForVideos
                .BaseComponentUri = Me.SharedArgs.Paths.BaseComponentUri
                .BaseAnimatedAusUri = Me.SharedArgs.Paths.BaseAnimatedAusUri
                .UseCDRomForAnimatedAus = Me.SharedArgs.Paths.UseCDRomForAnimatedAus
                .PersonalFolder = Me.SharedArgs.Paths.PersonalFolder
                ' An empty or blank personal folder falls back to the user's Documents folder.
                If .PersonalFolder.Trim.Length = 0 Then
                    .PersonalFolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                End If
                ' The sources folder is the config's relative Sources folder under the plugin
                ' assembly's folder.
                .SourceFilePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.GetType.Assembly.Location), Me.Config.GetFolderRelativePath(Folder.EnuType.Sources))
            End With

            ' Add ending separator to base uris - It's useful to have a valide uri
            If Me.Paths.BaseVideoUri.Length > 0 Then
                ' The property is passed ByRef, so Visual Basic writes the modified string back
                ' through the setter: C:\Videos becomes C:\Videos\. An empty base is left as it
                ' is.
                Me.CheckBaseUri(Me.Paths.BaseVideoUri)
            End If
            If Me.Paths.BaseAnimatedAusUri.Length > 0 Then
                Me.CheckBaseUri(Me.Paths.BaseAnimatedAusUri)
                ' For a file path with UseCDRomForAnimatedAus set, this call can replace the base
                ' with the first CD-ROM drive that holds that folder, written back the same way.
                Me.CheckForAnimatedAusFolder(Me.Paths.BaseAnimatedAusUri)
            End If

            Trace.TraceInformation(String.Format("Paths.BaseVideoUri : {0}", Me.Paths.BaseVideoUri))
            Trace.TraceInformation(String.Format("Paths.BaseComponentUri : {0}", Me.Paths.BaseComponentUri))
            Trace.TraceInformation(String.Format("Paths.PersonalFolder : {0}", Me.Paths.PersonalFolder))
            Trace.TraceInformation(String.Format("Paths.SourceFilePath : {0}", Me.Paths.SourceFilePath))
            Trace.TraceInformation(String.Format("Paths.UseCDRomForVideos : {0}", Me.Paths.UseCDRomForVideos.ToString))
            Trace.TraceInformation(String.Format("Paths.BaseAnimatedAusUri : {0}", Me.Paths.BaseAnimatedAusUri))
            Trace.TraceInformation(String.Format("Path.UseCDRomForAnimatedAus : {0}", Me.Paths.UseCDRomForAnimatedAus.ToString))

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Tells whether a video exists, and may redirect path to a CD-ROM copy. http and https
        ''' paths are accepted without any check.
        ''' </summary>
        Protected Overridable Function CheckForVideoFile(ByRef path As String) As Boolean
            Dim isVideoFilePresent As Boolean
            Dim currentDrive As IO.DriveInfo = Nothing
            Dim newPath As String = ""
            Dim pathUri As Uri
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "path", path))

            Try
                ' A relative path makes New Uri throw. That error ends up as
                ' CheckForVideoFile_Error with the path in Data.
                pathUri = New Uri(path)
                If pathUri.Scheme = Uri.UriSchemeHttp Or pathUri.Scheme = Uri.UriSchemeHttps Then
                    Trace.TraceInformation(String.Format("Returned value : {0}", True))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                    Return True
                End If

                ' Check for cdrom use
                If Me.Paths.UseCDRomForVideos Then

                    ' Check if the file is present on a cdrom
                    For Each currentDrive In My.Computer.FileSystem.Drives
                        If currentDrive.DriveType = IO.DriveType.CDRom Then
                            newPath = path
                            ' Replaces the first three characters, the drive root, with the CD-ROM
                            ' drive's root: C:\Videos\a.wmv with drive E:\ becomes
                            ' E:\Videos\a.wmv. The first CD-ROM drive holding the file wins.
                            newPath = currentDrive.Name & newPath.Remove(0, 3)
                            If File.Exists(newPath) Then
                                path = newPath
                                Trace.TraceInformation(String.Format("Returned parameter path : {0}", path))
                                Trace.TraceInformation(String.Format("Returned value : {0}", True))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return True
                            End If
                        End If
                    Next
                    Trace.TraceInformation(String.Format("Returned value : {0}", False))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                    ' With UseCDRomForVideos set, the original path is not checked, so finding no
                    ' CD-ROM copy means False.
                    Return False
                End If

                ' Check for file existence
                isVideoFilePresent = False
                ' Otherwise the answer is whether the file exists at path.
                If File.Exists(path) Then
                    isVideoFilePresent = True
                End If

                Trace.TraceInformation(String.Format("Returned parameter path : {0}", path))
                Trace.TraceInformation(String.Format("Returned value : {0}", True))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Return isVideoFilePresent

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Erreur lors de la vérification de l'existence d'un fichier vidéo")
                newEx.Data.Add("path", path)
                newEx.ErrorNumber = enuExceptionNumber.CheckForVideoFile_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try


        End Function

        ''' <summary>
        ''' Same rules as CheckForVideoFile, applied to a folder. Web paths pass, CD-ROM mode tries
        ''' each CD-ROM drive and rewrites path on a hit, and otherwise the folder must exist.
        ''' </summary>
        Protected Overridable Function CheckForAnimatedAusFolder(ByRef path As String) As Boolean
            Dim isDirectoryPresent As Boolean
            Dim currentDrive As IO.DriveInfo = Nothing
            Dim newPath As String = ""
            Dim pathUri As Uri
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "path", path))

            Try
                pathUri = New Uri(path)
                If pathUri.Scheme = Uri.UriSchemeHttp Or pathUri.Scheme = Uri.UriSchemeHttps Then
                    Trace.TraceInformation(String.Format("Returned value : {0}", True))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                    Return True
                End If

                ' Check for cdrom use
                If Me.Paths.UseCDRomForAnimatedAus Then

                    ' Check if the directory is present on a cdrom
                    For Each currentDrive In My.Computer.FileSystem.Drives
                        If currentDrive.DriveType = IO.DriveType.CDRom Then
                            newPath = path
                            newPath = currentDrive.Name & newPath.Remove(0, 3)
                            If Directory.Exists(newPath) Then
                                path = newPath
                                Trace.TraceInformation(String.Format("Returned parameter path : {0}", path))
                                Trace.TraceInformation(String.Format("Returned value : {0}", True))
                                Trace.Unindent()
                                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                                Return True
                            End If
                        End If
                    Next
                    Trace.TraceInformation(String.Format("Returned value : {0}", False))
                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                    Return False
                End If

                ' Check for directory existence
                isDirectoryPresent = False
                If Directory.Exists(path) Then
                    isDirectoryPresent = True
                End If

                Trace.TraceInformation(String.Format("Returned parameter path : {0}", path))
                Trace.TraceInformation(String.Format("Returned value : {0}", True))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Return isDirectoryPresent

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Erreur lors de la vérification de l'existence d'un fichier")
                ' This error carries the path in Data but no error number of its own.
                newEx.Data.Add("path", path)
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Throw newEx

            End Try


        End Function

        ''' <summary>
        ''' Reports an error to the host instead of throwing it. The event handlers use it because
        ''' they run from forms manager events, where a thrown exception would go back into the
        ''' forms manager rather than to the host.
        ''' </summary>
        Protected Sub SendExceptionThrown(ByVal ex As Common.Exceptions.WindowsApplicationException)
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Close wait dialog if needed
            V1.Forms.WaitDialogManager.CloseWaitDialog()

            ' Serialize the ExceptionThrow object 
            Dim returnedValue As String = ""
            ' The exception crosses to the host as a serialized string, which can be read back
            ' with BinaryFormatter.Deserialize.
            Serialization.BinaryFormatter.Serialize(Of Common.Exceptions.WindowsApplicationException)(ex, returnedValue)

            ' Raise the ExceptionThrown event
            RaiseEvent ExceptionThrown(returnedValue)

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Ends a base URI with its scheme's separator so file names can be appended directly: a
        ''' backslash for a file path, a slash for an http or https address. Other schemes leave the
        ''' separator empty, and since every string ends with an empty string, nothing is added.
        ''' </summary>
        Protected Overridable Sub CheckBaseUri(ByRef BasePathUri As String)
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim separator As String = ""
            ' A relative or malformed base makes this throw. In SetPaths that surfaces as
            ' PreStart_Error.
            Dim baseUri As New Uri(BasePathUri)

            Select Case baseUri.Scheme
                Case Uri.UriSchemeFile
                    separator = "\"
                Case Uri.UriSchemeHttps, Uri.UriSchemeHttp
                    separator = "/"
            End Select
            If Not BasePathUri.EndsWith(separator) Then BasePathUri = String.Concat(BasePathUri, separator)

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Builds the full path of the current unit's lesson or solution video, checks it and
        ''' returns it through path. On failure it shows a warning itself and returns False, so
        ''' callers just stop.
        ''' </summary>
        Protected Function CheckVideoAndGetPath(ByVal video As EnuShowFormsAction, ByRef path As String) As Boolean
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim videoFileName As String = ""
            Select Case video
                Case EnuShowFormsAction.ShowVideoLesson
                    videoFileName = Me.CurrentAU.Resources.Videos.Lesson
                Case EnuShowFormsAction.ShowVideoSolution
                    videoFileName = Me.CurrentAU.Resources.Videos.Solution
            End Select
            ' Relies on CheckBaseUri having added the separator: C:\Videos\ and lesson.wmv give
            ' C:\Videos\lesson.wmv. Any other action leaves the file name empty, so the base
            ' itself is checked.
            Dim videoPath As String = Me.Paths.BaseVideoUri & videoFileName


            ' Check for the existence of a video file
            If Not Me.CheckForVideoFile(videoPath) Then
                Dim msgboxContent As New Forms.MessageBoxContent

                With msgboxContent
                    ' Display the message
                    .Message = String.Format(Resources.GetStringValue("General_MediaPlus_D"), videoPath)
                    ' In CD-ROM mode the warning uses another text and names only the file, not
                    ' the full path.
                    If Me.Paths.UseCDRomForVideos Then
                        .Message = String.Format(Resources.GetStringValue("General_MediaPlus_C"), videoFileName)
                    End If
                    .Icon = MessageBoxIcon.Exclamation
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                End With

                ' Show the dialog
                Me.FormsManager.MessageBox.ShowDialog(msgboxContent)

                Trace.TraceInformation(String.Format("Returned value : {0}", False))
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Return False
            End If

            ' May differ from the path built above, because CheckForVideoFile can have moved it to
            ' a CD-ROM drive.
            path = videoPath

            Trace.TraceInformation(String.Format("Returned value : {0}", True))
            Trace.TraceInformation(String.Format("Returned parameter path : {0}", path))
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Return True
        End Function


        ''' <summary>
        ''' Optionally runs a context initializer named in config.xml. It loads the DLL from the
        ''' plugin folder, creates the class as IContextInitializer, and calls InitializeContext
        ''' only if MustInitialize agrees, under an optional wait dialog. Failures are traced and
        ''' swallowed, so PreStart goes on without the context.
        ''' </summary>
        Protected Sub CheckForInitContext()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Check how this component has to be executed in case of startagain
            If Me.pioConfig.InitContext Is Nothing Then
                ' Not declared for possible implementation change in future
                Trace.TraceInformation("Aucune information d'initialisation de contexte composant.")
                ' No InitContext section means there is nothing to do.
                Exit Sub
            End If
            If Not Me.pioConfig.InitContext.Enable Then
                Trace.TraceInformation("Initialisation de contexte composant non actif.")
                Exit Sub
            End If

            Dim fileName As String = ""
            Dim rootPath As String = ""

            Dim contextAssembly As System.Reflection.Assembly
            Dim contextInitializer As Interfaces.V1.Component.IContextInitializer = Nothing
            Dim waitDialog As Forms.WaitDialogManager = Nothing

            Try
                ' Init Context
                rootPath = System.IO.Path.GetDirectoryName(Me.GetType.Assembly.Location)
                fileName = Me.pioConfig.InitContext.DllName

                contextAssembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(rootPath, fileName))
                Trace.TraceInformation(String.Format("Assembly loaded for Initializing Context : {0} :", contextAssembly.FullName))

                ' CreateInstance gives Nothing for an unknown class name. The next call then fails
                ' and is traced like any other error here.
                contextInitializer = CType(contextAssembly.CreateInstance(Me.pioConfig.InitContext.ClassType), Interfaces.V1.Component.IContextInitializer)

                ' Check if component could be initialized, within Component Interface
                If contextInitializer.MustInitialize(Me.pioConfig.InitContext.Parameters) Then
                    Trace.TraceInformation("Initializing context...")

                    ' Start Wait Dialog
                    If Me.pioConfig.InitContext.WaitDialog.ShowDialog Then
                        waitDialog = New Forms.WaitDialogManager
                        waitDialog.StartSplashScreen(Forms.WaitDialogManager.WaitDialogShowState.None,
                                                     Me.pioConfig.InitContext.WaitDialog.Title,
                                                     Me.pioConfig.InitContext.WaitDialog.Description,
                                                     1000, 1500)
                    End If

                    ' Call method into CLI
                    contextInitializer.InitializeContext(Me.pioConfig.InitContext.Parameters)

                    ' Stop Wait Dialog
                    If waitDialog IsNot Nothing Then
                        ' The dialog is closed here on success and in the catch on failure.
                        waitDialog.CloseSplashScreen(Forms.WaitDialogManager.WaitDialogShowState.None)
                        waitDialog = Nothing
                    End If
                Else
                    Trace.TraceInformation("No initialization required")
                End If
                contextInitializer = Nothing

            Catch ex As Exception
                ' Stop Wait Dialog
                If waitDialog IsNot Nothing Then
                    waitDialog.CloseSplashScreen(Forms.WaitDialogManager.WaitDialogShowState.None)
                    waitDialog = Nothing
                End If
                ' Do not foward to base class but to trace
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue lors du chargement de l'assembly de ressource (InitContext)", ex)
                newEx.Data.Add("ResourceAssemblyFilePath", System.IO.Path.Combine(rootPath, fileName))
                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                ' Exit Sub rather than Throw, so a failing context initializer does not stop the
                ' plugin.
                Exit Sub
            End Try
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ' **********************************
        ' *** Events of the FormsManager ***
        ' **********************************

        Protected Overridable Sub FormsManagerOnNext()
            ' Next button. An unfinished unit is tested. If the test passes, results go to the
            ' host through AskServer and, unless an answer screen is shown, the unit is completed
            ' and the next one begins. A unit already marked Complete, after the answer screen, is
            ' completed and left at once. Errors go to the host through ExceptionThrown.
            Dim auFinished As Boolean = False
            Dim message As String = ""
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try

                ' The timer is paused during the test. Paths that stay on the same unit or move on
                ' restart it; the answer-screen path leaves it paused.
                If Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Pause()

                If Not Me.SharedArgs.AuList.CurrentAU.Result.IsState(Interfaces.AssignedUnit.Result.EnuState.Complete) Then

                    ' Test AU
                    auFinished = Me.ManageTestCurrentAU

                    ' Exit when a error occurred
                    If Not auFinished Then
                        ' A False from the test means the dialog branch already decided what
                        ' happens, so the timer resumes and nothing else is done.
                        If Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Start()

                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Exit Sub
                    End If

                    ' The message is kept before HtmlDecodeAuMessage strips it, so the answer
                    ' screen gets the original text while the host receives the stripped one.
                    message = Me.SharedArgs.AuList.CurrentAU.Result.Message
                    Me.HtmlDecodeAuMessage()

                    ' AskServer carries all of SharedArgs, as serialized by GetResults.
                    RaiseEvent AskServer(Me.GetResults)

                    Dim isNag As Boolean = False
                    ' References shorter than 8 characters are never checked.
                    If Me.SharedArgs.AuList.CurrentAU.Reference.Length >= 8 Then
                        ' Takes the two characters starting five from the end. For a 10-character
                        ' reference that is Substring(5, 2), the 6th and 7th characters.
                        Dim protocol As String = Me.SharedArgs.AuList.CurrentAU.Reference.Substring(Me.SharedArgs.AuList.CurrentAU.Reference.Length - 5, 2)
                        ' 88 or 99 at that position sets isNag, which bypasses the answer screen.
                        If protocol = "88" Or protocol = "99" Then
                            isNag = True
                        End If
                    End If


                    ' With VideoTouch the answer and score are shown and the handler returns. The
                    ' unit now carries the Complete flag, so the next Next takes the Else branch,
                    ' completes the unit and moves on.
                    If Not isNag And Me.SharedArgs.AuList.CurrentAU.MainFormStates.IsComportement(Interfaces.V1.Forms.Parameters.MainFormStates.EnuComportementState.VideoTouch) Then
                        Me.FormsManager.ShowAnswer(message, Me.SharedArgs.AuList.CurrentAU.Result.Score)
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Return
                    End If

                    ' Test Complete
                    auFinished = Me.ManageTestCompleteCurrentAU
                    If Not auFinished Then
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Exit Sub
                    End If
                    ' A PerAU timer is stopped before leaving the unit, and the next unit
                    ' initialises it afresh.
                    If Me.SharedArgs.Timer.IsEnabled And Me.SharedArgs.Timer.Mode = Interfaces.V1.Component.Timer.EnuTimerMode.PerAU Then Me.FormsManager.Timer._Stop()

                    ' Go to next
                    Me.ManageGoToNextAU()

                    ' ManageGoToNextAU may have ended the list and raised Quit. If Dispose ran
                    ' meanwhile, FormsManager is Nothing and the timer is left alone.
                    If Not Me.disposedValue AndAlso Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Start()

                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                    Exit Sub

                Else
                    ' Test complete
                    auFinished = Me.ManageTestCompleteCurrentAU
                    If Not auFinished Then
                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Exit Sub
                    End If

                    ' Go to next
                    Me.ManageGoToNextAU()

                    If Not Me.disposedValue AndAlso Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Start()

                End If

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            Catch ex As Common.Exceptions.WindowsApplicationException

                ' Ignore the exception
                Me.SendExceptionThrown(ex)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            Catch ex As System.Exception

                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la gestion d'enchainement des au", ex)
                newEx.ErrorNumber = enuExceptionNumber.FormsManagerOnNext_Error
                ' Unexpected errors get FormsManagerOnNext_Error and reach the host the same way.
                Me.SendExceptionThrown(newEx)

                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            End Try

        End Sub

        ''' <summary>
        ''' Turns the unit's HTML message into plain text. Entities are decoded first, then anything
        ''' between &lt; and &gt; is removed, lazily and across lines.
        ''' &amp;lt;b&amp;gt;Good&amp;lt;/b&amp;gt; job becomes &lt;b&gt;Good&lt;/b&gt; job, then
        ''' Good job. Because decoding comes first, encoded tags are removed too.
        ''' </summary>
        Protected Overridable Sub HtmlDecodeAuMessage()
            Dim regEx As Regex
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim tmp As String = System.Net.WebUtility.HtmlDecode(Me.SharedArgs.AuList.CurrentAU.Result.Message)
            regEx = New Regex("<(.|\n)+?>")
            Me.SharedArgs.AuList.CurrentAU.Result.Message = regEx.Replace(tmp, "")

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Start again button. Completes the current unit, clears its Complete and Result flags and
        ''' reinitialises it as a restart, so DateBegin and a PerAU timer carry on as they were.
        ''' </summary>
        Protected Overridable Sub FormsManagerOnStartAgain()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try

                ' Paused unconditionally here, and restarted below only when the timer is enabled.
                Me.FormsManager.Timer.Pause()

                ' Test Complete
                Dim auFinished As Boolean = Me.ManageTestCompleteCurrentAU
                ' If TestComplete chose its own route, no restart happens.
                If Not auFinished Then

                    If Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Start()

                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                    Exit Sub
                End If

                'reinitialiser le result
                With Me.SharedArgs.AuList.CurrentAU.Result()
                    ' Xor flips a bit, so each flag is cleared only after checking that it is set;
                    ' on an unset flag, Xor would set it. With State = Complete Or Result, both
                    ' are cleared and other flags stay.
                    If ((.State And Interfaces.AssignedUnit.Result.EnuState.Complete)) = Interfaces.AssignedUnit.Result.EnuState.Complete Then
                        .State = .State Xor Interfaces.AssignedUnit.Result.EnuState.Complete
                    End If
                    If ((.State And Interfaces.AssignedUnit.Result.EnuState.Result)) = Interfaces.AssignedUnit.Result.EnuState.Result Then
                        .State = .State Xor Interfaces.AssignedUnit.Result.EnuState.Result
                    End If
                End With

                ' Clearing Complete matters. Otherwise the next Next would skip the test and move
                ' on.
                Me.ManageInitCurrentAU(True)

                ' Start timer
                If Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Start()

            Catch ex As Common.Exceptions.WindowsApplicationException

                ' Ignore the exception
                Me.SendExceptionThrown(ex)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Exit Sub

            Catch ex As System.Exception

                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le relancement d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.FormsManagerOnStartAgain_Error
                Me.SendExceptionThrown(newEx)

                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Exit Sub

            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Lesson video button. The player is shown only when the video is found; otherwise the
        ''' check shows its own warning.
        ''' </summary>
        Protected Overridable Sub FormsManagerOnLessonVideo()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim videoPath As String = ""
            If Not Me.CheckVideoAndGetPath(EnuShowFormsAction.ShowVideoLesson, videoPath) Then
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Exit Sub
            End If
            Me.ShowForms(EnuShowFormsAction.ShowVideoLesson, videoPath)

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        Protected Overridable Sub FormsManagerOnHelp()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            ' The help path is taken from SharedArgs as it is, without the existence check that
            ' videos get.
            Me.ShowForms(EnuShowFormsAction.ShowHelp, Me.SharedArgs.Paths.MainPluginHelpUri)

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Overridable hooks on the shared message box form. The base does nothing.
        ''' </summary>
        Protected Overridable Sub MessageBoxOnShown(ByVal sender As Object, ByVal e As EventArgs)
            ' Do Nothing

        End Sub

        Protected Overridable Sub MessageBoxOnClosed(ByVal sender As Object, ByVal e As EventArgs)
            ' Do Nothing
        End Sub

        ''' <summary>
        ''' Same as the lesson handler, for the solution video.
        ''' </summary>
        Protected Overridable Sub FormsManagerOnSolutionVideo()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim videoPath As String = ""
            If Not Me.CheckVideoAndGetPath(EnuShowFormsAction.ShowVideoSolution, videoPath) Then
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Exit Sub
            End If
            Me.ShowForms(EnuShowFormsAction.ShowVideoSolution, videoPath)

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Quit button. Pauses the timer, may ask for confirmation, and lets BeforeQuit veto, then
        ''' exits with TestComplete and exit mode User (1). A cancel restores focus and restarts the
        ''' timer.
        ''' </summary>
        Protected Overridable Sub FormsManagerOnQuit()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Dim msgBoxContent As V1.Forms.MessageBoxContent = Nothing

            ' Pause timer
            Me.pioFormsManager.Timer.Pause()

            Try

                ' Inverse of the version test in PreStart: only sites not on 6.9.0 get the
                ' confirmation dialog here.
                Dim isOldInterface As Boolean = True
                If Me.SharedArgs.SiteInformation IsNot Nothing _
                   AndAlso Not String.IsNullOrEmpty(Me.SharedArgs.SiteInformation.Version) _
                   AndAlso Me.SharedArgs.SiteInformation.Version = "6.9.0" Then
                    isOldInterface = False
                End If
                If Me.SharedArgs.AuList.CurrentAU.MainFormStates.IsComportement(Interfaces.V1.Forms.Parameters.MainFormStates.EnuComportementState.ExitDialog) And
                    isOldInterface Then
                    msgBoxContent = New V1.Forms.MessageBoxContent

                    With msgBoxContent
                        ' The resource text marks line breaks as %crlf%.
                        .Message = Me.Resources.GetStringValue("General_MediaPlus_B").Replace("%crlf%", vbCrLf)
                        .Icon = MessageBoxIcon.Question
                        .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.YesNo

                    End With
                    ' Answering No cancels the quit. This path restarts the timer whether or not
                    ' it is enabled.
                    If Me.FormsManager.MessageBox.ShowDialog(msgBoxContent) = DialogResult.No Then

                        ' Cancel quit
                        Me.SetFocusApplication()

                        ' Resume timer
                        Me.pioFormsManager.Timer.Start()

                        Trace.Unindent()
                        Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                        Exit Sub
                    End If
                End If

                ' msgBoxContent is Nothing here unless the confirmation dialog was built.
                ' BeforeQuit must fill it when returning False, since it is shown next.
                If Not Me.BeforeQuit(msgBoxContent) Then
                    Me.FormsManager.MessageBox.ShowDialog(msgBoxContent)

                    ' Cancel quit
                    Me.SetFocusApplication()

                    ' Resume timer
                    If Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Start()

                    Trace.Unindent()
                    Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                    Exit Sub
                End If

                ' Manage plugin exit
                Me.ManageExit(True, enuExitMode.User)

            Catch ex As Common.Exceptions.WindowsApplicationException

                ' Ignore the exception
                Me.SendExceptionThrown(ex)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Exit Sub

            Catch ex As System.Exception

                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fermeture d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.FormsManagerOnQuit_Error
                Me.SendExceptionThrown(newEx)

                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                Exit Sub

            End Try
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        Protected Overridable Sub FormsManagerOnHtmlPlayerQuit()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Closing the player always returns to the main form and the exercise application.
            Me.ShowForms(EnuShowFormsAction.ShowMainFormAndApplication)

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
        End Sub

        ''' <summary>
        ''' Time-out. Shows a notice, then acts on the timer mode. PerAU closes the current unit
        ''' with score 0 and moves on. Global gives score 0 to the current and all remaining units
        ''' and quits. Other timer modes only show the notice.
        ''' </summary>
        Protected Overridable Sub FormsManagerOnTimerFinished()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
            Trace.Indent()

            Try


                Dim testCompleteReturnedValue As Boolean
                Dim msgboxContent As New V1.Forms.MessageBoxContent
                Dim returnedValue As String = ""
                Dim result As Interfaces.AssignedUnit.Result

                ' The same resource text serves as the notice and as the result message recorded
                ' below.
                With msgboxContent
                    ' Display message
                    .Message = Me.Resources.GetStringValue("General_MediaPlus_A")
                    .Icon = MessageBoxIcon.Information
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                End With

                Me.FormsManager.MessageBox.ShowDialog(msgboxContent)

                Select Case Me.SharedArgs.Timer.Mode
                    Case Interfaces.V1.Component.Timer.EnuTimerMode.PerAU
                        ' Fill result
                        With Me.SharedArgs.AuList.CurrentAU.Result
                            .Score = 0
                            .Message = Me.Resources.GetStringValue("General_MediaPlus_A")
                            ' State is reset to None before Result and Complete are set, so no
                            ' earlier flag survives.
                            .State = Interfaces.AssignedUnit.Result.EnuState.None
                            .SetState(Interfaces.AssignedUnit.Result.EnuState.Result)
                            .SetState(Interfaces.AssignedUnit.Result.EnuState.Complete)
                            .DateEnd = Now
                        End With

                        ' Send results to the server
                        RaiseEvent AskServer(Me.GetResults)

                        ' As in Next, TestComplete decides first. If it returns False it has
                        ' handled the flow, and no move happens.
                        testCompleteReturnedValue = Me.ManageTestCompleteCurrentAU
                        If Not testCompleteReturnedValue Then
                            Trace.Unindent()
                            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))
                            Exit Sub
                        End If

                        ' Manage next AU
                        Me.ManageGoToNextAU()

                        ' Start timer
                        If Not Me.disposedValue AndAlso Me.SharedArgs.Timer.IsEnabled Then Me.FormsManager.Timer.Start()

                    Case Interfaces.V1.Component.Timer.EnuTimerMode.Global
                        ' Fill results
                        result = New Interfaces.AssignedUnit.Result
                        With result
                            .Score = 0
                            .Message = Me.Resources.GetStringValue("General_MediaPlus_A")
                            .State = Interfaces.AssignedUnit.Result.EnuState.None
                            .SetState(Interfaces.AssignedUnit.Result.EnuState.Result)
                            .SetState(Interfaces.AssignedUnit.Result.EnuState.Complete)
                            .DateEnd = Now
                        End With
                        ' The current unit gets this result, and SetAllNextAuResults applies it to
                        ' every unit after it.
                        Me.SharedArgs.AuList.CurrentAU.Result = result
                        ' DateBegin is set to the same moment as DateEnd.
                        result.DateBegin = result.DateEnd
                        Me.SharedArgs.AuList.SetAllNextAuResults(result)

                        ' Retries TestComplete every 3 seconds until it returns True. The thread
                        ' sleeps in between, so this handler blocks until then.
                        Do
                            testCompleteReturnedValue = Me.ManageTestCompleteCurrentAU
                            If Not testCompleteReturnedValue Then System.Threading.Thread.Sleep(3000)
                        Loop While Not testCompleteReturnedValue

                        ' Close the wait dialog
                        Forms.WaitDialogManager.CloseWaitDialog()

                        ' Quit is raised directly with TimerFinished (2), not through ManageExit,
                        ' so OnPluginEnd is not called on this path.
                        Serialization.BinaryFormatter.Serialize(Of Interfaces.V1.Component.SharedArgs)(Me.SharedArgs, returnedValue)

                        ' Raise the Quit event
                        RaiseEvent Quit(returnedValue, enuExitMode.TimerFinished)

                End Select

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Ignore the exception
                Me.SendExceptionThrown(ex)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            Catch ex As System.Exception
                ' Raise new exception
                Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la gestion de l'évenement de fin du timer", ex)
                ' This handler reports under the start-again error number (2001620).
                newEx.ErrorNumber = enuExceptionNumber.FormsManagerOnStartAgain_Error

                Me.SendExceptionThrown(newEx)

                Trace.TraceError("Error : " & newEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            End Try
        End Sub

        ' ************************************************
        ' *** Native Dispose pattern Implementation     ***                    
        ' ************************************************

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Runs once. The flag is set at the end even when disposing is False.
            If Not Me.disposedValue Then

                ' Unhooks the handlers added in PreStart before disposing the forms manager, so it
                ' keeps no reference back to this object.
                If disposing Then
                    ' Dispose managed resources
                    If pioFormsManager IsNot Nothing Then
                        RemoveHandler Me.FormsManager.OnQuit, AddressOf Me.FormsManagerOnQuit
                        RemoveHandler Me.FormsManager.OnNext, AddressOf Me.FormsManagerOnNext
                        RemoveHandler Me.FormsManager.OnHelp, AddressOf Me.FormsManagerOnHelp
                        RemoveHandler Me.FormsManager.OnStartAgain, AddressOf Me.FormsManagerOnStartAgain
                        RemoveHandler Me.FormsManager.OnLessonVideo, AddressOf Me.FormsManagerOnLessonVideo
                        RemoveHandler Me.FormsManager.OnSolutionVideo, AddressOf Me.FormsManagerOnSolutionVideo
                        RemoveHandler Me.FormsManager.OnHtmlPlayerQuit, AddressOf Me.FormsManagerOnHtmlPlayerQuit
                        RemoveHandler Me.FormsManager.OnTimerFinished, AddressOf Me.FormsManagerOnTimerFinished

                        RemoveHandler Me.FormsManager.MessageBox.Form.Shown, AddressOf Me.MessageBoxOnShown
                        RemoveHandler Me.FormsManager.MessageBox.Form.FormClosed, AddressOf Me.MessageBoxOnClosed

                        pioFormsManager.Dispose()
                    End If
                    ' Any wait dialog still open is closed.
                    Forms.WaitDialogManager.CloseWaitDialog()
                End If

                ' Fields are cleared in both modes. Handlers that check disposedValue avoid
                ' touching FormsManager after this.
                pioConfig = Nothing
                pioCurrentAu = Nothing
                pioFormsManager = Nothing
                pioResourceAssembly = Nothing
                pioSharedArgs = Nothing

                ' Dispose unmanaged resources

            End If
            ' Start, FormsManagerOnNext and FormsManagerOnTimerFinished read this flag before
            ' restarting the timer.
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class


End Namespace
