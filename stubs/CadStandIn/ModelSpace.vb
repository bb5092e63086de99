' A stand-in for the CAD program's model space, not the CAD.
Public Class CadModelSpace
    Friend Doc As CadDocument

    Public Function AddLine(startPoint As Double(), endPoint As Double()) As CadEntity
        Return Doc.Make("LINE", 10, startPoint, 11, endPoint)
    End Function

    Public Function AddText(text As String, point As Double(), height As Double) As CadEntity
        Return Doc.Make("TEXT", 1, text, 10, point, 11, New Double(2) {}, 40, height, 50, 0.0, 7, Doc.GetVariable("TEXTSTYLE"), 72, 0, 73, 0)
    End Function

    ''' <summary>
    ''' coordinates holds X and Y of each vertex; PLINEWID gives the constant width.
    ''' </summary>
    Public Function AddLightWeightPolyline(coordinates As Double()) As CadEntity
        Dim pline = Doc.Make("LWPOLYLINE", 90, 0, 70, 0, 43, Doc.GetVariable("PLINEWID"))
        For i = 0 To coordinates.Length \ 2 - 1
            pline.AddVertex(i, {coordinates(2 * i), coordinates(2 * i + 1)})
        Next
        Return pline
    End Function

    Public Function AddArc(center As Double(), radius As Double, startAngle As Double, endAngle As Double) As CadEntity
        Return Doc.Make("ARC", 10, center, 40, radius, 50, startAngle, 51, endAngle)
    End Function

    ''' <summary>
    ''' Group 1 is the text override, 144 the linear scale factor, 42 the measurement.
    ''' </summary>
    Public Function AddDimAligned(extLine1Point As Double(), extLine2Point As Double(), textPosition As Double()) As CadEntity
        Return Doc.Make("DIMENSION", 70, 1, 13, extLine1Point, 14, extLine2Point, 11, textPosition, 1, "", 42, 0.0, 144, 1.0)
    End Function

    Public Function InsertBlock(point As Double(), name As String, xScale As Double, yScale As Double, zScale As Double, rotation As Double) As CadEntity
        Return Doc.Make("INSERT", 2, name, 10, point, 41, xScale, 42, yScale, 43, zScale, 50, rotation)
    End Function
End Class
