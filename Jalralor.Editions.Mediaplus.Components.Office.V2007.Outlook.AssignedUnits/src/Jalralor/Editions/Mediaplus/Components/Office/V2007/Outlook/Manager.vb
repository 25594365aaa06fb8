Option Strict On
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component.Path
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.My.Component

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook

    ''' <summary>
    ''' Classe propre à outlook. défini des méthodes à implémenter
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Manager
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component.Manager


#Region "propriétés "

        ''' <summary>
        ''' Overrides le getter
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>

        Protected Shadows Property Paths() As Component.Paths
            Get
                ' Shadows hides the base Paths only when accessed through this type. The cast
                ' throws if pioPaths holds an object that is not a Component.Paths.
                Return CType(pioPaths, Component.Paths)
            End Get
            Set(ByVal value As Component.Paths)
                pioPaths = value
            End Set
        End Property

#End Region

#Region "setters methode out"


        ''' <summary>
        ''' Défini la donnée définissant l'emplacement des fichiers
        ''' </summary>
        ''' <remarks></remarks>
        ''' 
        Protected Overrides Sub SetPaths()
            ' The Outlook Paths object is stored before MyBase.SetPaths runs, so the base call
            ' already finds pioPaths set to the type the getter casts to.
            Paths = New Component.Paths()
            MyBase.SetPaths()
        End Sub

#End Region

#Region "Commandes pour l'activation, le masquage, l'affichage ou la suspension de la disposition de la figure."

        ''' <summary>
        ''' Activer la fenetre office
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub SetFocusApplication()
            ApplicationManager.Activate()
        End Sub

        ''' <summary>
        ''' Libérer les ressources
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The base is disposed first, then ApplicationManager. ApplicationManager.Dispose runs
            ' whatever the value of disposing.
            MyBase.Dispose(disposing)
            ApplicationManager.Dispose()
        End Sub
        ''' <summary>
        ''' Masquer l'application Outlook
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub HideApplication()
            ApplicationManager.HideApplication()
        End Sub

        ''' <summary>
        ''' Afficher l'apparition d'Outlook
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub ShowApplication()
            ApplicationManager.ShowApplication()
        End Sub

        ''' <summary>
        ''' Peut-on quitter Outlook?
        ''' </summary>
        ''' <param name="msgboxContent"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As MessageBoxContent) As Boolean
            ' Quitting is refused only while Outlook reports IsBusy, and then msgboxContent is
            ' replaced with a warning for the caller to show. In every other state True is
            ' returned and msgboxContent is left as passed in.
            Dim returnCode As Boolean = False
            If (ApplicationManager.IsApplicationAlive() = ApplicationManager.EnuApplicationSate.IsBusy) Then
                msgboxContent = New MessageBoxContent()
                With msgboxContent
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                    .Message = Resources.GetStringValue("General_Message_AL")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                End With
                returnCode = False
            Else
                returnCode = True
            End If

            Return returnCode
        End Function

        ''' <summary>
        ''' Permettre la modification du rendu de la figure
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub ResumeApplicationLayout()
            Try
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Empêche la modification du rendu de la figure
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub SuspendApplicationLayout()
            Try
            Catch ex As Exception

            End Try
        End Sub


#End Region

    End Class

End Namespace
