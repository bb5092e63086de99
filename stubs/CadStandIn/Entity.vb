' A stand-in for the CAD program's drawing objects, not the CAD: an object's data is its DXF group
' list, the list entget gives and entmod writes back; every member computes from it.
Imports System.Dynamic
Imports System.Math

Public Class CadEntity
    Inherits DynamicObject
    Friend Doc As CadDocument
    Friend Data As New List(Of Cons)
    Private Shared Anonymous As Integer

    ''' <summary>
    ''' The plain properties, each the value of one group; a point is read and written as an array.
    ''' </summary>
    Private Shared ReadOnly Codes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"Handle", 5}, {"Layer", 8}, {"Color", 62}, {"TextString", 1}, {"TextOverride", 1}, {"InsertionPoint", 10},
        {"Center", 10}, {"TextAlignmentPoint", 11}, {"TextPosition", 11}, {"Height", 40}, {"Radius", 40},
        {"Rotation", 50}, {"StartAngle", 50}, {"EndAngle", 51}, {"HorizontalAlignment", 72},
        {"VerticalAlignment", 73}, {"Thickness", 39}, {"ConstantWidth", 43}, {"LinearScaleFactor", 144}}

    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
        If Not Codes.ContainsKey(binder.Name) Then Return False
        result = Item(Codes(binder.Name))
        If TypeOf result Is Cons Then result = ToPoint(result)
        Return True
    End Function

    Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
        If Not Codes.ContainsKey(binder.Name) Then Return False
        ' Any value is stored unchecked here: a Layer naming no layer is kept, where AutoCAD
        ' refuses a layer that does not exist.
        Item(Codes(binder.Name)) = value
        Return True
    End Function

    Friend Function Has(code As Integer) As Boolean
        Return Data.Exists(Function(g) CInt(g.Car) = code)
    End Function

    ''' <summary>
    ''' The value of the object's first group of that code.
    ''' </summary>
    Friend Property Item(code As Integer) As Object
        Get
            If Not Has(code) Then Throw New MissingMemberException(Type & " has no group " & code)
            Return Data.Find(Function(g) CInt(g.Car) = code).Cdr
        End Get
        Set(value As Object)
            If TypeOf value Is Double() Then value = FromList(value)
            Dim i = Data.FindIndex(Function(g) CInt(g.Car) = code)
            If i < 0 Then Data.Add(New Cons(code, value)) Else Data(i) = New Cons(code, value)
        End Set
    End Property

    Private Function P(code As Integer) As Double()
        Return ToPoint(Item(code))
    End Function

    Friend ReadOnly Property Type As String
        Get
            Return Item(0)
        End Get
    End Property

    Public ReadOnly Property ObjectName As String
        Get
            Select Case Type
                Case "LWPOLYLINE" : Return "AcDbPolyline"
                ' Every DIMENSION reports AcDbAlignedDimension here, where AutoCAD names each kind
                ' apart, such as AcDbRotatedDimension for a rotated one.
                Case "DIMENSION" : Return "AcDbAlignedDimension"
                Case "INSERT" : Return "AcDbBlockReference"
                Case Else : Return "AcDb" & StrConv(Type, VbStrConv.ProperCase)
            End Select
        End Get
    End Property

    Public Property Visible As Boolean
        Get
            Return Item(60) = 0
        End Get
        Set(value As Boolean)
            Item(60) = If(value, 0, 1)
        End Set
    End Property

    ''' <summary>
    ''' Kept in step with HorizontalAlignment (72) and VerticalAlignment (73): 0 to 5 stand on the
    ''' baseline; 6 to 14 run top, middle, bottom, each left, centre, right.
    ''' </summary>
    Public Property Alignment As Integer
        Get
            Return If(Item(73) = 0, Item(72), 6 + (3 - Item(73)) * 3 + Item(72))
        End Get
        Set(value As Integer)
            Item(72) = If(value < 6, value, (value - 6) Mod 3)
            Item(73) = If(value < 6, 0, 3 - (value - 6) \ 3)
        End Set
    End Property

    Public ReadOnly Property TrueColor As CadColor
        Get
            Return New CadColor(If(Item(62) = 256, Doc.Layers.Item(CStr(Item(8))).Color, Item(62)))
        End Get
    End Property

#Region "Lines and arcs"
    Public Property StartPoint As Double()
        Get
            Return If(Type = "ARC", Polar(P(10), Item(50), Item(40)), P(10))
        End Get
        Set(value As Double())
            Item(10) = value
        End Set
    End Property

    Public Property EndPoint As Double()
        Get
            Return If(Type = "ARC", Polar(P(10), Item(51), Item(40)), P(11))
        End Get
        Set(value As Double())
            Item(11) = value
        End Set
    End Property

    Public ReadOnly Property Angle As Double
        Get
            Return Direction(P(10), P(11))
        End Get
    End Property

    Public ReadOnly Property TotalAngle As Double
        Get
            Return Sweep(Item(50), Item(51))
        End Get
    End Property

    Public ReadOnly Property ArcLength As Double
        Get
            Return Item(40) * TotalAngle
        End Get
    End Property

    ''' <summary>
    ''' A line's length, or a polyline's, a bulged segment counted as its arc.
    ''' </summary>
    Public ReadOnly Property Length As Double
        Get
            If Type = "LINE" Then Return Distance(P(10), P(11))
            Return Segments.Sum(Function(s) If(s.Bulge = 0, Distance(s.A, s.B), BulgeArc(s.A, s.B, s.Bulge).Radius * 4 * Abs(Atan(s.Bulge))))
        End Get
    End Property

    Public ReadOnly Property Measurement As Double
        Get
            ' This is always the straight distance between the two definition points here, where
            ' AutoCAD measures a rotated dimension along its dimension line. The two differ
            ' whenever that line is not parallel to the points.
            Return Distance(P(13), P(14))
        End Get
    End Property
#End Region

#Region "Polylines: a vertex is a group 10, then its widths (40, 41) and bulge (42)"
    Public Property Closed As Boolean
        Get
            Return (Item(70) And 1) = 1
        End Get
        Set(value As Boolean)
            Item(70) = (Item(70) And Not 1) Or If(value, 1, 0)
        End Set
    End Property

    Public ReadOnly Property Coordinates As Double()
        Get
            Return Data.Where(Function(g) CInt(g.Car) = 10).SelectMany(Function(g) ToPoint(g.Cdr)).ToArray
        End Get
    End Property

    Public Property Coordinate(index As Integer) As Double()
        Get
            Return ToPoint(Data(At(index, 10)).Cdr)
        End Get
        Set(value As Double())
            Data(At(index, 10)) = New Cons(10, FromList(value.Take(2)))
        End Set
    End Property

    Public Sub AddVertex(index As Integer, point As Double())
        Dim count = Coordinates.Length \ 2
        Data.InsertRange(If(index = count, Data.Count, At(index, 10)), {New Cons(10, FromList(point.Take(2))), New Cons(40, 0.0), New Cons(41, 0.0), New Cons(42, 0.0)})
        Item(90) = count + 1
    End Sub

    Public Function GetBulge(index As Integer) As Double
        Return Data(At(index, 42)).Cdr
    End Function

    Public Sub SetBulge(index As Integer, bulge As Double)
        Data(At(index, 42)) = New Cons(42, bulge)
    End Sub

    Public Sub GetWidth(index As Integer, ByRef startWidth As Double, ByRef endWidth As Double)
        startWidth = Data(At(index, 40)).Cdr
        endWidth = Data(At(index, 41)).Cdr
    End Sub

    Public Sub SetWidth(index As Integer, startWidth As Double, endWidth As Double)
        Data(At(index, 40)) = New Cons(40, startWidth)
        Data(At(index, 41)) = New Cons(41, endWidth)
    End Sub

    ''' <summary>
    ''' Where the group of this code of vertex index stands; a missing width or bulge is added as 0.
    ''' </summary>
    Private Function At(index As Integer, code As Integer) As Integer
        Dim vertex = Data.FindAll(Function(g) CInt(g.Car) = 10)(index)
        Dim i = Data.IndexOf(vertex)
        If code = 10 Then Return i
        For j = i + 1 To Data.Count - 1
            If CInt(Data(j).Car) = 10 Then Exit For
            If CInt(Data(j).Car) = code Then Return j
        Next
        Data.Insert(i + 1, New Cons(code, 0.0))
        Return i + 1
    End Function

    Private Function Segments() As List(Of (A As Double(), B As Double(), Bulge As Double))
        Dim list As New List(Of (A As Double(), B As Double(), Bulge As Double))
        Dim count = Coordinates.Length \ 2
        For i = 0 To If(Closed, count - 1, count - 2)
            list.Add((Coordinate(i), Coordinate((i + 1) Mod count), GetBulge(i)))
        Next
        Return list
    End Function

    ''' <summary>
    ''' The area inside the polyline, as if closed, with its bulges.
    ''' </summary>
    Public ReadOnly Property Area As Double
        Get
            Dim c = Coordinates, n = c.Length \ 2, sum = 0.0
            For i = 0 To n - 1
                sum += (c(2 * i) * c(2 * ((i + 1) Mod n) + 1) - c(2 * ((i + 1) Mod n)) * c(2 * i + 1)) / 2
            Next
            For Each s In Segments.Where(Function(x) x.Bulge <> 0)
                Dim r = BulgeArc(s.A, s.B, s.Bulge).Radius, angle = 4 * Atan(Abs(s.Bulge))
                sum += Sign(s.Bulge) * r * r / 2 * (angle - Sin(angle))
            Next
            Return Abs(sum)
        End Get
    End Property

    ''' <summary>
    ''' Lines, and arcs for the bulged segments, added to the drawing.
    ''' </summary>
    Public Function Explode() As Object()
        Return Segments.Select(Function(s) As Object
                                   If s.Bulge = 0 Then Return Doc.Make("LINE", 8, Item(8), 62, Item(62), 10, {s.A(0), s.A(1), 0.0}, 11, {s.B(0), s.B(1), 0.0})
                                   Dim arc = BulgeArc(s.A, s.B, s.Bulge)
                                   Return Doc.Make("ARC", 8, Item(8), 62, Item(62), 10, arc.Center, 40, arc.Radius, 50, arc.StartAngle, 51, arc.EndAngle)
                               End Function).ToArray
    End Function
#End Region

#Region "AutoLISP: the data list; group -3 holds extended data, a list per application"
    ''' <summary>
    ''' The list entget gives, with the extended data of the applications named in apps.
    ''' </summary>
    Friend Function Entget(apps As List(Of Object)) As Object
        If Type = "DIMENSION" Then Item(42) = Measurement
        ' Names are matched whole, ignoring case. AutoCAD's entget also takes wildcard patterns,
        ' so a list holding "*" returns all extended data there but none here.
        Dim xdata = Extended.Where(Function(x) apps.Exists(Function(a) String.Equals(a, x.Car, StringComparison.OrdinalIgnoreCase))).ToList
        Dim groups = Data.Where(Function(g) CInt(g.Car) <> -3).Cast(Of Object).ToList
        If xdata.Count > 0 Then groups.Add(New Cons(-3, FromList(xdata)))
        Return FromList(groups)
    End Function

    ''' <summary>
    ''' Writes the list back; its extended data replaces that of the same applications, which must
    ''' be registered.
    ''' </summary>
    Friend Sub Entmod(list As Object, registered As HashSet(Of String))
        Dim groups = ToList(list).Cast(Of Cons).ToList
        Dim xdata = groups.Where(Function(g) CInt(g.Car) = -3).SelectMany(Function(g) ToList(g.Cdr)).ToList
        Dim unknown = xdata.Find(Function(x) Not registered.Contains(x.Car))
        If unknown IsNot Nothing Then Throw New ArgumentException("application not registered: " & Print(unknown.Car))
        xdata.InsertRange(0, Extended.Where(Function(x) Not xdata.Exists(Function(n) String.Equals(n.Car, x.Car, StringComparison.OrdinalIgnoreCase))))
        groups.RemoveAll(Function(g) CInt(g.Car) = -3 OrElse CInt(g.Car) = -1)
        groups.Insert(0, New Cons(-1, Me))
        If xdata.Count > 0 Then groups.Add(New Cons(-3, FromList(xdata)))
        Data = groups
    End Sub

    Private Function Extended() As List(Of Object)
        Return ToList(If(Has(-3), Item(-3), Nothing))
    End Function
#End Region

#Region "Editing"
    Public Function Copy() As CadEntity
        Return Doc.Add(Data)
    End Function

    Public Sub Delete()
        Doc.Entities.Remove(Me)
    End Sub

    ''' <summary>
    ''' Does nothing in this stub, unlike AutoCAD, where Update redraws the object on screen.
    ''' </summary>
    Public Sub Update()
    End Sub

    ''' <summary>
    ''' Only the block name changes here, to *U followed by a count shared by all objects, where
    ''' AutoCAD makes a new anonymous block definition for the reference.
    ''' </summary>
    Public Sub ConvertToAnonymousBlock()
        Anonymous += 1
        Item(2) = "*U" & Anonymous
    End Sub

    Public Sub Move(fromPoint As Double(), toPoint As Double())
        Transform(Function(x, y) (x + toPoint(0) - fromPoint(0), y + toPoint(1) - fromPoint(1)))
    End Sub

    Public Sub Rotate(basePoint As Double(), rotationAngle As Double)
        Dim c = Cos(rotationAngle), s = Sin(rotationAngle)
        Transform(Function(x, y) (basePoint(0) + (x - basePoint(0)) * c - (y - basePoint(1)) * s, basePoint(1) + (x - basePoint(0)) * s + (y - basePoint(1)) * c))
        For Each code In {50, 51}
            If Has(code) Then Item(code) = Sweep(0, Item(code) + rotationAngle) Mod (2 * PI)
        Next
    End Sub

    ''' <summary>
    ''' A mirrored copy: an arc's angles and a polyline's bulges turn the other way.
    ''' </summary>
    Public Function Mirror(point1 As Double(), point2 As Double()) As CadEntity
        Dim mirrored = Copy(), axis = Direction(point1, point2), c = Cos(2 * axis), s = Sin(2 * axis)
        mirrored.Transform(Function(x, y) (point1(0) + (x - point1(0)) * c + (y - point1(1)) * s, point1(1) + (x - point1(0)) * s - (y - point1(1)) * c))
        If Type = "ARC" Then
            mirrored.Item(50) = Sweep(0, 2 * axis - Item(51)) Mod (2 * PI)
            mirrored.Item(51) = Sweep(0, 2 * axis - Item(50)) Mod (2 * PI)
        End If
        For i = 0 To mirrored.Data.Count - 1
            If CInt(mirrored.Data(i).Car) = 42 AndAlso Type = "LWPOLYLINE" Then mirrored.Data(i) = New Cons(42, -mirrored.Data(i).Cdr)
        Next
        Return mirrored
    End Function

    ''' <summary>
    ''' An array of the one new object: a line moved to its left by distance, an arc with its radius
    ''' grown by it.
    ''' </summary>
    Public Function Offset(distance As Double) As Object()
        ' AutoCAD also offsets circles, ellipses, polylines and splines, but this stub throws for
        ' anything but a line or an arc.
        If Type <> "LINE" AndAlso Type <> "ARC" Then Throw New NotSupportedException("Offset of " & Type)
        Dim moved = Copy()
        If Type = "ARC" Then moved.Item(40) = Item(40) + distance Else moved.Move({0, 0}, {-distance * Sin(Angle), distance * Cos(Angle)})
        Return {moved}
    End Function

    ''' <summary>
    ''' Applies f to X and Y of every point of the object.
    ''' </summary>
    Private Sub Transform(f As Func(Of Double, Double, (X As Double, Y As Double)))
        For i = 0 To Data.Count - 1
            Dim code = CInt(Data(i).Car)
            If code >= 10 AndAlso code <= 18 Then
                Dim p = ToPoint(Data(i).Cdr), moved = f(p(0), p(1))
                p(0) = moved.X : p(1) = moved.Y
                Data(i) = New Cons(code, FromList(p))
            End If
        Next
    End Sub
#End Region

#Region "Extents"
    Public Sub GetBoundingBox(ByRef minPoint As Object, ByRef maxPoint As Object)
        Dim b = Box()
        minPoint = {b(0), b(1), 0.0}
        maxPoint = {b(2), b(3), 0.0}
    End Sub

    ''' <summary>
    ''' {min X, min Y, max X, max Y}; a text's characters are taken as squares of its height.
    ''' </summary>
    Friend Function Box() As Double()
        Dim points As New List(Of Double())
        Select Case Type
            Case "LINE" : points.AddRange({P(10), P(11)})
            Case "ARC" : ArcExtents(points, P(10), Item(40), Item(50), Item(51))
            Case "DIMENSION" : points.AddRange({P(13), P(14), P(11)})
            Case "LWPOLYLINE"
                points.Add(Coordinate(0))
                For Each s In Segments()
                    points.Add(s.B)
                    If s.Bulge <> 0 Then
                        Dim arc = BulgeArc(s.A, s.B, s.Bulge)
                        ArcExtents(points, arc.Center, arc.Radius, arc.StartAngle, arc.EndAngle)
                    End If
                Next
            Case "TEXT"
                ' AutoCAD takes a text's bounds from its font and alignment. Here each character
                ' is a square of the height, laid from the insertion point whatever the alignment.
                Dim h As Double = Item(40), w = Len(Item(1)) * h, r As Double = Item(50), origin = P(10)
                For Each corner In {(0.0, 0.0), (w, 0.0), (0.0, h), (w, h)}
                    points.Add({origin(0) + corner.Item1 * Cos(r) - corner.Item2 * Sin(r), origin(1) + corner.Item1 * Sin(r) + corner.Item2 * Cos(r)})
                Next
            ' Any other type, a block reference among them, gives just its insertion point here,
            ' where AutoCAD spans the whole drawn object.
            Case Else : points.Add(P(10))
        End Select
        Return {points.Min(Function(x) x(0)), points.Min(Function(x) x(1)), points.Max(Function(x) x(0)), points.Max(Function(x) x(1))}
    End Function

    Private Shared Sub ArcExtents(points As List(Of Double()), center As Double(), radius As Double, startAngle As Double, endAngle As Double)
        points.AddRange({Polar(center, startAngle, radius), Polar(center, endAngle, radius)})
        For quadrant = 0 To 3
            If Sweep(startAngle, quadrant * PI / 2) < Sweep(startAngle, endAngle) Then points.Add(Polar(center, quadrant * PI / 2, radius))
        Next
    End Sub
#End Region

#Region "Geometry"
    Private Shared Function Distance(a As Double(), b As Double()) As Double
        Return Sqrt((b(0) - a(0)) ^ 2 + (b(1) - a(1)) ^ 2 + (If(a.Length > 2 AndAlso b.Length > 2, b(2) - a(2), 0)) ^ 2)
    End Function

    ''' <summary>
    ''' The angle of a-b from the X axis, 0 to 2 pi.
    ''' </summary>
    Friend Shared Function Direction(a As Double(), b As Double()) As Double
        Return Sweep(0, Atan2(b(1) - a(1), b(0) - a(0))) Mod (2 * PI)
    End Function

    ''' <summary>
    ''' The angle turned counterclockwise from startAngle to endAngle, more than 0, at most 2 pi.
    ''' </summary>
    Private Shared Function Sweep(startAngle As Double, endAngle As Double) As Double
        Dim turned = (endAngle - startAngle) Mod (2 * PI)
        Return If(turned <= 0, turned + 2 * PI, turned)
    End Function

    Private Shared Function Polar(center As Double(), angle As Double, radius As Double) As Double()
        Return {center(0) + radius * Cos(angle), center(1) + radius * Sin(angle), 0}
    End Function

    ''' <summary>
    ''' The arc of a polyline segment from a to b with this bulge (the tangent of a quarter of its
    ''' angle, positive counterclockwise).
    ''' </summary>
    Private Shared Function BulgeArc(a As Double(), b As Double(), bulge As Double) As (Center As Double(), Radius As Double, StartAngle As Double, EndAngle As Double)
        Dim k = (1 - bulge * bulge) / (4 * bulge)
        Dim center = {(a(0) + b(0)) / 2 - k * (b(1) - a(1)), (a(1) + b(1)) / 2 + k * (b(0) - a(0)), 0}
        If bulge > 0 Then Return (center, Distance(center, a), Direction(center, a), Direction(center, b))
        Return (center, Distance(center, a), Direction(center, b), Direction(center, a))
    End Function
#End Region
End Class
