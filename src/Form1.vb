' Button click connects, lets the user pick entities on screen, and stamps the same extended data
' on each picked one.
Imports System.Windows.Forms


Public Class Form1

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' Nothing else runs unless Connect returns True.
        If Apption.Connect(True, True) Then
            Dim s As New SelectionSet
            s.SelectOnScreen()

            For i As Integer = 0 To s.Count - 1
                s(i).SetXData("MM", 1000, "ABC", 1070, 12, 1070, 12)
            Next

            If s.Count > 0 Then
                Dim oEntity As Entity = s(0)
            End If

        End If


    End Sub
End Class
