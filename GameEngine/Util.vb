Imports System.Globalization

''' <summary>
''' Text helpers shared by every part. Numbers are read with the invariant culture.
''' </summary>
Public Module Util
    ''' <summary>
    ''' Either side may be Nothing; two Nothing values are equal.
    ''' </summary>
    Function CaseInsensitiveEquals(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Decimal, or hex after "0x" read as 32 bits, so "0xFFFFFFFF" gives -1 and "-0x10" gives -16.
    ''' </summary>
    Function ParseInt32(ByVal s As String) As Integer
        If s.StartsWith("-0x") Then Return -ParseInt32(s.Substring(1))
        If s.StartsWith("0x") Then Return Integer.Parse(s.Substring(2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
        Return Integer.Parse(s, NumberStyles.Integer, CultureInfo.InvariantCulture)
    End Function

    Function ParseDouble(ByVal s As String) As Double
        Return Double.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

    Function TryParseInt32Dec(ByVal s As String, ByRef result As Integer) As Boolean
        Return Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, result)
    End Function

    ''' <summary>
    ''' Takes the hex digits only, without a "0x" prefix.
    ''' </summary>
    Function TryParseInt32Hex(ByVal s As String, ByRef result As Integer) As Boolean
        Return Integer.TryParse(s, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, result)
    End Function

    Function TryParseDouble(ByVal s As String, ByRef result As Double) As Boolean
        Return Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, result)
    End Function

    Function CombinePath(ByVal ParamArray parts() As String) As String
        Return System.IO.Path.Combine(parts)
    End Function

    ''' <summary>
    ''' Writes the parts joined into one Trace line.
    ''' </summary>
    Sub AppendToLog(ByVal ParamArray parts() As String)
        Trace.WriteLine(String.Concat(parts))
    End Sub
End Module
