' Resolves folder paths for the Office 2010 Excel component. TemplatePath reads the user templates
' location from the Office 14.0 registry key each time it is read. TemplateFolder adds a subfolder
' name taken from a ResourceManager to that path, and the default Item property does the same with
' PersonalFolder from the base class. Every result is passed through GetFullPath, so callers get
' absolute, normalized paths.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Win32
Imports System.IO
Imports System

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
    Public Class Paths
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component.Paths

        ''' <summary>
        ''' Holds the last template path. Each read of TemplatePath overwrites it from the registry,
        ''' so a value given to the setter is replaced on the next read.
        ''' </summary>
        Private pisModeles As String = ""

        Public Property TemplatePath() As String
            Get
                ReturnTemplatePath()
                Return pisModeles
            End Get
            Set(ByVal Value As String)
                pisModeles = Value
            End Set
        End Property

        Default Public ReadOnly Property Item(ByVal oresource As ResourceManager) As String
            Get
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.PersonalFolder, oresource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property

        Public ReadOnly Property TemplateFolder(ByVal oresource As ResourceManager) As String
            Get
                ' Reading TemplatePath here queries the registry again each time this property is
                ' read.
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(TemplatePath, oresource.GetStringValue("Templates_Folder")))
            End Get
        End Property

        Private Sub ReturnTemplatePath()
            Dim oregmodele As Microsoft.Win32.RegistryKey = Nothing
            Dim templatesPath As String = ""
            Dim pathModeles As String = ""
            TraceHelp.DebutTrace("Paths", "ReturnTemplatePath")
            oregmodele = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\General", False)
            ' A UserTemplates value, when present, is used as it stands. Only without it is the
            ' path built from the Templates value under AppData\Microsoft.
            If oregmodele.GetValue("UserTemplates") Is Nothing Then
                ' With no Templates value the default "Templates" is used. A relative value
                ' such as "Templates" becomes AppData\Microsoft\Templates. A rooted value replaces
                ' that base.
                templatesPath = oregmodele.GetValue("Templates", "Templates").ToString()
                pisModeles = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetFullPath(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString(), "Microsoft")).ToString(), templatesPath)).ToString()
            Else
                pisModeles = oregmodele.GetValue("UserTemplates").ToString()
            End If
            oregmodele.Close()
            TraceHelp.FinTrace("Paths", "ReturnTemplatePath")
        End Sub

    End Class
End Namespace
