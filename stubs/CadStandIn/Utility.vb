' A stand-in for the CAD program's Utility object, not the CAD: the person answers its prompts on
' the console, one line each; a blank line or the end of input is Escape.
Imports System.Globalization

Public Class CadUtility
    ''' <summary>
    ''' Prints the prompt and reads the person's answer; Escape is an error unless canBeEmpty.
    ''' </summary>
    Friend Shared Function Ask(prompt As String, Optional canBeEmpty As Boolean = False) As String
        Console.WriteLine(prompt)
        Dim answer = If(Console.ReadLine(), "")
        If answer = "" AndAlso Not canBeEmpty Then Throw New OperationCanceledException("*Cancel*")
        Return answer
    End Function

    ''' <summary>
    ''' Reads "x,y" or "x,y,z"; the base point only guides the person.
    ''' </summary>
    Public Function GetPoint(Optional basePoint As Object = Nothing, Optional prompt As String = "") As Double()
        Dim p = Array.ConvertAll(Ask(prompt).Split(","c), Function(s) Double.Parse(s, CultureInfo.InvariantCulture))
        If p.Length = 2 Then Return {p(0), p(1), 0}
        If p.Length <> 3 Then Throw New FormatException("Point expected")
        Return p
    End Function

    ''' <summary>
    ''' Without hasSpaces the answer ends at its first space.
    ''' </summary>
    Public Function GetString(hasSpaces As Boolean, Optional prompt As String = "") As String
        Dim answer = Ask(prompt)
        Return If(hasSpaces, answer, answer.Split(" "c)(0))
    End Function

    ''' <summary>
    ''' Asks again after a line that is no whole number.
    ''' </summary>
    Public Function GetInteger(Optional prompt As String = "") As Integer
        Dim value As Integer
        Do Until Integer.TryParse(Ask(prompt), value)
            Console.WriteLine("Requires an integer value.")
        Loop
        Return value
    End Function

    ''' <summary>
    ''' The angle of the line p1-p2 from the X axis, in radians from 0 to 2 pi.
    ''' </summary>
    Public Function AngleFromXAxis(p1 As Double(), p2 As Double()) As Double
        Return CadEntity.Direction(p1, p2)
    End Function
End Class
