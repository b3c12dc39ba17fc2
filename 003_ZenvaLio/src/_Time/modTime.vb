' Converts time values among five forms: a Date, a frame count, a millisecond count, a formatted
' string, and a packed decimal Long whose digits read HHMMSSmmm. The public _ToStr,
' _ToMillisecond, _ToFrame and _ToNumber overloads only fill in defaults and call a private
' _Execute_ worker. Each worker first normalises its input, usually to milliseconds or to a
' DateTime counted from midnight, and then builds the requested form. The workers call each other;
' for example, a string is turned into milliseconds by packing it with _ToNumber first. Text
' output uses the current culture's time and decimal separators, but string parsing reads fixed
' character positions.
Namespace _Time
Public Module modTime

    ''' <summary>
    ''' Picks which fields a string holds or which fields are packed: H is hours, M is minutes, S is
    ''' seconds, and D is the three-digit "fff" fraction.
    ''' </summary>
    Public Enum EnumTimeFormat
        HMSD = 0
        HMS = 1
        HM = 2
        H = 3
        MSD = 4
        MS = 5
        M = 6
        SD = 7
        S = 8
        D = 9
    End Enum

    ''' <summary>
    ''' Selects the rate used by _FramePerSecond: 25 for Pal, 30 for Ntsc, and 1 for Decimal, so
    ''' with Decimal one frame is one whole second.
    ''' </summary>
    Public Enum EnumFrame
        [Decimal] = 0
        Pal = 1
        Ntsc = 2
    End Enum

    ''' <summary>
    ''' Long means the packed decimal form, in which 13045250 reads as 01:30:45.250; String means
    ''' text laid out in the positions that _Execute_ToNumber expects.
    ''' </summary>
    Public Enum EnumTimeObjectType
        [Date] = 0
        Frame = 1
        Millisecond = 2
        [String] = 3
        [Long] = 4
    End Enum

    ''' <summary>
    ''' Uses the Decimal frame rate. It only matters when Type is Frame, and that case is reached
    ''' through the third overload.
    ''' </summary>
    Public Function _ToStr(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat) As String
        Return _Execute_ToStr(Type, Value, TimeFormat, EnumFrame.Decimal)
    End Function

    Public Function _ToStr(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As String
        Return _Execute_ToStr(Type, Value, EnumTimeFormat.HMSD, EnumFrame.Decimal)
    End Function

    ''' <summary>
    ''' Value is a frame count here, and the fraction field of the result shows the frame index
    ''' within its second rather than real milliseconds.
    ''' </summary>
    Public Function _ToStr(ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat, ByVal FrameType As EnumFrame) As String

        Return _Execute_ToStr(EnumTimeObjectType.Frame, Value, TimeFormat, FrameType)
    End Function

    Private Function _Execute_ToStr(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat, ByVal FrameType As EnumFrame) As String
        Dim _D As DateTime = New DateTime
        Dim _Str As String = ""

        Select Case Type
            Case EnumTimeObjectType.Millisecond
                _D = _D.AddMilliseconds(CDbl(Value))
                Type = EnumTimeObjectType.Date
            Case EnumTimeObjectType.Long
                _D = _D.AddMilliseconds(_ToMillisecond(EnumTimeObjectType.Long, Value))
                Type = EnumTimeObjectType.Date
            Case EnumTimeObjectType.Date
                _D = CDate(Value)
            Case EnumTimeObjectType.String
                _Str = CStr(Value)
            Case EnumTimeObjectType.Frame

                ' The frame's position within its second, times 10, is kept here. For Pal with 52
                ' frames, 52 Mod 25 = 2, which gives 20.
                Dim _framems As Long = (Value Mod _FramePerSecond(FrameType)) * 10
                Dim _lms As Long = 0
                ' For 52 Pal frames this is 52000 / 25 = 2080 ms.
                _lms = _ToMillisecond(Value, FrameType)

                Dim _ms As Long
                _ms = _lms Mod 1000
                ' Swaps the real millisecond part for the frame-index value: 2080 - 80 + 20 =
                ' 2020, which prints as 00:00:02.020.
                _lms = _lms - _ms + _framems


                _D = _D.AddMilliseconds(_lms)
                Type = EnumTimeObjectType.Date
        End Select

        ' The String and Frame cases do not return here. A String input comes back exactly as
        ' given; every other type is formatted from _D.
        If Type = EnumTimeObjectType.Date Then _Str = _TimeToString(_D, TimeFormat, False)

        _Execute_ToStr = _Str
        _D = Nothing
        _Str = Nothing
    End Function

    ''' <summary>
    ''' With bWithoutSeparator set, both separators are empty and HMSD gives bare digits such as
    ''' "013045250". The only caller shown passes False.
    ''' </summary>
    Private Function _TimeToString(ByVal dDate As Date, ByVal Format As EnumTimeFormat, ByVal bWithoutSeparator As Boolean) As String
        Dim _TimeSep As String = ""
        Dim _NumberSep As String = ""
        Dim _Fmt As String = ""

        If Not bWithoutSeparator Then
            ' The separators are taken from the current culture at call time, so
            ' _RemoveZeroUnnecessary must run under the same culture to find them again.
            _TimeSep = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
            _NumberSep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        End If

        ' HH is the 24-hour hour of the DateTime. Because only time-of-day fields are formatted, a
        ' span of 25 hours prints as 01.
        Select Case Format
            Case EnumTimeFormat.HMSD
                _Fmt = String.Format("HH{0}mm{0}ss{1}fff", _TimeSep, _NumberSep)
            Case EnumTimeFormat.HMS
                _Fmt = String.Format("HH{0}mm{0}ss", _TimeSep)
            Case EnumTimeFormat.SD
                _Fmt = String.Format("ss{0}fff", _NumberSep)
            Case EnumTimeFormat.MSD
                _Fmt = String.Format("mm{0}ss{1}fff", _TimeSep, _NumberSep)
            Case EnumTimeFormat.D
                _Fmt = "fff"
            Case EnumTimeFormat.HM
                _Fmt = String.Format("HH{0}mm", _TimeSep)
            Case EnumTimeFormat.MS
                _Fmt = String.Format("mm{0}ss", _TimeSep)
            Case EnumTimeFormat.H
                _Fmt = "HH"
            Case EnumTimeFormat.M
                _Fmt = "mm"
            Case EnumTimeFormat.S
                _Fmt = "ss"
        End Select

        ' Any formatting exception is swallowed, and the caller gets an empty string.
        Try
            _TimeToString = dDate.ToString(_Fmt)
        Catch ex As Exception
            _TimeToString = ""
        End Try

        _Fmt = Nothing
        _NumberSep = Nothing
        _TimeSep = Nothing
    End Function

    ''' <summary>
    ''' Strips leading "0" characters and time separators from a string made by _ToStr. A null or
    ''' empty Value gives "". Scanning stops at the first other character or at the limit `last`,
    ''' whichever comes first.
    ''' </summary>
    Public Function _RemoveZeroUnnecessary(ByVal Format As EnumTimeFormat, ByVal Value As String, ByVal bKeepAtLeastZeroMinute As Boolean) As String
        Dim _Str As String = ""
        Dim _ns As String
        Dim _ts As String
        Dim _Work As String
        Dim i As Integer
        Dim last As Integer
        Dim nCount As Integer

        If Not String.IsNullOrEmpty(Value) Then
            _Work = Value
            _ns = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

            ' By default the scan may reach the second-to-last character, so the final digit
            ' always survives: "00:00:00" becomes "0".
            last = _Work.Length - 1

            If bKeepAtLeastZeroMinute Then
                Select Case Format
                    Case EnumTimeFormat.HMSD, EnumTimeFormat.MSD
                        ' This keeps the minute's last digit. For "00:00:05.120" the decimal
                        ' separator is at index 8, so last is 4; the four characters "00:0" are
                        ' removed, leaving "0:05.120". If there is no separator, IndexOf gives -1,
                        ' last is negative, and nothing is removed.
                        last = CInt(Value.IndexOf(_ns)) - 4
                    ' For "00:00:05" last becomes 7 - 3 = 4, and the result is "0:05".
                    Case EnumTimeFormat.HMS, EnumTimeFormat.MS : last -= 3
                End Select
            Else
                Select Case Format
                    Case EnumTimeFormat.HMSD, _
                         EnumTimeFormat.MSD, _
                         EnumTimeFormat.SD, _
                         EnumTimeFormat.D
                        ' This keeps the digit before the decimal separator. "00:00:05.120"
                        ' becomes "5.120", and "00:00:00.120" becomes "0.120".
                        last = Value.IndexOf(_ns) - 1
                End Select
            End If

            _ts = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator

            ' The loop stops at last - 1, so the character at index last is never removed. nCount
            ' therefore stays below the length, and the Substring below cannot exceed it.
            For i = 0 To last - 1
                Select Case _Work.Substring(i, 1)
                    Case "0"
                        nCount += 1
                    Case _ts
                        nCount += 1
                    Case Else
                        Exit For
                End Select
            Next

            If _Work.Length > 0 Then
                If nCount > 0 Then
                    If nCount < _Work.Length Then _Work = _Work.Substring(nCount).Trim
                End If
            Else
                _Work = ""
            End If
            _Str = _Work
        End If

        _RemoveZeroUnnecessary = _Str
        _Work = Nothing
        _ts = Nothing
        _ns = Nothing
    End Function

    ''' <summary>
    ''' The frame rate defaults to Decimal. The third overload is the one that lets a frame count
    ''' carry a real rate.
    ''' </summary>
    Public Function _ToMillisecond(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat) As Long
        Return _Execute_ToMillisecond(Type, Value, TimeFormat, EnumFrame.Decimal)
    End Function

    Public Function _ToMillisecond(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As Long
        Return _Execute_ToMillisecond(Type, Value, EnumTimeFormat.HMSD, EnumFrame.Decimal)
    End Function

    Public Function _ToMillisecond(ByVal Value As Object, ByVal FrameType As EnumFrame) As Long
        Return _Execute_ToMillisecond(EnumTimeObjectType.Frame, Value, EnumTimeFormat.HMSD, FrameType)
    End Function

    Private Function _Execute_ToMillisecond(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat, ByVal FrameType As EnumFrame) As Long
        Dim _D As DateTime = New Date
        Dim _Str As String
        Dim _Long As Long
        Dim _ms As Long = 0

        Select Case Type
            Case EnumTimeObjectType.Millisecond
                ' Millisecond input passes through, apart from the CLng conversion.
                _ms = CLng(Value)
            Case EnumTimeObjectType.Long
                _Long = CLng(Value)
            Case EnumTimeObjectType.Date
                _D = CDate(Value)
                ' Only the time of day counts; the date part of the value is ignored.
                _ms = CLng(_D.TimeOfDay.TotalMilliseconds)
            Case EnumTimeObjectType.String
                _Str = CStr(Value)
                ' A string is first packed into the HHMMSSmmm Long by _ToNumber. Switching Type to
                ' Long then sends it through the unpacking below.
                _Long = _ToNumber(EnumTimeObjectType.String, _Str, TimeFormat)
                Type = EnumTimeObjectType.Long
            Case EnumTimeObjectType.Frame
                _Long = Value * 1000
                ' The division yields a fraction, which is rounded when stored. For Ntsc, 1 frame
                ' is 1000 / 30 = 33.3, which becomes 33 ms.
                _ms = _Long / _FramePerSecond(FrameType)
        End Select

        Dim _mon As Integer
        Dim bNeg As Boolean '是否负数

        ' The sign is set aside before padding so that the digit positions stay fixed, and it is
        ' restored at the end.
        If Type = EnumTimeObjectType.Long Then
            If _Long < 0 Then
                bNeg = True
                _Long = -_Long
            End If

            ' Padding to nine digits places hours, minutes, seconds and milliseconds at fixed
            ' offsets. For 13045250 the text is "013045250", giving (1*3600 + 30*60 + 45)*1000 +
            ' 250 = 5445250 ms.
            _Str = _Long.ToString.PadLeft(9, "0"c)
            _ms = 0

            ' No field is range-checked, so "000750000" counts as 75 minutes, which is 4500000 ms.
            If Integer.TryParse(_Str.Substring(0, 2), _mon) Then _ms += _mon * 3600
            If Integer.TryParse(_Str.Substring(2, 2), _mon) Then _ms += _mon * 60
            If Integer.TryParse(_Str.Substring(4, 2), _mon) Then _ms += _mon
            _ms *= 1000
            If Integer.TryParse(_Str.Substring(6, 3), _mon) Then _ms += _mon
            If bNeg Then _ms = -_ms
        End If

        _Execute_ToMillisecond = _ms

        _Str = Nothing
        _D = Nothing
    End Function

    ''' <summary>
    ''' Any value other than Pal or Ntsc, including Decimal, gives 1.
    ''' </summary>
    Public Function _FramePerSecond(ByVal FrameType As EnumFrame) As Single
        Select Case FrameType
            Case EnumFrame.Pal : Return 25
            Case EnumFrame.Ntsc : Return 30
        End Select
        Return 1
    End Function

    ''' <summary>
    ''' Unlike the other converters, these overloads default to the Pal rate, not Decimal.
    ''' </summary>
    Public Function _ToFrame(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat) As Long
        Return _Execute_ToFrame(Type, Value, TimeFormat, EnumFrame.Pal)
    End Function

    Public Function _ToFrame(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As Long
        Return _Execute_ToFrame(Type, Value, EnumTimeFormat.HMSD, EnumFrame.Pal)
    End Function

    Public Function _ToFrame(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal FrameType As EnumFrame) As Long
        Return _Execute_ToFrame(Type, Value, EnumTimeFormat.HMSD, FrameType)
    End Function

    Private Function _Execute_ToFrame(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat, ByVal FrameType As EnumFrame) As Long
        Dim _D As DateTime = New DateTime
        Dim _Str As String
        Dim _i64, _f As Long
        Dim _nFrame As Long = 0

        Select Case Type
            Case EnumTimeObjectType.Millisecond : _f = CLng(Value)
            Case EnumTimeObjectType.Long : _f = _ToMillisecond(EnumTimeObjectType.Long, Value) : Type = EnumTimeObjectType.Millisecond
            ' The seconds of the day are multiplied by the rate and rounded when stored, so this
            ' path rounds to the nearest frame instead of flooring as the millisecond path does.
            Case EnumTimeObjectType.Date : _D = CDate(Value) : _nFrame = _D.TimeOfDay.TotalSeconds * _FramePerSecond(FrameType)
            Case EnumTimeObjectType.String : _Str = CStr(Value) : _f = _ToMillisecond(EnumTimeObjectType.String, _Str, TimeFormat) : Type = EnumTimeObjectType.Millisecond
            Case EnumTimeObjectType.Frame : _nFrame = CLng(Value)
        End Select

        Dim bNeg As Boolean

        ' The Long and String inputs were turned into milliseconds above, so they end up here too.
        If Type = EnumTimeObjectType.Millisecond Then
            If _f < 0 Then
                bNeg = True
                _f = -_f
            End If

            ' The rounded estimate can be one frame too high. For Pal and 1030 ms, 1.03 * 25 =
            ' 25.75 rounds to 26.
            _i64 = _f / 1000 * _FramePerSecond(FrameType)

            ' This steps back to the last frame that starts at or before _f. Frame 26 starts at
            ' 1040 ms, which is past 1030, so the result is 25.
            If _ToMillisecond(_i64, FrameType) > _f Then _i64 -= 1

            _nFrame = _i64

            If bNeg Then _nFrame = -_nFrame
        End If

        _Execute_ToFrame = _nFrame

        _Str = Nothing
        _D = Nothing
    End Function

    Public Function _ToNumber(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat) As Long
        Return _Execute_ToNumber(Type, Value, TimeFormat, EnumFrame.Decimal)
    End Function

    Public Function _ToNumber(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As Long
        Return _Execute_ToNumber(Type, Value, EnumTimeFormat.HMSD, EnumFrame.Decimal)
    End Function

    Public Function _ToNumber(ByVal Value As Object, ByVal FrameType As EnumFrame) As Long
        Return _Execute_ToNumber(EnumTimeObjectType.Frame, Value, EnumTimeFormat.HMSD, FrameType)
    End Function

    ''' <summary>
    ''' Packs a time into the HHMMSSmmm decimal Long. A Long input passes through unchanged. A
    ''' String is parsed from fixed positions. Millisecond, Date and Frame inputs go through a
    ''' DateTime, and only the fields named by TimeFormat are kept.
    ''' </summary>
    Private Function _Execute_ToNumber(ByVal Type As EnumTimeObjectType, ByVal Value As Object, ByVal TimeFormat As EnumTimeFormat, ByVal FrameType As EnumFrame) As Long
        Dim _D As DateTime = New DateTime
        Dim _Str As String
        Dim _Long As Long
        Dim _i64 As Long
        Dim _ms As Integer
        Dim _ta(4) As Long

        Select Case Type
            ' Type stays Millisecond, so the DateTime built here is packed by the block below.
            Case EnumTimeObjectType.Millisecond : _D = _D.AddMilliseconds(CDbl(Value))
            Case EnumTimeObjectType.Long : _Long = CLng(Value)
            Case EnumTimeObjectType.Date
                ' The time of day is packed below, field by field, like a millisecond count.
                _D = CDate(Value)
                Type = EnumTimeObjectType.Millisecond
            Case EnumTimeObjectType.String
                _Str = CStr(Value)

                Select Case TimeFormat
                    Case EnumTimeFormat.HMSD
                        ' The reads are by position, so any single-character separator works.
                        ' "01:02:03.450" packs to 10203 * 1000 + 450 = 10203450. The string must
                        ' reach each offset read, or Substring throws.
                        If Not Long.TryParse(_Str.Substring(0, 2) + _Str.Substring(3, 2) + _Str.Substring(6, 2), _i64) Then _i64 = 0
                        _i64 *= 1000
                        ' The appended "0" lets a two-digit fraction such as "01:02:03.45" read as
                        ' "450".
                        If Not Integer.TryParse((_Str & "0").Substring(9, 3), _ms) Then _ms = 0
                        _i64 += _ms
                    Case EnumTimeFormat.SD
                        If Not Long.TryParse(_Str.Substring(0, 2), _i64) Then _i64 = 0
                        _i64 *= 1000
                        If Not Integer.TryParse((_Str & "0").Substring(3, 3), _ms) Then _ms = 0
                        _i64 += _ms

                    Case EnumTimeFormat.MS
                        ' Minutes and seconds land in the MMSS slots with hours zero. "12:34"
                        ' gives 1234000, which reads as 00:12:34.000.
                        If Not Long.TryParse(_Str.Substring(0, 2) + _Str.Substring(3, 2), _i64) Then _i64 = 0
                        _i64 *= 1000
                    Case EnumTimeFormat.HMS
                        If Not Long.TryParse(_Str.Substring(0, 2) + _Str.Substring(3, 2) + _Str.Substring(6, 2), _i64) Then _i64 = 0
                        _i64 *= 1000
                    Case EnumTimeFormat.MSD
                        If Not Long.TryParse(_Str.Substring(0, 2) + _Str.Substring(3, 2), _i64) Then _i64 = 0
                        _i64 *= 1000
                        If Not Integer.TryParse((_Str & "0").Substring(6, 3), _ms) Then _ms = 0
                        _i64 += _ms

                    Case EnumTimeFormat.HM
                        If Not Long.TryParse(_Str.Substring(0, 2) + _Str.Substring(3, 2) + "00", _i64) Then _i64 = 0
                        _i64 *= 1000
                    Case EnumTimeFormat.M
                        ' Appending "00" moves the minutes into the MM slot. "5" becomes 500, then
                        ' 500000, which is 5 minutes.
                        If Not Long.TryParse(_Str & "00", _i64) Then _i64 = 0
                        _i64 *= 1000
                    Case EnumTimeFormat.S

                        If Not Long.TryParse(_Str, _i64) Then _i64 = 0
                        _i64 *= 1000
                    Case EnumTimeFormat.H
                        ' Appending "0000" puts the hours in the HH slot. "2" becomes 20000000,
                        ' which is 02:00:00.000.
                        If Not Long.TryParse(_Str & "0000", _i64) Then _i64 = 0
                        _i64 *= 1000
                    Case EnumTimeFormat.D
                        ' D is already in milliseconds, so it is not multiplied.
                        If Not Long.TryParse(_Str.Substring(0, 3), _i64) Then _i64 = 0

                End Select

                ' Type stays String here, so this value is returned without going through the
                ' field packing below.
                _Long = _i64
            Case EnumTimeObjectType.Frame
                ' The frame count becomes real milliseconds (via _ToMillisecond), so the fraction
                ' here is actual time, unlike the frame-index fraction that _ToStr shows.
                _D = _D.AddMilliseconds(_ToMillisecond(Value, FrameType))
                Type = EnumTimeObjectType.Millisecond
        End Select

        If Type = EnumTimeObjectType.Millisecond Then
            Select Case TimeFormat
                Case EnumTimeFormat.HMSD
                    _ta(0) = _D.Hour
                    _ta(1) = _D.Minute
                    _ta(2) = _D.Second
                    _ta(3) = _D.Millisecond
                Case EnumTimeFormat.SD
                    _ta(2) = _D.Second
                    _ta(3) = _D.Millisecond
                Case EnumTimeFormat.MS
                    _ta(1) = _D.Minute
                    _ta(2) = _D.Second
                Case EnumTimeFormat.HMS
                    _ta(0) = _D.Hour
                    _ta(1) = _D.Minute
                    _ta(2) = _D.Second
                Case EnumTimeFormat.MSD
                    _ta(1) = _D.Minute
                    _ta(2) = _D.Second
                    _ta(3) = _D.Millisecond
                Case EnumTimeFormat.HM
                    _ta(0) = _D.Hour
                    _ta(1) = _D.Minute

                Case EnumTimeFormat.M
                    _ta(1) = _D.Minute
                Case EnumTimeFormat.S
                    _ta(2) = _D.Second
                Case EnumTimeFormat.H
                    _ta(0) = _D.Hour

                Case EnumTimeFormat.D
                    _ta(3) = _D.Millisecond
            End Select

            ' Fields left out of TimeFormat stay 0. For 01:02:03.456 with HMS this gives ((1*10000
            ' + 2*100 + 3)*1000) + 0 = 10203000.
            _Long = ((_ta(0) * 10000 + _ta(1) * 100 + _ta(2)) * 1000) + _ta(3)
        End If

        _Execute_ToNumber = _Long
        _ta = Nothing
        _Str = Nothing
        _D = Nothing
    End Function

End Module
End Namespace
