''' <summary>
''' Pairs a looked-up value with a flag saying whether the lookup succeeded.
''' </summary>
Public Class JSONRval
    Public ReadOnly Rval As JSONValue
    Public ReadOnly Found As Boolean

    Public Sub New(pRval As JSONValue, pFound As Boolean)
        Rval = pRval
        Found = pFound
    End Sub

End Class
