''' <summary>
''' The --preview window: a plain form that shows the classic bottom navigation bar.
''' </summary>
Public Class Win95Preview
    Inherits Form

    Private ReadOnly navigationBar As New BottomNavBar()

    Public Sub New()
        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(640, 120)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "PRODSTAR® Navigation Bar - Preview"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")
        Me.Controls.Add(navigationBar)
    End Sub
End Class
