''' <summary>
''' The smaller or larger of two values, for Integer, Double and late-bound Object values.
''' </summary>
Public Class CMath

    Public Shared Function Minimum(ByVal a As Integer, ByVal b As Integer) As Integer
        If a < b Then Return a
        Return b
    End Function

    Public Shared Function Minimum(ByVal a As Double, ByVal b As Double) As Double
        If a < b Then Return a
        Return b
    End Function

    ''' <summary>
    ''' Compares late-bound, so boxed numbers of any type can be given.
    ''' </summary>
    Public Shared Function Minimum(ByVal a As Object, ByVal b As Object) As Object
        If a < b Then Return a
        Return b
    End Function

    Public Shared Function Maximum(ByVal a As Integer, ByVal b As Integer) As Integer
        If a > b Then Return a
        Return b
    End Function

    Public Shared Function Maximum(ByVal a As Object, ByVal b As Object) As Object
        If a > b Then Return a
        Return b
    End Function

End Class
