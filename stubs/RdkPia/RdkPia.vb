' Stand-in for the @RISK module's interop assembly (Palisade.RdkPia), which can't be had here.
' Only what Form1 calls: it samples the distributions the claims model asks for, runs the
' iterations (raising Iteration so the caller computes each output), keeps the outputs and
' draws their histogram.

Namespace Palisade.RdkPia

    Public Interface RDKApplication
        ''' <summary>Raised once an iteration; the handler sets output to the iteration's result.</summary>
        Event Iteration(ByRef output As Double)
        ReadOnly Property NumIterations As Integer
        Sub Initialize(ByVal fixedSeed As Boolean)
        Sub Free()
        Function NewPoisson(ByVal mean As Double) As RDKDistribution
        Function NewLognorm(ByVal mean As Double, ByVal stdDev As Double) As RDKDistribution
        Sub Simulate(ByVal iterations As Integer)
        Function GetGraph(ByVal width As Integer, ByVal height As Integer) As Image
    End Interface

    Public Class RDKApplicationClass
        Implements RDKApplication

        Public Event Iteration(ByRef output As Double) Implements RDKApplication.Iteration

        Private random As Random
        Private ReadOnly outputs As New List(Of Double)

        Public ReadOnly Property NumIterations As Integer Implements RDKApplication.NumIterations
            Get
                Return outputs.Count
            End Get
        End Property

        ''' <summary>With fixedSeed every run of the program draws the same samples.</summary>
        Public Sub Initialize(ByVal fixedSeed As Boolean) Implements RDKApplication.Initialize
            random = If(fixedSeed, New Random(1), New Random())
        End Sub

        Public Sub Free() Implements RDKApplication.Free
            random = Nothing
            outputs.Clear()
        End Sub

        Public Function NewPoisson(ByVal mean As Double) As RDKDistribution Implements RDKApplication.NewPoisson
            Return New RDKDistribution(Function()
                                           ' Knuth: count uniform draws until their product falls below e^-mean.
                                           Dim limit As Double = Math.Exp(-mean), product As Double = random.NextDouble()
                                           Dim count As Integer = 0
                                           While product > limit
                                               count += 1
                                               product *= random.NextDouble()
                                           End While
                                           Return count
                                       End Function)
        End Function

        Public Function NewLognorm(ByVal mean As Double, ByVal stdDev As Double) As RDKDistribution Implements RDKApplication.NewLognorm
            Dim sigma2 As Double = Math.Log(1 + (stdDev * stdDev) / (mean * mean))
            Dim mu As Double = Math.Log(mean) - sigma2 / 2
            Return New RDKDistribution(Function()
                                           ' Box-Muller gives a standard normal draw.
                                           Dim z As Double = Math.Sqrt(-2 * Math.Log(1 - random.NextDouble())) * Math.Cos(2 * Math.PI * random.NextDouble())
                                           Return Math.Exp(mu + Math.Sqrt(sigma2) * z)
                                       End Function)
        End Function

        Public Sub Simulate(ByVal iterations As Integer) Implements RDKApplication.Simulate
            If random Is Nothing Then Throw New InvalidOperationException("@RISK module is not initialized")
            outputs.Clear()
            For i As Integer = 1 To iterations
                Dim output As Double = 0
                RaiseEvent Iteration(output)
                outputs.Add(output)
            Next
        End Sub

        ''' <summary>Histogram of the last simulation's outputs, in 20 bins.</summary>
        Public Function GetGraph(ByVal width As Integer, ByVal height As Integer) As Image Implements RDKApplication.GetGraph
            Const BINS As Integer = 20, MARGIN As Integer = 20
            Dim graph As New Bitmap(width, height)
            Using g As Graphics = Graphics.FromImage(graph), font As New Font(FontFamily.GenericSansSerif, 8)
                g.Clear(Color.White)
                If outputs.Count = 0 Then Return graph
                Dim low As Double = outputs.Min(), high As Double = outputs.Max()
                Dim counts(BINS - 1) As Integer
                For Each output As Double In outputs
                    counts(If(high > low, Math.Min(BINS - 1, CInt(Math.Floor((output - low) / (high - low) * BINS))), 0)) += 1
                Next
                Dim barWidth As Single = CSng(width - 2 * MARGIN) / BINS, highest As Integer = counts.Max()
                For i As Integer = 0 To BINS - 1
                    Dim barHeight As Single = CSng(height - 2 * MARGIN) * counts(i) / highest
                    g.FillRectangle(Brushes.SteelBlue, MARGIN + i * barWidth, height - MARGIN - barHeight, barWidth - 1, barHeight)
                Next
                g.DrawLine(Pens.Black, MARGIN, height - MARGIN, width - MARGIN, height - MARGIN)
                g.DrawString(low.ToString("N0"), font, Brushes.Black, MARGIN, height - MARGIN)
                g.DrawString(high.ToString("N0"), font, Brushes.Black, width - MARGIN - g.MeasureString(high.ToString("N0"), font).Width, height - MARGIN)
                g.DrawString("Total cost of claims, " & outputs.Count & " iterations", font, Brushes.Black, MARGIN, 2)
            End Using
            Return graph
        End Function
    End Class

    Public Class RDKDistribution
        Private ReadOnly draw As Func(Of Double)

        Friend Sub New(ByVal draw As Func(Of Double))
            Me.draw = draw
        End Sub

        Public Function Sample() As Double
            Return draw()
        End Function
    End Class

End Namespace
