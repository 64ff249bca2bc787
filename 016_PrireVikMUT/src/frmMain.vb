''' <summary>
''' The program's main window.
''' </summary>
Public Class frmMain
    Inherits Form

    Public Sub New()

        Me.Text = mstrTitle
        Me.Size = New Size(1024, 720)

    End Sub

End Class
