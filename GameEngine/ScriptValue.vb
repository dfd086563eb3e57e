''' <summary>
''' Wraps one script value of any kind: numbers are held as private IMath structures, integer or
''' real, while strings, collections and other objects are stored as given. Arithmetic lives in the
''' IMath types. When two numbers meet, the one with the smaller Range is converted through the
''' wider one's Convert, so mixing integer and real gives a real. Conversion operators and the As
''' methods read the value back, and the numeric ones need an IMath inside. Equality and hashing go
''' through the wrapped value, so numerically equal integers and reals compare and hash alike.
''' </summary>
Public Structure ScriptValue
    Private v As Object

    Public Sub New(ByVal value As ScriptValue)
        v = value.v
    End Sub

    Friend Sub New(ByVal value As IMath)
        v = value
    End Sub

    Public Sub New(ByVal value As Integer)
        v = New MyInteger(value)
    End Sub

    Public Sub New(ByVal value As Double)
        v = New MyReal(value)
    End Sub

    ''' <summary>
    ''' Booleans are stored as integers, True as -1 and False as 0. AsBoolean treats any nonzero
    ''' number as True.
    ''' </summary>
    Public Sub New(ByVal value As Boolean)
        If value Then
            v = New MyInteger(-1)
        Else
            v = New MyInteger(0)
        End If
    End Sub

    Public Sub New(ByVal value As String)
        v = value
    End Sub

    Public Sub New(ByVal value As ICollection(Of ScriptValue))
        v = value
    End Sub

    ''' <summary>
    ''' Only the numeric and Boolean constructors, or an IMath, give a value that AsInt32, AsDouble
    ''' and AsBoolean can read. A boxed number passed here is kept as a plain object.
    ''' </summary>
    Public Sub New(ByVal value As Object)
        v = value
    End Sub

    Public ReadOnly Property Instance As Object
        Get
            Return v
        End Get
    End Property

    ''' <summary>
    ''' Integer number. Its Range of 65536 only ranks it below MyReal when the result type is chosen
    ''' and does not limit the stored value.
    ''' </summary>
    Private Structure MyInteger
        Implements GameEngine.IMath

        Public Sub New(ByVal v As Integer)
            Me.v = v
        End Sub

        Public Sub New(ByVal v As IMath)
            Me.v = v.ToInt32
        End Sub

        Public ReadOnly Property Range As Integer Implements IMath.Range
            Get
                Return NUMRANGE
            End Get
        End Property

        Public Const NUMRANGE As Integer = 65536
        Private v As Integer

        Public Function op_Addition(ByVal x As IMath) As IMath Implements IMath.op_Addition
            ' If x ranks no higher, it is read as an integer and the result stays integer.
            ' Otherwise this value is converted to x's type and the operation repeats there: 3 +
            ' real 0.5 becomes real 3.0 + 0.5 = 3.5.
            If x.Range <= NUMRANGE Then Return New MyInteger(v + x.ToInt32)
            Return x.Convert(Me).op_Addition(x)
        End Function

        Public Function op_Subtraction(ByVal x As IMath) As IMath Implements IMath.op_Subtraction
            If x.Range <= NUMRANGE Then Return New MyInteger(v - x.ToInt32)
            Return x.Convert(Me).op_Subtraction(x)
        End Function

        Public Function op_Multiply(ByVal x As IMath) As IMath Implements IMath.op_Multiply
            If x.Range <= NUMRANGE Then Return New MyInteger(v * x.ToInt32)
            Return x.Convert(Me).op_Multiply(x)
        End Function

        Public Function op_Division(ByVal x As IMath) As IMath Implements IMath.op_Division
            ' Integer division truncates toward zero, so 7 by 2 gives 3 and -7 by 2 gives -3. A
            ' zero divisor raises DivideByZeroException.
            If x.Range <= NUMRANGE Then Return New MyInteger(v \ x.ToInt32)
            Return x.Convert(Me).op_Division(x)
        End Function

        Public Function op_Modulus(ByVal x As IMath) As IMath Implements IMath.op_Modulus
            ' Mod takes the sign of the dividend: -7 Mod 2 gives -1.
            If x.Range <= NUMRANGE Then Return New MyInteger(v Mod x.ToInt32)
            Return x.Convert(Me).op_Modulus(x)
        End Function

        Public Function op_UnaryNegation() As IMath Implements IMath.op_UnaryNegation
            Return New MyInteger(-v)
        End Function

        Public Function CompareTo(ByVal other As IMath) As Integer _
            Implements System.IComparable(Of IMath).CompareTo
            ' Uses the same ranking rule as the arithmetic, so integer 2 against real 2.5 is
            ' compared as reals and gives -1.
            If other.Range <= NUMRANGE Then Return v.CompareTo(other.ToInt32)
            Return other.Convert(Me).CompareTo(other)
        End Function

        Public Function Convert(ByVal x As IMath) As IMath Implements IMath.Convert
            Return New MyInteger(x.ToInt32)
        End Function

        Public Function ToInt32() As Integer Implements IMath.ToInt32
            Return v
        End Function

        Public Function ToDouble() As Double Implements IMath.ToDouble
            Return v
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Anything but an IMath is not equal. Comparison goes through CompareTo, so integer 2
            ' equals real 2.0.
            Return TypeOf obj Is IMath AndAlso Me.CompareTo(DirectCast(obj, IMath)) = 0
        End Function

        Public Function EqualsIF(ByVal other As IMath) As Boolean _
            Implements System.IEquatable(Of IMath).Equals
            Return Me.CompareTo(other) = 0
        End Function

        Public Overrides Function ToString() As String
            Return v.ToString
        End Function

        Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String _
            Implements IFormattable.ToString
            Return v.ToString(format, formatProvider)
        End Function

    End Structure

    ''' <summary>
    ''' Real number. Its Range of 2^24 ranks it above MyInteger, so any operation with an integer is
    ''' done in reals.
    ''' </summary>
    Private Structure MyReal
        Implements GameEngine.IMath

        Public Sub New(ByVal v As Double)
            Me.v = v
        End Sub


        Public Sub New(ByVal v As IMath)
            Me.v = v.ToDouble
        End Sub

        Public ReadOnly Property Range As Integer Implements IMath.Range
            Get
                Return NUMRANGE
            End Get
        End Property

        Public Const NUMRANGE As Integer = 2 ^ 24
        Private v As Double

        Public Function op_Addition(ByVal x As IMath) As IMath Implements IMath.op_Addition
            If x.Range <= NUMRANGE Then Return New MyReal(v + x.ToDouble)
            Return x.Convert(Me).op_Addition(x)

        End Function

        Public Function op_Subtraction(ByVal x As IMath) As IMath Implements IMath.op_Subtraction
            If x.Range <= NUMRANGE Then Return New MyReal(v - x.ToDouble)
            Return x.Convert(Me).op_Subtraction(x)
        End Function

        Public Function op_Multiply(ByVal x As IMath) As IMath Implements IMath.op_Multiply
            If x.Range <= NUMRANGE Then Return New MyReal(v * x.ToDouble)
            Return x.Convert(Me).op_Multiply(x)
        End Function

        Public Function op_Division(ByVal x As IMath) As IMath Implements IMath.op_Division
            ' Real division follows Double rules: dividing by zero gives infinity or NaN instead
            ' of an exception.
            If x.Range <= NUMRANGE Then Return New MyReal(v / x.ToDouble)
            Return x.Convert(Me).op_Division(x)
        End Function

        Public Function op_Modulus(ByVal x As IMath) As IMath Implements IMath.op_Modulus
            ' Double Mod keeps the fraction: 7.5 Mod 2 gives 1.5.
            If x.Range <= NUMRANGE Then Return New MyReal(v Mod x.ToDouble)
            Return x.Convert(Me).op_Modulus(x)
        End Function

        Public Function op_UnaryNegation() As IMath Implements IMath.op_UnaryNegation
            Return New MyReal(-v)
        End Function

        Public Function CompareTo(ByVal other As IMath) As Integer _
            Implements IComparable(Of IMath).CompareTo
            If other.Range <= NUMRANGE Then Return v.CompareTo(other.ToDouble)
            Return other.Convert(Me).CompareTo(other)
        End Function

        Public Function Convert(ByVal x As IMath) As IMath Implements IMath.Convert
            Return New MyReal(x.ToDouble)
        End Function

        Public Function ToInt32() As Integer Implements IMath.ToInt32
            ' Truncation drops the fraction toward zero: 2.9 gives 2 and -2.9 gives -2.
            Return Math.Truncate(v)
        End Function

        Public Function ToDouble() As Double Implements IMath.ToDouble
            Return v
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is IMath AndAlso Me.CompareTo(DirectCast(obj, IMath)) = 0
        End Function

        Public Function EqualsIF(ByVal other As IMath) As Boolean _
            Implements System.IEquatable(Of IMath).Equals
            Return Me.CompareTo(other) = 0
        End Function

        Public Overrides Function ToString() As String
            Return v.ToString
        End Function

        Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String _
            Implements IFormattable.ToString
            Return v.ToString(format, formatProvider)
        End Function

    End Structure

    Public Shared Widening Operator CType(ByVal v As Integer) As ScriptValue
        Return New ScriptValue(v)
    End Operator

    Public Shared Widening Operator CType(ByVal v As Double) As ScriptValue
        Return New ScriptValue(v)
    End Operator

    Public Shared Widening Operator CType(ByVal v As Boolean) As ScriptValue
        Return New ScriptValue(v)
    End Operator

    Public Shared Widening Operator CType(ByVal v As String) As ScriptValue
        Return New ScriptValue(v)
    End Operator

    ''' <summary>
    ''' These narrowing conversions go through the As methods, so a wrapped value of the wrong kind
    ''' fails with InvalidCastException. A string converted to Integer is one such case.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal value As ScriptValue) As Integer
        Return value.AsInt32
    End Operator

    Public Shared Narrowing Operator CType(ByVal value As ScriptValue) As Double
        Return value.AsDouble
    End Operator

    Public Shared Narrowing Operator CType(ByVal value As ScriptValue) As Boolean
        Return value.AsBoolean
    End Operator

    Public Shared Narrowing Operator CType(ByVal value As ScriptValue) As String
        Return value.AsString
    End Operator

    Public Function AsInt32() As Integer
        Return DirectCast(v, IMath).ToInt32
    End Function

    Public Function AsDouble() As Double
        Return DirectCast(v, IMath).ToDouble
    End Function

    Public Function AsBoolean() As Boolean
        ' The number is read as a real, so 0.1 is True and 0 or 0.0 is False.
        Return DirectCast(v, IMath).ToDouble <> 0
    End Function

    ''' <summary>
    ''' Works for every kind of wrapped value through its own ToString. Numbers format as their
    ''' underlying Integer or Double.
    ''' </summary>
    Public Function AsString() As String
        Return v.ToString
    End Function

    Public Function AsCollection() As ICollection(Of ScriptValue)
        ' Casts the wrapped reference, so a wrapped string or number is not a collection and the
        ' cast fails.
        Return CType(v, ICollection(Of ScriptValue))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Numbers hash by their value as a real, so ScriptValue(2) and ScriptValue(2.0) agree.
        If TypeOf v Is IMath Then Return DirectCast(v, IMath).ToDouble.GetHashCode
        Return v.GetHashCode
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' obj is converted to ScriptValue first, then the wrapped values' Equals decides. Numbers
        ' use the CompareTo-based equality of the IMath types, and strings compare by content.
        Return v.Equals(CType(obj, ScriptValue).v)
    End Function

    Public Overloads Function Equals(ByVal sv As ScriptValue) As Boolean
        Return v.Equals(sv.v)
    End Function

    Public Overrides Function ToString() As String
        Return v.ToString
    End Function

End Structure
