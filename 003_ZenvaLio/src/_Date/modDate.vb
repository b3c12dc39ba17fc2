Namespace _Date
''' <summary>
''' Functions for Date
''' </summary>
Public Module modDate
    ''' <summary>
    ''' Function to obtain day of the week
    ''' </summary>
    ''' <param name="dDate">Date to obtain day of week</param>
    ''' <returns>Integer 1 to 7 with Monday to Sunday</returns>
    Public Function _DayOfWeek(ByVal dDate As Date) As Integer
        Dim nDayWeek As Integer = 1
        Select Case dDate.DayOfWeek
            Case DayOfWeek.Monday
                nDayWeek = 1
            Case DayOfWeek.Tuesday
                nDayWeek = 2
            Case DayOfWeek.Wednesday
                nDayWeek = 3
            Case DayOfWeek.Thursday
                nDayWeek = 4
            Case DayOfWeek.Friday
                nDayWeek = 5
            Case DayOfWeek.Saturday
                nDayWeek = 6
            Case DayOfWeek.Sunday
                nDayWeek = 7
        End Select
        Return nDayWeek
    End Function
    ''' <summary>
    ''' Milliseconds elapsed form Start
    ''' </summary>
    ''' <param name="dBegin">Begin Time</param>
    ''' <returns>Return Milliseconds elapsed form Start to UTC Now with No lower Zero</returns>
    Public Function _ElapsedMilliseconds(ByVal dBegin As Date) As Long
        Dim lElapsed As Long = _ElapsedMilliseconds(dBegin, Date.UtcNow, False)
        Return lElapsed
    End Function
    ''' <summary>
    ''' Milliseconds elapsed form Start
    ''' </summary>
    ''' <param name="dBegin">Begin Time</param>
    ''' <param name="bNegative">Present or not negative values</param>
    ''' <returns>Return Milliseconds elapsed form Start to UTC Now</returns>
    Public Function _ElapsedMilliseconds(ByVal dBegin As Date, ByVal bNegative As Boolean) As Long
        Dim lElapsed As Long = _ElapsedMilliseconds(dBegin, Date.UtcNow, bNegative)
        Return lElapsed
    End Function
    ''' <summary>
    ''' Milliseconds elapsed form Start
    ''' </summary>
    ''' <param name="dBegin">Begin Time</param>
    ''' <param name="dEnd">End Time</param>
    ''' <returns>Return Milliseconds elapsed form Start to End with No lower Zero</returns>
    Public Function _ElapsedMilliseconds(ByVal dBegin As Date, ByVal dEnd As Date) As Long
        Dim lElapsed As Long = _ElapsedMilliseconds(dBegin, dEnd, False)
        Return lElapsed
    End Function
    ''' <summary>
    ''' Milliseconds elapsed form Start
    ''' </summary>
    ''' <param name="dBegin">Begin Time</param>
    ''' <param name="dEnd">End Time</param>
    ''' <param name="bNegative">Present or not negative values</param>
    ''' <returns>Return Milliseconds elapsed form Start to End</returns>
    Public Function _ElapsedMilliseconds(ByVal dBegin As Date, ByVal dEnd As Date, ByVal bNegative As Boolean) As Long
        Dim lElapsed As Long = _ElapsedMilliseconds_ByVal(dBegin, dEnd, bNegative)
        Return lElapsed
    End Function
    Private Function _ElapsedMilliseconds_ByVal(ByVal dBegin As Date, ByVal dEnd As Date, ByVal bNegative As Boolean) As Long
        Dim ts As TimeSpan
        Dim lElapsed As Long
        Dim lMilliseconds As Long = 2L * 1000 * 60 * 60 * 24 * 365
        Try
            ts = dEnd.Subtract(dBegin)
            lMilliseconds = ts.TotalMilliseconds
            If Not bNegative Then
                lMilliseconds = Math.Abs(lMilliseconds)
            End If
        Catch ex As Exception
        End Try
        lElapsed = lMilliseconds

        Return lElapsed
    End Function
End Module
End Namespace
