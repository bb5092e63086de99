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
