Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Each test starts with Cad.Connect, which sets the console input to the answers the test will
''' type before anything prompts for them.
''' </summary>
Public Class CommandLineTests
    <Fact>
    Sub XDataRoundTripsWithItsTypes()
        Connect()
        Dim line = Document.AddLine({0.0, 0, 0}, {1.0, 0, 0})
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The XData is written under a German culture, where the decimal separator is a comma, so
        ' reading back exactly 2.5 shows the stored numbers do not depend on the current culture's
        ' number format.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            line.SetXData("APP", 1000, "abc", 1040, 2.5, 1070, 7, 1071, 70000, 1010, New Double() {1, 2.5, 3})
        Finally
            ' Restoring the culture in Finally keeps it from leaking into later tests, which share
            ' the console and the one drawing.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The application name is not among the values read back; group 1070 comes back as a Short
        ' (7S), 1071 as an Integer and 1010 as a three-number array.
        Assert.Equal(New Object() {"abc", 2.5, 7S, 70000, New Double() {1, 2.5, 3}}, DirectCast(line.GetXData("APP"), List(Of Object)))
        Assert.Null(line.GetXData("OTHER"))
        ' Calling SetXData with only the name is expected to leave the five stored values in
        ' place.
        line.SetXData("APP")
        Assert.Equal(5, DirectCast(line.GetXData("APP"), List(Of Object)).Count)
    End Sub

    <Fact>
    Sub GetEntityReturnsThePickedObject()
        Connect()
        Dim arc = Document.AddArc({0.0, 0, 0}, 1, 0, Math.PI)
        Console.SetIn(New IO.StringReader(arc.Handle & vbLf & vbLf))
        Dim picked = Utility.GetEntity()
        Assert.Equal(arc.Handle, picked.Handle)
        ' The box is minX, minY, maxX, maxY: the half circle of radius 1 from 0 to pi spans x from
        ' -1 to 1 and y from 0 to 1.
        AssertNear({-1, 0, 1, 1}, picked.GetBoundingBox)
        ' On Escape, GetEntity is expected to return Nothing rather than throw.
        Assert.Null(Utility.GetEntity())
    End Sub

    <Fact>
    Sub GetRotatedReadsTheDimensionsMeasurement()
        Connect()
        ' From (0,0) to (6,8) the measurement is sqrt(36 + 64) = 10; the text position plays no
        ' part.
        Assert.Equal(10, Document.AddDimAligned({0.0, 0, 0}, {6.0, 8, 0}, {3.0, 5, 0}).GetRotated)
        ' sqrt(1.5² + 2²) = sqrt(6.25) = 2.5.
        Assert.Equal(2.5, Document.AddDimAligned({0.0, 0, 0}, {1.5, 2, 0}, {1.0, 2, 0}).GetRotated)
    End Sub

    <Fact>
    Sub Button1WritesMMToEachPickedObject()
        Connect()
        Dim line = Document.AddLine({0.0, 0, 0}, {1.0, 0, 0})
        Dim text = Document.AddText("A", {5.0, 5, 0}, 1)
        ' Both handles go on one line, separated by a space, as SelectOnScreen splits them.
        Console.SetIn(New IO.StringReader(line.Handle & " " & text.Handle & vbLf))
        Using form As New Form1
            form.Show()
            DirectCast(form.Controls("Button1"), Button).PerformClick()
        End Using
        For Each picked In {line, text}
            Assert.Equal(New Object() {"ABC", 12S, 12S}, DirectCast(picked.GetXData("MM"), List(Of Object)))
        Next
        ' A line holding only a space gives no handles after the split, so the second click picks
        ' nothing and passes as long as it throws nothing.
        Console.SetIn(New IO.StringReader(" " & vbLf))
        Using form As New Form1
            form.Show()
            DirectCast(form.Controls("Button1"), Button).PerformClick()
        End Using
    End Sub
End Class
