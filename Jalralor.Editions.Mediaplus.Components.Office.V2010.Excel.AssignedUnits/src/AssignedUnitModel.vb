''' <summary>
''' Base class for the Excel units. Type tells the interactive units (Excel shown and hidden) from
''' the animated (Html) ones, which the manager lets quit without the busy check.
''' </summary>
Friend MustInherit Class AssignedUnitModel
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' L'identifiant unique de la classe
    ''' </summary>
    Public MustOverride Overrides ReadOnly Property Guid() As System.Guid

#Region " Gestion Affichage "
    Public Overrides Sub ShowApplication()
        My.Component.ApplicationManager.ShowApplication()
    End Sub

    Public Overrides Sub HideApplication()
        My.Component.ApplicationManager.HideApplication()
    End Sub

    ''' <summary>
    ''' The two scores a unit gives.
    ''' </summary>
    Public Enum Score
        Failure = 0
        Success = 100
    End Enum

    Public Enum enuAuType
        Interactive = 1
        Html = 2
    End Enum

    ''' <summary>
    ''' Interactive unless a unit overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Names of the resource keys the units read, as their ToString gives them.
''' </summary>
Friend Enum enuVariablesName
    File_SourceName_1
    File_DestinationName_1
    Var_PictureName
End Enum

''' <summary>
''' Names of the units' answer messages, as their ToString gives them.
''' </summary>
Friend Enum enuHtmlResponse
    Html_Response_A
End Enum

''' <summary>
''' The actions of the rows handed to InitComplete (comment to keep on save, cell to go to). The
''' value is read there as the sheet number: both are made on the first sheet.
''' </summary>
Friend Enum enuKeyActions
    Save = 1
    [GoTo] = 1
End Enum
