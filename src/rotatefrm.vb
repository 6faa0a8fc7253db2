Public Class rotatefrm
    ''' <summary>The angle, in degrees, to turn the video by.</summary>
    Public ReadOnly Property degree As Integer
        Get
            Return CInt(cboDegree.SelectedItem)
        End Get
    End Property

    Private Sub rotatefrm_Load(sender As Object, e As EventArgs) Handles Me.Load
        cboDegree.SelectedIndex = 0
    End Sub
End Class
