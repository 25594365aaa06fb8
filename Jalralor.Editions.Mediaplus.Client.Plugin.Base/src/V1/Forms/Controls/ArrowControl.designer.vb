Imports System.ComponentModel
Imports Telerik.WinControls.Primitives
Imports Telerik.WinControls

Namespace V1.Forms.Controls

<ToolboxItem(True)> _
Public Class ArrowControl
    Inherits RadControl

    Private arrow As MyArrow

    Public Sub New()
        MyBase.New()
        AutoSize = False
        Size = New Size(30, 15)
    End Sub

    Public ReadOnly Property ArrowElement() As MyArrow
        Get
            Return arrow
        End Get
    End Property

    Protected Overrides Sub CreateChildItems(ByVal parent As RadElement)
        arrow = New MyArrow()
        RootElement.Children.Add(arrow)
        MyBase.CreateChildItems(parent)
    End Sub
End Class


Public Class MyArrow
    Inherits RadElement

    Protected Overrides Sub CreateChildElements()
        Dim downArrowPrimitive As New ArrowPrimitive(ArrowDirection.Down)
        downArrowPrimitive.StretchVertically = True
        downArrowPrimitive.StretchHorizontally = True
        Children.Add(downArrowPrimitive)

        MyBase.CreateChildElements()
    End Sub
End Class

End Namespace
