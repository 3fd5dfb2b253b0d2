Namespace Global.Ralvaria.Controls.ListViewX
    ''' <summary>
    ''' A ListView that draws without flicker (double-buffered).
    ''' </summary>
    Public Class ListViewFF
        Inherits ListView

        Public Sub New()
            Me.DoubleBuffered = True
        End Sub
    End Class
End Namespace
