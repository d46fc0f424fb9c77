Partial Public Class NOXclass
    Public ReadOnly Property SystemTicks As Integer Implements INOXClass.SystemTicks
End Class
