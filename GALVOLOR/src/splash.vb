''' <summary>
''' Handles Picture1's Paint event with an empty body, so painting adds no drawing.
''' </summary>
Friend Class splash
    Private Sub Picture1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Picture1.Paint

    End Sub
End Class
