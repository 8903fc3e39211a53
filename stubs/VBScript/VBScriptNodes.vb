' Stand-in for the Windows VBScript engine (vbscript.dll), which cannot be had here: the parsed
' form of a script, statements and expressions, that VBScriptEngine runs.
Namespace VBScript

    Friend MustInherit Class Expr
    End Class

    Friend Class LiteralExpr
        Inherits Expr
        Public Value As Object
    End Class

    Friend Class NameExpr
        Inherits Expr
        Public Name As String
    End Class

    Friend Class MemberExpr
        Inherits Expr
        Public Target As Expr
        Public Name As String
    End Class

    ''' <summary>
    ''' A call, an array index or a default-member access: Target(Args). A Nothing argument is
    ''' one left out.
    ''' </summary>
    Friend Class CallExpr
        Inherits Expr
        Public Target As Expr
        Public Args As New List(Of Expr)
        Public HasParentheses As Boolean
    End Class

    ''' <summary>
    ''' The object of the innermost With block.
    ''' </summary>
    Friend Class WithTargetExpr
        Inherits Expr
    End Class

    Friend Class UnaryExpr
        Inherits Expr
        Public Op As String
        Public Operand As Expr
    End Class

    Friend Class BinaryExpr
        Inherits Expr
        Public Op As String
        Public Left As Expr
        Public Right As Expr
    End Class

    Friend MustInherit Class Statement
        Public Line As Integer
        Public Column As Integer
        Public Text As String
    End Class

    Friend Class DimStatement
        Inherits Statement
        Public Names As New List(Of String)
        Public Bounds As New List(Of List(Of Expr))
        Public IsReDim As Boolean
        Public Preserve As Boolean
    End Class

    Friend Class AssignStatement
        Inherits Statement
        Public Target As Expr
        Public Value As Expr
        Public IsSet As Boolean
    End Class

    Friend Class CallStatement
        Inherits Statement
        Public Target As Expr
    End Class

    Friend Class IfStatement
        Inherits Statement
        Public Branches As New List(Of Tuple(Of Expr, List(Of Statement)))
        Public ElseBody As List(Of Statement)
    End Class

    Friend Class ForStatement
        Inherits Statement
        Public Variable As String
        Public From As Expr
        Public To_ As Expr
        Public Step_ As Expr
        Public Body As List(Of Statement)
    End Class

    Friend Class ForEachStatement
        Inherits Statement
        Public Variable As String
        Public Collection As Expr
        Public Body As List(Of Statement)
    End Class

    Friend Class DoStatement
        Inherits Statement
        Public PreCondition As Expr
        Public PostCondition As Expr
        Public IsUntil As Boolean
        Public Body As List(Of Statement)
    End Class

    Friend Class SelectStatement
        Inherits Statement
        Public Subject As Expr
        Public Cases As New List(Of Tuple(Of List(Of Expr), List(Of Statement)))
        Public ElseBody As List(Of Statement)
    End Class

    Friend Class WithStatement
        Inherits Statement
        Public Target As Expr
        Public Body As List(Of Statement)
    End Class

    Friend Class ExitStatement
        Inherits Statement
        Public Kind As String
    End Class

    Friend Class OnErrorStatement
        Inherits Statement
        Public ResumeNext As Boolean
    End Class

    Friend Class Procedure
        Public Name As String
        Public IsFunction As Boolean
        ''' <summary>
        ''' Parameters keeps only names, because ParseProcedure drops ByVal and ByRef. So this stub
        ''' cannot tell the two apart, unlike VBScript, where ByRef is the default and ByVal hands
        ''' the procedure a copy.
        ''' </summary>
        Public Parameters As New List(Of String)
        Public Body As List(Of Statement)
    End Class

End Namespace
