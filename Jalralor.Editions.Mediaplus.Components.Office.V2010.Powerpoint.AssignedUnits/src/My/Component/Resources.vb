' Keeps one ResourceManager in a shared field for the whole process, which callers set and read
' through the AuResources property; it is Nothing until something assigns it.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Namespace My.Component

Friend NotInheritable Class Resources

  Private Shared getAuResources As ResourceManager = Nothing

  Public Shared Property AuResources() As ResourceManager
    Get
      Return getAuResources
    End Get

    Set(ByVal value As ResourceManager)
      getAuResources = value
    End Set
  End Property
End Class

End Namespace
