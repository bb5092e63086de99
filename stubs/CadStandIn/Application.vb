' A stand-in for the CAD program's application object, not the CAD: it lets ToCAD run without one.
''' <summary>
''' Found by CreateObject through its ProgId. Every application object made in a process shares
''' one drawing, as one running CAD would.
''' </summary>
<System.Runtime.InteropServices.ProgId("AutoCAD.Application")>
Public Class CadApplication
    Public Visible As Boolean
    Private Shared Session As CadDocument

    Public ReadOnly Property ActiveDocument As CadDocument
        Get
            If Session Is Nothing Then
                Session = New CadDocument
                ' As a CAD does on opening a drawing, acaddoc.lsp in the working folder is evaluated.
                If IO.File.Exists("acaddoc.lsp") Then Session.SendCommand(IO.File.ReadAllText("acaddoc.lsp"))
            End If
            Return Session
        End Get
    End Property
End Class
