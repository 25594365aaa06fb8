' Supplies generic building blocks for reading one named section of the application configuration
' file. A section holds an "items" collection of elements keyed by their "name" attribute, a
' "default" name and an "enabled" flag, and Current looks up the item whose name equals Default.
' GenericConfigurationManager loads the section once, from its constructor, by the name a subclass
' supplies in SectionName, and throws if the section is absent. The New constraints let the
' collection create element instances while the framework parses the XML.
Imports System.Configuration

Namespace Configuration.Generic
Public Class GenericConfigurationCollection(Of T As {GenericConfigurationElementBase, New})
    Inherits ConfigurationElementCollection


#Region " Attributes "

#End Region

#Region " Indexer "

    Default Public ReadOnly Property Item(ByVal name As String) As T
        Get
            ' BaseGet returns Nothing for an unknown key, so a missing name yields Nothing instead
            ' of an exception.
            Return TryCast(MyBase.BaseGet(name), T)
        End Get
    End Property

#End Region

#Region " Operations "

    Protected Overrides Function GetElementKey(ByVal element As ConfigurationElement) As Object
        Dim configurationElement As T = DirectCast(element, T)
        ' The key is the name attribute, so Item and Current match elements by that value.
        Return configurationElement.Name
    End Function


    Protected Overrides Function CreateNewElement() As ConfigurationElement
        ' The framework calls this once for each element it parses, and the New constraint on T
        ' makes the instance creatable.
        Return New T
    End Function

#End Region

End Class

Public Class GenericConfigurationElementBase
    Inherits ConfigurationElement

#Region " Attributes "

    <ConfigurationProperty("name", DefaultValue:="", IsRequired:=True, IsKey:=True)> _
    Public Property Name() As String
        Get
            Return MyBase.Item("name").ToString()
        End Get
        Set(ByVal value As String)
            MyBase.Item("name") = value
        End Set
    End Property

    <ConfigurationProperty("enabled", DefaultValue:="true", IsRequired:=False, IsKey:=False)> _
    Public Property Enabled() As Boolean
        Get
            ' When the attribute is absent, the default "true" applies, so an element without it
            ' counts as enabled.
            Return CBool(MyBase.Item("enabled"))
        End Get
        Set(ByVal value As Boolean)
            MyBase.Item("enabled") = value
        End Set
    End Property

#End Region

End Class

Public Class GenericConfigurationSection(Of T As {GenericConfigurationElementBase, New})
    Inherits ConfigurationSection

#Region " Attributes "

    <ConfigurationProperty("items")> _
    Public Property Items() As GenericConfigurationCollection(Of T)
        Get
            Return CType(MyBase.Item("items"), GenericConfigurationCollection(Of T))
        End Get
        Set(ByVal value As GenericConfigurationCollection(Of T))
            MyBase.Item("items") = value
        End Set
    End Property

    <ConfigurationProperty("default", DefaultValue:="", IsRequired:=False, IsKey:=False)> _
    Public Property [Default]() As String
        Get
            Return MyBase.Item("default").ToString()
        End Get
        Set(ByVal value As String)
            MyBase.Item("default") = value
        End Set
    End Property

    <ConfigurationProperty("enabled", DefaultValue:="true", IsRequired:=False, IsKey:=False)> _
    Public Property Enabled() As Boolean
        Get
            Return CBool(MyBase.Item("enabled"))
        End Get
        Set(ByVal value As Boolean)
            MyBase.Item("enabled") = value
        End Set
    End Property

#End Region

    Public ReadOnly Property Current() As T
        Get
            ' Nothing is returned when Default is empty or names no item; for example, default="b"
            ' with items "a" and "b" returns the "b" element.
            Return Me.Items([Default])
        End Get
    End Property
End Class

Public MustInherit Class GenericConfigurationManager(Of T As {GenericConfigurationSection(Of U), New}, U As {GenericConfigurationElementBase, New})

#Region " Enum "
    Private Enum enuExceptionNumber
        none = 0
    End Enum
#End Region

#Region " Declarations "
    Private _configurationSection As T

    Public MustOverride ReadOnly Property SectionName() As String
#End Region

#Region " Constructors "

    Public Sub New()
        ' SectionName is overridden, yet it is called here from the base constructor before a
        ' derived constructor body runs, so it must not depend on fields that the derived
        ' constructor sets.
        Me.Initialize()
    End Sub

#End Region

#Region " Operations "

    Protected Sub Initialize()
        ' GetSection returns Nothing when the section is missing, which is handled below; a
        ' section of another type makes DirectCast throw InvalidCastException.
        Me._configurationSection = DirectCast(ConfigurationManager.GetSection(Me.SectionName), T)

        If Me._configurationSection Is Nothing Then
            Dim ex As New Exceptions.BaseException(Me.SectionName + " configuration section is not set correctly in the configuration file.")
            ex.ErrorNumber = enuExceptionNumber.none
            Throw ex
        End If
    End Sub

    Public ReadOnly Property Section() As T
        Get
            Return Me._configurationSection
        End Get
    End Property

#End Region


End Class

End Namespace
