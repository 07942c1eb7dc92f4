' Represents an integer of any size, kept in str as the invariant decimal string of a BigInteger.
' Every constructor writes that canonical form, so CompareTo and ToString can parse str back with
' BigInteger.Parse. Text is read in decimal, hexadecimal or binary and written in any of the
' three, with StaticDefaults.DefaultBase used when no base is given. The attribute names
' LicenseProviderForMuPAL as the provider LicenseManager uses for this type.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComVisible(False), LicenseProvider(GetType(LicenseProviderForMuPAL))> _
Partial Public NotInheritable Class MuPAL
    Implements IComparable(Of MuPAL), IEquatable(Of MuPAL), IComparable, IFormattable

#Region "Definitions"


    ''' <summary>
    ''' The values double as indexes into digitPatterns and as positions in Enum.GetNames, and
    ''' ToString relies on both.
    ''' </summary>
    Public Enum Base As Integer
        Dec = 0
        Hex = 1
        Bin = 2
    End Enum


#End Region


#Region "Members"

    Private Shared mupalAssemblyInfo As Reflection.Assembly

    Private str As String

#End Region

#Region "Constructors"

    Shared Sub New()
        InitializeShared()
    End Sub

    Public Sub New()
        Initialize()
    End Sub

    Public Sub New(ByVal s As String)
        Me.SetValue(s)
    End Sub

    Public Sub New(ByVal arr As Byte())
        Me.SetValue(arr)
    End Sub

    Public Sub New(ByVal m As MuPAL)
        Me.SetValue(m)
    End Sub

    Public Sub New(ByVal s As String, ByVal base As Base)
        Me.SetValue(s, base)
    End Sub

#End Region

#Region "Values"

    ''' <summary>
    ''' The digits each base reads, indexed by the base's integer value.
    ''' </summary>
    Private Shared ReadOnly digitPatterns As String() = {"[0-9]", "[0-9A-Fa-f]", "[01]"}

    Private Shared Sub InitializeShared()
        mupalAssemblyInfo = GetType(MuPAL).Assembly
    End Sub

    Private Sub Initialize()
        str = "0"
    End Sub

    Private Sub SetValue(ByVal s As String)
        Me.SetValue(s, StaticDefaults.DefaultBase)
    End Sub

    Private Sub SetValue(ByVal arr As Byte())
        ' The array is read as little-endian two's complement, so {&HFF} gives -1 while {&HFF, 0}
        ' gives 255.
        str = New BigInteger(arr).ToString(CultureInfo.InvariantCulture)
    End Sub

    Private Sub SetValue(ByVal m As MuPAL)
        str = m.str
    End Sub

    ''' <summary>
    ''' Reads an optional minus sign and the digits of the base, leading zeros allowed.
    ''' </summary>
    Private Sub SetValue(ByVal s As String, ByVal numberBase As Integer)
        ' The pattern is anchored with \A and \z, so the whole string must be one optional sign
        ' followed by digits of the base.
        If s Is Nothing OrElse Not Regex.IsMatch(s, "\A-?" & digitPatterns(numberBase) & "+\z") Then
            Throw New FormatException("Not a number in base " & CType(numberBase, Base).ToString() & ": " & s)
        End If
        Dim digits As String = s.TrimStart("-"c)
        Dim value As BigInteger = BigInteger.Zero
        Select Case numberBase
            Case Base.Dec
                value = BigInteger.Parse(digits, CultureInfo.InvariantCulture)
            Case Base.Hex
                ' The leading 0 stops AllowHexSpecifier from reading a high first digit as a sign:
                ' "FF" parses as 255 rather than -1.
                value = BigInteger.Parse("0" & digits, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
            Case Else
                For Each digit As Char In digits
                    ' Folds binary digits left to right: "101" gives 1, then 2, then 5.
                    value = value * 2 + (AscW(digit) - AscW("0"c))
                Next
        End Select
        ' The sign is applied after the digits are read, so "-0" stores "0".
        If s.StartsWith("-") Then value = -value
        str = value.ToString(CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Orders by numeric value; Nothing sorts below every value.
    ''' </summary>
    Public Function CompareTo(ByVal other As MuPAL) As Integer Implements IComparable(Of MuPAL).CompareTo
        If other Is Nothing Then Return 1
        ' Both strings are parsed on each call, and Math.Sign limits the result to -1, 0 or 1.
        Return Math.Sign(BigInteger.Compare(BigInteger.Parse(str, CultureInfo.InvariantCulture), BigInteger.Parse(other.str, CultureInfo.InvariantCulture)))
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' DirectCast passes Nothing through, which yields 1, but it throws InvalidCastException
        ' for an object that is not a MuPAL.
        Return Me.CompareTo(DirectCast(obj, MuPAL))
    End Function

    Public Overloads Function Equals(ByVal other As MuPAL) As Boolean Implements IEquatable(Of MuPAL).Equals
        Return Me.CompareTo(other) = 0
    End Function

    ''' <summary>
    ''' The format names a Base in any case; Nothing or empty means the default base.
    ''' A negative value is a minus sign and the digits of its magnitude.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
        Dim numberBase As Integer = StaticDefaults.DefaultBase
        If Not String.IsNullOrEmpty(format) Then
            ' GetNames lists names in value order. After ProperCase, "hex" or "HEX" becomes "Hex",
            ' whose index 1 matches Base.Hex.
            numberBase = Array.IndexOf([Enum].GetNames(GetType(Base)), StrConv(format, VbStrConv.ProperCase))
            If numberBase < 0 Then Throw New FormatException("Not a name of MuPAL.Base: " & format)
        End If
        Dim value As BigInteger = BigInteger.Parse(str, CultureInfo.InvariantCulture)
        Dim magnitude As BigInteger = BigInteger.Abs(value)
        Dim digits As String
        Select Case numberBase
            Case Base.Dec
                digits = magnitude.ToString(CultureInfo.InvariantCulture)
            Case Base.Hex
                ' 255 formats as "0FF", because BigInteger adds a 0 so the high digit is not read
                ' as a sign. The TrimStart below removes it.
                digits = magnitude.ToString("X", CultureInfo.InvariantCulture)
            Case Else
                ' The bytes are reversed to big-endian and each is written as 8 bits: 5 gives
                ' "00000101", which is trimmed to "101".
                Dim bytes As Byte() = magnitude.ToByteArray()
                Array.Reverse(bytes)
                digits = String.Concat(Array.ConvertAll(bytes, Function(b) Convert.ToString(b, 2).PadLeft(8, "0"c)))
        End Select
        digits = digits.TrimStart("0"c)
        If digits.Length = 0 Then digits = "0"
        If value.Sign < 0 Then digits = "-" & digits
        Return digits
    End Function

#End Region

    Partial Friend NotInheritable Class StaticDefaults
        ''' <summary>
        ''' It is shared and assignable, so changing it alters the base for every single-argument
        ''' string constructor and for every empty format.
        ''' </summary>
        Friend Shared DefaultBase As Integer

        Public Sub New()
        End Sub

        Shared Sub New()
            InitializeDefaults()
        End Sub

        Private Shared Sub InitializeDefaults()
            DefaultBase = Base.Dec
        End Sub
    End Class

End Class
