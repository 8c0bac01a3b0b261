Partial Friend Class FlightSimulatorConnector
    Inherits Windows.Forms.Form

    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' FlightSimulatorManager
        ' 
        Name = "FlightSimulatorManager"
        ResumeLayout(False)
    End Sub
End Class
