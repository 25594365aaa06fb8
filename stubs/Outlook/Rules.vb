' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' The store's mail rules: conditions on words in the body or subject, actions moving or copying to a folder.
Namespace Microsoft.Office.Interop.Outlook

    Public Class TextRuleCondition
        Private poText As Object = New String() {}

        Public Property Enabled As Boolean

        ''' <summary>The words, as an array of strings; giving them enables the condition.</summary>
        Public Property Text As Object
            Get
                Return poText
            End Get
            Set(ByVal value As Object)
                poText = If(TypeOf value Is String, New String() {CStr(value)}, value)
                Enabled = True
            End Set
        End Property
    End Class

    Public Class RuleConditions
        Public ReadOnly Property Body As New TextRuleCondition
        Public ReadOnly Property BodyOrSubject As New TextRuleCondition
        Public ReadOnly Property Subject As New TextRuleCondition
    End Class

    Public Class MoveOrCopyRuleAction
        Private pioFolder As MAPIFolder

        Public Property Enabled As Boolean

        Public Property Folder As MAPIFolder
            Get
                Return pioFolder
            End Get
            Set(ByVal value As MAPIFolder)
                pioFolder = value
                Enabled = value IsNot Nothing
            End Set
        End Property
    End Class

    Public Class RuleAction
        Public Property Enabled As Boolean
    End Class

    Public Class RuleActions
        Public ReadOnly Property MoveToFolder As New MoveOrCopyRuleAction
        Public ReadOnly Property CopyToFolder As New MoveOrCopyRuleAction
        Public ReadOnly Property Delete As New RuleAction
        Public ReadOnly Property [Stop] As New RuleAction
    End Class

    Public Class Rule
        Public Property Name As String
        Public Property Enabled As Boolean = True
        Public Property RuleType As OlRuleType
        Public Property ExecutionOrder As Integer
        Public ReadOnly Property Conditions As New RuleConditions
        Public ReadOnly Property Exceptions As New RuleConditions
        Public ReadOnly Property Actions As New RuleActions

        ''' <summary>Runs the rule on the inbox: mails whose words match are moved or copied.</summary>
        Public Sub Execute(Optional ByVal ShowProgress As Object = Nothing, Optional ByVal Folder As Object = Nothing, Optional ByVal IncludeSubfolders As Object = Nothing, Optional ByVal RuleExecuteOption As Object = Nothing)
            ' Only Folder is honoured here. IncludeSubfolders, ShowProgress and RuleExecuteOption
            ' are ignored, the rule's Exceptions are never checked, and the Delete and Stop
            ' actions are never carried out. Outlook searches subfolders when asked and skips
            ' items that match an exception.
            Dim source As MAPIFolder = If(TryCast(Folder, MAPIFolder), OutlookSession.CurrentNameSpace.GetDefaultFolder(OlDefaultFolders.olFolderInbox))
            For Each o As Object In source.Items
                Dim m As MailItem = TryCast(o, MailItem)
                If m Is Nothing OrElse Not Matches(m) Then Continue For
                If Actions.CopyToFolder.Enabled Then CType(m.Copy(), MailItem).Move(Actions.CopyToFolder.Folder)
                If Actions.MoveToFolder.Enabled Then m.Move(Actions.MoveToFolder.Folder)
            Next
        End Sub

        Private Function Matches(ByVal m As MailItem) As Boolean
            Dim ok As Boolean = True
            If Conditions.Body.Enabled Then ok = ok AndAlso Has(m.Body, Conditions.Body)
            If Conditions.Subject.Enabled Then ok = ok AndAlso Has(m.Subject, Conditions.Subject)
            If Conditions.BodyOrSubject.Enabled Then ok = ok AndAlso (Has(m.Body, Conditions.BodyOrSubject) OrElse Has(m.Subject, Conditions.BodyOrSubject))
            Return ok
        End Function

        Private Shared Function Has(ByVal text As String, ByVal condition As TextRuleCondition) As Boolean
            Return CType(condition.Text, String()).Any(Function(w) If(text, "").IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function
    End Class

    Public Class Rules
        Inherits StandInCollection(Of Rule)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As Rule) As String
            Return member.Name
        End Function

        Public Function Create(ByVal Name As String, ByVal RuleType As OlRuleType) As Rule
            Dim r As New Rule With {.Name = Name, .RuleType = RuleType, .ExecutionOrder = List.Count + 1}
            List.Add(r)
            Return r
        End Function

        ''' <summary>
        ''' Save does nothing in this stub; in Outlook it writes the rules to the store, and changes
        ''' that are not saved are lost.
        ''' </summary>
        Public Sub Save(Optional ByVal ShowProgress As Object = Nothing)
        End Sub
    End Class

End Namespace
