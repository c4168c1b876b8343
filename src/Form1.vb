Option Strict Off

Namespace Claims
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'main form for @RISK Basic VB simulation

    ' @RISK variable
    Private WithEvents MyRDKApp As Palisade.RdkPia.RDKApplication

    Dim severityDistribution As Palisade.RdkPia.RDKDistribution

    Public Const TWIPS_PER_PIXEL As Integer = 15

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
End Class
End Namespace
