' A stand-in for the CAD program's command line and AutoLISP, not the CAD: just the AutoLISP that
' ToCAD sends, and entmake.
Imports System.Globalization

Public Class Cons
    Public ReadOnly Car, Cdr As Object

    Sub New(car As Object, cdr As Object)
        Me.Car = car
        Me.Cdr = cdr
    End Sub
End Class

Public Class Symbol
    Public ReadOnly Name As String

    Sub New(name As String)
        Me.Name = name.ToUpperInvariant
    End Sub
End Class

Public Module Lisp
    ''' <summary>
    ''' The items of a list; nil (Nothing) is the empty list.
    ''' </summary>
    Function ToList(list As Object) As List(Of Object)
        Dim items As New List(Of Object)
        Do While list IsNot Nothing
            items.Add(list.Car)
            list = list.Cdr
        Loop
        Return items
    End Function

    Function FromList(items As IEnumerable, Optional tail As Object = Nothing) As Object
        For Each item In items.Cast(Of Object).Reverse
            tail = New Cons(item, tail)
        Next
        Return tail
    End Function

    Function ToPoint(list As Object) As Double()
        Return ToList(list).Select(Function(x) CDbl(x)).ToArray
    End Function

    ''' <summary>
    ''' An expression as AutoLISP prints it; princ leaves strings without quotes.
    ''' </summary>
    Function Print(value As Object, Optional princ As Boolean = False) As String
        If value Is Nothing Then Return "nil"
        If TypeOf value Is String Then Return If(princ, value, """" & value.Replace("\", "\\").Replace("""", "\""") & """")
        ' This prints up to six decimal places, while AutoCAD prints reals with six significant
        ' digits by default, so 123.456789 shows as 123.457 there but in full here.
        If TypeOf value Is Double Then Return CDbl(value).ToString("0.0#####", CultureInfo.InvariantCulture)
        If TypeOf value Is Symbol Then Return value.Name
        ' Shows the handle, where AutoCAD shows the entity name, which is not the handle.
        If TypeOf value Is CadEntity Then Return "<Entity name: " & DirectCast(value, CadEntity).Item(5) & ">"
        If Not TypeOf value Is Cons Then Return value.ToString
        Dim text = "("
        Do While TypeOf value Is Cons
            text &= Print(value.Car, princ) & If(value.Cdr Is Nothing, "", " ")
            value = value.Cdr
        Loop
        Return text & If(value Is Nothing, "", ". " & Print(value, princ)) & ")"
    End Function
End Module

''' <summary>
''' Reads text as the person types it: a carriage return ends a line, but an expression still open
''' goes on over the next. Each expression is echoed with its result; an error drops the rest.
''' </summary>
Public Class CommandLine
    Friend Doc As CadDocument
    Private ReadOnly Variables As New Dictionary(Of String, Object)
    Private ReadOnly Applications As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Dot As New Object
    Private Text As String, Position As Integer

    Sub Run(typed As String)
        Text = typed
        Position = 0
        Try
            Do
                SkipSpace()
                If Position >= Text.Length Then Exit Do
                Dim start = Position
                If Text(Position) = "("c Then
                    Dim expression = Read()
                    Console.WriteLine(Text.Substring(start, Position - start))
                    Console.WriteLine(Print(Eval(expression)))
                Else
                    ' Any typed word is refused as a command here, while AutoCAD runs its
                    ' commands, such as LINE.
                    Do While Position < Text.Length AndAlso Not Char.IsWhiteSpace(Text(Position))
                        Position += 1
                    Loop
                    Console.WriteLine("Unknown command """ & Text.Substring(start, Position - start).ToUpper & """.")
                End If
            Loop
        Catch ex As Exception
            Console.WriteLine("; error: " & ex.Message)
        End Try
    End Sub

    Private Sub SkipSpace()
        Do While Position < Text.Length
            If Text(Position) = ";"c Then
                Dim lineEnd = Text.IndexOfAny({ChrW(10), ChrW(13)}, Position)
                Position = If(lineEnd < 0, Text.Length, lineEnd)
            ElseIf Char.IsWhiteSpace(Text(Position)) Then
                Position += 1
            Else
                Exit Do
            End If
        Loop
    End Sub

    Private Function Read() As Object
        SkipSpace()
        If Position >= Text.Length Then Throw New FormatException("malformed list on input")
        Dim start = Position
        Position += 1
        Select Case Text(start)
            Case "("c
                Dim items As New List(Of Object)
                Do
                    SkipSpace()
                    If Position < Text.Length AndAlso Text(Position) = ")"c Then Position += 1 : Return FromList(items)
                    Dim item = Read()
                    If item Is Dot Then
                        Dim tail = Read()
                        SkipSpace()
                        If Position >= Text.Length OrElse Text(Position) <> ")" Then Throw New FormatException("bad dotted pair")
                        Position += 1
                        Return FromList(items, tail)
                    End If
                    items.Add(item)
                Loop
            Case ")"c : Throw New FormatException("extra right paren on input")
            Case "'"c : Return FromList({New Symbol("QUOTE"), Read()})
            Case """"c
                Dim value As New Text.StringBuilder
                Do While Text(Position) <> """"c
                    ' A backslash just keeps the character after it, so \n reads as the letter n,
                    ' where AutoLISP reads \n as a newline and \t as a tab.
                    If Text(Position) = "\"c Then Position += 1
                    value.Append(Text(Position))
                    Position += 1
                Loop
                Position += 1
                Return value.ToString
        End Select
        Do While Position < Text.Length AndAlso Not Char.IsWhiteSpace(Text(Position)) AndAlso "()'"";".IndexOf(Text(Position)) < 0
            Position += 1
        Loop
        Dim word = Text.Substring(start, Position - start), whole As Integer, real As Double
        If word = "." Then Return Dot
        If Integer.TryParse(word, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, whole) Then Return whole
        If Double.TryParse(word, NumberStyles.Float, CultureInfo.InvariantCulture, real) Then Return real
        Return If(word.ToUpper = "NIL", Nothing, New Symbol(word))
    End Function

    Private Function Eval(expression As Object) As Object
        If TypeOf expression Is Symbol Then
            Dim name As String = expression.Name
            Return If(name = "T", expression, If(Variables.ContainsKey(name), Variables(name), Nothing))
        End If
        If Not TypeOf expression Is Cons Then Return expression
        Dim args = ToList(expression.Cdr), result As Object = Nothing
        If Not TypeOf expression.Car Is Symbol Then Throw New ArgumentException("bad function: " & Print(expression.Car))
        Select Case expression.Car.Name
            Case "QUOTE" : Return args(0)
            Case "SETQ"
                For i = 0 To args.Count - 1 Step 2
                    result = Eval(args(i + 1))
                    Variables(args(i).Name) = result
                Next
                Return result
            Case "PROGN"
                For Each arg In args
                    result = Eval(arg)
                Next
                Return result
        End Select
        Return Apply(expression.Car.Name, args.Select(AddressOf Eval).ToList)
    End Function

    Private Function Apply(name As String, a As List(Of Object)) As Object
        Select Case name
            Case "SETVAR" : Doc.SetVariable(a(0), a(1)) : Return a(1)
            Case "CAR" : Return Pair(a(0))?.Car
            Case "CDR" : Return Pair(a(0))?.Cdr
            Case "CONS" : Return New Cons(a(0), a(1))
            Case "LIST" : Return FromList(a)
            Case "APPEND" : Return FromList(a.SelectMany(AddressOf ToList))
            Case "ASSOC" : Return ToList(a(1)).FirstOrDefault(Function(x) Equal(Pair(x).Car, a(0)))
            Case "HANDENT" : Return Doc.HandleToObject(a(0))
            Case "ENTGET" : Return Entity(a(0)).Entget(If(a.Count > 1, ToList(a(1)), New List(Of Object)))
            Case "ENTMOD" : Entity(Pair(ToList(a(0)).FirstOrDefault(Function(x) Equal(Pair(x).Car, -1)))?.Cdr).Entmod(a(0), Applications) : Return a(0)
            ' The list is added unchecked and returned, where AutoCAD's entmake returns nil and
            ' makes nothing when the type or a required group is missing.
            Case "ENTMAKE" : Doc.Add(ToList(a(0)).Cast(Of Cons).ToList) : Return a(0)
            Case "REGAPP" : Return If(Applications.Add(a(0)), a(0), Nothing)
            Case "VL-PRINC-TO-STRING" : Return Print(a(0), True)
            Case "ENTSEL"
                ' Instead of a pick on screen, the answer is read as a handle. The point returned
                ' is the lower-left corner of the object's box, not a picked point.
                Dim picked = Doc.HandleToObject(CadUtility.Ask(If(a.Count > 0, a(0), "Select object:"), True).Trim)
                If picked Is Nothing Then Return Nothing
                Dim box = picked.Box
                Return FromList({picked, FromList({box(0), box(1), 0.0})})
        End Select
        Throw New MissingMemberException("no function definition: " & name)
    End Function

    Private Shared Function Pair(value As Object) As Cons
        If value Is Nothing OrElse TypeOf value Is Cons Then Return value
        Throw New ArgumentException("bad argument type: consp " & Print(value))
    End Function

    Private Shared Function Entity(value As Object) As CadEntity
        If TypeOf value Is CadEntity Then Return value
        Throw New ArgumentException("bad argument type: lentityp " & Print(value))
    End Function

    Private Shared Function Equal(a As Object, b As Object) As Boolean
        If IsNumeric(a) AndAlso IsNumeric(b) AndAlso Not TypeOf a Is String AndAlso Not TypeOf b Is String Then Return CDbl(a) = CDbl(b)
        Return Object.Equals(a, b)
    End Function
End Class
