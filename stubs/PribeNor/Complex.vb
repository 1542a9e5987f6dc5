' Stand-in for the PribeNor library, which no registry serves: only the Complex members that
' TransferFunctions.vb and XO3_Functions.vb call. The arithmetic is handed on to
' System.Numerics.Complex.

''' <summary>
''' A complex number. Its default value is zero.
''' </summary>
Public Structure Complex
    Private ReadOnly Value As System.Numerics.Complex

    Public Sub New(ByVal Real As Double, ByVal Imag As Double)
        Value = New System.Numerics.Complex(Real, Imag)
    End Sub

    Private Sub New(ByVal Value As System.Numerics.Complex)
        Me.Value = Value
    End Sub

    Public ReadOnly Property Real As Double
        Get
            Return Value.Real
        End Get
    End Property

    Public ReadOnly Property Imag As Double
        Get
            Return Value.Imaginary
        End Get
    End Property

    Public Shared Function Abs(ByVal c As Complex) As Double
        Return System.Numerics.Complex.Abs(c.Value)
    End Function

    Public Shared Operator +(ByVal lhs As Complex, ByVal rhs As Complex) As Complex
        Return New Complex(lhs.Value + rhs.Value)
    End Operator

    Public Shared Operator -(ByVal lhs As Complex, ByVal rhs As Complex) As Complex
        Return New Complex(lhs.Value - rhs.Value)
    End Operator

    Public Shared Operator *(ByVal lhs As Complex, ByVal rhs As Complex) As Complex
        Return New Complex(lhs.Value * rhs.Value)
    End Operator

    Public Shared Operator /(ByVal lhs As Complex, ByVal rhs As Complex) As Complex
        Return New Complex(lhs.Value / rhs.Value)
    End Operator

    ''' <summary>
    ''' A real number as a complex one, so that expressions such as 1 + Yc / R1 compile.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal Real As Double) As Complex
        Return New Complex(Real, 0)
    End Operator
End Structure
