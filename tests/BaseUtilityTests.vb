Imports System.IO
Imports VBLibraries.Utils
Imports VBLibraries.Utils.BaseUtility
Imports Xunit

Public Class ValidationTests
    <Fact>
    Public Sub BinaryAndHexadecimalStrings()
        ' An empty string counts as binary here but not as hexadecimal.
        Assert.True(BaseUtility.IsBinaryString("0110"))
        Assert.True(BaseUtility.IsBinaryString(""))
        Assert.False(BaseUtility.IsBinaryString("0120"))
        Assert.True(BaseUtility.IsHexadecimalString("09AF"))
        ' Lowercase hex digits are rejected.
        Assert.False(BaseUtility.IsHexadecimalString("0a"))
        Assert.False(BaseUtility.IsHexadecimalString(""))
    End Sub

    <Fact>
    Public Sub NumbersAndTheirBounds()
        Assert.True(BaseUtility.isNumber("-12"))
        Assert.False(BaseUtility.isNumber("12a"))
        Assert.False(BaseUtility.isNumber(""))
        ' Both bounds are inclusive, so 10 and 20 pass and 21 fails.
        Assert.True(BaseUtility.isNumber("10", 10, 20))
        Assert.True(BaseUtility.isNumber("20", 10, 20))
        Assert.False(BaseUtility.isNumber("21", 10, 20))
        Assert.False(BaseUtility.isNumber("x", 10, 20))
        ' A Nothing argument gives False instead of an exception.
        Assert.False(BaseUtility.isNumber(Nothing, 10, 20))
    End Sub

    <Fact>
    Public Sub PinAndVid()
        ' A PIN needs exactly 20 hex digits and may not be all F or all 0; 19 digits fail.
        Assert.True(BaseUtility.isPIN("0123456789ABCDEF0123"))
        Assert.False(BaseUtility.isPIN("FFFFFFFFFFFFFFFFFFFF"))
        Assert.False(BaseUtility.isPIN("00000000000000000000"))
        Assert.False(BaseUtility.isPIN("0123456789ABCDEF012"))
        Assert.False(BaseUtility.isPIN(Nothing))
        ' A VID needs exactly 12 hex digits and may not be all F.
        Assert.True(BaseUtility.isVID("0123456789AB"))
        Assert.False(BaseUtility.isVID("FFFFFFFFFFFF"))
        Assert.False(BaseUtility.isVID("0123456789A"))
        ' Only 12-digit runs of all 0 or all F count as corrupted; eleven F digits do not.
        Assert.True(BaseUtility.isVIDCorrupted("000000000000"))
        Assert.True(BaseUtility.isVIDCorrupted("FFFFFFFFFFFF"))
        Assert.False(BaseUtility.isVIDCorrupted("0123456789AB"))
        Assert.False(BaseUtility.isVIDCorrupted("FFFFFFFFFFF"))
    End Sub
End Class

Public Class HexTextTests
    <Fact>
    Public Sub SpacesAndByteOrder()
        ' The byte order is reversed: 12 34 AB becomes AB 34 12.
        Assert.Equal("AB3412", BaseUtility.SwapHexStringBytes("1234AB"))
        ' An odd digit count or a non-hex digit gives an empty string.
        Assert.Equal("", BaseUtility.SwapHexStringBytes("123"))
        Assert.Equal("", BaseUtility.SwapHexStringBytes("12G4"))
        ' Spaces are removed but the tab is kept.
        Assert.Equal("A" & vbTab & "B", BaseUtility.RemoveSpace(" A" & vbTab & "B "))
        Assert.Equal("", BaseUtility.RemoveSpace(Nothing))
        ' Spaces are dropped first, and then the digits are paired: 0A1B becomes "0A 1B".
        Assert.Equal("0A 1B", BaseUtility.AddSpaceToHexString("0A1 B"))
        Assert.Equal("", BaseUtility.AddSpaceToHexString("0A1"))
        Assert.Equal("", BaseUtility.AddSpaceToHexString("0Z"))
    End Sub

    <Fact>
    Public Sub SpaceSeparatedHexToArrays()
        ' Each token is cut into two-digit bytes, and a lone trailing digit becomes its own byte:
        ' ABC gives AB and 0C, and 1 gives 01.
        Assert.Equal(New Byte() {&HAB, &HC, &H1}, Convert.StringOfHexSeparatedBySpaceToByteArray("ABC 1"))
        ' The test expects AGB to give the single byte AB.
        Assert.Equal(New Byte() {&HAB}, Convert.StringOfHexSeparatedBySpaceToByteArray("AGB"))
        ' Input with no tokens gives Nothing rather than an empty array.
        Assert.Null(Convert.StringOfHexSeparatedBySpaceToByteArray("  "))
        Assert.Null(Convert.StringOfHexSeparatedBySpaceToByteArray(""))
        ' Tokens are cut into eight-digit values: 23456789A gives 23456789 and then A.
        Assert.Equal(New ULong() {1, &H23456789UL, &HA}, Convert.StringOfHexSeparatedBySpaceToUlongArray("1 23456789A"))
        ' Unlike the byte version, one bad digit makes the whole result Nothing.
        Assert.Null(Convert.StringOfHexSeparatedBySpaceToUlongArray("1 AG"))
        Assert.Null(Convert.StringOfHexSeparatedBySpaceToUlongArray(""))
    End Sub

    <Fact>
    Public Sub PlainHexToBytesAndText()
        Assert.Equal(New Byte() {&HA, &H1B}, Convert.StringOfHexToByteArray("0A1B"))
        Assert.Null(Convert.StringOfHexToByteArray("0A1G"))
        Assert.Null(Convert.StringOfHexToByteArray(""))
        Assert.Equal("AB", Convert.StringOfHexToStringOfStringOfByteasChar("4142"))
        ' A bad digit gives an empty string, but empty input gives Nothing.
        Assert.Equal("", Convert.StringOfHexToStringOfStringOfByteasChar("4G"))
        Assert.Null(Convert.StringOfHexToStringOfStringOfByteasChar(""))
        ' 00 and 7F are shown as dots, while 0A, 0D and 7E are kept as characters.
        Assert.Equal("A." & vbLf & vbCr & ".~", Convert.StringOfHexToAscii("41000A0D7F7E"))
        Assert.Equal("", Convert.StringOfHexToAscii("4G"))
        Assert.Null(Convert.StringOfHexToAscii(""))
    End Sub

    <Fact>
    Public Sub CharactersToHexAndBytes()
        Assert.Equal("4142", Convert.StringofByteEncodedinCharToHexString("AB"))
        ' Empty text gives an empty hex string but a Nothing byte array.
        Assert.Equal("", Convert.StringofByteEncodedinCharToHexString(""))
        Assert.Equal(New Byte() {&H41, &H42}, Convert.StringofByteEncodedinCharToByteArray("AB"))
        Assert.Null(Convert.StringofByteEncodedinCharToByteArray(""))
        Assert.Equal("AB", Convert.ByteArrayToStringwithByteEncodedinChar({&H41, &H42}))
        Assert.Equal("", Convert.ByteArrayToStringwithByteEncodedinChar(New Byte() {}))
        Assert.Equal("", Convert.ByteArrayToStringwithByteEncodedinChar(Nothing))
    End Sub
End Class

Public Class NumberFormatTests
    <Fact>
    Public Sub IntToHexPadsOrCuts()
        ' 4660 is 1234 in hex; width 6 pads it to 001234 and width 2 keeps the rightmost digits,
        ' 34.
        Assert.Equal("001234", Convert.IntToHex(4660, 6))
        Assert.Equal("34", Convert.IntToHex(4660, 2))
        Assert.Equal("0000", Convert.IntToHex(0, 4))
        ' Negative values give their two's-complement digits.
        Assert.Equal("FFFFFFFF", Convert.IntToHex(-1, 8))
    End Sub

    <Fact>
    Public Sub BinaryStringsToHex()
        ' 1.0 has sign 0, exponent 01111111 and a zero mantissa.
        Assert.Equal("00111111100000000000000000000000", Convert.SingleToBin(1))
        Assert.Equal("5", Convert.BinStringToHex("101"))
        Assert.Equal("D", Convert.BinStringToHex("101", False))
        Assert.Equal("A5", Convert.BinStringToHex("10100101", False))
        Assert.Equal("", Convert.BinStringToHex("102"))
    End Sub

    <Fact>
    Public Sub IeeeHexAndBack()
        ' -2.5 is -1.25 × 2^1, so sign 1, exponent 128 and mantissa bits 01 give C0200000.
        Assert.Equal("C0200000", Convert.FloatToIEEEHexString(-2.5))
        Assert.Equal("00000000", Convert.FloatToIEEEHexString(0))
        Assert.Equal(1.0F, Convert.IEEEHexStringToFloat("3F800000"))
        Assert.Equal(-2.5F, Convert.IEEEHexStringToFloat(Convert.FloatToIEEEHexString(-2.5)))
        ' A subnormal value must survive the round trip.
        Assert.Equal(CSng(2 ^ -140), Convert.IEEEHexStringToFloat(Convert.FloatToIEEEHexString(CSng(2 ^ -140))))
        ' The all-ones exponent pattern and a string shorter than eight digits both read as 0.
        Assert.Equal(0.0F, Convert.IEEEHexStringToFloat("7F800000"))
        Assert.Equal(0.0F, Convert.IEEEHexStringToFloat("3F80"))
    End Sub

    <Fact>
    Public Sub FahrenheitToCelsiusRounds()
        ' (100 − 32) × 5 / 9 = 37.777…, which rounds to 37.8 at one decimal.
        Assert.Equal(37.8F, Convert.FahrenheittoCelsius(100, 1))
        Assert.Equal(CSng((100 - 32) * 5 / 9), Convert.FahrenheittoCelsius(100, 16))
    End Sub
End Class

Public Class ChecksumTests
    <Fact>
    Public Sub SumAndChecksumComeToZero()
        ' Data plus checksum sums to a multiple of 256: 01 + 02 = 3, and 3 + FD = 100 hex.
        Assert.Equal(CByte(&HFD), Primitive.ComputeCheckSum("0102"))
        ' A trailing odd digit is ignored, so the result matches "0102".
        Assert.Equal(CByte(&HFD), Primitive.ComputeCheckSum("01021"))
        ' FF + 01 is already 100 hex, so the checksum is 0, and invalid text also gives 0.
        Assert.Equal(CByte(0), Primitive.ComputeCheckSum("FF01"))
        Assert.Equal(CByte(0), Primitive.ComputeCheckSum("0G"))
        ' The integer overload uses the low byte: 511 is 1FF, so FF needs 1, and 512 is 200, which
        ' needs 0.
        Assert.Equal(CByte(1), Primitive.ComputeCheckSum(511))
        Assert.Equal(CByte(0), Primitive.ComputeCheckSum(512))
    End Sub
End Class

Public Class TimeFormatTests
    <Fact>
    Public Sub WeeksStartOnSunday()
        ' 2026 starts on a Thursday, so its first Sunday is 4 January.
        Assert.Equal(0, Time.GetWeekNumber(#1/1/2026#))
        ' Days before the year's first Sunday are week 0, and each Sunday starts the next week.
        Assert.Equal(0, Time.GetWeekNumber(#1/3/2026#))
        Assert.Equal(1, Time.GetWeekNumber(#1/4/2026#))
        Assert.Equal(1, Time.GetWeekNumber(#1/10/2026#))
        Assert.Equal(2, Time.GetWeekNumber(#1/11/2026#))
        ' 2023 starts on a Sunday.
        Assert.Equal(1, Time.GetWeekNumber(#1/1/2023#))
    End Sub

    <Fact>
    Public Sub ElapsedTimeInUnits()
        ' 3725000 ms is 3725 s, which is 1 hour, 2 minutes and 5 seconds.
        Assert.Equal("1 hours, 2 minutes, 5 seconds", Time.DisplayElapsedTime(3725000))
        ' The fraction is dropped and leading zero units are left out.
        Assert.Equal("2 seconds", Time.DisplayElapsedTime(2500))
        ' Once a larger unit appears, every smaller unit is shown even when it is zero.
        Assert.Equal("1 minutes, 0 seconds", Time.DisplayElapsedTime(60000))
        ' 172801000 ms is 172801 s, which is two days and one second.
        Assert.Equal("2 days, 0 hours, 0 minutes, 1 seconds", Time.DisplayElapsedTime(172801000))
    End Sub
End Class

Public Class LogTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly FilePath As String = Path.Combine(Folder, "test.log")

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    <Fact>
    Public Sub WriteToLogAppendsOverwritesAndLeavesItReadOnly()
        ' By default a write appends and leaves the file read-only, yet a second write to that
        ' file still succeeds.
        Assert.True(Log.WriteToLog("one", FilePath))
        Assert.True(Log.WriteToLog("two", FilePath))
        Assert.Equal({"one", "two"}, File.ReadAllLines(FilePath))
        Assert.True(File.GetAttributes(FilePath).HasFlag(FileAttributes.ReadOnly))
        ' With both flags False, the file is overwritten and left writable.
        Assert.True(Log.WriteToLog("three", FilePath, False, False))
        Assert.Equal({"three"}, File.ReadAllLines(FilePath))
        Assert.False(File.GetAttributes(FilePath).HasFlag(FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub AppendToLogFileCreatesAndAppends()
        Assert.True(Log.AppendToLogFile("one", FilePath))
        Assert.True(Log.AppendToLogFile("two", FilePath))
        Assert.Equal({"one", "two"}, File.ReadAllLines(FilePath))
        ' A missing folder gives False instead of being created.
        Assert.False(Log.AppendToLogFile("three", Path.Combine(Folder, "missing", "test.log")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The read-only attribute is cleared first so it can't block the recursive delete.
        If File.Exists(FilePath) Then File.SetAttributes(FilePath, FileAttributes.Normal)
        Directory.Delete(Folder, True)
    End Sub
End Class
