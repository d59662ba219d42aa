''' <summary>
''' Wraps one ProgressBar that fills the control, exposing write-only setters for its range, step
''' and value plus a call to advance it by one step.
''' </summary>
Public Class Barra_Progresso
    Inherits UserControl
    Private Barra As New ProgressBar With {.Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(Barra)
    End Sub

    Public WriteOnly Property BarMin() As Integer
        Set(ByVal Valor As Integer)
            Barra.Minimum = Valor
        End Set
    End Property

    Public WriteOnly Property BarMax() As Integer
        Set(ByVal Valor As Integer)
            Barra.Maximum = Valor
        End Set
    End Property

    Public WriteOnly Property BarStep() As Integer
        Set(ByVal Valor As Integer)
            Barra.Step = Valor
        End Set
    End Property

    Public WriteOnly Property BarValue() As Integer
        Set(ByVal Valor As Integer)
            ' Raises values below Minimum (-5 becomes 0 with Minimum 0), but values above Maximum
            ' still make ProgressBar throw.
            Barra.Value = Math.Max(Valor, Barra.Minimum)
        End Set
    End Property

    Public Sub BarPerformStep()
        Barra.PerformStep()
    End Sub
End Class
