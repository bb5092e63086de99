Imports Xunit

' Every test shares the stand-in's one drawing and the console, so none runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Cad
    ''' <summary>
    ''' Connects as Form1 does; typed holds the person's answers, one per line.
    ''' </summary>
    Sub Connect(Optional typed As String = "")
        Console.SetIn(New IO.StringReader(typed))
        Assert.True(Apption.Connect(True, True))
    End Sub
End Module

Friend Module Near
    ''' <summary>
    ''' Compares points and lists of numbers to nine decimal places.
    ''' </summary>
    Sub AssertNear(expected As Double(), actual As Double())
        Assert.Equal(expected.Select(Function(x) Math.Round(x, 9) + 0.0), actual.Select(Function(x) Math.Round(x, 9) + 0.0))
    End Sub
End Module
