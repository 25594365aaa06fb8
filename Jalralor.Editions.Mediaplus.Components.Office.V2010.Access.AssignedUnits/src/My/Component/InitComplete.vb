Option Explicit On
Option Infer On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Common.Exceptions

Namespace My.Component
    ' NE PAS MODIFIER LES PROPRIETES DE CETTE CLASSE, CELLES-CI SONT GERES PAR LE FRAMEWORK MEDIAPLUS
    Friend NotInheritable Class InitComplete

#Region "Enumérations"
        ''' <summary>
        ''' Error numbers for this class; keep each value unique so a logged error points to its
        ''' source.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            InitComplete_CreateComment_Error = &H214147
            InitComplete_ActiveCell_Error = &H214148
        End Enum
#End Region

    End Class
End Namespace
