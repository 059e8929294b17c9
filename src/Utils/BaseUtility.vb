' Gathers shared helpers for a Windows Forms program. They validate numeric, binary and
' uppercase-hex text and fixed-length IDs, reformat hex strings, read and display time, wait,
' convert between hex text, bytes, characters and IEEE single bit patterns, compute a
' two's-complement byte checksum and write log lines. Every method is Shared and no field holds
' state, so nothing must be set up or called in a set order. The nested classes call the outer
' validators, mainly IsHexadecimalString, so its uppercase-only rule carries into parsing, spacing
' and float decoding. Most methods catch every exception and return "", Nothing, 0 or False, so
' callers must check the results.
Imports System.Math
Imports System.IO
Imports System.Windows.Forms
Namespace Utils
''' <summary>
''' Time, Convert, Primitive and Log are nested here. Inside BaseUtility a bare Convert means the
''' nested class rather than System.Convert.
''' </summary>
Public Class BaseUtility
    ''' <summary>
    ''' Returns True only when every character is '0' or '1'. For "" or Nothing the loop never runs
    ''' (Len gives 0), so both count as binary, which lets BinStringToHex return "" for them. The
    ''' Integer results 0 and -1 convert to False and True.
    ''' </summary>
    Public Shared Function IsBinaryString(ByVal strIn As String) As Boolean
        Dim bytAsciiVal As Byte
        Dim iCount As Long

        For iCount = 1 To Len(strIn)
            bytAsciiVal = Asc(Mid$(strIn, iCount, 1))
            If bytAsciiVal < Asc("0") Or bytAsciiVal > Asc("1") Then
                IsBinaryString = 0
                Exit Function
            End If
        Next
        IsBinaryString = -1
    End Function

    ''' <summary>
    ''' Any text CDbl accepts counts as a number, and a failed conversion is the only other way to
    ''' get False. CDbl parses with the current culture, so decimal and group separators depend on
    ''' the machine.
    ''' </summary>
    Public Shared Function isNumber(ByVal Input As String) As Boolean
        Try
            If Input Is Nothing OrElse Input = "" Then Return False

            Dim output As Double = CDbl(Input)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inclusive range test: the string converts implicitly to Double and must satisfy
    ''' LowerAcceptedBound ≤ value ≤ HigherAcceptedBound. "5" with bounds 0 and 5 is True and "6" is
    ''' False. Unparsable text throws inside the Try and gives False. The ByRef arguments are only
    ''' read.
    ''' </summary>
    Public Shared Function isNumber(ByRef UserIn As String, ByRef LowerAcceptedBound As Double, ByRef HigherAcceptedBound As Double) As Boolean
        Try
            If Not UserIn Is Nothing Then
                If UserIn <> "" Then
                    Dim o As Double = UserIn
                    If (LowerAcceptedBound <= o) And (HigherAcceptedBound >= o) Then Return True Else Return False
                End If
                Return False
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Accepts any 20-character string except all 'F' or all '0'. The characters are not checked to
    ''' be hex. Nothing throws on .Length, which is caught and gives False.
    ''' </summary>
    Public Shared Function isPIN(ByVal PIN As String) As Boolean
        Try
            If (PIN.Length = 20) Then
                If PIN <> "FFFFFFFFFFFFFFFFFFFF" And PIN <> "00000000000000000000" Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same rule as isPIN, but for 12 characters.
    ''' </summary>
    Public Shared Function isVID(ByVal VID As String) As Boolean
        Try
            If (VID.Length = 12) Then
                If VID <> "FFFFFFFFFFFF" And VID <> "000000000000" Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Not the negation of isVID: a string of any other length is neither valid nor corrupted, so
    ''' both functions return False for it. Only the two 12-character fill patterns return True.
    ''' </summary>
    Public Shared Function isVIDCorrupted(ByVal VID As String) As Boolean
        Try
            If (VID.Length = 12) Then
                If VID = "FFFFFFFFFFFF" Or VID = "000000000000" Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only '0'-'9' and uppercase 'A'-'F' pass, so lowercase hex digits are rejected by every
    ''' parser here that calls this. Nothing and "" return False. Convert passes single Chars, which
    ''' VB turns into one-character strings for this parameter.
    ''' </summary>
    Public Shared Function IsHexadecimalString(ByRef Input As String) As Boolean
        Dim iCount As Short
        Dim asciiVal As Byte
        If Input Is Nothing OrElse Input = "" Then Return False
        For iCount = 1 To Input.Length
            asciiVal = Asc(Mid$(Input, iCount, 1))
            If asciiVal < Asc("0") Or (asciiVal > Asc("9") And asciiVal < Asc("A")) _
                Or asciiVal > Asc("F") Then Return False

        Next
        Return True
    End Function
    ''' <summary>
    ''' Reverses the byte order of a hex string: "A1B2C3" becomes "C3B2A1", and the digits inside
    ''' each byte keep their order. Non-hex input returns "". Odd-length hex also returns "",
    ''' because the loop is skipped and SwappedString stays empty.
    ''' </summary>
    Public Shared Function SwapHexStringBytes(ByVal Value As String) As String
        Try
            Dim i As Integer
            Dim SwappedString As String = ""
            If IsHexadecimalString(Value) Then
                If (Value.Length Mod 2 = 0) Then
                    ' Steps through pair starts from the last pair down to 0, so for length 6 it
                    ' reads indices 4, 2 and 0.
                    For i = Value.Length - 2 To 0 Step -2
                        SwappedString += Value.Substring(i, 2)
                    Next
                End If
            Else
                Return ""
            End If
            Return SwappedString
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Drops only the space character, so tabs and other whitespace stay. Nothing makes For Each
    ''' throw, which is caught and gives "".
    ''' </summary>
    Public Shared Function RemoveSpace(ByVal MyString As String) As String
        Try
            RemoveSpace = ""
            For Each MyChar In MyString
                If Not (CStr(MyChar) = " ") Then
                    RemoveSpace = RemoveSpace + CStr(MyChar)
                End If
            Next
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Normalises hex to pairs separated by one space, with no trailing space: "0A1B 2C" becomes
    ''' "0A 1B 2C". Spaces are stripped first, so any existing spacing is ignored. The remaining
    ''' digits must be uppercase hex of even length, or "" comes back.
    ''' </summary>
    Public Shared Function AddSpaceToHexString(ByVal MyHexString As String) As String
        Dim i, j As Integer
        Try
            MyHexString = RemoveSpace(MyHexString)
            If Not IsHexadecimalString(MyHexString) Then Return ""
            Dim ByteArray(0) As Byte
            Dim strResult As String = ""
            If MyHexString.Length Mod 2 <> 0 Then Return ""
            For i = 0 To MyHexString.Length - 1 Step 2
                ' i is always even, so i / 2 is whole even though / yields a Double. The array
                ' grows by one slot per pair.
                ReDim Preserve ByteArray(i / 2)
                ByteArray(i / 2) = CByte("&H" & MyHexString.Substring(i, 2))
            Next
            ' The index is compared with the upper bound so the last byte gets no trailing
            ' separator.
            For j = 0 To ByteArray.GetUpperBound(0)
                If j <> ByteArray.GetUpperBound(0) Then
                    strResult = strResult & String.Format("{0:X2}", ByteArray(j)) & " "
                Else
                    strResult &= String.Format("{0:X2}", ByteArray(j))
                End If
            Next
            Return strResult
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads the local clock through GetLocalTime, waits on GetTickCount, and formats week numbers
    ''' and durations.
    ''' </summary>
    Public Class Time

        ''' <summary>
        ''' Field order and 16-bit sizes match the Win32 SYSTEMTIME that GetLocalTime fills by
        ''' position. Reordering, retyping or adding fields would scramble the values.
        ''' </summary>
        Structure SYSTEMTIME
            Dim wYear As Short
            Dim wMonth As Short
            Dim wDayOfWeek As Short
            Dim wDay As Short
            Dim wHour As Short
            Dim wMinute As Short
            Dim wSecond As Short
            Dim wMilliseconds As Short
        End Structure
        Public Declare Ansi Sub GetLocalTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME)
        ''' <summary>
        ''' Milliseconds since system start as a 32-bit count, which wraps after about 49.7 days.
        ''' Both Wait overloads compare against it directly.
        ''' </summary>
        Public Declare Function GetTickCount Lib "kernel32" () As Integer
        ''' <summary>
        ''' Counts weeks from Sunday, and a year that starts on Sunday has no week 0. Jan 1 is built
        ''' as "1/1/yyyy" for DateValue, and "1/1" reads the same whether the culture puts the day
        ''' or the month first.
        ''' </summary>
        Public Shared Function GetWeekNumber(ByVal inDate As Date) As Integer
            Dim DayNumber As Integer = 0
            Dim DayOfYear As Integer = inDate.DayOfYear
            Dim firstDay As Date
            Dim strFirstDay As String = "1/1/" & inDate.Year.ToString
            firstDay = DateValue(strFirstDay)
            ' DayNumber is the count of days before the year's first Sunday, so weeks are counted
            ' from Sunday and the days before the first Sunday make week 0.
            Select Case firstDay.DayOfWeek
                Case DayOfWeek.Sunday
                    DayNumber = 0
                Case DayOfWeek.Monday
                    DayNumber = 6
                Case DayOfWeek.Tuesday
                    DayNumber = 5
                Case DayOfWeek.Wednesday
                    DayNumber = 4
                Case DayOfWeek.Thursday
                    DayNumber = 3
                Case DayOfWeek.Friday
                    DayNumber = 2
                Case DayOfWeek.Saturday
                    DayNumber = 1

            End Select
            ' For a year starting on Wednesday (DayNumber 4), Jan 1 gives -3. VB's Mod keeps the
            ' dividend's sign, so -3 Mod 7 is -3, and Floor(-3/7)+1 = 0. Jan 4 gives 0, takes the
            ' Mod branch and also returns 0. Jan 5, the first Sunday, gives 1, which is week 1,
            ' and Jan 12 gives 8, which is week 2.
            DayOfYear = DayOfYear - DayNumber
            ' Exact multiples of 7 are the Saturdays that end a week. They are divided directly,
            ' because Floor + 1 would push them into the next week.
            If DayOfYear Mod 7 = 0 Then
                Return CInt(DayOfYear / 7)
            Else
                Return CInt(Floor(DayOfYear / 7) + 1)
            End If

        End Function
        ''' <summary>
        ''' Formats the local time as zero-padded 24-hour hours, minutes and seconds, with
        ''' three-digit milliseconds on request. The divider also goes before the milliseconds, so
        ''' 9:05:03.007 gives "09:05:03:007", or "09:05:03" without milliseconds.
        ''' </summary>
        Public Shared Function DisplayComputerTime(ByRef DisplayMilliseconds As Boolean, Optional ByVal DividerChar As Char = ":") As String
            Try
                Dim st As SYSTEMTIME
                GetLocalTime(st)
                Dim strHour As String = CStr(st.wHour)
                ' New String("0", 2 - Len) supplies the missing leading zeros: "5" becomes "05",
                ' and two-digit values get none.
                strHour = New String("0", 2 - Len(strHour)) & strHour
                Dim strMinute As String = CStr(st.wMinute)
                strMinute = New String("0", 2 - Len(strMinute)) & strMinute
                Dim strSecond As String = CStr(st.wSecond)
                strSecond = New String("0", 2 - Len(strSecond)) & strSecond
                If DisplayMilliseconds Then
                    Dim strMilliseconds As String = CStr(st.wMilliseconds)
                    strMilliseconds = New String("0", 3 - Len(strMilliseconds)) & strMilliseconds
                    Return strHour & DividerChar & strMinute & DividerChar & strSecond & DividerChar & strMilliseconds
                Else
                    Return strHour & DividerChar & strMinute & DividerChar & strSecond
                End If
            Catch ex As Exception
                Return ""
            End Try

        End Function
        ''' <summary>
        ''' Builds text such as "1 hours, 2 minutes, 5 seconds", adding larger units only while
        ''' whole ones remain. Lower units print even when zero, so 3,600,000 gives "1 hours, 0
        ''' minutes, 0 seconds". Days are the largest unit and are never reduced further.
        ''' </summary>
        Public Shared Function DisplayElapsedTime(ByVal TickCount As ULong) As String
            Try

                Dim UnitCount As Int16
                Dim strElapsedTime As String = ""
                Dim TimeInSeconds As ULong

                ' / yields a Double, and assigning it to ULong rounds to nearest with halves going
                ' to even instead of truncating. So 1,500 ms becomes 2 seconds and 2,500 ms also
                ' becomes 2.
                TimeInSeconds = TickCount / 1000
                UnitCount = TimeInSeconds Mod 60 ' 61%60=1 remainder 1
                strElapsedTime = String.Format("{0} seconds", UnitCount)

                ' Subtracting the remainder leaves an exact multiple of 60, so the next division
                ' has no fraction to round. For 3,725,000 ms: 3725 s leaves 5 seconds, 3720/60 =
                ' 62 leaves 2 minutes, 60/60 = 1 hour, and then 0 remains.
                TimeInSeconds = TimeInSeconds - UnitCount ' seconds MOD 60

                If TimeInSeconds = 0 Then Return strElapsedTime

                TimeInSeconds = TimeInSeconds / 60 'get the time in minutes ex: 61 sec/60 = 1
                UnitCount = TimeInSeconds Mod 60
                strElapsedTime = String.Format("{0} minutes, ", UnitCount) & strElapsedTime
                TimeInSeconds = TimeInSeconds - UnitCount

                If TimeInSeconds = 0 Then Return strElapsedTime

                TimeInSeconds = TimeInSeconds / 60 'get the time in hour
                UnitCount = TimeInSeconds Mod 24
                strElapsedTime = String.Format("{0} hours, ", UnitCount) & strElapsedTime
                TimeInSeconds = TimeInSeconds - UnitCount

                If TimeInSeconds = 0 Then Return strElapsedTime

                ' What remains after the hours are removed is a whole number of days.
                TimeInSeconds = TimeInSeconds / 24  'get the time in day
                strElapsedTime = String.Format("{0} days, ", TimeInSeconds) & strElapsedTime
                Return strElapsedTime
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Loops until MilliSeconds have passed by GetTickCount, sleeping 1 ms and pumping the
        ''' message queue on each pass so the form keeps responding. FlagStopTimer is ByRef and
        ''' reread on every pass, so a handler run by DoEvents that sets the caller's variable to
        ''' True ends the wait early. Other UI events, including ones that re-enter the caller, can
        ''' run during the wait. Exceptions end the wait silently.
        ''' </summary>
        Public Shared Sub Wait(ByRef MilliSeconds As Integer, ByRef FlagStopTimer As Boolean)
            Try
                Dim Temp As Integer = GetTickCount()
                Do While (Temp + MilliSeconds) > GetTickCount() AndAlso Not FlagStopTimer
                    System.Threading.Thread.Sleep(1)
                    Application.DoEvents()
                Loop
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Same loop without a stop flag. It returns when the time has passed or when an exception
        ''' is caught.
        ''' </summary>
        Public Shared Sub Wait(ByRef MilliSeconds As Integer)
            Try
                Dim Temp As Integer = GetTickCount()
                Do While (Temp + MilliSeconds) > GetTickCount()
                    System.Threading.Thread.Sleep(1)
                    Application.DoEvents()

                Loop
            Catch ex As Exception

            End Try
        End Sub

    End Class
    ''' <summary>
    ''' Converts between hex text, byte and ULong arrays, character strings and IEEE single bit
    ''' patterns. On failure these methods return Nothing, "" or 0 instead of throwing.
    ''' </summary>
    Public Class Convert

        ''' <summary>
        ''' Reads tokens of one or two uppercase hex digits, each ended by a space, the end of the
        ''' text or a second digit. "0A 1B", "0A1B" and "A 1B" all give {&amp;H0A, &amp;H1B}, and
        ''' "ABC" gives {&amp;HAB, &amp;H0C}. Returns Nothing when no byte was produced.
        ''' </summary>
        Public Shared Function StringOfHexSeparatedBySpaceToByteArray(ByRef HexString As String) As Byte()
            Dim iCt As Integer = 0
            Dim Value(0) As Byte
            Value(0) = 0
            Try

                If HexString Is Nothing Then Return Nothing
                If HexString.Length = 0 Then Return Nothing
                Dim i As Integer = 0
                Dim strValue As String = ""

                Do While (i < HexString.Length)
                    ' Skips spaces and other non-hex characters before a token, but stops at the
                    ' last index whatever it holds. The checks after the loop end parsing if that
                    ' character is not hex.
                    Do
                        If HexString(i) <> " " Then
                            If IsHexadecimalString(HexString(i)) Then Exit Do
                        End If
                        If i > HexString.Length - 1 Then Exit Do
                        i = i + 1
                        If i >= HexString.Length - 1 Then Exit Do
                    Loop
                    If i >= HexString.Length Then Exit Do
                    ' A non-hex character here ends parsing and keeps the bytes already stored. A
                    ' digit that was collected but not yet converted is dropped.
                    If Not IsHexadecimalString(HexString(i)) Then Exit Do
                    strValue = strValue + HexString(i)
                    i = i + 1
                    If i < HexString.Length Then
                        If HexString(i) <> " " Then
                            ' A one-digit token keeps collecting while the next character is not a
                            ' space. This is what splits "0A1B" into two bytes.
                            If Not strValue.Length >= 2 Then
                                Continue Do
                            End If
                        End If
                    End If
                    'Taking the string and converting it to Hex
                    If strValue.Length >= 1 Then
                        ' Value starts with one element, so the first byte fills index 0, and each
                        ' later byte grows the array by one slot.
                        ReDim Preserve Value(iCt)

                        Value(iCt) = CByte("&H" & strValue)
                        strValue = ""
                        iCt = iCt + 1

                    End If
                Loop
                If Not iCt = 0 Then Return Value Else Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Like the byte version, but tokens hold up to eight uppercase hex digits, and any
        ''' character other than a space or hex digit makes the whole call return Nothing. Longer
        ''' runs are cut into eight-digit values: "1 ABCDEF0123" gives {&amp;H1, &amp;HABCDEF01,
        ''' &amp;H23}.
        ''' </summary>
        Public Shared Function StringOfHexSeparatedBySpaceToUlongArray(ByRef HexString As String) As ULong()
            Dim iCt As Integer = 0

            Dim Value(0) As ULong
            Value(0) = 0
            Try

                If HexString Is Nothing Then Return Nothing
                If HexString.Length = 0 Then Return Nothing
                Dim i As Integer = 0
                Dim strValue As String = ""

                Do While (i < HexString.Length)
                    'Skip the spaces
                    Do While (i < HexString.Length AndAlso HexString(i) = " ")
                        i = i + 1
                    Loop
                    If Not i < HexString.Length Then Exit Do
                    If Not IsHexadecimalString(HexString(i)) Then Return Nothing
                    strValue = strValue + HexString(i)
                    i = i + 1
                    If i < HexString.Length Then
                        If HexString(i) <> " " Then
                            If Not strValue.Length >= 8 Then
                                Continue Do
                            End If
                        End If
                    End If
                    'Taking the string and converting it to Hex
                    If strValue.Length >= 1 Then
                        ReDim Preserve Value(iCt)
                        Value(iCt) = CULng("&H" & strValue)
                        strValue = ""
                        iCt = iCt + 1

                    End If
                Loop
                If Not iCt = 0 Then Return Value Else Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Emits two digits per byte, then keeps the rightmost NumberOfDigit digits or pads with
        ''' zeros. 4660 (1234) gives "001234" for 6 digits and "34" for 2. A negative number gives its
        ''' 32-bit two's complement, so -1 gives "FFFFFFFF" for 8 digits.
        ''' </summary>
        Public Shared Function IntToHex(ByVal piLong As Integer, ByVal NumberOfDigit As Integer) As String
            Dim iVal As Long
            Dim hexString As String = ""
            Dim tmp As String
            Dim iLong As Long = piLong
            If iLong = 0 Then
                Return New String("0", NumberOfDigit)
            End If

            ' Adding 2^32 turns a negative Integer into its unsigned 32-bit value, so -1 becomes
            ' 4294967295 before the bytes are extracted.
            If iLong < 0 Then iLong = 4294967296.0# + iLong
            If iLong > 0 Then

                ' Each pass peels off the low byte and prepends it as two digits. For 4660, the
                ' first pass leaves 18 and yields 52 ("34"), and the second leaves 0 and yields 18
                ' ("12"), giving "1234".
                While iLong > 0
                    iVal = iLong
                    iLong = Fix(iLong / 256)
                    iVal = iVal - (iLong * 256)
                    If iVal < 0 Then iVal = 0
                    tmp = Hex(iVal)
                    If Len(tmp) = 1 Then tmp = "0" & tmp
                    hexString = tmp + hexString

                End While

                If Len(hexString) > NumberOfDigit Then

                    hexString = Right(hexString, NumberOfDigit)

                End If

                If Len(hexString) < NumberOfDigit Then
                    hexString = New String("0", NumberOfDigit - Len(hexString)) & hexString
                End If
            End If
            IntToHex = hexString
        End Function

        'Translate a single precision number to a binary string
        Public Shared Function SingleToBin(ByVal ifloat As Single) As String
            ' Produces 32 characters in IEEE single layout: the sign, eight exponent bits and 23
            ' fraction bits. For 0.75, Log2 is about -0.415, so pow = Fix(126.585) = 126 and value
            ' = 0.75 * 2 - 1 = 0.5. The result is "0", then "01111110", then "1" and 22 zeros.
            Dim bin As String
            Dim pow As Integer
            Dim value As Double
            Dim afloat As Single
            Dim tmp As Single
            Dim Position As Integer

            afloat = ifloat
            If afloat >= 0 Then bin = "0" Else bin = "1"
            afloat = Abs(afloat)

            ' Math.Log is written in full because a bare Log inside BaseUtility names the nested
            ' Log class. Fix truncates toward zero, which equals the floor while tmp + 127 is
            ' positive, giving the biased exponent.
            tmp = CSng(Math.Log(afloat, 2)) 'Log(2) value for x
            ' Below 2^-126 the value is subnormal: the exponent bits are 0 and the fraction is the
            ' value scaled by 2^126, with no implicit leading 1. Zero also lands here because its
            ' logarithm is negative infinity.
            If tmp < -126 Then 'for denormalized
                pow = 0 'single
                value = afloat * 2 ^ 126 'precision
            Else
                pow = Fix(tmp + 127) 'power
                value = afloat * 2 ^ (127 - pow) - 1 'value
            End If
            '/*8 bits for power of two*/
            For Position = 7 To 0 Step -1
                If (pow And 2 ^ Position) = 0 Then bin = bin & "0" Else bin = bin & "1"
            Next Position
            '/*23 bits for precision*/
            For Position = 1 To 23
                If (value >= 2 ^ -Position) Then
                    value = value - 2 ^ -Position
                    bin = bin & "1"
                Else
                    bin = bin & "0"
                End If
            Next
            SingleToBin = bin
        End Function

        'This procedure is used to convert the binary string into a hexadecimal.
        Public Shared Function BinStringToHex(ByVal BinStr As String, Optional ByVal IsUnsigned As Boolean = True) As String
            ' Validates with IsBinaryString, pads the front to a multiple of four bits, then maps
            ' each group of four to one hex digit. The padding formula gives 3 for length 5, 2 for
            ' 6, 1 for 7, and 0 for 4 or 8. "101" gives "5" unsigned and "D" signed, because
            ' signed padding copies the leading 1.
            Dim iLen As Integer
            Dim TotalSum As Integer
            Dim i As Integer
            Dim iPadding As Integer
            Dim LeftMWord As String
            Dim NewString As String = ""
            Dim HexStr As String
            If Not IsBinaryString(BinStr) Then
                BinStringToHex = ""
                Exit Function
            End If
            'Calculating the length of binary string
            iLen = Len(BinStr)
            'Padding the last nibble to be multiple of 4
            'The multiplication factor of 4 is because we are working with
            'Hex values

            iPadding = 4 - ((iLen + 3) Mod 4 + 1)

            'Taking the left most bit of the first nibble before padding and the string
            'will be padded with the sign bit of the binary equivalent value.
            'Sign bit will be zero for positive number
            'Sign bit will be one for negative number
            If iPadding > 0 Then
                If IsUnsigned = True Then
                    LeftMWord = "0"
                Else
                    LeftMWord = Left(BinStr, 1)
                End If
                For i = 1 To iPadding
                    NewString = NewString & LeftMWord
                Next i
                NewString = NewString & BinStr
            Else
                NewString = BinStr

            End If

            HexStr = ""
            'Conversion of the binary string to hex equivalent
            For i = 1 To Len(NewString) / 4
                'First bit
                If StrComp(Mid(NewString, i * 4 - 3, 1), "1") = 0 Then
                    TotalSum = 8
                Else
                    TotalSum = 0
                End If
                'Second bit
                If StrComp(Mid(NewString, i * 4 - 2, 1), "1") = 0 Then
                    TotalSum = TotalSum + 4
                End If
                'Third bit
                If StrComp(Mid(NewString, i * 4 - 1, 1), "1") = 0 Then
                    TotalSum = TotalSum + 2
                End If
                'Fourth bit
                If StrComp(Mid(NewString, i * 4, 1), "1") = 0 Then
                    TotalSum = TotalSum + 1
                End If
                ' Hex of 0-15 is always one uppercase digit, so the output has exactly one
                ' character per nibble.
                HexStr = HexStr & Hex(TotalSum)
            Next i
            BinStringToHex = HexStr
        End Function

        'Translate a single precision hexadecimal string in ieee format string of hex
        Public Shared Function IEEEHexStringToFloat(ByVal Value As String) As Single
            Dim i As Integer
            Dim Bits As Long
            Dim Fraction As Single
            Dim exposant As Long
            Dim signe As Single

            ' Needs exactly eight uppercase hex digits, the 32-bit pattern of a single. Anything else
            ' returns 0.
            If Not Value Is Nothing AndAlso IsHexadecimalString(Value) AndAlso Len(Value) = 8 Then
                Bits = CLng("&H" & Value)

                If Bits < &H7FFFFFFF Then signe = 1 Else signe = -1

                ' Bits 30-23 hold the biased exponent. The mask leaves a multiple of 2^23, so
                ' dividing by 2^23 is exact and yields 0-255.
                exposant = Bits And &H7F800000
                exposant = exposant / 2 ^ 23

                Fraction = 0
                ' Each set bit from 22 down to 0 adds 2^(i-23), so bit 22 adds 0.5. "3F400000" has
                ' exponent 126 and only bit 22 set, giving 2^-1 * 1.5 = 0.75, the inverse of
                ' FloatToIEEEHexString(0.75).
                For i = 22 To 0 Step -1
                    If (Bits And 2 ^ i) <> 0 Then Fraction = Fraction + 2 ^ (i - 23)
                Next i

                ' In IEEE 754, exponent 255 encodes infinity and NaN, and both come back as 0
                ' here. Exponent 0 is the subnormal case, with no implicit leading 1.
                If exposant = 255 Then
                    IEEEHexStringToFloat = 0
                Else
                    If exposant = 0 Then
                        IEEEHexStringToFloat = signe * 2 ^ (-126) * Fraction
                    Else
                        IEEEHexStringToFloat = signe * 2 ^ (exposant - 127) * (1 + Fraction)
                    End If
                End If
            Else
                IEEEHexStringToFloat = 0
            End If
        End Function

        ''' <summary>
        ''' Zero, positive or negative, returns "00000000" directly. Otherwise SingleToBin's 32 bits
        ''' need no padding, so BinStringToHex yields exactly eight digits; 0.75 gives "3F400000".
        ''' </summary>
        Public Shared Function FloatToIEEEHexString(ByVal Value As Single) As String
            Dim BinString As String
            'check Value=0
            If Value = 0 Then
                FloatToIEEEHexString = "00000000"
            Else
                BinString = SingleToBin(Value)
                FloatToIEEEHexString = BinStringToHex(BinString, True)
            End If
        End Function

        ''' <summary>
        ''' Each character's Asc code becomes two uppercase hex digits, so "AB" gives "4142". A code
        ''' CByte can't hold throws, and the whole result becomes "".
        ''' </summary>
        Public Shared Function StringofByteEncodedinCharToHexString(ByRef DataString As String) As String
            Dim StrResult As String = ""
            Try
                If DataString Is Nothing OrElse DataString = "" Then Return ""
                Dim iCount As Short
                For iCount = 0 To DataString.Length - 1
                    StrResult = StrResult & String.Format("{0:X2}", CByte(Asc(DataString.Substring(iCount, 1))))
                Next
                Return StrResult
            Catch ex As Exception
                Return ""
            End Try

        End Function
        ''' <summary>
        ''' Byte-per-character counterpart of the hex version.
        ''' ByteArrayToStringwithByteEncodedinChar maps the bytes back with Chr. Empty input returns
        ''' Nothing, not an empty array.
        ''' </summary>
        Public Shared Function StringofByteEncodedinCharToByteArray(ByRef DataString As String) As Byte()
            Dim ByteArray(0) As Byte
            Try
                If DataString Is Nothing OrElse DataString = "" Then Return Nothing
                Dim iCount As Short
                For iCount = 0 To DataString.Length - 1
                    ReDim Preserve ByteArray(iCount)
                    ByteArray(iCount) = CByte(Asc(DataString.Substring(iCount, 1)))
                Next
                Return ByteArray
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Reads unseparated digit pairs starting at positions 1, 3, 5 and so on, so "0A1B2C" gives
        ''' {&amp;H0A, &amp;H1B, &amp;H2C}. The element count is CInt(length / 2 - 1), which rounds
        ''' halves to even, so even lengths are expected. Any pair CByte can't parse makes the
        ''' result Nothing.
        ''' </summary>
        Public Shared Function StringOfHexToByteArray(ByRef HexString As String) As Byte()
            Dim i As Integer
            Dim bValue() As Byte

            Try
                If HexString Is Nothing Then Return Nothing
                If HexString.Length = 0 Then Return Nothing
                ReDim bValue(CInt((Len(HexString) / 2 - 1)))
                For i = 0 To UBound(bValue)
                    bValue(i) = CByte("&H" & Mid$(HexString, 2 * i + 1, 2))
                Next i

                Return bValue
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Reads pairs the same way as StringOfHexToByteArray and turns each byte into a character
        ''' with Chr, which maps codes above 127 through the system ANSI code page. Empty input
        ''' gives Nothing, but a parse failure gives "".
        ''' </summary>
        Public Shared Function StringOfHexToStringOfStringOfByteasChar(ByRef HexString As String) As String
            Dim i As Integer
            Dim sValue As String = ""

            Try
                If HexString Is Nothing Then Return Nothing
                If HexString.Length = 0 Then Return Nothing
                For i = 0 To CInt((Len(HexString) / 2 - 1))
                    sValue = sValue & Chr(CByte("&H" & Mid$(HexString, 2 * i + 1, 2)))
                Next i
                Return sValue
            Catch ex As Exception
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Display form of the previous method: bytes 32-126, line feed (10) and carriage return
        ''' (13) become characters, and all others become '.'. "48000A41" gives "H", ".", a line
        ''' feed and "A".
        ''' </summary>
        Public Shared Function StringOfHexToAscii(ByRef HexString As String) As String
            Dim i As Integer
            Dim AsciiValue As String = ""

            Try
                If HexString Is Nothing Then Return Nothing
                If HexString.Length = 0 Then Return Nothing
                For i = 0 To CInt((Len(HexString) / 2 - 1))
                    ' AndAlso binds tighter than OrElse, so the test reads as (32 to 126) or 10 or
                    ' 13.
                    If CByte("&H" & Mid$(HexString, 2 * i + 1, 2)) >= 32 AndAlso CByte("&H" & Mid$(HexString, 2 * i + 1, 2)) <= 126 OrElse (CByte("&H" & Mid$(HexString, 2 * i + 1, 2)) = 10 OrElse CByte("&H" & Mid$(HexString, 2 * i + 1, 2)) = 13) Then
                        AsciiValue = AsciiValue & Chr(CByte("&H" & Mid$(HexString, 2 * i + 1, 2)))
                    Else
                        AsciiValue = AsciiValue & "."
                    End If

                Next i
                Return AsciiValue
            Catch ex As Exception
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Computes (F - 32) * 5 / 9. It rounds to NumberofDecimal places only for 0-15, the range
        ''' Math.Round accepts, and any other count returns the unrounded value. 98.6 with one
        ''' decimal gives 37, and midpoints round to even.
        ''' </summary>
        Public Shared Function FahrenheittoCelsius(ByVal Fahrenheit As Single, ByVal NumberofDecimal As Integer) As Single
            Try
                If NumberofDecimal >= 0 AndAlso NumberofDecimal <= 15 Then
                    Return Round((Fahrenheit - 32) * 5 / 9, NumberofDecimal)
                Else
                    Return (Fahrenheit - 32) * 5 / 9
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Appends Chr of each byte in order. Nothing makes UBound throw, which returns "".
        ''' </summary>
        Public Shared Function ByteArrayToStringwithByteEncodedinChar(ByVal ByteArray() As Byte) As String
            Dim iCt As Short
            Try
                ByteArrayToStringwithByteEncodedinChar = ""
                For iCt = 0 To UBound(ByteArray)
                    ByteArrayToStringwithByteEncodedinChar = ByteArrayToStringwithByteEncodedinChar & Chr(ByteArray(iCt))
                Next
            Catch ex As Exception
                Return ""
            End Try

        End Function


    End Class
    Public Class Primitive
        ''' <summary>
        ''' Two's-complement checksum: adds each complete pair of hex digits as a byte and returns
        ''' the value that brings the total to a multiple of 256. "0102FF" sums to 258, and 258 Mod
        ''' 256 = 2, so the result is 254 (&amp;HFE). A trailing odd digit is ignored.
        ''' </summary>
        Public Shared Function ComputeCheckSum(ByVal Primitive As String) As Byte
            'Calculating the partial sum of the Primitive
            Dim Position As Integer
            Dim PartialSum As Single = 0

            Try
                For Position = 1 To Len(Primitive) Step 2
                    If (Position + 1) <= Primitive.Length Then
                        PartialSum = PartialSum + CSng("&H" & Mid(Primitive, Position, 2))
                    End If

                Next
                PartialSum = 256 - (PartialSum Mod 256)
                ' A sum already divisible by 256 would give 256, which doesn't fit a byte, so it
                ' maps to 0.
                If PartialSum = 256 Then PartialSum = 0
                Return PartialSum
            Catch ex As Exception
                ' Nothing in a Byte function is 0, so an unparsable pair returns the same value as
                ' a sum divisible by 256.
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Same checksum for a sum the caller has already added up: 258 gives 254. It expects a
        ''' non-negative sum.
        ''' </summary>
        Public Shared Function ComputeCheckSum(ByVal PartialSum As Integer) As Byte
            Try
                Dim iTemp As Integer
                iTemp = 256 - (PartialSum Mod 256)
                If iTemp = 256 Then iTemp = 0
                Return CByte(iTemp)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

    End Class

    Public Class Log
        ''' <summary>
        ''' Clears the file's attributes, then writes one line, appending or overwriting according
        ''' to Append. If setReadOnly is set, it marks the file read-only again. Resetting to Normal
        ''' also drops other attributes such as Hidden. Any I/O failure returns False.
        ''' </summary>
        Public Shared Function WriteToLog(ByVal Line As String, ByRef FilePath As String, Optional ByRef Append As Boolean = True, Optional ByRef setReadOnly As Boolean = True) As Boolean
            Try
                If My.Computer.FileSystem.FileExists(FilePath) Then
                    ' A read-only file can't be opened for writing, so the attribute is cleared
                    ' before the StreamWriter opens it.
                    File.SetAttributes(FilePath, FileAttributes.Normal)
                End If


                Dim sF As StreamWriter
                sF = New StreamWriter(FilePath, Append)
                sF.WriteLine(Line)
                ' Close flushes the line to the file before the read-only attribute is set back.
                sF.Close()
                If setReadOnly Then
                    If My.Computer.FileSystem.FileExists(FilePath) Then
                        File.SetAttributes(FilePath, FileAttributes.ReadOnly)
                    End If
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Appends without touching attributes, so a file that WriteToLog left read-only can't be
        ''' opened here, and the call returns False.
        ''' </summary>
        Public Shared Function AppendToLogFile(ByVal Line As String, ByRef FilePath As String) As Boolean
            Try
                Dim sF As StreamWriter
                sF = New StreamWriter(FilePath, True)
                sF.WriteLine(Line)
                sF.Close()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

End Class
End Namespace
