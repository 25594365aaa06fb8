Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Strongly typed access to V1.resx: the name of the user's configuration file and the images
    '''  of the main forms (backgrounds and buttons).
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module V1

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1", GetType(V1).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property UserConfigurationFileName() As String
            Get
                Return ResourceManager.GetString("UserConfigurationFileName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property bg_full() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg_full", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bg_medium() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg_medium", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bg_small() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg_small", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property help_disabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help_disabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property help_enabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help_enabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property help_over() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help_over", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property lesson_disabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("lesson_disabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property lesson_enabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("lesson_enabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property lesson_over() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("lesson_over", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property next_disabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("next_disabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property next_enabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("next_enabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property next_over() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("next_over", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property quit_disabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("quit_disabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property quit_enabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("quit_enabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property quit_over() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("quit_over", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property solution_disabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("solution_disabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property solution_enabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("solution_enabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property solution_over() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("solution_over", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property startagain_disabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("startagain_disabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property startagain_enabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("startagain_enabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property startagain_over() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("startagain_over", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property test_disabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("test_disabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property test_enabled() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("test_enabled", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property test_over() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("test_over", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
