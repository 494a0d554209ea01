''' <summary>
''' Represents a 3-dimensional vector.
''' </summary>
''' <remarks></remarks>
Public Structure Vector
    ''' <summary>
    ''' Components are single precision. Every operator below returns a new vector and leaves its
    ''' operands unchanged.
    ''' </summary>
    Public X, Y, Z As Single

    Public Sub New(ByVal x_ As Single, ByVal y_ As Single, ByVal z_ As Single)
        X = x_
        Y = y_
        Z = z_
    End Sub

    ''' <summary>
    ''' Numbers go through NumToStr, so (1,2,3) becomes "(X=1.000000,Y=2.000000,Z=3.000000)" in any
    ''' locale.
    ''' </summary>
    Public Function ToPropertyString() As String
        Return "(X=" & NumToStr(X) & ",Y=" & NumToStr(Y) & ",Z=" & NumToStr(Z) & ")"
    End Function
    Public Function ToT3DString() As String
        Return NumToStr(X) & "," & NumToStr(Y) & "," & NumToStr(Z)
    End Function

    Public Function IsWeird() As Boolean
        Return IsNumWeird(X) Or IsNumWeird(Y) Or IsNumWeird(Z)
    End Function

    Public Shared Operator =(ByVal lhs As Vector, ByVal rhs As Vector) As Boolean
        ' Compares components exactly, with no tolerance. A NaN component makes a vector unequal
        ' even to itself.
        Return lhs.X = rhs.X And lhs.Y = rhs.Y And lhs.Z = rhs.Z
    End Operator
    Public Shared Operator <>(ByVal lhs As Vector, ByVal rhs As Vector) As Boolean
        Return Not (lhs = rhs)
    End Operator
    '"Add these two and return the result"
    Public Shared Operator +(ByVal lhs As Vector, ByVal rhs As Vector) As Vector
        Return New Vector(lhs.X + rhs.X, lhs.Y + rhs.Y, lhs.Z + rhs.Z)
    End Operator
    '"Subtract these two and return the result"
    Public Shared Operator -(ByVal lhs As Vector, ByVal rhs As Vector) As Vector
        Return New Vector(lhs.X - rhs.X, lhs.Y - rhs.Y, lhs.Z - rhs.Z)
    End Operator
    '"Scale this vector by a number"
    Public Shared Operator *(ByVal lhs As Vector, ByVal rhs As Single) As Vector
        Return New Vector(lhs.X * rhs, lhs.Y * rhs, lhs.Z * rhs)
    End Operator
    'shortcut because multiplication is commutative
    Public Shared Operator *(ByVal lhs As Single, ByVal rhs As Vector) As Vector
        Return New Vector(lhs * rhs.X, lhs * rhs.Y, lhs * rhs.Z)
    End Operator
    'shortcut because division is the same as mutliply by inverse
    Public Shared Operator /(ByVal lhs As Vector, ByVal rhs As Single) As Vector
        ' Dividing by 0 follows floating-point rules and yields infinities or NaN rather than
        ' throwing.
        Return New Vector(lhs.X / rhs, lhs.Y / rhs, lhs.Z / rhs)
    End Operator
    ''' <summary>
    ''' Example: Cross((1,0,0),(0,1,0)) gives (0,0,1).
    ''' </summary>
    Public Shared Function Cross(ByVal v1 As Vector, ByVal v2 As Vector) As Vector
        Return New Vector(v1.Y * v2.Z - v1.Z * v2.Y, _
                          v1.Z * v2.X - v1.X * v2.Z, _
                          v1.X * v2.Y - v1.Y * v2.X)
    End Function
    Public Shared Function Dot(ByVal v1 As Vector, ByVal v2 As Vector) As Single
        Return v1.X * v2.X + v1.Y * v2.Y + v1.Z * v2.Z
    End Function
    Public Function Normalized() As Vector
        ' The length is taken in Double. The zero vector gives 0 / 0, so every component comes out
        ' NaN.
        Dim len As Double = Math.Sqrt(X * X + Y * Y + Z * Z)
        Return New Vector(CType(X / len, Single), CType(Y / len, Single), CType(Z / len, Single))
    End Function
    Public ReadOnly Property Length() As Single
        Get
            ' Uses the same formula as Normalized, narrowed to Single.
            Return CType(Math.Sqrt(X * X + Y * Y + Z * Z), Single)
        End Get
    End Property
End Structure
