Namespace V1.Forms.Controls

    ''' <summary>
    ''' The main form's time bar: an empty vertical gauge that fills one pixel per timer tick, from
    ''' the bottom, until the allocated time has run out. TickCount (its height) is the number of
    ''' ticks the timer is built with.
    ''' </summary>
    Public Class ProgressBar
        Inherits UserControl

        Private WithEvents pioGauge As New Panel With {.BackColor = Drawing.Color.Orange, .Height = 0, .Dock = DockStyle.Bottom}

        Public Sub New()
            MyBase.New()
            Me.BackColor = Drawing.Color.DimGray
            Me.Size = New Drawing.Size(16, 28)
            Me.Controls.Add(pioGauge)
        End Sub

        Public ReadOnly Property TickCount() As Integer
            Get
                Return Me.Height
            End Get
        End Property

        Public Sub Reset()
            pioGauge.Height = 0
        End Sub

        Public Sub UpdateProgress()
            If pioGauge.Height < Me.TickCount Then pioGauge.Height += 1
        End Sub

        Public Sub SetFullProgress()
            pioGauge.Height = Me.TickCount
        End Sub

    End Class

End Namespace
