''' <summary>
''' Runs the test WinApp: it builds the main form and the exception explorer, runs the message loop
''' on the main form, and disposes the shared interop manager once the loop ends. Outside code
''' assigns the manager through the Interop property. Because it is declared WithEvents, each
''' assignment moves the ExceptionThrown and Quit handlers to the new instance. ExceptionThrown
''' receives a serialized exception string and shows its message in a message box. Quit disposes the
''' manager and clears it.
''' </summary>
Public Class MyApp

#Region " Public Methods "

    <STAThread()> _
    Public Shared Sub Main()
        pioMainForm = New Forms.Main()
        pioExceptionExplorer = New Forms.ExceptionExplorer()

        ' Show the Main form.
        pioMainForm.Show()

        ' Run the application.
        Application.Run(pioMainForm)

        ' Quit may already have disposed and cleared the manager, so the check avoids disposing it
        ' twice.
        If (pioInterop IsNot Nothing) Then pioInterop.Dispose()

        pioInterop = Nothing
    End Sub

#End Region

#Region " Public Properties "

    Public Shared ReadOnly Property ExceptionExplorer() As Forms.ExceptionExplorer
        Get
            Return pioExceptionExplorer
        End Get
    End Property

    Public Shared Property Interop() As Interop.Manager
        Get
            Return pioInterop
        End Get
        Set(ByVal value As Interop.Manager)
            pioInterop = value
        End Set
    End Property

#End Region

#Region " Private Methods "

    Private Shared Sub pioInterop_ExceptionThrown(ByVal value As String) Handles pioInterop.ExceptionThrown
        Dim vioObj As Object = Nothing
        Dim vioWinEx As Common.Exceptions.WindowsApplicationException
        Dim vioEx As Common.Exceptions.BaseException
        Dim vcsMsg As String

        Common.Runtime.Serialization.BinaryFormatter.Deserialize(Of Object)(vioObj, value)

        ' The match is on the exact full type name, so subclasses of these exceptions and any
        ' other types show nothing.
        Select Case vioObj.GetType().ToString()
            Case "Jalralor.Editions.Common.Exceptions.WindowsApplicationException"
                vcsMsg = ""
                vioWinEx = CType(vioObj, Common.Exceptions.WindowsApplicationException)

                vcsMsg = vioWinEx.Message
                ' Only one level of inner exception is added; deeper inner messages are dropped.
                If (vioWinEx.InnerException IsNot Nothing) Then vcsMsg = vcsMsg & vbNewLine & vioWinEx.InnerException.Message

                MsgBox(vcsMsg, MsgBoxStyle.Critical, "Exception générée")

            Case "Jalralor.Editions.Common.Exceptions.BaseException"
                vcsMsg = ""
                vioEx = CType(vioObj, Common.Exceptions.BaseException)

                vcsMsg = vioEx.Message
                If (vioEx.InnerException IsNot Nothing) Then vcsMsg = vcsMsg & vbNewLine & vioEx.InnerException.Message

                MsgBox(vcsMsg, MsgBoxStyle.Critical, "Exception générée")
        End Select
    End Sub

    Private Shared Sub pioInterop_Quit(ByVal serializedArgs As String, ByVal exitMode As Integer) Handles pioInterop.Quit
        pioInterop.Dispose()
        pioInterop = Nothing
    End Sub

#End Region

#Region " Private Variables "

    Private Shared pioMainForm As Forms.Main
    Private Shared pioExceptionExplorer As Forms.ExceptionExplorer

    ''' <summary>
    ''' With WithEvents, each Handles clause follows whatever instance is assigned here, and
    ''' assigning Nothing detaches both handlers.
    ''' </summary>
    Private Shared WithEvents pioInterop As Interop.Manager

#End Region

End Class
