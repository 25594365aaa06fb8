' Declares InitComplete, a class that cannot be instantiated or inherited and has no members.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base


Namespace My.Component

    Friend NotInheritable Class InitComplete

        Private Sub New()

        End Sub

    End Class

End Namespace
