' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
' The PowerPoint application: its presentations, document windows and ribbon commands, all kept in
' memory. While it is open a process named POWERPNT runs (OfficeCore's StandInProcess); Quit ends
' it, after which every call fails as a call to a closed PowerPoint does.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class _Application

        Private ReadOnly _process As StandInProcess
        Private _quit As Boolean
        Private ReadOnly _presentations As Presentations
        Private ReadOnly _commandBars As New _CommandBars
        Friend ReadOnly AllWindows As New List(Of DocumentWindow)
        Friend ReadOnly ShowWindows As New SlideShowWindows
        Friend Active As DocumentWindow

        Public Sub New()
            _process = StandInProcess.Start("POWERPNT")
            _presentations = New Presentations(Me)
            AddHandler _commandBars.MsoExecuted, AddressOf OnMso
        End Sub

        ''' <summary>Fails as a call to a PowerPoint that has quit, or whose process was ended, does.</summary>
        Friend Sub CheckAlive()
            If _quit OrElse _process.Process.HasExited Then
                Throw New COMException("The RPC server is unavailable.", &H800706BA)
            End If
        End Sub

        ' The ribbon commands the exercises run, done on the active presentation.
        Private Sub OnMso(ByVal idMso As String)
            Select Case idMso
                Case "FileSave"
                    If Active IsNot Nothing Then Active.Presentation.Save()
                Case "ViewSlideMasterView"
                    If Active IsNot Nothing Then Active.ViewType = PpViewType.ppViewSlideMaster
                Case "ViewNormalViewPowerPoint"
                    If Active IsNot Nothing Then Active.ViewType = PpViewType.ppViewNormal
                Case "SlideDelete"
                    If Active IsNot Nothing Then
                        For Each s As Slide In Active.Selection.SlideRange.Items()
                            s.Delete()
                        Next
                    End If
            End Select
        End Sub

        Public ReadOnly Property Name As String
            Get
                CheckAlive()
                Return "Microsoft PowerPoint"
            End Get
        End Property

        Public ReadOnly Property Version As String
            Get
                CheckAlive()
                ' Version is fixed at 14.0 here; PowerPoint returns the version that is installed.
                Return "14.0"
            End Get
        End Property

        Public Property Caption As String = "Microsoft PowerPoint"
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property WindowState As PpWindowState = PpWindowState.ppWindowNormal
        Public Property DisplayAlerts As Integer
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single = 800
        Public Property Height As Single = 600

        Public ReadOnly Property Presentations As Presentations
            Get
                CheckAlive()
                Return _presentations
            End Get
        End Property

        Public ReadOnly Property CommandBars As _CommandBars
            Get
                CheckAlive()
                Return _commandBars
            End Get
        End Property

        Public ReadOnly Property Windows As DocumentWindows
            Get
                CheckAlive()
                Dim w As New DocumentWindows
                w.List.AddRange(AllWindows)
                Return w
            End Get
        End Property

        Public ReadOnly Property SlideShowWindows As SlideShowWindows
            Get
                CheckAlive()
                Return ShowWindows
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As DocumentWindow
            Get
                CheckAlive()
                If Active Is Nothing Then Throw New COMException("Application.ActiveWindow : Invalid request.  There is no currently active document window.", &H80048240)
                Return Active
            End Get
        End Property

        Public ReadOnly Property ActivePresentation As Presentation
            Get
                CheckAlive()
                If Active Is Nothing Then Throw New COMException("Application.ActivePresentation : Invalid request.  There is no active presentation.", &H80048240)
                Return Active.Presentation
            End Get
        End Property

        Public Sub Activate()
            ' Activate only checks that the application is still alive; PowerPoint also brings its
            ' window to the front.
            CheckAlive()
        End Sub

        Public Sub Quit()
            If _quit Then Return
            _quit = True
            _process.Stop()
        End Sub

        Public ReadOnly Property Path As String
            Get
                ' Path gives the running program's own folder here, not PowerPoint's install
                ' folder as PowerPoint does.
                Return AppDomain.CurrentDomain.BaseDirectory
            End Get
        End Property
    End Class

    Public Class Application
        Inherits _Application
    End Class

    <ProgId("PowerPoint.Application")>
    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class DocumentWindows
        Inherits PpCollection(Of DocumentWindow)
    End Class

    Public Class SlideShowWindows
        Inherits PpCollection(Of SlideShowWindow)
    End Class

    Public Class Presentations
        Inherits PpCollection(Of Presentation)

        Private ReadOnly _app As _Application

        Friend Sub New(ByVal app As _Application)
            _app = app
        End Sub

        ''' <summary>A new presentation (one slide master with the usual layouts, no slide).</summary>
        Public Function Add(Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            _app.CheckAlive()
            Dim p As New Presentation(_app)
            p.FullNameSet = "Présentation" & (List.Count + 1)
            Register(p, WithWindow <> MsoTriState.msoFalse)
            Return p
        End Function

        ''' <summary>Opens a file: the stand-in's own presentation file (see PresentationFile) or, for any other existing file, an empty presentation carrying its name.</summary>
        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional ByVal Untitled As MsoTriState = MsoTriState.msoFalse, Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            ' Untitled is ignored here; in PowerPoint, msoTrue opens the file as an untitled copy.
            _app.CheckAlive()
            Dim full As String = IO.Path.GetFullPath(FileName)
            If Not IO.File.Exists(full) Then
                Throw New COMException("PowerPoint could not open the file " & FileName & ".", &H80004005)
            End If
            For Each existing As Presentation In List
                If String.Equals(existing.FullName, full, StringComparison.OrdinalIgnoreCase) Then Return existing
            Next
            Dim p As New Presentation(_app)
            PresentationFile.Read(p, full)
            p.FullNameSet = full
            p.ReadOnlyFlag = [ReadOnly] <> MsoTriState.msoFalse
            p.Saved = MsoTriState.msoTrue
            Register(p, WithWindow <> MsoTriState.msoFalse)
            Return p
        End Function

        Private Sub Register(ByVal p As Presentation, ByVal withWindow As Boolean)
            List.Add(p)
            If withWindow Then p.NewWindow()
        End Sub

        Friend Sub Remove(ByVal p As Presentation)
            List.Remove(p)
            For Each w As DocumentWindow In p.OwnWindows.ToArray()
                _app.AllWindows.Remove(w)
                If _app.Active Is w Then _app.Active = Nothing
            Next
            If _app.Active Is Nothing AndAlso _app.AllWindows.Count > 0 Then _app.Active = _app.AllWindows(_app.AllWindows.Count - 1)
        End Sub

        Friend Overrides Function NameOf_(ByVal it As Presentation) As String
            Return it.Name
        End Function
    End Class

End Namespace
