Namespace Claims
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' NOTE: The following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.
        ' Do not modify it using the code editor.

        Try
            MyShutdownCode()
        Catch
            ' handle any errors from trying to unload

        End Try

        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

#Region "Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.picRiskGraph = New System.Windows.Forms.PictureBox
        Me.cmdSimulate = New System.Windows.Forms.Button
        Me.LabelNumIterations = New System.Windows.Forms.Label
        CType(Me.picRiskGraph, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picRiskGraph
        '
        Me.picRiskGraph.Location = New System.Drawing.Point(TWIPS_PER_PIXEL, TWIPS_PER_PIXEL)
        Me.picRiskGraph.Name = "picRiskGraph"
        Me.picRiskGraph.Size = New System.Drawing.Size(314, 250)
        Me.picRiskGraph.TabIndex = 1
        Me.picRiskGraph.TabStop = False
        '
        'cmdSimulate
        '
        Me.cmdSimulate.Location = New System.Drawing.Point(200, 280)
        Me.cmdSimulate.Name = "cmdSimulate"
        Me.cmdSimulate.Size = New System.Drawing.Size(132, 45)
        Me.cmdSimulate.TabIndex = 2
        Me.cmdSimulate.Text = "Simulate"
        '
        'LabelNumIterations
        '
        Me.LabelNumIterations.AutoSize = True
        Me.LabelNumIterations.Location = New System.Drawing.Point(21, 286)
        Me.LabelNumIterations.Name = "LabelNumIterations"
        Me.LabelNumIterations.Size = New System.Drawing.Size(0, 13)
        Me.LabelNumIterations.TabIndex = 3
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(344, 334)
        Me.Controls.Add(Me.LabelNumIterations)
        Me.Controls.Add(Me.cmdSimulate)
        Me.Controls.Add(Me.picRiskGraph)
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.picRiskGraph, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents picRiskGraph As System.Windows.Forms.PictureBox
    Friend WithEvents cmdSimulate As System.Windows.Forms.Button

    ' Label for number of iterations
    Friend WithEvents LabelNumIterations As System.Windows.Forms.Label

#End Region

End Class
End Namespace
