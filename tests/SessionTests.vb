Imports Xunit

Public Class SessionTests
    <Fact>
    Sub ConnectStartsTheCadOnlyWhenAskedTo()
        ' With the second argument False, Connect is expected to fail; with True, it succeeds and
        ' the CAD is visible.
        Assert.False(Apption.Connect(True, False))
        Assert.True(Apption.Connect(True, True))
        Assert.True(Apption.CadObj.Visible)
        ' The Document and Utility wrappers are expected to share one Utility object.
        Assert.Same(Document.CadObj.Utility, Utility.CadObj)
    End Sub

    <Fact>
    Sub DocumentVariablesAreSet()
        Connect()
        Layers.Add("Walls")
        Document.ActiveLayer("Walls")
        Document.ActivePlineW(0.5)
        Document.AddTextStyle("Notes")
        Document.ActiveTextStyle("Notes")
        Assert.Equal("Walls", Document.GetVariable("CLAYER"))
        Assert.Equal(0.5, Document.GetVariable("PLINEWID"))
        Assert.Equal("Notes", Document.GetVariable("TEXTSTYLE"))
        ' Activating a missing layer throws and leaves CLAYER at "Walls".
        Assert.ThrowsAny(Of Exception)(Sub() Document.ActiveLayer("NoSuchLayer"))
        Assert.Equal("Walls", Document.GetVariable("CLAYER"))
        ' Layer "0" is restored because later tests share the drawing and expect new objects on
        ' "0".
        Document.ActiveLayer("0")
    End Sub

    <Fact>
    Sub AddTextStyleKeepsAnExistingStyle()
        Connect()
        Dim made = Document.AddTextStyle("Titles")
        made.FontFile = "romans.shx"
        made.BigFontFile = "gbcbig.shx"
        made.Height = 2.5
        made.Width = 0.8
        made.Font = New FontType("Arial", True, False)
        ' Adding an existing name returns that same style with its settings kept.
        Dim again = Document.AddTextStyle("Titles")
        Assert.Same(made.CadObj, again.CadObj)
        Assert.Equal({"Titles", "romans.shx", "gbcbig.shx"}, {again.Name, again.FontFile, again.BigFontFile})
        Assert.Equal({2.5, 0.8}, {again.Height, again.Width})
        Assert.Equal(New FontType("Arial", True, False), again.Font)
        Assert.NotSame(made.CadObj, Document.AddTextStyle("Other").CadObj)
    End Sub

    <Fact>
    Sub LayersAreAddedFoundAndDeleted()
        Connect()
        Dim count = Layers.Count
        Dim added = Layers.Add("Doors")
        Assert.Equal(count + 1, Layers.Count)
        ' Adding "Doors" again is expected to return the same layer; the count was checked before.
        Assert.Same(added.CadObj, Layers.Add("Doors").CadObj)
        ' The newest layer is at index count, lookups by name ignore case, and an unknown name or
        ' an index past the end gives Nothing.
        Assert.Equal("Doors", Layers.Item(count).Name)
        Assert.Equal("0", Layers.Item(0).Name)
        Assert.Same(added.CadObj, Layers.Item("doors").CadObj)
        Assert.Null(Layers.Item("Windows"))
        Assert.Null(Layers.Item(count + 1))
        added.Color = 5
        added.Freeze = True
        added.LayerOn = False
        added.Lock = True
        added.Plottable = False
        added.ViewportDefault = True
        ' A True Boolean is -1 in Visual Basic, so negating the flags turns True into 1 and False
        ' into 0.
        Assert.Equal({5, 1, 0, 1, 0, 1}, {added.Color, -added.Freeze, -added.LayerOn, -added.Lock, -added.Plottable, -added.ViewportDefault})
        ' Color 5 reads as 0,0,255; layer "0" reads as 255,255,255.
        Assert.Equal({0L, 0L, 255L}, added.TrueColor)
        Assert.Equal({255L, 255L, 255L}, Layers.Item("0").TrueColor)
        Assert.False(added.Used)
        added.Delete()
        Assert.Null(Layers.Item("Doors"))
        ' Layer "0" can never be deleted.
        Assert.ThrowsAny(Of Exception)(Sub() Layers.Item("0").Delete())
    End Sub

    <Fact>
    Sub UtilityReadsTheAnswersTyped()
        ' The answers in order: one point; two points ended by a blank line for GetPointS; a point
        ' with a base; two string answers; "x", which GetInteger rejects before 42.
        Connect("1,2" & vbLf & "1,2" & vbLf & "3,4,5" & vbLf & "" & vbLf & "6,7" & vbLf & "two words" & vbLf & "two words" & vbLf & "x" & vbLf & "42" & vbLf)
        Assert.Equal({1.0, 2, 0}, Utility.GetPoint("Point:"))
        Assert.Equal({New Double() {1, 2, 0}, New Double() {3, 4, 5}}, Utility.GetPointS())
        Assert.Equal({6.0, 7, 0}, Utility.GetPoint({0.0, 0, 0}, "Next:"))
        Assert.Equal("two words", Utility.GetString(True))
        Assert.Equal("two", Utility.GetString(False))
        Assert.Equal(42, Utility.GetInteger())
        ' From (1,1) to (0,2), dx -1 and dy 1 give 3pi/4; from the origin to (1,-1), -pi/4 is
        ' reported as 7pi/4 within 0 to 2pi.
        Assert.Equal(3 * Math.PI / 4, Utility.AngleFromXAxis({1.0, 1, 0}, {0.0, 2, 0}), 9)
        Assert.Equal(7 * Math.PI / 4, Utility.AngleFromXAxis({0.0, 0, 0}, {1.0, -1, 0}), 9)
        ' The typed input is used up, so each read counts as Escape: GetPoint gives Nothing,
        ' GetString gives "" and GetInteger gives -1.
        Assert.Null(Utility.GetPoint("Escape:"))
        Assert.Equal("", Utility.GetString(True))
        Assert.Equal(-1, Utility.GetInteger())
    End Sub
End Class
