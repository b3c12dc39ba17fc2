' Provides string helpers for quoting text, cutting substrings out of text, and parsing
' command-like text into parts. The _Extract overloads find an element name followed by a begin
' delimiter and pull out the content up to the balancing end delimiter. They then write the
' command back without that element through a ByRef parameter. The _ExtractArg overloads split
' text or raw bytes into space-separated arguments by calling a private _Execute_ExtractArg
' repeatedly, each call consuming one argument from a ByRef buffer until it is empty;
' double-quoted arguments may hold spaces and use a doubled quote for a literal one.
' _ParseCommandLine instead hands the split to the shell32 CommandLineToArgvW function and manages
' the native memory through Marshal. The module keeps no state between calls.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace _String
''' <summary>
''' The module has no fields, so calls cannot affect one another.
''' </summary>
Public Module modString
    ''' <summary>
    ''' Selects how _Remove cuts RemoveString from Value: Begin drops one leading copy, End one
    ''' trailing copy, BeginEnd both; Before drops everything up to and including the first
    ''' occurrence, After everything from the first occurrence on, and BeforeAfter applies both in
    ''' that order, leaving the text between the first and second occurrences.
    ''' </summary>
    Public Enum EnumStringRemove
        Begin
        [End]
        BeginEnd
        After
        Before
        BeforeAfter
    End Enum

    '    Returns a string enclosed in single-quotes.<br/>
    ' <param name="sString"></param>
    ' <param name="sChar">The character(s) to use for enclosing.</param>
    ' <returns>The enclosed string.</returns>
    Public Function _CharEnclose(sString As String, Optional sChar As Char = "'"c) As String
        Return _Execute_CharEnclose(sString, sChar)
    End Function

    '    Returns a string enclosed in double-quotes.<br/>
    ' <param name="sString"></param>
    ' <returns>The enclosed string.</returns>
    Public Function _DoubleQuoteEnclose(sString As String) As String
        ' The doubled-quote escaping produced here is what _ExtractArg undoes, e.g. a"b becomes
        ' "a""b", which _ExtractArg returns as a"b.
        Return _Execute_CharEnclose(sString, """"c)
    End Function

    '    Returns a string enclosed in a given character.<br/>
    ' <param name="sString"></param>
    ' <param name="sChar">The character to use for enclosing.</param>
    ' <returns>The enclosed string.</returns>
    Private Function _Execute_CharEnclose(sString As String, sChar As Char) As String
        Dim sReturn As String
        Dim oSB As StringBuilder

        oSB = New StringBuilder

        oSB.Append(sString)
        ' Doubling happens before the enclosing characters are added, so the outer pair stays
        ' single; e.g. it's with ' becomes 'it''s'. A null sString appends nothing and yields just
        ' the two enclosing characters.
        oSB.Replace(sChar, sChar & sChar)
        oSB.Insert(0, sChar)
        oSB.Append(sChar)
        sReturn = CStr(oSB.ToString)

        oSB.Clear()
        oSB = Nothing

        Return sReturn
    End Function

    '    Appends a string at the end of Value, if not already at end.<br/>
    ' <param name="Value"></param>
    ' <param name="StringToAdd"></param>
    ' <returns></returns>
    Public Function _AddAtEnd(Value As String, StringToAdd As String) As String

        ' Null or empty Value is returned as it is, so an empty string never receives the suffix;
        ' otherwise the suffix is added at most once, e.g. "abc" with "/" gives "abc/" while
        ' "abc/" stays unchanged.
        If Not String.IsNullOrEmpty(Value) Then
            If Not Value.EndsWith(StringToAdd) Then
                Return Value & StringToAdd
            Else
                Return Value
            End If
        Else
            Return Value
        End If

    End Function

    '    Removes a string from another string.<br/>
    ' <param name="Operation">Specify where to remove the string.</param>
    ' <param name="Value">The string to remove STRING from.</param>
    ' <param name="RemoveString">The string to remove from VALUE.</param>
    ' <returns>Value without the string specified by RemoveString.</returns>
    Public Function _Remove(Operation As EnumStringRemove,
                            Value As String,
                            RemoveString As String) As String
        Dim sReturn As String
        Dim oSB As StringBuilder
        Dim iIndex As Integer

        oSB = New StringBuilder

        ' Value is copied into a builder first, so a null Value comes back as an empty string;
        ' when either string is null or empty the guard below skips all removal and this copy is
        ' returned.
        oSB.Append(Value)
        If Not String.IsNullOrEmpty(RemoveString) _
            AndAlso
           Not String.IsNullOrEmpty(Value) Then

            ' The four Select blocks run in sequence on the same builder, so for BeginEnd the
            ' trailing check sees the text left after the leading copy was removed, and for
            ' BeforeAfter the After search runs on what Before left.
            Select Case Operation
                Case EnumStringRemove.Begin, EnumStringRemove.BeginEnd
                    If oSB.ToString.StartsWith(RemoveString) Then
                        Try
                            oSB.Remove(0, RemoveString.Length)
                        Catch ex As Exception
                            oSB.Clear()
                        End Try
                    End If
            End Select
            Select Case Operation
                Case EnumStringRemove.End, EnumStringRemove.BeginEnd
                    If oSB.ToString.EndsWith(RemoveString) Then
                        Try
                            oSB.Remove(oSB.Length - RemoveString.Length, RemoveString.Length)
                        Catch ex As Exception
                            oSB.Clear()
                        End Try
                    End If
            End Select

            ' Before is stricter than the other modes: when RemoveString does not occur at all,
            ' the result is emptied rather than kept. Example with "|" on "x|y|z": index 1 plus
            ' length 1 gives 2 characters removed, leaving "y|z".
            Select Case Operation
                Case EnumStringRemove.Before, EnumStringRemove.BeforeAfter
                    iIndex = oSB.ToString.IndexOf(RemoveString)
                    If Not iIndex < 0 Then
                        Try
                            iIndex += RemoveString.Length
                            oSB.Remove(0, iIndex)
                        Catch ex As Exception
                            oSB.Clear()
                        End Try
                    Else
                        oSB.Clear()
                    End If
            End Select
            ' After cuts from the first occurrence to the end and leaves the text unchanged when
            ' none is found; continuing the BeforeAfter example, "y|z" becomes "y".
            Select Case Operation
                Case EnumStringRemove.After, EnumStringRemove.BeforeAfter
                    iIndex = oSB.ToString.IndexOf(RemoveString)
                    If Not iIndex < 0 Then
                        Try
                            oSB.Remove(iIndex, oSB.Length - iIndex)
                        Catch ex As Exception
                            oSB.Clear()
                        End Try
                    End If
            End Select

        End If

        sReturn = CStr(oSB.ToString)

        oSB.Clear()
        oSB = Nothing
        Return sReturn
    End Function

    '    Extract a string enclosed by delimiters after the element ELEMENT from COMMAND.<br/>
    '    E.g.: "COMMAND<string>"<br/>
    ' <param name="Command">The command-string to parse from.</param>
    ' <param name="Element">The element identifier.</param>
    ' <returns>Returns the extracted string, or an empty string.</returns>
    Public Function _Extract(ByRef Command As String,
                             Element As String) As String
        ' Uses angle brackets as the delimiter pair, e.g. Command "NAME<abc> rest" with Element
        ' "NAME" returns "abc" and leaves Command as "rest".
        Return _Extract(Command, Element, "<", ">")
    End Function

    '    Extract a string enclosed by delimiters after the element ELEMENT from COMMAND.<br/>
    '    E.g.: "COMMAND(string)"<br/>
    ' <param name="Command">The command-string to parse from.</param>
    ' <param name="Element">The element identifier.</param>
    ' <param name="DelimiterBegin">The string for the start-delimiter.</param>
    ' <param name="DelimiterEnd">The string for the end-delimiter.</param>
    ' <returns></returns>
    Public Function _Extract(
                            ByRef Command As String,
                            Element As String,
                            DelimiterBegin As String,
                            DelimiterEnd As String
                            ) As String
        Dim sReturn As String
        Dim sFindString As String
        Dim sFindDelimiterBegin As String
        Dim sFindDelimiterEnd As String
        Dim iPointer As Integer
        Dim vResult As S_ExtractSubstring
        Dim vFound As S_Extract
        Dim oSorter As ExtractSortComparer
        Dim vFoundResults As List(Of S_Extract)
        Dim vSortArray() As S_Extract


        oSorter = New ExtractSortComparer
        vFoundResults = New List(Of S_Extract)
        vSortArray = New S_Extract() {}

        sReturn = ""
        ' A null or empty Command, or one without Element followed by DelimiterBegin, returns an
        ' empty string and leaves Command untouched.
        If Not String.IsNullOrEmpty(Command) Then
            '
            ' Element
            vResult.iFoundStart = Command.ToUpper.IndexOf(Element.ToUpper & DelimiterBegin.ToUpper)

            ' Only the first occurrence of Element plus DelimiterBegin is searched for, ignoring
            ' case, so the match may also start inside a longer word; iStart is the first
            ' character of the content after the opening delimiter.
            If Not vResult.iFoundStart < 0 Then
                vResult.iStart = vResult.iFoundStart + Element.Length + DelimiterBegin.Length

                ' All delimiter searches run on this upper-cased copy so they ignore case just
                ' like the element match.
                sFindString = Command.ToUpper
                '
                ' Find start-delimiter
                sFindDelimiterBegin = DelimiterBegin.ToUpper
                ' The search starts at the opening delimiter itself (pointer plus one), so the
                ' first begin entry recorded is the one right after Element and the nesting count
                ' below starts at one.
                iPointer = vResult.iFoundStart + Element.Length - 1
                Do
                    iPointer = sFindString.IndexOf(sFindDelimiterBegin, iPointer + 1)
                    If iPointer < 0 Then
                        Exit Do
                    End If
                    vFound.iIndex = iPointer
                    vFound.bStart = True
                    vFoundResults.Add(vFound)
                Loop
                '
                ' Find end-delimiter
                sFindDelimiterEnd = DelimiterEnd.ToUpper
                ' End delimiters are collected from the same starting point, so every begin and
                ' end occurrence after Element ends up in one list of positions.
                iPointer = vResult.iFoundStart + Element.Length - 1
                Do
                    iPointer = sFindString.IndexOf(sFindDelimiterEnd, iPointer + 1)
                    If iPointer < 0 Then
                        Exit Do
                    End If
                    vFound.iIndex = iPointer
                    vFound.bStart = False
                    vFoundResults.Add(vFound)
                Loop
                '
                ' Sort results
                If vFoundResults.Count > 0 Then
                    ' ExtractSortComparer orders entries by position and puts a begin entry before
                    ' an end entry at the same position; if sorting throws, the list is used
                    ' unsorted.
                    Try
                        vSortArray = vFoundResults.ToArray
                        Array.Sort(vSortArray, oSorter)
                        vFoundResults.Clear()
                        vFoundResults.AddRange(vSortArray)
                        vSortArray = Nothing
                        vSortArray = New S_Extract() {}
                        ' Walking backwards lets RemoveAt run without skipping entries; where one
                        ' position was recorded as both begin and end, only the begin entry is
                        ' kept.
                        For iPointer = vFoundResults.Count - 1 To 1 Step -1
                            If vFoundResults(iPointer).iIndex = vFoundResults(iPointer - 1).iIndex Then
                                If Not vFoundResults(iPointer).bStart Then
                                    If vFoundResults(iPointer - 1).bStart Then
                                        vFoundResults.RemoveAt(iPointer)
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ' no sorting
                    End Try
                End If

                ' Begin entries raise the depth and end entries lower it; the loop stops at the
                ' end delimiter that brings the depth back to zero. Example "A<x<y>z> b" with
                ' Element "A": entries 1 begin, 3 begin, 5 end, 7 end give depths 1, 2, 1, 0, so
                ' iEnd is 7.
                vResult.iCount = 0
                For iPointer = 0 To vFoundResults.Count - 1
                    If vFoundResults(iPointer).bStart Then
                        vResult.iCount += 1
                    Else
                        vResult.iCount -= 1
                    End If
                    If vResult.iCount = 0 Then
                        Exit For
                    End If
                Next
                ' When the loop ran to completion, the For variable equals the entry count,
                ' meaning no balancing end delimiter exists, and the content runs to the end of
                ' Command.
                If iPointer >= vFoundResults.Count Then
                    vResult.iEnd = Command.Length
                Else
                    vResult.iEnd = vFoundResults(iPointer).iIndex
                End If
                ' Continuing the example, iStart is 0 + 1 + 1 = 2 and the content is the 5
                ' characters "x<y>z".
                sReturn = Command.Substring(vResult.iStart, vResult.iEnd - vResult.iStart)

                ' Remove extracted string
                If vResult.iFoundStart > 0 Then
                    ' Command is rebuilt from the text before Element and the text after the
                    ' closing delimiter, joined with nothing in between, then trimmed; in the
                    ' example this gives "" plus " b", so Command becomes "b".
                    sFindString = Command.Substring(0, vResult.iFoundStart)
                Else
                    sFindString = ""
                End If
                ' Steps past the closing delimiter; when the content ran to the end of Command,
                ' this index lies beyond its length and nothing is appended.
                vResult.iEnd += DelimiterEnd.Length
                If vResult.iEnd < Command.Length Then
                    Try
                        sFindString &= Command.Substring(vResult.iEnd, Command.Length - vResult.iEnd)
                    Catch ex As Exception
                    End Try
                End If
                Command = sFindString.Trim
            End If
        End If

        oSorter = Nothing
        vResult = Nothing
        vSortArray = Nothing
        vFoundResults.Clear()
        vFoundResults = Nothing

        sFindString = Nothing
        sFindDelimiterBegin = Nothing
        sFindDelimiterEnd = Nothing

        Return sReturn
    End Function

    ''' <summary>
    ''' Splits a byte buffer into arguments with the same quoting rules as the string overload, then
    ''' decodes each argument with oEncoding. The split compares single bytes with the codes of
    ''' space and double quote, so it suits encodings that store those characters as one byte.
    ''' </summary>
    Public Function _ExtractArg(vByte() As Byte, oEncoding As Encoding) As String()
        Dim vReturn As List(Of String)
        Dim sReturn As String
        Dim vResult() As String
        Dim vTemp As List(Of Byte)
        Dim bCharEnclose As Boolean
        Dim iPointer As Integer

        vReturn = New List(Of String)
        vTemp = New List(Of Byte)
        Try
            If oEncoding Is Nothing Then
                oEncoding = Encoding.Default
            End If
            ' A null vByte makes AddRange throw, which the Catch turns into an empty result; an
            ' exception later on keeps the arguments found so far.
            vTemp.AddRange(vByte)
            Do
                ' Leading spaces are dropped before each argument because _Execute_ExtractArg
                ' expects its first byte to start the argument; a buffer of only spaces is emptied
                ' and ends the loop.
                iPointer = vTemp.FindIndex(Function(x As Byte) x <> CByte(AscW(" "c)))
                If iPointer > 0 Then
                    vTemp.RemoveRange(0, iPointer)
                ElseIf iPointer < 0 Then
                    ' Only spaces are left.
                    vTemp.Clear()
                End If
                If vTemp.Count <= 0 Then
                    Exit Do
                End If
                ' Each call removes one argument and its trailing spaces from vTemp, so the buffer
                ' shrinks until nothing is left.
                sReturn = _Execute_ExtractArg(oEncoding, vTemp, bCharEnclose)
                vReturn.Add(sReturn)
            Loop
        Catch ex As Exception

        End Try

        vResult = vReturn.ToArray

        vTemp.Clear()
        vReturn.Clear()

        vTemp = Nothing
        vReturn = Nothing

        sReturn = Nothing

        Return vResult
    End Function

    ''' <summary>
    ''' Consumes one argument from the front of vList, whose first byte must not be a space, and
    ''' decodes it. A quoted argument ends at the first single double quote, a pair of quotes
    ''' standing for one literal quote; an unquoted argument ends at the first space.
    ''' </summary>
    Private Function _Execute_ExtractArg(oEncoding As Encoding, ByRef vList As List(Of Byte), ByRef bCharEnclose As Boolean) As String
        Dim vTemp() As Byte
        Dim sResult As String
        Dim sReturn As String
        Dim iPos As Integer
        Dim iPtr As Integer
        Dim bFound As Boolean

        vTemp = New Byte() {}

        ' bFound is set on every quoted path and nowhere else, so only quoted arguments have
        ' doubled quotes collapsed after decoding.
        If vList(0) = CByte(AscW(""""c)) Then
            bCharEnclose = True
            iPtr = 1
            Do
                iPos = vList.IndexOf(CByte(AscW(""""c)), iPtr)
                If iPos < 0 Then
                    ' With no closing quote, the argument is everything after the opening quote,
                    ' Count minus 1 bytes, and the whole buffer is consumed.
                    ReDim vTemp(CInt(vList.Count - 2))
                    vList.CopyTo(1, vTemp, 0, vTemp.Length)
                    bFound = True
                    vList.Clear()
                    Exit Do
                Else
                    ' When the closing quote is the last byte, the argument is the Count minus 2
                    ' bytes between the quotes; a lone quote pair gives an empty array and so an
                    ' empty string.
                    If iPos = vList.Count - 1 Then
                        ReDim vTemp(CInt(vList.Count - 3))
                        vList.CopyTo(1, vTemp, 0, vTemp.Length)
                        bFound = True
                        vList.Clear()
                        Exit Do
                    End If

                    ' A quote not followed by another quote closes the argument: the iPos minus 1
                    ' bytes between the quotes are copied, and the closing quote plus any
                    ' following spaces are removed. No space is needed after the closing quote, so
                    ' "ab"cd yields ab and leaves cd as the next argument.
                    If vList(iPos + 1) <> CByte(AscW(""""c)) Then
                        ReDim vTemp(CInt(iPos - 2))
                        vList.CopyTo(1, vTemp, 0, vTemp.Length)
                        bFound = True
                        vList.RemoveRange(0, iPos + 1)
                        '
                        ' Remove following spaces
                        iPos = vList.FindIndex(Function(x As Byte) x <> CByte(AscW(" "c)))
                        If iPos > 0 Then
                            vList.RemoveRange(0, iPos)
                        End If
                        Exit Do
                    Else
                        ' A doubled quote is kept as content and the search resumes after the
                        ' pair; if the pair ends the buffer, the argument is everything after the
                        ' opening quote except the final byte.
                        iPtr = iPos + 2
                        If iPtr >= vList.Count Then
                            ReDim vTemp(CInt(vList.Count - 3))
                            vList.CopyTo(1, vTemp, 0, vTemp.Length)
                            bFound = True
                            vList.Clear()
                            Exit Do
                        End If
                    End If
                End If
            Loop
        Else
            ' An unquoted argument runs to the first space, or to the end of the buffer when there
            ' is none, and quotes inside it are kept as they are.
            bCharEnclose = False
            iPos = vList.IndexOf(CByte(AscW(" "c)))
            If iPos < 0 Then
                vTemp = vList.ToArray
                vList.Clear()
            Else
                ' Copies the iPos bytes before the space, then removes them together with the
                ' space and any further spaces, so the next call starts on an argument byte.
                ReDim vTemp(CInt(iPos - 1))
                vList.CopyTo(0, vTemp, 0, vTemp.Length)
                vList.RemoveRange(0, iPos + 1)
                iPos = vList.FindIndex(Function(x As Byte) x <> CByte(AscW(" "c)))
                If iPos > 0 Then
                    vList.RemoveRange(0, iPos)
                End If
            End If
        End If

        ' An empty byte run gives an empty string without calling the encoding.
        If vTemp.Length > 0 Then
            sResult = oEncoding.GetString(vTemp)
            If bFound Then
                sResult = sResult.Replace("""""", """")
            End If
        Else
            sResult = ""
        End If

        sReturn = sResult

        vTemp = Nothing
        sResult = Nothing

        Return sReturn
    End Function

    ''' <summary>
    ''' Splits Command into arguments the same way as the byte overload but on characters; a null
    ''' Command throws inside the Try and yields an empty array.
    ''' </summary>
    Public Function _ExtractArg(Command As String) As String()
        Dim vReturn As List(Of String)
        Dim sResult As String
        Dim sReturn() As String
        Dim sCommand As String
        Dim bCharEnclose As Boolean

        vReturn = New List(Of String)
        sCommand = Command
        Try
            Do
                ' Trim removes all leading and trailing white space, while arguments are separated
                ' only by the space character, so a tab inside the text stays part of an argument.
                sCommand = sCommand.Trim
                If sCommand.Length <= 0 Then
                    Exit Do
                End If
                sResult = _Execute_ExtractArg(sCommand, bCharEnclose)
                vReturn.Add(sResult)
            Loop
        Catch ex As Exception
        End Try

        sReturn = vReturn.ToArray
        vReturn.Clear()

        vReturn = Nothing

        sResult = Nothing
        sCommand = Nothing

        Return sReturn
    End Function

    '    Extracts a value and an element from the command-string.<br/>
    ' <param name="Command">Returns the parsed command-string without the parsed ELEMENT and VALUE.</param>
    ' <param name="Element">The element ID to search for in COMMAND.</param>
    ' <param name="Delimiter">The separator between the element's ID and the value.</param>
    ' <returns>Returns the found value or an empty string.</returns>
    Public Function _ExtractArg(ByRef Command As String,
                                Element As String,
                                Optional Delimiter As String = ":") As String
        ' Scans the arguments of Command in order and returns the value of the first one that
        ' starts with Element followed by Delimiter, ignoring case; e.g. Command a "b c" /x:5 d
        ' with Element "/x" returns 5 and leaves Command as a "b c" d. The prefix test runs after
        ' unquoting, so a quoted "/x:a b" returns a b.
        Dim sReturn As String
        Dim sResult As String
        Dim sValue As String
        Dim bCharEnclose As Boolean
        Dim sDelimiter As String
        Dim sElement As String
        Dim sCommand As String

        sResult = ""
        sReturn = ""

        sDelimiter = Delimiter.ToUpper
        sElement = Element.ToUpper

        ' Command is written back only at the end, from sResult; when no argument matches, it is
        ' rebuilt from all its arguments joined by single spaces and an empty string is returned.
        sCommand = Command
        Try
            sCommand = sCommand.Trim
            Do
                If sCommand.Length <= 0 Then
                    Exit Do
                End If
                sValue = _Execute_ExtractArg(sCommand, bCharEnclose)
                If sValue.ToUpper.StartsWith(sElement & sDelimiter) Then
                    ' The value is cut from sValue, so it keeps its original case; only the
                    ' comparison uses upper case.
                    sReturn = sValue.Substring((sElement & sDelimiter).Length)
                    ' After a match, the rest of the unparsed text is appended unchanged, so only
                    ' arguments before the match have their spacing normalized.
                    If sCommand.Length > 0 Then
                        sResult &= " " & sCommand
                    End If
                    Exit Do
                Else
                    ' Arguments before the match are written back in quotes if they were quoted,
                    ' with inner quotes doubled, so the rebuilt Command parses to the same
                    ' arguments again; unquoted ones are written as read.
                    If Not bCharEnclose Then
                        sResult &= " " & sValue
                    Else
                        sResult &= " """ & sValue.Replace("""", """""") & """"
                    End If
                End If
            Loop
        Catch ex As Exception
        End Try

        Command = sResult.Trim

        sCommand = Nothing
        sValue = Nothing
        sElement = Nothing
        sDelimiter = Nothing
        sResult = Nothing

        Return sReturn
    End Function

    ''' <summary>
    ''' String counterpart of the byte-level reader: returns the first argument of sValue, which
    ''' must start with a non-space character, and writes the trimmed remainder back. Callers stop
    ''' at length zero before calling, since Substring(0, 1) throws on an empty string.
    ''' </summary>
    Private Function _Execute_ExtractArg(ByRef sValue As String, ByRef bCharEnclose As Boolean) As String
        Dim sReturn As String
        Dim sResult As String
        Dim iPos As Integer
        Dim iPtr As Integer

        If sValue.Substring(0, 1) = """" Then
            bCharEnclose = True
            iPtr = 1
            Do
                iPos = sValue.IndexOf("""", iPtr)
                ' With an unterminated quote, everything after the opening quote is the argument,
                ' with doubled quotes collapsed.
                If iPos < 0 Then
                    sResult = sValue.Substring(1)
                    sResult = sResult.Replace("""""", """")
                    sReturn = sResult
                    sValue = ""
                    Exit Do
                Else
                    ' A quote at the very end closes the argument; e.g. "a""b" gives a""b between
                    ' the quotes, which collapses to a"b.
                    If iPos = sValue.Length - 1 Then
                        sResult = sValue.Substring(1, sValue.Length - 2)
                        sResult = sResult.Replace("""""", """")
                        sReturn = sResult
                        sValue = ""
                        Exit Do
                    End If

                    ' A single quote ends the argument mid-string; the remainder after it is
                    ' trimmed, so text glued to the closing quote becomes the next argument.
                    If sValue.Substring(iPos + 1, 1) <> """" Then
                        sResult = sValue.Substring(1, iPos - 1)
                        sResult = sResult.Replace("""""", """")
                        sReturn = sResult
                        sValue = sValue.Remove(0, iPos + 1).Trim
                        Exit Do
                    Else
                        ' For a doubled quote, both characters are skipped and the search
                        ' continues; if the pair ends the string, everything after the opening
                        ' quote is taken, and the collapse turns the final pair into one quote,
                        ' e.g. "ab"" gives ab".
                        iPtr = iPos + 2
                        If iPtr >= sValue.Length Then
                            sResult = sValue.Substring(1)
                            sResult = sResult.Replace("""""", """")
                            sReturn = sResult
                            sValue = ""
                            Exit Do
                        End If
                    End If
                End If
            Loop
        Else
            bCharEnclose = False

            iPos = sValue.IndexOf(" ")
            If iPos < 0 Then
                sReturn = sValue
                sValue = ""
            Else
                sReturn = sValue.Substring(0, iPos)
                ' The separating space is removed by Trim together with any further leading white
                ' space.
                sValue = sValue.Remove(0, iPos).Trim
            End If
        End If

        sResult = Nothing

        Return sReturn
    End Function

    ''' <summary>
    ''' Splits a command line with the Windows shell32 parser. Doubled quotes are first replaced by
    ''' marker text and turned back into one literal quote in each returned argument, so "" comes
    ''' through the native parsing as a quote character.
    ''' </summary>
    Private Function _ParseCommandLine(sCommand As String) As String()
        Dim iMemAddr As IntPtr
        Dim iCount As Integer
        Dim i As Integer
        Dim vCopy() As String
        Dim oSB As StringBuilder
        Dim iPtrMemAddr As IntPtr

        oSB = New StringBuilder
        Try
            oSB.Append(sCommand)
            oSB.Replace("""""", "<#QTE#>")
            ' The text is copied to unmanaged UTF-16 memory because CommandLineToArgvW takes a
            ' pointer; the Finally frees this copy on every path.
            iPtrMemAddr = Marshal.StringToHGlobalUni(oSB.ToString())

            ' iCount receives the number of arguments; a zero result pointer means failure, and an
            ' empty array is returned.
            iMemAddr = CommandLineToArgvW(iPtrMemAddr, iCount)

            If iMemAddr <> IntPtr.Zero Then
                ReDim vCopy(iCount - 1)
                For i = 0 To iCount - 1
                    vCopy(i) = ToStringW(GetPointer(iMemAddr, i)).Replace("<#QTE#>", """")
                Next
                ' The argument array is one block that must be freed with LocalFree, done only
                ' after every string has been copied into managed strings.
                LocalFree(iMemAddr)
                Return vCopy
            End If
            Return New String() {}
        Finally
            Marshal.FreeHGlobal(iPtrMemAddr)
        End Try
    End Function

    ''' <summary>
    ''' The argument array holds pointers, so the entry at iIndex lies iIndex * IntPtr.Size bytes
    ''' in; index 2 is read at offset 16 in a 64-bit process and 8 in a 32-bit one.
    ''' </summary>
    Private Function GetPointer(iAddress As IntPtr, iIndex As Integer) As IntPtr
        Dim _Index As Integer
        _Index = CInt(iIndex * IntPtr.Size)
        Return Marshal.ReadIntPtr(iAddress, _Index)
    End Function

    ''' <summary>
    ''' Reads a null-terminated UTF-16 string; a zero pointer gives an empty string.
    ''' </summary>
    Private Function ToStringW(lpAddr As IntPtr) As String
        If lpAddr <> IntPtr.Zero Then
            Return Marshal.PtrToStringUni(lpAddr)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns a pointer to an array of pointers to the parsed UTF-16 arguments and writes their
    ''' count to pNumArgs.
    ''' </summary>
    <DllImport("shell32")>
    Private Function CommandLineToArgvW(lpCmdLine As IntPtr, ByRef pNumArgs As Integer) As IntPtr
    End Function

    <DllImport("kernel32")>
    Private Function LocalFree(hMem As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' One delimiter occurrence found by _Extract: its index in the upper-cased command and whether
    ''' it is a begin (True) or end delimiter.
    ''' </summary>
    Friend Structure S_Extract
        Public iIndex As Integer
        Public bStart As Boolean
    End Structure

    ''' <summary>
    ''' Working positions for one _Extract call: iFoundStart is where Element matched, iStart the
    ''' first content character, iEnd first the balancing end delimiter and then the index just
    ''' after it, and iCount the current nesting depth.
    ''' </summary>
    Private Structure S_ExtractSubstring
        Public iFoundStart As Integer
        Public iStart As Integer
        Public iEnd As Integer
        Public iCount As Integer
    End Structure

    ''' <summary>
    ''' Orders S_Extract entries for the Array.Sort call in _Extract.
    ''' </summary>
    Friend Class ExtractSortComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim iReturn As Integer
            Dim vCheck1 As S_Extract
            Dim vCheck2 As S_Extract

            vCheck1 = Nothing
            vCheck2 = Nothing

            Try
                vCheck1 = CType(x, S_Extract)
                vCheck2 = CType(y, S_Extract)

                iReturn = 0
                ' The lower index sorts first; at equal index, a begin entry sorts before an end
                ' entry, which the duplicate removal in _Extract relies on, and two entries of the
                ' same kind compare equal. If either argument is not an S_Extract, the failed cast
                ' is caught and 0 is returned.
                Select Case vCheck1.iIndex
                    Case vCheck2.iIndex
                        If vCheck1.bStart Then
                            If Not vCheck2.bStart Then
                                iReturn = -1
                            End If
                        Else
                            If vCheck2.bStart Then
                                iReturn = 1
                            End If
                        End If
                    Case Is < vCheck2.iIndex
                        iReturn = -1
                    Case Is > vCheck2.iIndex
                        iReturn = 1
                End Select

            Catch ex As Exception

            End Try

            vCheck1 = Nothing
            vCheck2 = Nothing

            Return iReturn
        End Function
    End Class

End Module
End Namespace
