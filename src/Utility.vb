' Wraps late-bound drawing-application objects behind typed members: TextStyle forwards property
' reads and writes to a wrapped object, Layers goes through Document.CadObj.Layers, and Utility
' offers shared prompts for points, strings, integers and entities. Utility.CadObj is shared state
' that must be assigned before its prompt methods run. The point, string and integer prompts
' swallow errors and return Nothing, an empty string or -1, so callers detect cancellation by
' those values. GetPointS chains GetPoint calls, and GetEntity reads its result back through a
' system variable after sending a command.
Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' 文本样式
''' </summary>
Public Class TextStyle
    ''' <summary>
    ''' Every property forwards here by late binding, so it must be set before any member is used.
    ''' </summary>
    Public CadObj As Object

    Sub New(ByVal inobj As Object)
        CadObj = inobj
    End Sub


    ''' <summary>
    ''' 样式名
    ''' </summary>
    Property Name() As String
        Get
            Return CadObj.Name
        End Get
        Set(ByVal Value As String)
            CadObj.Name = Value
        End Set
    End Property

    ''' <summary>
    ''' 大字体文件名 如：gbcbig.shx
    ''' </summary>
    Property BigFontFile() As String
        Get
            Return CadObj.BigFontFile
        End Get
        Set(ByVal Value As String)
            CadObj.BigFontFile = Value
        End Set
    End Property

    ''' <summary>
    ''' 字体文件 如：Tssdeng.shx 或 Times.ttf
    ''' </summary>
    Property FontFile() As String
        Get
            Return CadObj.FontFile
        End Get
        Set(ByVal Value As String)
            CadObj.FontFile = Value
        End Set
    End Property

    ''' <summary>
    ''' 字高设置为0.000表示不固定,字体指定为0,对应命令的控制台会有一行文字说明"文字高度"！
    ''' </summary>
    Property Height() As Double
        Get
            Return CadObj.Height
        End Get
        Set(ByVal Value As Double)
            CadObj.Height = Value
        End Set
    End Property

    ''' <summary>
    ''' 宽度比例
    ''' </summary>
    Property Width() As Double
        Get
            Return CadObj.Width
        End Get
        Set(ByVal Value As Double)
            CadObj.Width = Value
        End Set
    End Property

    ''' <summary>
    ''' 字体
    ''' </summary>
    Property Font() As FontType
        Get
            ' f starts with a Nothing typeface and both flags False; its fields are handed to
            ' GetFont, and f is returned as it stands afterwards.
            Dim f As FontType
            CadObj.GetFont(f.Typeface, f.Bold, f.Italic, 0, 0)
            Return f
        End Get
        Set(ByVal value As FontType)
            ' Passes the same two trailing zeros as the getter.
            CadObj.SetFont(value.Typeface, value.Bold, value.Italic, 0, 0)
        End Set
    End Property
End Class

''' <summary>
''' The one-argument constructor leaves Bold and Italic False.
''' </summary>
Public Structure FontType
    Public Typeface As String
    Public Bold As Boolean
    Public Italic As Boolean


    Public Sub New(ByVal nTypeface As String)
        Typeface = nTypeface
    End Sub


    Public Sub New(ByVal nTypeface As String, ByVal nBold As Boolean, ByVal nItalic As Boolean)
        Typeface = nTypeface
        Bold = nBold
        Italic = nItalic
    End Sub
End Structure

Public Class Utility
    ''' <summary>
    ''' Shared by all callers; GetPoint, AngleFromXAxis, GetString and GetInteger all need it
    ''' assigned first.
    ''' </summary>
    Public Shared CadObj As Object

    ''' <summary>
    ''' 命令行输入一点
    ''' </summary>
    ''' <param name="Txt">菜单提示</param>    
    Public Shared Function GetPoint(ByVal Txt As String) As Double()
        ' If the prompt raises an error, for example on cancel, o is never assigned and the method
        ' returns Nothing.
        On Error Resume Next
        Dim o As Object = CadObj.GetPoint(, Txt)
        If o IsNot Nothing Then
            ' Only the first three entries are copied into a fresh array indexed 0 to 2.
            Dim p(2) As Double : p(0) = o(0) : p(1) = o(1) : p(2) = o(2)
            Return p
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' 命令行输入一点
    ''' </summary>
    ''' <param name="Txt">菜单提示</param>    
    Public Shared Function GetPoint(ByVal pt As Object, ByVal Txt As String) As Double()
        On Error Resume Next
        Dim o As Object
        ' Unlike the other overload, pt is passed as the base point.
        o = CadObj.GetPoint(pt, Txt)
        If o IsNot Nothing Then
            Dim p(2) As Double : p(0) = o(0) : p(1) = o(1) : p(2) = o(2)
            Return p
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' 分步取点，一直到退出为止
    ''' </summary>
    Public Shared Function GetPointS() As List(Of Double())
        Dim l As New List(Of Double())
        Dim p As Object = GetPoint("指定第一点:")
        ' Stops at the first Nothing; if the first prompt yields nothing, an empty list is
        ' returned.
        While Not p Is Nothing
            l.Add(New Double(2) {p(0), p(1), p(2)})
            ' Each later prompt uses the previously picked point as its base point.
            p = GetPoint(p, "指定下一点")
        End While

        Return l
    End Function

    Public Shared Function GetEntity(Optional ByVal Prompt As String = "选择对象") As Entity
        Dim picked As Object = Nothing
        ' The Lisp expression first clears USERS1, then stores the picked entity's group 5 value
        ' (its handle) in USERS1; Prompt is embedded between escaped quotes.
        Dim cmd = "(Setvar ""USERS1"" """")(Setq A (Entget (Car (entsel """ & Prompt & """))))(Setvar ""USERS1"" (Cdr (Assoc 5 A)))"
        Document.SendCommand(cmd)
        Dim handle As String
        Dim Flag As Boolean = True
        ' Retries until GetVariable returns without throwing; an empty handle then means nothing
        ' was picked.
        While Flag
            Try
                handle = Document.GetVariable("USERS1")
                Flag = False
                If Not handle = "" Then
                    picked = Document.HandleToObject(handle)
                End If
            Catch

            End Try
        End While
        If Not picked Is Nothing Then
            Return picked
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' 计算和X轴的角度
    ''' </summary>
    ''' <param name="Spt">起点</param>
    ''' <param name="Ept">终点</param>
    Public Shared Function AngleFromXAxis(ByVal Spt As Double(), ByVal Ept As Double()) As Double
        ' Delegates directly, so errors from CadObj are not caught here.
        AngleFromXAxis = CadObj.AngleFromXAxis(Spt, Ept)
    End Function

    ''' <summary>
    ''' 获取用户在命令行输入的一个字符串。必须包含在双引号中.可避免路径名解释错误.
    ''' </summary>
    ''' <param name="Prompt">提示信息</param>
    Public Shared Function GetString(ByVal HasSpaces As Boolean, Optional ByVal Prompt As String = "输入文字:") As String
        ' Any error, including cancellation, returns an empty string.
        On Error GoTo L0
        GetString = CadObj.GetString(HasSpaces, Prompt)
        Exit Function
L0:
        Return ""
    End Function

    ''' <summary>
    ''' 获取用户在命令行输入的整数.
    ''' </summary>
    ''' <param name="Prompt">提示信息</param>
    Public Shared Function GetInteger(Optional ByVal Prompt As String = "输入数字:") As Integer
        ' Any error returns -1, the same value a typed -1 gives.
        On Error GoTo L0
        GetInteger = CadObj.GetInteger(Prompt)
        Exit Function
L0:
        Return -1
    End Function
End Class

Public Class Layers
    ''' <summary>
    ''' 获取图层数量
    ''' </summary>
    Public Shared ReadOnly Property Count() As Integer
        Get
            ' Read fresh from the document on every access.
            Return Document.CadObj.Layers.Count
        End Get
    End Property
    ''' <summary>
    ''' 根据序号获取图层
    ''' </summary>    
    ''' <param name="i">序号</param>
    Public Shared ReadOnly Property Item(ByVal i As Integer) As Layer
        Get
            ' An index the collection rejects jumps to L0 and yields Nothing.
            On Error GoTo L0
            Dim o As Object = Document.CadObj.Layers.Item(i)
            If Not o Is Nothing Then
                Return New Layer(o)
            Else
                Return Nothing
            End If

L0:
            Return Nothing
        End Get

    End Property

    Public Shared ReadOnly Property Item(ByVal n As String) As Layer
        Get
            ' A missing layer name raises an error that is turned into Nothing.
            On Error GoTo L0
            Dim o As Object = Document.CadObj.Layers.Item(n)
            If Not o Is Nothing Then
                Return New Layer(o)
            Else
                Return Nothing
            End If

L0:
            Return Nothing
        End Get
    End Property

    Public Shared Function Add(ByVal Name As String) As Layer
        ' No error handler here, so a failing Add propagates to the caller.
        Dim o = Document.CadObj.Layers.Add(Name)
        If Not o Is Nothing Then
            Return New Layer(o)
        Else
            Return Nothing
        End If
    End Function

End Class
