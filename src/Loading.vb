''' <summary>
''' Builds the form with the executable's icon, then applies both DPI scaling helpers.
''' </summary>
Public Class Loading
    Public Sub New()
        SuspendLayout()
        Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        InitializeComponent()
        ScaleDPI(Me)
        ScaleDPIFont(Me)
        ResumeLayout()
    End Sub
End Class
