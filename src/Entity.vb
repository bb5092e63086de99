' Wraps a late-bound CAD drawing object held in CadObj and forwards property reads, writes and
' method calls to it by name, so each member is resolved only at run time and fails there if the
' object lacks it. Methods that yield new drawing objects (Explode, Copy, Offset, Mirror) wrap
' each result in a fresh Entity. GetRotated, GetXData and SetXData work differently: they build
' Lisp expressions around the entity's Handle and send them with Document.SendCommand. Where a
' value must come back, the expression stores it in the USERR1 or USERS1 system variable, which
' Document.GetVariable then reads. GetData turns that returned text back into typed values.
Imports System.Text.RegularExpressions
Public Class Entity
#Region "Constructors"
    ''' <summary>
    ''' Every member reads this field and nothing checks it, so a Nothing passed to the constructor
    ''' only shows up as an error on the first property or method access.
    ''' </summary>
    Public CadObj As Object
    Sub New(inobj As Object)
        CadObj = inobj
    End Sub
#End Region
#Region "Common Properties"
    Public ReadOnly Property ObjectName As String
        Get
            Return CadObj.ObjectName
        End Get
    End Property
    Public ReadOnly Property Handle As String
        Get
            Return CadObj.Handle
        End Get
    End Property
    Public Property Color As Integer
        Get
            Return CadObj.Color
        End Get
        Set(value As Integer)
            CadObj.Color = value
        End Set
    End Property
    Public Property Layer As String
        Get
            Return CadObj.Layer
        End Get
        Set(value As String)
            CadObj.Layer = value
        End Set
    End Property
    Public Property Rotation As Double
        Get
            Return CadObj.Rotation
        End Get
        Set(value As Double)
            CadObj.Rotation = value
        End Set
    End Property
    Public Property InsertionPoint As Double()
        Get
            Return CadObj.InsertionPoint
        End Get
        Set(value As Double())
            CadObj.InsertionPoint = value
        End Set
    End Property
    Public Property TextAlignmentPoint As Double()
        Get
            Return CadObj.TextAlignmentPoint
        End Get
        Set(value As Double())
            CadObj.TextAlignmentPoint = value
        End Set
    End Property
    Public Property HorizontalAlignment As Integer
        Get
            Return CadObj.HorizontalAlignment
        End Get
        Set(value As Integer)
            CadObj.HorizontalAlignment = value
        End Set
    End Property
    Public Property VerticalAlignment As Integer
        Get
            Return CadObj.VerticalAlignment
        End Get
        Set(value As Integer)
            CadObj.VerticalAlignment = value
        End Set
    End Property
    Public Property Alignment As acAlignment
        Get
            Return CadObj.Alignment
        End Get
        Set(value As acAlignment)
            CadObj.Alignment = value
        End Set
    End Property
    Public Property TextString As String
        Get
            Return CadObj.TextString
        End Get
        Set(rhs As String)
            CadObj.TextString = rhs
        End Set
    End Property
    Public Property Visible As Boolean
        Get
            Return CadObj.Visible
        End Get
        Set(value As Boolean)
            CadObj.Visible = value
        End Set
    End Property
    Public Property StartPoint As Double()
        Get
            Return CadObj.StartPoint
        End Get
        Set(value As Double())
            CadObj.StartPoint = value
        End Set
    End Property
    Public Property EndPoint As Double()
        Get
            Return CadObj.EndPoint
        End Get
        Set(value As Double())
            CadObj.EndPoint = value
        End Set
    End Property
    Public Property ConstantWidth As Double
        Get
            Return CadObj.ConstantWidth
        End Get
        Set(value As Double)
            CadObj.ConstantWidth = value
        End Set
    End Property

    Public Property Height As Double
        Get
            Return CadObj.Height
        End Get
        Set(value As Double)
            CadObj.Height = value
        End Set
    End Property

    Public ReadOnly Property Length As Double
        Get
            Return CadObj.Length
        End Get
    End Property

    Public ReadOnly Property Angle As Double
        Get
            Return CadObj.Angle
        End Get
    End Property

    Public ReadOnly Property Area As Double
        Get
            Return CadObj.Area
        End Get
    End Property
    Public Property Thickness As Double
        Get
            Return CadObj.Thickness
        End Get
        Set(value As Double)
            CadObj.Thickness = value
        End Set
    End Property

    Public ReadOnly Property Coordinates As Double()
        Get
            Return CadObj.Coordinates
        End Get
    End Property
    ''' <summary>
    ''' The index i is passed unchanged to the object's own indexed Coordinate, both for reading and
    ''' for writing.
    ''' </summary>
    Public Property Coordinate(i As Integer) As Double()
        Get
            Return CadObj.Coordinate(i)
        End Get
        Set(value As Double())
            CadObj.Coordinate(i) = value
        End Set
    End Property

    Public Property Closed As Boolean
        Get
            Return CadObj.Closed
        End Get
        Set(value As Boolean)
            CadObj.Closed = value
        End Set
    End Property
#End Region
#Region "Common Methods"
    ''' <summary>
    ''' Explode the object into the original object(s).
    ''' </summary>
    Public Function Explode() As List(Of Entity)
        Dim outlist As New List(Of Entity)
        ' The late-bound result is treated as an array, and each element is wrapped in its own
        ' Entity in the order the object returned them.
        Dim objs As Object = CadObj.Explode
        For i As Integer = 0 To objs.Length - 1
            outlist.Add(New Entity(objs(i)))
        Next
        Return outlist
    End Function

    Public Sub AddVertex(Index As Integer, Point As Double())
        CadObj.AddVertex(Index, Point)
    End Sub
    ''' <summary>
    ''' The getter calls GetBulge and the setter calls SetBulge, both with the same vertex index.
    ''' </summary>
    Public Property GetBulge(Index As Integer) As Double
        Get
            Return CadObj.GetBulge(Index)
        End Get
        Set(value As Double)
            CadObj.SetBulge(Index, value)
        End Set
    End Property
    Public Property Width(Index As Integer) As Double()
        Get
            Dim EndWidth, StartWidth As Double
            ' StartWidth and EndWidth are filled by the call as output arguments and returned as
            ' {start, end}; the setter expects the same order and reads only the first two
            ' elements.
            CadObj.GetWidth(Index, StartWidth, EndWidth)
            Return {StartWidth, EndWidth}
        End Get
        Set(value As Double())
            CadObj.SetWidth(Index, value(0), value(1))
        End Set
    End Property
    Public ReadOnly Property TrueColor As Long()
        Get
            ' The result holds three values in red, green, blue order, each read separately from
            ' the object's TrueColor.
            Return {CadObj.TrueColor.Red, CadObj.TrueColor.Green, CadObj.TrueColor.Blue}
        End Get
    End Property

    Function Copy() As Entity
        Return New Entity(CadObj.Copy)
    End Function

    Sub Delete()
        CadObj.Delete()
    End Sub

    ''' <summary>
    ''' Returns the corners of an entity's boundng box.
    ''' </summary>
    Function GetBoundingBox() As Double()
        ' Both corners start as Nothing because GetBoundingBox fills them as output arguments.
        Dim PointMin As Object = Nothing
        Dim PointMax As Object = Nothing
        CadObj.GetBoundingBox(PointMin, PointMax)
        ' Only X and Y of each corner are kept, giving {minX, minY, maxX, maxY}; the Z values are
        ' dropped.
        Return {PointMin(0), PointMin(1), PointMax(0), PointMax(1)}
    End Function

    Sub Move(Pt1 As Double(), Pt2 As Double())
        CadObj.Move(Pt1, Pt2)
    End Sub

    ''' <summary>
    ''' Offsets the object by the specified distance along its normal (the z axis), creating a new object.
    ''' </summary>
    Function Offset(Distance As Double) As Entity
        ' The offset result is indexed as an array, and only its first element is wrapped and
        ' returned.
        Dim ObjOut As Object = CadObj.Offset(Distance)
        Return New Entity(ObjOut(0))
    End Function

    Function Mirror(Pt1 As Double(), Pt2 As Double()) As Entity
        Return New Entity(CadObj.Mirror(Pt1, Pt2))
    End Function

    Sub Rotate(Pt As Double(), RotationAngle As Double)
        CadObj.Rotate(Pt, RotationAngle)
    End Sub

    Sub Update()
        CadObj.Update()
    End Sub
#End Region

#Region "Arc Properties/Methods"
    Public ReadOnly Property ArcLength As Double
        Get
            Return CadObj.ArcLength
        End Get
    End Property
    Public Property Center As Double()
        Get
            Return CadObj.Center
        End Get
        Set(value As Double())
            CadObj.Center = value
        End Set
    End Property

    Public Property EndAngle As Double
        Get
            Return CadObj.EndAngle
        End Get
        Set(value As Double)
            CadObj.EndAngle = value
        End Set
    End Property

    Public Property StartAngle As Double
        Get
            Return CadObj.StartAngle
        End Get
        Set(value As Double)
            CadObj.StartAngle = value
        End Set
    End Property

    Public ReadOnly Property TotalAngle As Double
        Get
            Return CadObj.TotalAngle
        End Get
    End Property


    Public Property Radius As Double
        Get
            Return CadObj.Radius
        End Get
        Set(value As Double)
            CadObj.Radius = value
        End Set
    End Property
#End Region

#Region "Dimension Properties/Methods"
    Function Measurement() As Double
        Return CadObj.Measurement
    End Function

    Public Property TextPosition As Double()
        Get
            Return CadObj.TextPosition
        End Get
        Set(value As Double())
            CadObj.TextPosition = value
        End Set
    End Property
    Public ReadOnly Property TextOverride As String
        Get
            Return CadObj.TextOverride
        End Get
    End Property

    Function GetRotated() As Double
        ' The first expression stores the entity's data list in the Lisp variable A, and the
        ' second copies the value under group code 42 into USERR1 so GetVariable can read it back.
        ' The two SendCommand calls must run in this order.
        Dim cmd As String = "(Setq A (Entget (Handent """ & CadObj.Handle & """)))"
        Dim setvarCmd As String = "(Setvar ""USERR1"" (Cdr (Assoc 42 A)))"
        Document.SendCommand(cmd)
        Document.SendCommand(setvarCmd)
        Return Document.GetVariable("USERR1")
    End Function

    Public Property LinearScaleFactor As Double
        Get
            Return CadObj.LinearScaleFactor
        End Get
        Set(value As Double)
            CadObj.LinearScaleFactor = value
        End Set
    End Property
    Sub ConvertToAnonymousBlock()
        CadObj.ConvertToAnonymousBlock()
    End Sub
#End Region
#Region "XDATA"
    Public Function GetXData(Name As String) As Object
        ' USERS1 is reset before it is assigned, so a failed lookup cannot leave an earlier call's
        ' result there. The expression asks entget for the named application's extended data and
        ' stores its printed form, such as "((1000 . abc) (1040 . 2.5))".
        Dim cmd As String = String.Format("(progn(Setvar ""USERS1"" """")(Setvar ""USERS1"" (vl-princ-to-string(cdr(car(cdr(Assoc -3(entget(Handent ""{0}"") '(""{1}"")))))))))", CadObj.Handle, Name)
        Document.SendCommand(cmd)
        Dim ok As Boolean = True
        ' If GetVariable throws, ok stays True and the read is retried. The first successful read
        ' ends the loop whatever the result.
        While ok
            Try
                Dim outs As String = Document.GetVariable("USERS1")
                ok = False
                ' An empty string, "nil", or a parse that yields no items all lead to Nothing
                ' rather than an empty list.
                If outs <> "" And outs <> "nil" Then
                    Dim output As List(Of Object) = GetData(outs)
                    If output.Count > 0 Then Return output
                End If
            Catch
            End Try
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' data is read as alternating group code and value pairs, such as 1000, "abc", 1040, 2.5. The
    ''' Lisp registers Name with Regapp, builds an xdata list of Cons pairs, appends it to the
    ''' entity's data list and applies it with Entmod. Nothing is sent when data is empty.
    ''' </summary>
    Sub SetXData(Name As String, ParamArray data() As Object)
        Dim cmd As String = "(Setq A (Entget (Handent """ & CadObj.Handle & """)))(Regapp """ & Name & """)"
        Dim template As String = "(Setq xdata  (List (Append (List -3) (List(Append (List """ & Name & """) (List {0}))))))"
        Dim subtemplate As String = "(Cons {0} {1})"
        If data.Length > 0 Then
            Dim subout As String = ""
            For i = 0 To data.Length - 1 Step 2
                ' Real and integer codes are formatted with the invariant culture, so 2.5 is
                ' written as 2.5 rather than 2,5 under a comma-decimal locale. The pair 1040, 2.5
                ' becomes (Cons 1040 2.5).
                If data(i) = 1040 Or data(i) = 1041 Or data(i) = 1042 Or data(i) = 1070 Or data(i) = 1071 Then
                    subout &= vbCr & String.Format(Globalization.CultureInfo.InvariantCulture, subtemplate, CLng(data(i)), data(i + 1))
                ElseIf data(i) = 1010 Or data(i) = 1011 Or data(i) = 1012 Or data(i) = 1013 Then
                    ' Point codes need a Double array with at least three elements, which is
                    ' written as a quoted list, for example '(1 2 3).
                    Dim point() As Double = data(i + 1)
                    Dim pointList As String = String.Format(Globalization.CultureInfo.InvariantCulture, "'({0} {1} {2})", point(0), point(1), point(2))
                    subout &= vbCr & String.Format(subtemplate, CLng(data(i)), pointList)
                Else
                    ' Any other code gets its value wrapped in double quotes as a string, so 1000,
                    ' "abc" becomes (Cons 1000  "abc" ).
                    subout &= vbCr & String.Format(subtemplate, CLng(data(i)), " """ & data(i + 1) & """ ")
                End If
            Next
            template = String.Format(template, subout)
            cmd &= vbCr & template
            ' The xdata list is appended to the data list A that was read at the start of the same
            ' command string, so all parts must be sent together.
            cmd &= vbCr & "(progn(Setq newent (Append A xdata))(Entmod newent))"
            Document.SendCommand(cmd)
        End If
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Parses the printed xdata list into values in order. Points become Double arrays, codes 1040
    ''' to 1042 become Double, 1070 becomes Short, 1071 becomes Integer, and anything else stays a
    ''' string.
    ''' </summary>
    Private Function GetData(txt As String) As List(Of Object)
        Dim outdata As New List(Of Object)
        Dim addPoint As Action(Of String) =
                Sub(str)
                    Dim subarr() As String = Split(str, " ")
                    ' Point values that do not split into exactly three space-separated parts are
                    ' skipped.
                    If subarr.Length = 3 Then
                        outdata.Add({Val(subarr(0)), Val(subarr(1)), Val(subarr(2))})
                    End If
                End Sub
        Dim L As Integer = txt.Length
        ' Any string of 11 characters or fewer returns an empty list.
        If L <= 11 Then Return outdata
        ' These two steps strip the two characters at each end. For example, "((1000 . abc) (1010
        ' 1.0 2.0 3.0))" becomes "1000 . abc) (1010 1.0 2.0 3.0".
        txt = Mid(txt, 1, L - 2)
        txt = Mid(txt, 3)
        ' Replacing ") (" with a carriage return splits that example into "1000 . abc" and "1010
        ' 1.0 2.0 3.0".
        txt = txt.Replace(") (", vbCr)
        Dim pairs() As String = Split(txt, vbCr)
        ' Group A takes the four-digit code and group B takes the rest. The optional ". " lets
        ' dotted pairs and plain point lists both match, so B is "abc" for the first pair and "1.0
        ' 2.0 3.0" for the second. Items that do not match are skipped.
        Dim regStr As String = "(?<A>\d{4})\s([.]\s)?(?<B>.+)"
        For i = 0 To pairs.Length - 1
            If Regex.IsMatch(pairs(i), regStr) Then
                Dim Strmatch As Match = Regex.Match(pairs(i), regStr)
                Dim SplitCode As String = Strmatch.Groups("A").Value
                Dim SplitVal As String = Strmatch.Groups("B").Value
                If SplitCode = "1010" Or SplitCode = "1011" Or SplitCode = "1012" Or SplitCode = "1013" Then
                    addPoint(SplitVal)
                ElseIf SplitCode = "1040" Or SplitCode = "1041" Or SplitCode = "1042" Then
                    outdata.Add(Val(SplitVal))
                ElseIf SplitCode = "1070" Then
                    ' Val yields a Double, which is narrowed here to Short and for 1071 to
                    ' Integer.
                    Dim s As Short = Val(SplitVal)
                    outdata.Add(s)
                ElseIf SplitCode = "1071" Then
                    Dim i32 As Integer = Val(SplitVal)
                    outdata.Add(i32)
                Else
                    outdata.Add(SplitVal)
                End If
            End If
        Next
        Return outdata
    End Function
#End Region

#End Region
#Region "Enumerations"
    ''' <summary>
    ''' These values are passed unchanged to the object through the Alignment property.
    ''' </summary>
    Public Enum acAlignment As Short
        acAlignmentLeft = 0
        acAlignmentCenter = 1
        acAlignmentRight = 2
        acAlignmentAligned = 3
        acAlignmentMiddle = 4
        acAlignmentFit = 5
        acAlignmentTopLeft = 6
        acAlignmentTopCenter = 7
        acAlignmentTopRight = 8
        acAlignmentMiddleLeft = 9
        acAlignmentMiddleCenter = 10
        acAlignmentMiddleRight = 11
        acAlignmentBottomLeft = 12
        acAlignmentBottomCenter = 13
        acAlignmentBottomRight = 14
    End Enum
#End Region
End Class
