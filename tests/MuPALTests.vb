''' <summary>
''' Checks MuPAL through its public surface only: each test builds values from text, bytes, a copy
''' or nothing, then asserts on their decimal, hex or binary formatting, ordering and equality. The
''' shared Dec helper turns every value into decimal text, so most tests compare strings rather than
''' fields. Parse failures and unknown format names are expected to throw FormatException.
''' </summary>
Public Class MuPALTests

    ''' <summary>
    ''' A null provider is passed so only the format name decides the output.
    ''' </summary>
    Private Shared Function Dec(ByVal m As MuPAL) As String
        Return m.ToString("Dec", Nothing)
    End Function

    <Fact>
    Public Sub ReadsTextInEachBase()
        Assert.Equal("255", Dec(New MuPAL("255")))
        Assert.Equal("255", Dec(New MuPAL("255", MuPAL.Base.Dec)))
        Assert.Equal("255", Dec(New MuPAL("FF", MuPAL.Base.Hex)))
        Assert.Equal("255", Dec(New MuPAL("11111111", MuPAL.Base.Bin)))
    End Sub

    <Fact>
    Public Sub ReadsBytesCopiesAndDefaultsToZero()
        ' The last byte carries the sign: the trailing zero keeps 0xFF positive (255), while the
        ' lone 0xFF reads as -1.
        Assert.Equal("255", Dec(New MuPAL(New Byte() {&HFF, 0})))
        Assert.Equal("-1", Dec(New MuPAL(New Byte() {&HFF})))
        Dim original As New MuPAL("-42")
        Assert.Equal("-42", Dec(New MuPAL(original)))
        Assert.Equal("0", Dec(New MuPAL()))
    End Sub

    <Fact>
    Public Sub OrdersAndComparesByValue()
        Dim small As New MuPAL("-300")
        Dim large As New MuPAL("FF", MuPAL.Base.Hex)
        Assert.Equal(-1, small.CompareTo(large))
        Assert.Equal(1, large.CompareTo(small))
        Assert.Equal(0, large.CompareTo(CObj(New MuPAL("255"))))
        Assert.True(large.Equals(New MuPAL("11111111", MuPAL.Base.Bin)))
        Assert.False(large.Equals(small))
    End Sub

    <Fact>
    Public Sub FormatsInEachBase()
        Dim m As New MuPAL("255")
        ' Format names match in any case ("hEX" gives FF), and the bare {0} falls back to decimal.
        Assert.Equal("255 FF 11111111 255 FF", String.Format("{0:Dec} {0:Hex} {0:Bin} {0} {0:hEX}", m))
        Dim writer As New IO.StringWriter()
        ' Write(Object) goes through ToString, which is expected to give decimal.
        writer.Write(m)
        Assert.Equal("255", writer.ToString())
        Assert.Throws(Of FormatException)(Function() m.ToString("Oct", Nothing))
    End Sub

    <Fact>
    Public Sub KeepsNegativesAndDropsLeadingZeros()
        Dim m As New MuPAL("-000255")
        Assert.Equal("-255 -FF -11111111", String.Format("{0:Dec} {0:Hex} {0:Bin}", m))
        ' No negative zero: "-0" must print as "0".
        Assert.Equal("0", Dec(New MuPAL("-0")))
        Assert.Equal("1", Dec(New MuPAL("0001", MuPAL.Base.Bin)))
        ' A leading hex zero is only padding and does not mark a sign, so "080" is 8×16 = 128.
        Assert.Equal("128", Dec(New MuPAL("080", MuPAL.Base.Hex)))
    End Sub

    <Fact>
    Public Sub ReadsHexInEitherCase()
        Assert.Equal("43981", Dec(New MuPAL("abCD", MuPAL.Base.Hex)))
    End Sub

    <Theory>
    <InlineData("", MuPAL.Base.Dec)>
    <InlineData("12a", MuPAL.Base.Dec)>
    <InlineData("1-2", MuPAL.Base.Dec)>
    <InlineData("5" & vbLf, MuPAL.Base.Dec)>
    <InlineData("-", MuPAL.Base.Hex)>
    <InlineData("FG", MuPAL.Base.Hex)>
    <InlineData("", MuPAL.Base.Bin)>
    <InlineData("102", MuPAL.Base.Bin)>
    Public Sub RefusesEmptyOrMalformedText(ByVal text As String, ByVal numberBase As MuPAL.Base)
        ' Empty text, a lone sign, a misplaced sign, a trailing newline and digits outside the
        ' base must all throw.
        Assert.Throws(Of FormatException)(Function() New MuPAL(text, numberBase))
    End Sub

    <Fact>
    Public Sub SortsNothingBelowEveryValue()
        Dim m As New MuPAL("-99999999999999999999")
        ' Nothing ranks below every value, even one far past the 64-bit range.
        Assert.Equal(1, m.CompareTo(CType(Nothing, MuPAL)))
        Assert.Equal(1, m.CompareTo(CObj(Nothing)))
        Assert.False(m.Equals(CType(Nothing, MuPAL)))
    End Sub

    <Fact>
    Public Sub RoundTripsThroughEveryBase()
        ' A signed value wider than 64 bits must survive the trip from hex to binary and back to
        ' decimal.
        Dim original As New MuPAL("-123456789012345678901234567890")
        Dim viaHex As New MuPAL(original.ToString("Hex", Nothing), MuPAL.Base.Hex)
        Dim viaBin As New MuPAL(viaHex.ToString("Bin", Nothing), MuPAL.Base.Bin)
        Dim viaDec As New MuPAL(viaBin.ToString("Dec", Nothing), MuPAL.Base.Dec)
        Assert.True(original.Equals(viaDec))
    End Sub

End Class
