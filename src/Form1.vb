Option Strict Off

Namespace Claims
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'main form for @RISK Basic VB simulation

    ' @RISK variable
    Private WithEvents MyRDKApp As Palisade.RdkPia.RDKApplication

    Dim severityDistribution As Palisade.RdkPia.RDKDistribution
    Dim claimCountDistribution As Palisade.RdkPia.RDKDistribution

    Public Const TWIPS_PER_PIXEL As Integer = 15

    ' Claims model: claims a year, cost of one claim, and iterations a simulation
    Public Const MEAN_CLAIMS_PER_YEAR As Double = 10
    Public Const MEAN_CLAIM_COST As Double = 5000
    Public Const STDDEV_CLAIM_COST As Double = 2000
    Public Const NUM_ITERATIONS As Integer = 1000

    Private Sub RDKApp_Create()
        MyRDKApp = New Palisade.RdkPia.RDKApplicationClass()
    End Sub

    Private Sub RDKApp_Initialize()
        MyRDKApp.Initialize(False)
    End Sub

    ''' <summary>
    ''' Throws when MyRDKApp is Nothing; Dispose catches and ignores that error.
    ''' </summary>
    Private Sub MyShutdownCode()
        ' @RISK ommand to release @RISK Module
        MyRDKApp.Free()
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Try
            RDKApp_Create()
        Catch
            MsgBox("@RISK module missing")
            cmdSimulate.Enabled = False
            ' Leaving here skips the AddHandler below, so Click is never wired and MyRDKApp stays
            ' Nothing.
            Exit Sub
        End Try

        Try
            ' Only reached once creation has succeeded.
            RDKApp_Initialize()
        Catch
            MsgBox("Failure initializing @RISK module")
            cmdSimulate.Enabled = False
        End Try

        AddHandler cmdSimulate.Click, AddressOf cmdSimulate_Click
    End Sub

    Private Sub cmdSimulate_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        ' @RISK distributions for the number of claims in a year and the cost of each claim
        claimCountDistribution = MyRDKApp.NewPoisson(MEAN_CLAIMS_PER_YEAR)
        severityDistribution = MyRDKApp.NewLognorm(MEAN_CLAIM_COST, STDDEV_CLAIM_COST)

        MyRDKApp.Simulate(NUM_ITERATIONS)

        picRiskGraph.Image = MyRDKApp.GetGraph(picRiskGraph.Width, picRiskGraph.Height)
        LabelNumIterations.Text = "Iterations: " & MyRDKApp.NumIterations
    End Sub

    ' One iteration: the total cost of a year's claims
    Private Sub MyRDKApp_Iteration(ByRef output As Double) Handles MyRDKApp.Iteration
        output = 0
        For claim As Integer = 1 To CInt(claimCountDistribution.Sample())
            output += severityDistribution.Sample()
        Next
    End Sub
End Class
End Namespace
