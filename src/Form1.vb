''' <summary>
''' Clicking Button1 sets Main.Canceled to True; this form does nothing else.
''' </summary>
Public Class Form1

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click

        Main.Canceled = True

    End Sub
End Class
