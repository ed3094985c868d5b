' Stand-in for ComponentOne's C1.Win.C1Input (not served by NuGet): C1Button as a plain
' Windows Forms button, with nothing more than what frmLaunchBOF uses.
Namespace C1.Win.C1Input
    Public Class C1Button
        Inherits System.Windows.Forms.Button
    End Class
End Namespace
