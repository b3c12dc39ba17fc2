' Converts time values between five forms: a Date, a frame count, a millisecond count, display
' text, and a packed Long whose decimal digits read hhmmssmmm (23:59:59.999 is 235959999). Each
' public overload fills in defaults and forwards to a private worker of the same name, which
' switches on EnumTimeObjectType. Most paths pass through milliseconds. _ToMillisecond unpacks the
' packed Long and turns frames into milliseconds with _FramePerSecond, _ToNumber packs, and _ToStr
' and _ToFrame call both. A FrameType left as Nothing is Decimal, counted as one frame per second.
' _RemoveZeroUnnecessary trims leading zeros from text such as _ToStr's output.
Option Explicit On
Imports ZenvaLio.multilangues.multilangues

Namespace _Time
    Public Module modTime

#Region "Enum"
        ''' <summary>
        ''' Tells the workers how to read the Object argument. Long means the packed hhmmssmmm
        ''' number, not a plain count, while Millisecond is a plain count.
        ''' </summary>
        Public Enum EnumTimeObjectType As Integer
            [Date] = 0
            Frame
            Millisecond
            [String]
            [Long]
        End Enum
        ''' <summary>
        ''' Names the fields shown or parsed: H hours, M minutes, S seconds, D the three-digit
        ''' fraction. _ToNumber reads string input at fixed positions based on this value.
        ''' </summary>
        Public Enum EnumTimeFormat As Integer
            HMSD = 0
            HMS
            HM
            H
            MSD
            MS
            M
            SD
            S
            D
        End Enum
        ''' <summary>
        ''' Decimal has no rate of its own: _FramePerSecond treats it, and any other value, as 1
        ''' frame per second.
        ''' </summary>
        Public Enum EnumFrame As Integer
            [Decimal] = 0
            Pal
            [Ntsc]
        End Enum
#End Region

#Region "ToStr"
        Public Function _ToStr(ByVal Type As EnumTimeObjectType, Value As Object, ByVal TimeFormat As EnumTimeFormat) As String
            Return _ToStr(Type, Value, TimeFormat, Nothing)
        End Function
        ''' <summary>
        ''' Uses HMSD with FrameType Nothing (Decimal), which the worker only uses for Frame input.
        ''' </summary>
        Public Function _ToStr(ByVal Type As EnumTimeObjectType, Value As Object) As String
            Return _ToStr(Type, Value, EnumTimeFormat.HMSD, Nothing)
        End Function
        ''' <summary>
        ''' Frame input only. Value is a frame count at the given rate.
        ''' </summary>
        Public Function _ToStr(ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat, ByVal FrameType As EnumFrame) As String
            Return _ToStr(EnumTimeObjectType.Frame, Value, TimeFormat, FrameType)
        End Function
        ''' <summary>
        ''' Builds a Date from midnight of the minimum date, then formats it. Negative millisecond
        ''' counts make AddMilliseconds throw, because the result would fall before the earliest
        ''' Date.
        ''' </summary>
        Private Function _ToStr(ByVal Type As EnumTimeObjectType, Value As Object, ByVal TimeFormat As EnumTimeFormat, FrameType As EnumFrame) As String
            Const dtZero As Date = Nothing
            Dim dt As Date = dtZero
            Dim sRet As String = String.Empty

            Select Case Type
                Case EnumTimeObjectType.Millisecond
                    dt = dt.AddMilliseconds(CDbl(Value))
                    Type = EnumTimeObjectType.Date
                Case EnumTimeObjectType.Long
                    ' The packed number is unpacked to real milliseconds before it is added, so
                    ' 12345678 adds 5025678 ms, which is 01:23:45.678.
                    dt = dt.AddMilliseconds(_ToMillisecond(EnumTimeObjectType.Long, Value))
                    Type = EnumTimeObjectType.Date
                Case EnumTimeObjectType.Date
                    dt = CDate(Value)
                Case EnumTimeObjectType.String
                    ' Text is returned as it was given, without parsing or reformatting.
                    sRet = CStr(Value)

                Case EnumTimeObjectType.Frame
                    ' Value is in frame

                    Dim lFrame As Long = CLng((Value Mod _FramePerSecond(FrameType)) * 10)
                    Dim a As Long

                    Dim lMill As Long = _ToMillisecond(Value, FrameType)
                    a = lMill Mod 1000 'eg : 29
                    ' The rounded sub-second milliseconds are replaced by the scaled frame index.
                    ' For PAL frame 51, 2040 ms becomes 2000 + 10 = 2010, so the fraction shows
                    ' the frame number rather than elapsed time.
                    lMill = (lMill - a) + lFrame

                    dt = dt.AddMilliseconds(lMill)
                    Type = EnumTimeObjectType.Date
            End Select
            ' Date, Millisecond, Long and Frame input have all been turned into dt by now. Only
            ' String input skips formatting.
            If Type = EnumTimeObjectType.Date Then
                sRet = _ToStr(dt, TimeFormat, False)
            End If
            _ToStr = sRet
            dt = Nothing
            sRet = Nothing
        End Function
        ''' <summary>
        ''' Builds a .NET custom format string from templates in the imported multilangues module
        ''' and applies it to dt. Only the time-of-day fields can appear, so a day or more is not
        ''' shown.
        ''' </summary>
        Private Function _ToStr(ByVal dt As Date, ByVal Format As EnumTimeFormat, ByVal bKeepAtLeastZeroMinute As Boolean) As String
            Dim sTimeSeparator As String = String.Empty
            Dim sNumberSeparator As String = String.Empty

            Dim sFormatEx As String = String.Empty

            ' The separators come from the current culture only when the flag is False. With True
            ' they stay empty, and the templates are filled with nothing. Every call in this
            ' module passes False.
            If Not bKeepAtLeastZeroMinute Then
                sTimeSeparator = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
                sNumberSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            End If

            Select Case Format
                ' Templates with separators are composite strings: {0} receives the time separator
                ' and {1} the decimal separator. D, H, M and S templates are used as they are.
                Case EnumTimeFormat.HMSD : sFormatEx = String.Format(sTime_Format_HMSD, sTimeSeparator, sNumberSeparator)
                Case EnumTimeFormat.HMS : sFormatEx = String.Format(sTime_Format_HMS, sTimeSeparator)
                Case EnumTimeFormat.SD : sFormatEx = String.Format(sTime_Format_SD, sNumberSeparator)
                Case EnumTimeFormat.MSD : sFormatEx = String.Format(sTime_Format_MSD, sTimeSeparator, sNumberSeparator)
                Case EnumTimeFormat.D : sFormatEx = sTime_Format_D
                Case EnumTimeFormat.HM : sFormatEx = String.Format(sTime_Format_HM, sTimeSeparator)
                Case EnumTimeFormat.MS : sFormatEx = String.Format(sTime_Format_MS, sTimeSeparator)
                Case EnumTimeFormat.H : sFormatEx = sTime_Format_H
                Case EnumTimeFormat.M : sFormatEx = sTime_Format_M
                Case EnumTimeFormat.S : sFormatEx = sTime_Format_S
            End Select

            Try
                ' A format string that ToString rejects yields an empty string instead of an
                ' exception.
                _ToStr = dt.ToString(sFormatEx)

            Catch ex As Exception
                _ToStr = String.Empty
            End Try

            'Return TimeString hms, or hms.ms
            sFormatEx = Nothing
            sNumberSeparator = Nothing
            sTimeSeparator = Nothing
        End Function
        ''' <summary>
        ''' Drops leading zeros and time separators from a formatted time. A fixed part of the
        ''' string is always kept, based on Format and the flag. Null or empty input returns an
        ''' empty string.
        ''' </summary>
        Public Function _RemoveZeroUnnecessary(ByVal Format As EnumTimeFormat, ByVal Value As String, ByVal bKeepAtLeastZeroMinute As Boolean) As String

            _RemoveZeroUnnecessary = String.Empty
            '         01234567  01234
            ' Value : 00:00:00, 00.000
            ' Value : 00:00,    00.000
            ' Value : 00:00:00.000
            ' Value : 00:00.000
            Dim sTemp As String
            Dim s As String
            If Not String.IsNullOrEmpty(Value) Then

                sTemp = Value
                Dim i As Integer

                Dim iToStart As Integer
                Dim iZero As Integer

                s = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

                ' By default the scan may cover every character but the last, so at least one
                ' character survives.
                iToStart = sTemp.Length - 1

                If bKeepAtLeastZeroMinute Then
                    Select Case Format
                        Case EnumTimeFormat.HMSD
                            ' Keeps a minute digit. For "00:00:05.120" the decimal separator is at
                            ' 8, so the scan stops before 4, the four characters "00:0" are
                            ' removed, and the result is "0:05.120".
                            iToStart = Value.IndexOf(s) - 4
                        Case EnumTimeFormat.MSD
                            iToStart = Value.IndexOf(s) - 4
                        Case EnumTimeFormat.HMS
                            ' With no fraction the last three characters ":ss" are protected.
                            ' "00:00:05" becomes "0:05".
                            iToStart -= 3
                        Case EnumTimeFormat.MS
                            iToStart -= 3
                        Case Else

                    End Select
                Else

                    Select Case Format
                        Case EnumTimeFormat.HMSD
                            ' Protects the digit just before the decimal separator. "00:00:05.120"
                            ' becomes "5.120", and "00:00:00.120" becomes "0.120". If the
                            ' separator is absent, IndexOf gives -1, the loop never runs, and the
                            ' text is unchanged.
                            iToStart = Value.IndexOf(s) - 1
                        Case EnumTimeFormat.MSD
                            iToStart = Value.IndexOf(s) - 1
                        Case EnumTimeFormat.SD
                            iToStart = Value.IndexOf(s) - 1
                        Case EnumTimeFormat.D
                            iToStart = Value.IndexOf(s) - 1
                        Case Else

                    End Select
                End If

                s = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
                ' Counts leading characters that are "0" or the separator and stops at the first
                ' other character. "01:05:00" in HMS loses only its first zero.
                For i = 0 To iToStart - 1
                    Select Case sTemp.Substring(i, 1)
                        Case "0" : iZero += 1
                        ' Each single character is compared with the whole culture separator, so a
                        ' separator longer than one character never matches and stops the scan.
                        Case s : iZero += 1
                        Case Else : Exit For

                    End Select
                Next
                If sTemp.Length > 0 Then
                    ' The count is below the length only when something remains, so the whole
                    ' string is never cut away.
                    If iZero > 0 AndAlso iZero < sTemp.Length Then
                        sTemp = sTemp.Substring(iZero).Trim()
                    End If
                Else
                    sTemp = String.Empty
                End If
                _RemoveZeroUnnecessary = sTemp
            End If
            sTemp = Nothing
            s = Nothing
        End Function
#End Region

#Region "_ToMillisecond"
        Public Function _ToMillisecond(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat) As Long
            Return _ToMillisecond(Type, Value, TimeFormat, Nothing)
        End Function
        Public Function _ToMillisecond(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As Long
            Return _ToMillisecond(Type, Value, EnumTimeFormat.HMSD, Nothing)
        End Function
        ''' <summary>
        ''' Converts a frame count to milliseconds at the given rate.
        ''' </summary>
        Public Function _ToMillisecond(ByVal Value As Object, ByVal FrameType As EnumFrame) As Long
            Return _ToMillisecond(EnumTimeObjectType.Frame, Value, EnumTimeFormat.HMSD, CType(FrameType, EnumFrame))
        End Function
        ''' <summary>
        ''' Millisecond input passes through. Long and String input end up as a packed number that
        ''' is unpacked below.
        ''' </summary>
        Private Function _ToMillisecond(ByVal Type As EnumTimeObjectType, Value As Object, ByVal TimeFormat As EnumTimeFormat, FrameType As EnumFrame) As Long
            Const dtZero As Date = Nothing
            Dim dt As Date = dtZero
            Dim lNegative As Boolean
            Dim sTime As String
            Dim l As Long = 0

            Select Case Type
                Case EnumTimeObjectType.Millisecond
                    l = CLng(Value)
                Case EnumTimeObjectType.Long
                    l = CLng(Value)
                Case EnumTimeObjectType.Date
                    dt = CDate(Value)
                    ' Only the time of day counts. The date part of the value is ignored.
                    l = CType(dt.TimeOfDay.TotalMilliseconds, Long)
                Case EnumTimeObjectType.String
                    sTime = CStr(Value)
                    ' The text is packed by _ToNumber, and Type is switched to Long so the
                    ' unpacking below turns it into milliseconds.
                    l = _ToNumber(EnumTimeObjectType.String, sTime, TimeFormat)
                    Type = EnumTimeObjectType.Long

                Case EnumTimeObjectType.Frame
                    ' Value is in frame
                    l = CLng(Value * 1000)
                    ' Division is rounded to the nearest whole number, ties to even. PAL frame 51
                    ' gives 51000 / 25 = 2040 ms, and NTSC frame 1 gives 33.33, stored as 33.
                    l = CType(l / _FramePerSecond(FrameType), Long)

            End Select

            If Type = EnumTimeObjectType.Long Then
                '               hhmmsscccc
                ' max : 23:59:59.999 = 235959999
                If l < 0 Then
                    lNegative = True
                    l = -l
                End If
                ' Pads to nine digits so fixed positions hold hh, mm, ss, mmm. 12345678 becomes
                ' "012345678", which reads as 1 h, 23 min, 45 s, 678 ms. That is (3600 + 1380 +
                ' 45) × 1000 + 678 = 5025678.
                sTime = l.ToString.PadLeft(9, "0"c)
                l = 0

                Dim iInt As Integer

                If Integer.TryParse(sTime.Substring(0, 2), iInt) Then
                    l += CType(iInt, Long) * 3600
                End If
                If Integer.TryParse(sTime.Substring(2, 2), iInt) Then
                    l += CType(iInt, Long) * 60
                End If
                If Integer.TryParse(sTime.Substring(4, 2), iInt) Then
                    l += CType(iInt, Long)
                End If
                l *= 1000
                If Integer.TryParse(sTime.Substring(6, 3), iInt) Then
                    l += CType(iInt, Long)
                End If
                ' The sign was removed before padding so that a minus sign never lands in a field,
                ' and it is put back here.
                If lNegative Then l = -l

            End If
            _ToMillisecond = l
            sTime = Nothing
            dt = dtZero
        End Function
        ''' <summary>
        ''' Pal is 25 and Ntsc is 30. Decimal, Nothing and any other value give 1, so frames then
        ''' equal seconds.
        ''' </summary>
        Public Function _FramePerSecond(ByVal FrameType As EnumFrame) As Single
            Select Case CType(FrameType, EnumFrame)
                Case EnumFrame.Pal : Return 25
                Case EnumFrame.Ntsc : Return 30
                Case Else : Return 1
            End Select
        End Function
#End Region

#Region "_ToFrame"
        ''' <summary>
        ''' These public overloads default to PAL, unlike the other conversions, which default to
        ''' Decimal.
        ''' </summary>
        Public Function _ToFrame(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat) As Long
            Return _ToFrame(Type, Value, TimeFormat, EnumFrame.Pal)
        End Function
        Public Function _ToFrame(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As Long
            Return _ToFrame(Type, Value, EnumTimeFormat.HMSD, EnumFrame.Pal)
        End Function
        Public Function _ToFrame(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal FrameType As EnumFrame) As Long
            Return _ToFrame(Type, Value, EnumTimeFormat.HMSD, CType(FrameType, EnumFrame))
        End Function
        ''' <summary>
        ''' Millisecond, Long and String input are first brought to milliseconds and then counted in
        ''' frames below. Date and Frame input set iFrame directly.
        ''' </summary>
        Private Function _ToFrame(ByVal Type As EnumTimeObjectType, Value As Object, ByVal TimeFormat As EnumTimeFormat, FrameType As EnumFrame) As Long
            Dim dt As Date = Nothing
            Dim sTime As String
            Dim l As Long
            Dim lNegative As Boolean
            Dim iFrame As Long = 0
            Dim lFrame As Long

            Select Case Type
                Case EnumTimeObjectType.Millisecond
                    l = CLng(Value)
                Case EnumTimeObjectType.Long
                    l = _ToMillisecond(Type, Value)
                    Type = EnumTimeObjectType.Millisecond
                Case EnumTimeObjectType.Date
                    dt = CDate(Value)
                    ' The time of day in seconds, times the rate, is rounded to the nearest frame.
                    ' This path gets no downward correction.
                    iFrame = CType(dt.TimeOfDay.TotalSeconds * _FramePerSecond(FrameType), Long)
                Case EnumTimeObjectType.String
                    sTime = CStr(Value)
                    l = _ToMillisecond(Type, sTime, TimeFormat)
                    Type = EnumTimeObjectType.Millisecond
                    '14:03.750
                Case EnumTimeObjectType.Frame
                    ' Frame input is returned as it was given.
                    iFrame = CType(Value, Long)
            End Select

            If Type = EnumTimeObjectType.Millisecond Then

                '               hhmmsscccc
                ' max : 23:59:59.999 = 235959999
                ' l = (1000 * lSec) + lm
                ' Tree digits are millisecond
                ' l = sssm
                If l < 0 Then
                    lNegative = True
                    l = -l
                End If
                ' Rounds to the nearest frame and then steps back if that frame would start after
                ' l. For PAL and l = 2030, 50.75 rounds to 51. Frame 51 starts at 2040, so the
                ' result is 50.
                lFrame = CType(l / 1000.0 * _FramePerSecond(FrameType), Long)
                ' Compares against _ToMillisecond's own rounding, so a frame whose start rounds to
                ' exactly l is kept. For NTSC and l = 33, frame 1 starts at 33.
                If _ToMillisecond(lFrame, FrameType) > l Then
                    lFrame -= 1
                End If
                iFrame = lFrame
                If lNegative Then iFrame = -iFrame
            End If
            _ToFrame = iFrame
            sTime = Nothing
            dt = Nothing
        End Function
#End Region

#Region "_ToNumber"
        Public Function _ToNumber(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat) As Long
            Return _ToNumber(Type, Value, TimeFormat, Nothing)
        End Function
        Public Function _ToNumber(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As Long
            Return _ToNumber(Type, Value, EnumTimeFormat.HMSD, Nothing)
        End Function
        Public Function _ToNumber(ByVal Value As Object, ByVal FrameType As EnumFrame) As Long
            Return _ToNumber(EnumTimeObjectType.Frame, Value, EnumTimeFormat.HMSD, CType(FrameType, EnumFrame))
        End Function
        ''' <summary>
        ''' Produces the packed hhmmssmmm number. Date, Millisecond and Frame input go through a
        ''' Date, which is then split into fields. String input is parsed at fixed character
        ''' positions, and Long input passes through.
        ''' </summary>
        Private Function _ToNumber(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat, FrameType As EnumFrame) As Long

            Dim l As Long

            Const dtZero As Date = Nothing
            Dim dt As Date = dtZero

            Dim lNbr(4) As Long
            Dim s As String

            Select Case Type
                Case EnumTimeObjectType.Millisecond
                    ' Counts of a day or more lose whole days, because only the hour, minute,
                    ' second and millisecond fields are read below.
                    dt = dt.AddMilliseconds(CDbl(Value))
                Case EnumTimeObjectType.Long
                    l = CLng(Value)
                Case EnumTimeObjectType.Date
                    ' The time of day is packed below, field by field, like a millisecond count.
                    dt = CDate(Value)
                    Type = EnumTimeObjectType.Millisecond
                Case EnumTimeObjectType.String
                    Dim i As Integer
                    s = CStr(Value)
                    Select Case TimeFormat
                        Case EnumTimeFormat.HMSD
                            ' Expects "hh:mm:ss" followed by a one-character separator and the
                            ' fraction. "01:02:03.450" gives 010203 × 1000 + 450 = 10203450.
                            If Not Long.TryParse(s.Substring(0, 2) + s.Substring(3, 2) + s.Substring(6, 2), l) Then l = 0
                            l *= 1000
                            ' Appending "000" pads a short fraction, so ".5" is read as 500.
                            If Not Integer.TryParse((s + "000").Substring(9, 3), i) Then i = 0 ' msecs
                            l += i
                        Case EnumTimeFormat.SD
                            If Not Long.TryParse(s.Substring(0, 2), l) Then l = 0
                            l *= 1000
                            If Not Integer.TryParse((s + "000").Substring(3, 3), i) Then i = 0 ' msecs
                            l += i
                        Case EnumTimeFormat.MS
                            ' "14:03" gives 1403 × 1000 = 1403000, the packed form of
                            ' 00:14:03.000.
                            If Not Long.TryParse(s.Substring(0, 2) + s.Substring(3, 2), l) Then l = 0
                            l *= 1000
                        Case EnumTimeFormat.HMS
                            If Not Long.TryParse(s.Substring(0, 2) + s.Substring(3, 2) + s.Substring(6, 2), l) Then l = 0
                            l *= 1000
                        Case EnumTimeFormat.MSD
                            If Not Long.TryParse(s.Substring(0, 2) + s.Substring(3, 2), l) Then l = 0
                            l *= 1000
                            If Not Integer.TryParse((s + "000").Substring(6, 3), i) Then i = 0 ' msecs
                            l += i
                        Case EnumTimeFormat.HM
                            If Not Long.TryParse(s.Substring(0, 2) + s.Substring(3, 2) + "00", l) Then l = 0
                            l *= 1000
                        Case EnumTimeFormat.M
                            ' The text is a bare minute count, moved into the minute digits. "5"
                            ' gives 500 × 1000 = 500000, which is 00:05:00.
                            If Not Long.TryParse(s + "00", l) Then l = 0
                            l *= 1000
                        Case EnumTimeFormat.S
                            If Not Long.TryParse(s, l) Then l = 0
                            l *= 1000
                        Case EnumTimeFormat.H
                            ' The text is a bare hour count. "2" gives 20000 × 1000, which is
                            ' 02:00:00.
                            If Not Long.TryParse(s + "0000", l) Then l = 0
                            l *= 1000
                        Case EnumTimeFormat.D
                            ' The first three characters are taken as milliseconds and are not
                            ' scaled.
                            If Not Long.TryParse(s.Substring(0, 3), l) Then l = 0
                    End Select
                Case EnumTimeObjectType.Frame
                    dt = dt.AddMilliseconds(CDbl(_ToMillisecond(Value, FrameType)))
                    Type = EnumTimeObjectType.Millisecond
            End Select
            ' String input keeps its String type and skips this step, because its packed value is
            ' already complete.
            If Type = EnumTimeObjectType.Millisecond Then
                ' Only the fields named by TimeFormat are kept, and the others stay zero. MS drops
                ' both hours and milliseconds.
                Select Case TimeFormat
                    Case EnumTimeFormat.HMSD
                        lNbr(0) = dt.Hour
                        lNbr(1) = dt.Minute
                        lNbr(2) = dt.Second
                        lNbr(3) = dt.Millisecond
                    Case EnumTimeFormat.SD
                        lNbr(2) = dt.Second
                        lNbr(3) = dt.Millisecond
                    Case EnumTimeFormat.MS
                        lNbr(1) = dt.Minute
                        lNbr(2) = dt.Second
                    Case EnumTimeFormat.HMS
                        lNbr(0) = dt.Hour
                        lNbr(1) = dt.Minute
                        lNbr(2) = dt.Second
                    Case EnumTimeFormat.MSD
                        lNbr(1) = dt.Minute
                        lNbr(2) = dt.Second
                        lNbr(3) = dt.Millisecond
                    Case EnumTimeFormat.HM
                        lNbr(0) = dt.Hour
                        lNbr(1) = dt.Minute
                    Case EnumTimeFormat.M
                        lNbr(1) = dt.Minute
                    Case EnumTimeFormat.S
                        lNbr(2) = dt.Second
                    Case EnumTimeFormat.H
                        lNbr(0) = dt.Hour
                    Case EnumTimeFormat.D
                        lNbr(3) = dt.Millisecond
                End Select
                ' Each field fills its own decimal digits. 01:23:45.678 gives (10000 + 2300 + 45)
                ' × 1000 + 678 = 12345678.
                l = (lNbr(0) * 10000 + lNbr(1) * 100 + lNbr(2)) * 1000 + lNbr(3)
            End If
            _ToNumber = l
            lNbr = Nothing
            s = Nothing
            dt = dtZero
        End Function
#End Region

    End Module
End Namespace
