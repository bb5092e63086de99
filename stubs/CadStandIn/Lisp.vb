' A stand-in for the CAD program's AutoLISP, not the CAD: a list cell, and the lists that hold an
' object's data.
Public Class Cons
    Public ReadOnly Car, Cdr As Object

    Sub New(car As Object, cdr As Object)
        Me.Car = car
        Me.Cdr = cdr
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

    Function FromList(items As IEnumerable) As Object
        Dim list As Object = Nothing
        For Each item In items.Cast(Of Object).Reverse
            list = New Cons(item, list)
        Next
        Return list
    End Function

    Function ToPoint(list As Object) As Double()
        Return ToList(list).Select(Function(x) CDbl(x)).ToArray
    End Function
End Module
