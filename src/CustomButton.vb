''' <summary>
''' A button that never takes keyboard focus, because its Selectable style is cleared.
''' </summary>
Public Class CustomButton : Inherits Button
    Sub New()
        Me.SetStyle(ControlStyles.Selectable, False)
    End Sub
End Class
