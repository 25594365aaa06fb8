Imports System.Xml.Serialization

' The classes read from config.xml (package level and component level) by the XmlFormatter.
' config.example.xml, beside the project folder, shows the layout.
Namespace Component.XmlConfig

    Public Class Root

        Public Property Properties As New Properties

        <XmlArray("Assemblies"), XmlArrayItem("Assembly")>
        Public Property Assemblies As New List(Of Assembly)

        <XmlArray("Folders"), XmlArrayItem("Folder")>
        Public Property Folders As New List(Of Folder)

        <XmlArray("CustomOptions"), XmlArrayItem("CustomOption")>
        Public Property CustomOptions As New List(Of CustomOption)

        ''' <summary>Nothing when config.xml has no InitContext element.</summary>
        Public Property InitContext As InitContext

        Public Property Debug As New Debug

        ''' <summary>The names of the assemblies of that type, in the file's order.</summary>
        Public Function GetAssembliesName(ByVal type As Assembly.EnuType) As List(Of String)
            Dim names As New List(Of String)
            For Each item As Assembly In Me.Assemblies
                If item.Type = type Then names.Add(item.Name)
            Next
            Return names
        End Function

        ''' <summary>The relative path of the folder of that type, or an empty string.</summary>
        Public Function GetFolderRelativePath(ByVal type As Folder.EnuType) As String
            For Each item As Folder In Me.Folders
                If item.Type = type Then Return item.RelativePath
            Next
            Return ""
        End Function

        ''' <summary>The value of the custom option with that key, or an empty string.</summary>
        Public Function GetCustomOptionValue(ByVal key As String) As String
            For Each item As CustomOption In Me.CustomOptions
                If item.Key = key Then Return item.Value
            Next
            Return ""
        End Function

    End Class

    Public Class Properties
        Public Property Name As String = ""
        Public Property Version As String = ""
    End Class

    Public Class Assembly

        <XmlType("AssemblyType")>
        Public Enum EnuType
            ''' <summary>Loaded from the program folder before the application assembly.</summary>
            [Global]
            ''' <summary>The component assembly holding the type named Manager.</summary>
            Application
            ''' <summary>The component's resource assembly (read by the base ResourceManager).</summary>
            Ressources
            ''' <summary>Loaded from the component folder.</summary>
            DependsLocal
            ''' <summary>The user interface assembly of the multi interop.</summary>
            IHM
            ''' <summary>The resource file the multi interop looks for on the top-process path.</summary>
            Ressource
        End Enum

        <XmlAttribute()>
        Public Property Type As EnuType

        <XmlAttribute()>
        Public Property Name As String = ""

    End Class

    Public Class Folder

        <XmlType("FolderType")>
        Public Enum EnuType
            ''' <summary>The exercise files of the component.</summary>
            Sources
        End Enum

        <XmlAttribute()>
        Public Property Type As EnuType

        <XmlAttribute()>
        Public Property RelativePath As String = ""

    End Class

    Public Class CustomOption

        <XmlAttribute()>
        Public Property Key As String = ""

        <XmlAttribute()>
        Public Property Value As String = ""

    End Class

    ''' <summary>The context (e.g. an Outlook profile) the component prepares before it starts.</summary>
    Public Class InitContext

        <XmlAttribute()>
        Public Property Enable As Boolean

        ''' <summary>File name of the assembly, in the component folder.</summary>
        Public Property DllName As String = ""

        ''' <summary>Full name of the type implementing V1.Component.IContextInitializer.</summary>
        Public Property ClassType As String = ""

        <XmlArray("Parameters"), XmlArrayItem("CustomOption")>
        Public Property Parameters As New List(Of CustomOption)

        Public Property WaitDialog As New WaitDialog

    End Class

    Public Class WaitDialog
        <XmlAttribute()>
        Public Property ShowDialog As Boolean
        Public Property Title As String = ""
        Public Property Description As String = ""
    End Class

    Public Class Debug
        ''' <summary>Prefix of the assigned unit class names (e.g. AU4x), used by the WinApp's manual mode.</summary>
        Public Property AuClassPrefix As String = ""
    End Class

End Namespace
