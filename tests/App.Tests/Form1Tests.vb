Namespace Claims
Public Class Form1Tests

    <Fact>
    Public Sub SimulateShowsTheGraphAndTheIterations()
        Using form As New Form1()
            ' Shown first because PerformClick raises Click only when the button can be selected,
            ' and that needs a visible form.
            form.Show()
            Dim graph As PictureBox = CType(form.Controls("picRiskGraph"), PictureBox)

            CType(form.Controls("cmdSimulate"), Button).PerformClick()

            Assert.NotNull(graph.Image)
            ' The image must be drawn at exactly the picture box's size.
            Assert.Equal(graph.Size, graph.Image.Size)
            Assert.Equal("Iterations: " & Form1.NUM_ITERATIONS, form.Controls("LabelNumIterations").Text)
        End Using
    End Sub

End Class
End Namespace
