Imports System.Reflection

''' <summary>
''' Runs the program (MyApp.Main) on a UI thread of its own and works its main form as a user
''' does. It lives in a domain based on the test folder: with no entry assembly there, the
''' program's folder (My.Application.Info.DirectoryPath) is the WinApp's, copied beside the tests.
''' </summary>
Public Class ProgramDriver
    Inherits MarshalByRefObject

    Public Const PACKAGE As String = "WinAppTest"

    Private pioThread As Thread
    Private pioMain As Form

    ''' <summary>A driver in a new domain; Close ends the program and unloads it.</summary>
    Public Shared Function Create(ByRef domain As AppDomain) As ProgramDriver
        domain = AppDomain.CreateDomain("WinApp", Nothing, New AppDomainSetup With {.ApplicationBase = AppFolder})
        Return CType(domain.CreateInstanceAndUnwrap(GetType(ProgramDriver).Assembly.FullName, GetType(ProgramDriver).FullName), ProgramDriver)
    End Function

    Public Shared ReadOnly Property AppFolder() As String
        Get
            Return Path.GetDirectoryName(GetType(ProgramDriver).Assembly.Location)
        End Get
    End Property

    ''' <summary>What the test component received in PreStart, or Nothing.</summary>
    Public Shared ReadOnly Property ReceivedFile() As String
        Get
            Return Path.Combine(AppFolder, "received.txt")
        End Get
    End Property

    ''' <summary>
    ''' The package folder: component "Component" is this test assembly (its class Manager below),
    ''' component "Missing" names an assembly that is not there.
    ''' </summary>
    Public Shared Sub LayOutPackage()
        Dim lsPackage As String = Path.Combine(AppFolder, PACKAGE)
        Directory.CreateDirectory(Path.Combine(lsPackage, "Component"))
        Directory.CreateDirectory(Path.Combine(lsPackage, "Missing"))
        File.WriteAllText(Path.Combine(lsPackage, "config.xml"), "<Root><Properties><Name>Test</Name><Version>1.0.0</Version></Properties></Root>")
        For Each lsComponent In {"Component|Tests.WinApp.dll", "Missing|Missing.dll"}
            Dim lsParts As String() = lsComponent.Split("|"c)
            File.WriteAllText(Path.Combine(lsPackage, lsParts(0), "config.xml"),
                              "<Root><Properties><Name>" & lsParts(0) & "</Name><Version>1.0.0</Version></Properties>" &
                              "<Assemblies><Assembly Type=""Application"" Name=""" & lsParts(1) & """ /></Assemblies>" &
                              "<Debug><AuClassPrefix>AU4x</AuClassPrefix></Debug></Root>")
        Next
        File.Copy(GetType(ProgramDriver).Assembly.Location, Path.Combine(lsPackage, "Component", "Tests.WinApp.dll"), True)
        File.Delete(ReceivedFile)
    End Sub

    Public Sub Start()
        pioThread = New Thread(AddressOf App.MyApp.Main)
        pioThread.SetApartmentState(ApartmentState.STA)
        pioThread.Start()
        pioMain = WaitForForm("Main")
        ' The handle can exist before Load has listed the packages: wait for the list, or a later
        ' Load would select the first package and component again over the test's choice.
        For liTry As Integer = 1 To 300
            If CInt(pioMain.Invoke(Function() Find(Of ComboBox)("cboComponentFolder").Items.Count)) > 0 Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    ' Picks the test package, then the component once the package's list is there: under Mono the
    ' list can be filled again (first component selected) a little after the package changes, so
    ' the choice is made until it holds.
    Public Sub SelectComponent(ByVal component As String)
        Dim liHeld As Integer = 0
        For liTry As Integer = 1 To 300
            Dim lbSelected As Boolean = CBool(pioMain.Invoke(Function() Choose(component)))
            liHeld = If(lbSelected, liHeld + 1, 0)
            If liHeld = 3 Then Return
            Thread.Sleep(50)
        Next
        Throw New TimeoutException("Component " & component & " not selected")
    End Sub

    Private Function Choose(ByVal component As String) As Boolean
        Dim loPackages As ComboBox = Find(Of ComboBox)("cboPackageFolder")
        Dim loComponents As ComboBox = Find(Of ComboBox)("cboComponentFolder")
        If Not PACKAGE.Equals(loPackages.SelectedItem) Then
            loPackages.SelectedItem = PACKAGE
            Return False
        End If
        If Not component.Equals(loComponents.SelectedItem) Then
            loComponents.SelectedItem = component
            Return False
        End If
        Return True
    End Function

    Public Sub SetText(ByVal controlName As String, ByVal text As String)
        pioMain.Invoke(Sub() Find(Of Control)(controlName).Text = text)
    End Sub

    Public Sub SelectTab(ByVal index As Integer)
        pioMain.Invoke(Sub() Find(Of TabControl)("TabControl1").SelectedIndex = index)
    End Sub

    ''' <summary>Clicks without waiting: the click may open a modal box.</summary>
    Public Sub Click(ByVal buttonName As String)
        pioMain.BeginInvoke(New Action(Sub() Find(Of Button)(buttonName).PerformClick()))
    End Sub

    ''' <summary>Waits for the message box, closes it and returns its text.</summary>
    Public Function CloseMessageBox() As String
        Dim loBox As Form = WaitForForm("MessageBoxForm")
        Dim lsText As String = CStr(loBox.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(loBox))
        loBox.Invoke(Sub() loBox.Close())
        Return lsText
    End Function

    ''' <summary>Waits for the exception explorer, closes it and returns the lines of its tree.</summary>
    Public Function CloseExceptionExplorer() As String()
        Dim loExplorer As Form = WaitForForm("ExceptionExplorer")
        Dim lines As New List(Of String)
        loExplorer.Invoke(Sub()
                              Dim loTree As TreeView = CType(loExplorer.Controls.Find("tvwException", True)(0), TreeView)
                              AddLines(loTree.Nodes, lines)
                              loExplorer.Close()
                          End Sub)
        Return lines.ToArray()
    End Function

    ''' <summary>Closes the main form, which ends the program.</summary>
    Public Sub Close()
        pioMain.Invoke(Sub() pioMain.Close())
        pioThread.Join(30000)
    End Sub

    Private Shared Sub AddLines(ByVal nodes As TreeNodeCollection, ByVal lines As List(Of String))
        For Each loNode As TreeNode In nodes
            lines.Add(loNode.Text)
            AddLines(loNode.Nodes, lines)
        Next
    End Sub

    Private Function Find(Of T As Control)(ByVal name As String) As T
        Return CType(pioMain.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Function WaitForForm(ByVal typeName As String) As Form
        For liTry As Integer = 1 To 300
            For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If loForm.GetType().Name = typeName AndAlso loForm.IsHandleCreated Then Return loForm
            Next
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("No form " & typeName & "; open: " & String.Join(", ", Application.OpenForms.Cast(Of Form).Select(Function(f) f.GetType().Name & " " & f.Text)))
    End Function

End Class

Namespace TestComponent

    ''' <summary>
    ''' The component the program starts in these tests: it keeps what it receives in PreStart and
    ''' gives back one scored unit as its results.
    ''' </summary>
    Public Class Manager
        Implements Component.IManager

        Public Event AskServer(ByVal infos As String) Implements Component.IManager.AskServer
        Public Event Quit(ByVal serializedArgs As String, ByVal exitMode As Integer) Implements Component.IManager.Quit
        Public Event ExceptionThrown(ByVal value As String) Implements Component.IManager.ExceptionThrown

        Public Sub PreStart(ByVal serializedArgs As String) Implements Component.IManager.PreStart
            File.WriteAllText(ProgramDriver.ReceivedFile, serializedArgs)
        End Sub

        Public Sub Start() Implements Component.IManager.Start
        End Sub

        Public Function GetResults() As String Implements Component.IManager.GetResults
            Dim loArgs As New V1.Component.SharedArgs
            loArgs.AuList.Add(New V1.AssignedUnit.SharedArgs With {.ClasseName = "AU4x103"})
            loArgs.AuList(0).Result.Score = 100
            loArgs.AuList(0).Result.Message = "Bien"
            Dim lsResults As String = ""
            BinaryFormatter.Serialize(loArgs, lsResults)
            Return lsResults
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
