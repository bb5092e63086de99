Imports Xunit

Public Class DrawingTests
    <Fact>
    Sub DocumentDrawsEachKindOfObject()
        Connect()
        ' AddLightWeightPolyline reads PLINEWID when it makes the polyline, so this width of 0.25
        ' reaches the first polyline below.
        Document.ActivePlineW(0.25)
        Dim line = Document.AddLine({1.0, 2, 0}, {4.0, 6, 0})
        Assert.Equal({"AcDbLine", "0"}, {line.ObjectName, line.Layer})
        Assert.Equal({4.0, 6, 0}, line.EndPoint)
        ' From (1,2) to (4,6): dx 3 and dy 4 give length 5.
        Assert.Equal(5, line.Length)
        Dim text = Document.AddText("Hello", {1.0, 1, 0}, 2.5)
        Assert.Equal(("AcDbText", "Hello", 2.5), (text.ObjectName, text.TextString, text.Height))
        Assert.Equal({1.0, 1, 0}, text.InsertionPoint)
        ' The flat array holds X,Y pairs, here the three vertices (0,0), (3,0) and (3,4).
        Dim flat = Document.AddLightWeightPolyline({0.0, 0, 3, 0, 3, 4})
        Assert.Equal(("AcDbPolyline", 0.25), (flat.ObjectName, flat.ConstantWidth))
        Assert.Equal({0.0, 0, 3, 0, 3, 4}, flat.Coordinates)
        ' Setting the width back to 0 keeps it off the next polyline and off later tests sharing
        ' the drawing.
        Document.ActivePlineW(0)
        ' With the list of points, each point's Z is dropped and only X and Y are kept, giving
        ' 0,0,5,2.
        Dim listed = Document.AddLightWeightPolyline(New List(Of Double()) From {New Double() {0, 0, 1}, New Double() {5, 2, 1}})
        Assert.Equal({0.0, 0, 5, 2}, listed.Coordinates)
        ' The start angle 3pi/2 is greater than the end angle pi/2, so the arc runs
        ' counterclockwise through 0 and covers half a turn.
        Dim arc = Document.AddArc({1.0, 1, 0}, 2, Math.PI * 1.5, Math.PI / 2)
        Assert.Equal(("AcDbArc", 2.0, Math.PI * 1.5, Math.PI / 2), (arc.ObjectName, arc.Radius, arc.StartAngle, arc.EndAngle))
        Assert.Equal({1.0, 1, 0}, arc.Center)
        Dim dimension = Document.AddDimAligned({0.0, 0, 0}, {6.0, 8, 0}, {3.0, 5, 0})
        Assert.Equal(("AcDbAlignedDimension", 10.0), (dimension.ObjectName, dimension.Measurement))
        Assert.Equal({3.0, 5, 0}, dimension.TextPosition)
        Dim block = Document.InsertBlock({2.0, 3, 0}, "Door", 1, 2, 1, 0.5)
        Assert.Equal(("AcDbBlockReference", 0.5), (block.ObjectName, block.Rotation))
        Assert.Equal({2.0, 3, 0}, block.InsertionPoint)
    End Sub

    <Fact>
    Sub EntityPropertiesReadBackWhatIsSet()
        Connect()
        ' Until the text gets its own color, its TrueColor follows the layer's color 3, read as
        ' 0,255,0; setting color 1 then gives 255,0,0.
        Layers.Add("Marks").Color = 3
        Dim text = Document.AddText("Old", {0.0, 0, 0}, 1)
        text.Layer = "Marks"
        text.TextString = "New"
        text.Rotation = 0.5
        text.Thickness = 2
        text.Visible = False
        Assert.Equal(("Marks", "New", 0.5, 2.0, False), (text.Layer, text.TextString, text.Rotation, text.Thickness, text.Visible))
        Assert.Equal({0L, 255L, 0L}, text.TrueColor)
        text.Color = 1
        Assert.Equal({255L, 0L, 0L}, text.TrueColor)
        ' MiddleRight reads back as horizontal 2 and vertical 2; horizontal 1 with vertical 3
        ' reads back as TopCenter.
        text.Alignment = Entity.acAlignment.acAlignmentMiddleRight
        Assert.Equal({2, 2}, {text.HorizontalAlignment, text.VerticalAlignment})
        text.HorizontalAlignment = 1
        text.VerticalAlignment = 3
        Assert.Equal(Entity.acAlignment.acAlignmentTopCenter, text.Alignment)
        text.TextAlignmentPoint = {5.0, 5, 0}
        Assert.Equal({5.0, 5, 0}, text.TextAlignmentPoint)

        Dim pline = Document.AddLightWeightPolyline({0.0, 0, 4, 0, 9, 9})
        ' Vertex 2 changes from (9,9) to (4,3), and AddVertex at index 3 appends (0,3).
        pline.Coordinate(2) = {4.0, 3}
        pline.AddVertex(3, {0.0, 3})
        Assert.Equal({0.0, 0, 4, 0, 4, 3, 0, 3}, pline.Coordinates)
        Assert.Equal({4.0, 3}, pline.Coordinate(2))
        ' The open length is 4 + 3 + 4 = 11.
        Assert.Equal(11, pline.Length)
        pline.Closed = True
        pline.ConstantWidth = 0.5
        ' Closing adds the 3 from (0,3) back to (0,0), so the length is 14; the 4 by 3 rectangle
        ' has area 12.
        Assert.Equal((True, 0.5, 12.0, 14.0), (pline.Closed, pline.ConstantWidth, pline.Area, pline.Length))
        ' Bulge 1 turns segment 1, (4,0) to (4,3), into a half circle of radius 1.5. That adds
        ' pi·1.5²/2 = 1.125pi to the area and replaces the straight 3 with an arc of 1.5pi, giving
        ' length 11 + 1.5pi.
        pline.GetBulge(1) = 1
        Assert.Equal(1, pline.GetBulge(1))
        Assert.Equal(12 + 1.125 * Math.PI, pline.Area, 9)
        Assert.Equal(11 + 1.5 * Math.PI, pline.Length, 9)
        ' Widths are start, end per segment; a segment that was never set reads 0,0.
        pline.Width(0) = {1.0, 2}
        Assert.Equal({1.0, 2}, pline.Width(0))
        Assert.Equal({0.0, 0}, pline.Width(1))

        Dim line = Document.AddLine({1.0, 1, 0}, {0.0, 2, 0})
        ' With the start at the origin and the end at (0,2), the length is 2 and the angle is
        ' pi/2.
        line.StartPoint = {0.0, 0, 0}
        Assert.Equal((2.0, Math.PI / 2), (line.Length, line.Angle))
    End Sub

    <Fact>
    Sub EntityEditingChangesTheDrawing()
        Connect()
        Dim line = Document.AddLine({0.0, 0, 0}, {2.0, 0, 0})
        Dim copy = line.Copy()
        Assert.NotEqual(line.Handle, copy.Handle)
        Assert.Equal(line.EndPoint, copy.EndPoint)
        ' Moving by (1,1) takes the copy to (1,1)-(3,1).
        copy.Move({0.0, 0, 0}, {1.0, 1, 0})
        Assert.Equal({1.0, 1, 0}, copy.StartPoint)
        ' Turning (3,1) a quarter turn about (1,1) gives (1,3); AssertNear absorbs the rounding of
        ' sine and cosine.
        copy.Rotate({1.0, 1, 0}, Math.PI / 2)
        AssertNear({1.0, 3, 0}, copy.EndPoint)
        ' Mirroring across y = 1 sends (0,0) to (0,2) and (2,0) to (2,2); the next line shows the
        ' original line is unchanged.
        AssertNear({0.0, 2, 0, 2, 2, 0}, line.Mirror({0.0, 1, 0}, {5.0, 1, 0}).StartPoint.Concat(line.Mirror({0.0, 1, 0}, {5.0, 1, 0}).EndPoint).ToArray)
        ' For this line from (0,0) to (2,0), distance 1 gives the parallel line at y = 1.
        AssertNear({0.0, 1, 0, 2, 1, 0}, line.Offset(1).StartPoint.Concat(line.Offset(1).EndPoint).ToArray)
        copy.Delete()
        ' A deleted object's handle resolves to Nothing, while other handles still resolve.
        Assert.Null(Document.HandleToObject(copy.Handle))
        Assert.Equal(line.Handle, Document.HandleToObject(line.Handle).Handle)

        Dim arc = Document.AddArc({0.0, 0, 0}, 1, 0, Math.PI)
        AssertNear({-1, 0, 1, 1}, arc.GetBoundingBox)
        ' Offset 2 on radius 1 gives radius 3.
        Assert.Equal(3, arc.Offset(2).Radius)
        Dim mirrored = arc.Mirror({0.0, 0, 0}, {1.0, 0, 0})
        ' Mirroring the upper half circle across the X axis gives angles pi to 0, which run
        ' counterclockwise through 3pi/2 and so cover the lower half.
        AssertNear({Math.PI, 0}, {mirrored.StartAngle, mirrored.EndAngle})

        Dim pline = Document.AddLightWeightPolyline({0.0, 0, 2, 0, 2, 2})
        pline.GetBulge(1) = 1
        ' Bulge 1 on the segment (2,0)-(2,2) is a half circle with center (2,1) and radius 1,
        ' reaching x = 3, so the box is 0,0,3,2.
        AssertNear({0, 0, 3, 2}, pline.GetBoundingBox)
        Dim parts = pline.Explode
        ' Explode gives one part per segment: the straight one as a line, the bulged one as an
        ' arc.
        Assert.Equal({"AcDbLine", "AcDbArc"}, parts.Select(Function(p) p.ObjectName))
        ' The arc runs from 3pi/2 to pi/2 counterclockwise through 0, which is the right half of
        ' the circle around (2,1).
        AssertNear({2.0, 1, 0, 1, 3 * Math.PI / 2, Math.PI / 2}, parts(1).Center.Concat({parts(1).Radius, parts(1).StartAngle, parts(1).EndAngle}).ToArray)
    End Sub

    <Fact>
    Sub ArcAndDimensionPropertiesComeFromTheirData()
        Connect()
        Dim arc = Document.AddArc({1.0, 1, 0}, 2, Math.PI * 1.5, Math.PI / 2)
        ' From 3pi/2 counterclockwise to pi/2 is pi; the arc length is radius times angle, 2·pi.
        Assert.Equal(Math.PI, arc.TotalAngle, 9)
        Assert.Equal(2 * Math.PI, arc.ArcLength, 9)
        ' The start point is the center plus 2·(cos 3pi/2, sin 3pi/2), which is (1,-1).
        AssertNear({1.0, -1, 0}, arc.StartPoint)
        AssertNear({1.0, 3, 0}, arc.EndPoint)
        arc.Center = {0.0, 0, 0}
        arc.Radius = 3
        arc.StartAngle = 0
        arc.EndAngle = Math.PI / 2
        AssertNear({0.0, 3, 0}, arc.EndPoint)
        ' Radius 3 times pi/2 gives 1.5pi.
        Assert.Equal(1.5 * Math.PI, arc.ArcLength, 9)

        Dim dimension = Document.AddDimAligned({0.0, 0, 0}, {3.0, 4, 0}, {1.0, 3, 0})
        ' Moving shifts both points and the text position by (10,0), so the 3-4-5 measurement
        ' stays 5.
        dimension.Move({0.0, 0, 0}, {10.0, 0, 0})
        Assert.Equal(5, dimension.Measurement)
        Assert.Equal({11.0, 3, 0}, dimension.TextPosition)
        dimension.TextPosition = {2.0, 2, 0}
        dimension.LinearScaleFactor = 2
        Assert.Equal(("", 2.0), (dimension.TextOverride, dimension.LinearScaleFactor))
        Assert.Equal({2.0, 2, 0}, dimension.TextPosition)

        Dim block = Document.InsertBlock({0.0, 0, 0}, "Window", 1, 1, 1, 0)
        Dim named As New SelectionSet
        ' Group 2 filters on the block name; after ConvertToAnonymousBlock, the block is expected
        ' to no longer match "Window".
        named.Select3({2}, {"Window"})
        Assert.Contains(block.Handle, Enumerable.Range(0, named.Count).Select(Function(i) named(i).Handle))
        block.ConvertToAnonymousBlock()
        Dim renamed As New SelectionSet
        renamed.Select3({2}, {"Window"})
        Assert.DoesNotContain(block.Handle, Enumerable.Range(0, renamed.Count).Select(Function(i) renamed(i).Handle))
    End Sub

    <Fact>
    Sub SelectionSetsPickWhatTheirCommentsSay()
        Connect()
        Dim everything As New SelectionSet
        ' All objects are cleared first because the drawing is shared, so the counts below see
        ' only the three new objects.
        everything.Select3()
        For i = 0 To everything.Count - 1
            everything(i).Delete()
        Next
        Dim inside = Document.AddLine({1.0, 1, 0}, {2.0, 2, 0})
        Dim crossing = Document.AddLine({3.0, 3, 0}, {9.0, 9, 0})
        Dim text = Document.AddText("T", {20.0, 20, 0}, 1)
        Dim first As New SelectionSet
        ' The rectangle (0,0)-(5,5) is expected to take the line wholly inside it and the line
        ' crossing its edge, but not the text at (20,20).
        first.Select1({0.0, 0, 0}, {5.0, 5, 0})
        Assert.Equal(2, first.Count)
        Dim second As New SelectionSet
        Assert.Equal(0, second.Count)
        ' The corners may come in either order; the repeated call adds nothing because a set holds
        ' each object once, leaving only the line wholly inside.
        second.Select2({5.0, 5, 0}, {0.0, 0, 0})
        second.Select2({0.0, 0, 0}, {5.0, 5, 0})
        Assert.Equal((1, inside.Handle), (second.Count, second(0).Handle))
        Dim all As New SelectionSet
        all.Select3()
        Assert.Equal(3, all.Count)
        Dim filtered As New SelectionSet
        filtered.Select1({0.0, 0, 0}, {30.0, 30, 0}, {0}, {"TEXT"})
        Assert.Equal((1, text.Handle), (filtered.Count, filtered(0).Handle))
        Dim atPoint As New SelectionSet
        ' The point (5,5) lies within the extents of the crossing line, 3 to 9, and that line is
        ' on layer "0".
        atPoint.SelectAtPoint({5.0, 5, 0}, {8}, {"0"})
        Assert.Equal((1, crossing.Handle), (atPoint.Count, atPoint(0).Handle))

        ' The first typed line is read by SelectOnScreen; SelectTextS reads the second and is
        ' expected to keep only the text.
        Console.SetIn(New IO.StringReader(inside.Handle & " " & text.Handle & vbLf & inside.Handle & " " & text.Handle & vbLf))
        Dim picked As New SelectionSet
        picked.SelectOnScreen()
        Assert.Equal({inside.Handle, text.Handle}, {picked(0).Handle, picked(1).Handle})
        Dim texts As New SelectionSet
        texts.SelectTextS()
        Assert.Equal((1, text.Handle), (texts.Count, texts(0).Handle))
    End Sub

    <Fact>
    Sub ALayerInUseIsNotDeleted()
        Connect()
        Dim layer = Layers.Add("InUse")
        Assert.False(layer.Used)
        Dim line = Document.AddLine({0.0, 0, 0}, {1.0, 0, 0})
        line.Layer = "InUse"
        Assert.True(layer.Used)
        ' Deleting a layer fails while an object is on it, and succeeds once that object is
        ' deleted.
        Assert.ThrowsAny(Of Exception)(Sub() layer.Delete())
        line.Delete()
        layer.Delete()
        Assert.Null(Layers.Item("InUse"))
    End Sub
End Class
