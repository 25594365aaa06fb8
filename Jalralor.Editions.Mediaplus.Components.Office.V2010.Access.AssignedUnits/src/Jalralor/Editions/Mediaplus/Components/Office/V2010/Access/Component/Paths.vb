Option Explicit On
Option Infer On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths
#Region "Constructeurs"

        ''' <summary>Constructeur par défaut</summary>
        Public Sub New()
        End Sub
#End Region

#Region "Propriétés"

        ''' <summary>
        ''' Cache for the template path; the getter overwrites it from the registry on every read.
        ''' </summary>
        Private pisModeles As String = ""

        ''' <summary>Chemin des modèles de l'office installée.</summary>
        ''' <value>Chemin des modèles de l'office installée.</value>
        Default Public Overloads Property TemplatePath(oresource As AssignedUnit.ResourceManager) As String
            Get
                ' The registry is read again on each access, so a value given through the setter
                ' is replaced by the next get.
                ReturnTemplatePath(oresource)
                Return pisModeles
            End Get
            Set(value As String)
                pisModeles = value
            End Set
        End Property

        ''' <summary>Retourne le chemin absolu du dossier du personnel.</summary>
        ''' <remarks>Il s'agit du chemin personnalisable par l'utilisateur dans lequel JALRALOR Mediaplus copiera les exercices.
        ''' En premier lieu, il sera vérifié que le dossier est bien accessible.</remarks>
        Public Overloads ReadOnly Property FullPersonalPath(oresource As AssignedUnit.ResourceManager) As String
            Get
                Return Path.GetFullPath(Path.Combine(CType(Me, Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, oresource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property

        ''' <summary>Retourne le chemin des modèles de l'office installée à partir de la clé de registre.</summary>
        ''' <remarks>Différent d'Excel 2003.</remarks>
        Private Sub ReturnTemplatePath(oresource As AssignedUnit.ResourceManager)
            Dim _CU As Microsoft.Win32.RegistryKey = Nothing
            Dim sDossierModele As String = ""
            Dim sProgApp As String = ""
            TraceHelp.DebutTrace("Paths", "ReturnTemplatePath")
            _CU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(oresource.GetStringValue("var_registryPath_CommonGeneral"), False)
            If _CU Is Nothing Then
                TraceHelp.FinTrace("Paths", "ReturnTemplatePath")
                Return
            End If
            If _CU.GetValue("UserTemplates") Is Nothing Then
                sDossierModele = _CU.GetValue("Templates", 0).ToString
                pisModeles = Path.GetFullPath(Path.Combine(Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString, "Microsoft")).ToString, sDossierModele)).ToString
            Else
                pisModeles = _CU.GetValue("UserTemplates").ToString()
            End If
            _CU.Close()
            TraceHelp.FinTrace("Paths", "ReturnTemplatePath")
        End Sub

#End Region

    End Class
End Namespace
