''' <summary>
''' Arithmetic contract in which each operator takes and returns IMath. Values can also be
''' converted, formatted, ordered, compared for equality and read back as Int32 or Double.
''' </summary>
Friend Interface IMath
    Inherits IFormattable, IComparable(Of IMath), IEquatable(Of IMath)
    ReadOnly Property Range() As Integer
    Function op_Addition(ByVal x As IMath) As IMath
    Function op_Subtraction(ByVal x As IMath) As IMath
    Function op_Multiply(ByVal x As IMath) As IMath
    Function op_Division(ByVal x As IMath) As IMath
    Function op_Modulus(ByVal x As IMath) As IMath
    Function op_UnaryNegation() As IMath '-x
    Function Convert(ByVal x As IMath) As IMath
    Function ToInt32() As Integer
    Function ToDouble() As Double
End Interface
