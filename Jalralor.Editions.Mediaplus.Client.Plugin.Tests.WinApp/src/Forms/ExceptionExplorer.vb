Imports Jalralor.Editions.Common.Runtime.Serialization
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Caching
Imports System.Windows.Forms
Namespace Forms
''' <summary>
''' Shows a serialized exception as a tree in a modal dialog. ShowException rebuilds the exception
''' from the string, then walks its InnerException chain. SetExceptionInfos adds each level under
''' the node it returned for the level before, so each inner exception nests one step deeper than
''' its outer exception. If nothing is rebuilt, the tree holds only the root "Exception" node.
''' </summary>
Public Class ExceptionExplorer

    Private Sub Exception_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    End Sub

    Public Sub ShowException(ByVal serializedException As String)
        Dim exc As Exception = Nothing
        BinaryFormatter.Deserialize(exc, serializedException)
        ' Clearing first stops a repeated call from stacking trees from earlier exceptions.
        tvwException.Nodes.Clear()
        Dim exNode As TreeNode
        Dim node As TreeNode = New TreeNode("Exception")
        exNode = node
        While (Not (exc Is Nothing))

            ' For example, an outer exception with one inner exception gives Exception > outer
            ' type node > inner type node.
            exNode = SetExceptionInfos(exc, exNode)
            exc = exc.InnerException

        End While

        tvwException.Nodes.Add(node)
        ShowDialog()
    End Sub

    Private Function SetExceptionInfos(ByVal ex As Exception, ByVal parentNode As TreeNode) As TreeNode
        Dim curNode As TreeNode = parentNode.Nodes.Add("Exception Type : " + ex.GetType().ToString())

        With curNode.Nodes
            .Add("Message : " + ex.Message)
            .Add("Source : " + ex.Source)
            .Add("StackTrace : " + ex.StackTrace)
        End With

        ' The match is on the exact runtime type name, so subclasses of these types get only the
        ' general entries.
        Select Case ex.GetType.ToString
            Case "Jalralor.Editions.Common.Exceptions.WindowsApplicationException"
                Dim cEx As WindowsApplicationException = CType(ex, WindowsApplicationException)
                With curNode.Nodes
                    .Add("ErrorNumber : " + cEx.ErrorNumber.ToString)
                    Dim dataNode As TreeNode = .Add("Data")
                    For Each key As String In cEx.Data.Keys
                        dataNode.Nodes.Add(key + " : " + cEx.Data(key).ToString)
                    Next
                End With
            Case "System.IO.FileNotFoundException"
                Dim fEx As System.IO.FileNotFoundException = CType(ex, System.IO.FileNotFoundException)
                With curNode.Nodes
                    .Add("FileName : " + fEx.FileName)
                    .Add("FusionLog : " + fEx.FusionLog)
                End With
            Case "System.Runtime.InteropServices.COMException"
                Dim cEx As System.Runtime.InteropServices.COMException = CType(ex, System.Runtime.InteropServices.COMException)
                With curNode.Nodes
                    ' The & operator turns the integer ErrorCode into text before it is joined to
                    ' the label.
                    .Add("ErrorCode : " & cEx.ErrorCode)
                End With
        End Select

        Return curNode
    End Function

End Class
End Namespace
