Imports System.Text
Imports System.Runtime.InteropServices
Namespace _String
    Public Module modString
        <DllImport("shell32")>
        Private Function CommandLineToArgvW(lpCmdLine As IntPtr, ByRef pNumArgs As Integer) As IntPtr
        End Function
        <DllImport("kernel32")>
        Private Function LocalFree(hMem As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Positions inside Command used by _Extract. lStart is where Element matches, lOpDelim is
        ''' the first character of the value, lEnd is where the balancing DelimiterEnd starts, and
        ''' lBalanceOpD counts open minus closed delimiters.
        ''' </summary>
        Private Structure clSeek
            Public lStart As Integer
            Public lOpDelim As Integer
            Public lEnd As Integer
            Public lBalanceOpD As Integer
        End Structure

        Friend Structure clCursor
            Public Pos As Integer
            Public IsDelimiterBegin As Boolean
        End Structure
        ''' <summary>
        ''' Orders cursors by Pos, and at equal Pos puts a begin delimiter before an end one, so the
        ''' duplicate removal in _Extract sees such pairs next to each other. If either argument is
        ''' not a clCursor the cast fails and the pair compares as equal.
        ''' </summary>
        Friend NotInheritable Class clComparer
            Implements IComparer

            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
                Dim Rtn As Integer = 0
                Dim xX As clCursor = New clCursor, yY As clCursor = New clCursor

                Try
                    xX = CType(x, clCursor)
                    yY = CType(y, clCursor)
                    ' sort by Cursor.Pos, Begin/End
                    With xX
                        If .Pos < yY.Pos Then
                            Rtn = -1
                        ElseIf .Pos > yY.Pos Then
                            Rtn = 1
                        Else
                            ' same pos : put Begin before End
                            ' homogenous delimiters : keep order
                            If .IsDelimiterBegin AndAlso Not yY.IsDelimiterBegin Then
                                Rtn = -1
                            ElseIf yY.IsDelimiterBegin AndAlso Not .IsDelimiterBegin Then
                                Rtn = 1
                            End If
                        End If
                    End With
                Catch ex As Exception
                End Try
                xX = New clCursor
                yY = New clCursor
                Return Rtn
            End Function
        End Class

        Public Function _CharEnclose(sString As String, Optional sChar As Char = "'"c) As String
            Return stacharenclose(sString, sChar)
        End Function
        Public Function _DoubleQuoteEnclose(sString As String) As String
            Return stacharenclose(sString, """"c)
        End Function
        Private Function stacharenclose(sString As String, sChar As Char) As String
            ' Enclose a string with Char
            ' If a sChar is present in sString: duplicate them
            ' return sChar + sString + sChar (double char if sChar is present in the Middle)
            Dim oStringBuilder As StringBuilder = New StringBuilder()

            oStringBuilder.Append(sString)
            ' Doubling must happen before Insert and Append, or the enclosing characters would be
            ' doubled too. For example, it's with ' gives 'it''s'.
            oStringBuilder.Replace(sChar, sChar & sChar)
            oStringBuilder.Insert(0, sChar)
            oStringBuilder.Append(sChar)
            Dim Rtn As String = oStringBuilder.ToString

            oStringBuilder.Clear()
            Return Rtn
        End Function

        ''' <summary>
        ''' A null or empty Value is returned as is, with nothing appended. StringToAdd is only
        ''' added when Value does not already end with it, so repeated calls add it once.
        ''' </summary>
        Public Function _AddAtEnd(Value As String, StringToAdd As String) As String
            Dim Result As String
            If String.IsNullOrEmpty(Value) = False Then
                If Value.EndsWith(StringToAdd) Then
                    Result = Value
                Else
                    Result = Value & StringToAdd
                End If
            Else
                Result = Value
            End If
            Return Result
        End Function

        Public Enum EnumStringRemove
            Begin
            [End]
            BeginEnd
            After
            Before
            BeforeAfter
        End Enum
        Public Function _Remove(Operation As EnumStringRemove,
                                Value As String, RemoveString As String) As String
            'Operation = EnumStringRemove.Begin             >  supprime RemoveString (au début)
            ' "abc def" - RemoveString abc  = " def"
            'Operation = EnumStringRemove.End               >  supprime RemoveString (à la fin)
            ' "abc def" - RemoveString def  = "abc "
            'Operation = EnumStringRemove.BeginEnd          >  supprime RemoveString (au début et à la fin)
            ' "ab cd ab" - RemoveString ab  = " cd "
            'Operation = EnumStringRemove.After             >  supprime RemoveString et ce qui suit
            ' "abc def" - RemoveString ef  = "abc d"
            'Operation = EnumStringRemove.Before            >  supprime ce qui précède RemoveString (inclus)
            ' "abc def" - RemoveString b  = "c def"
            'Operation = EnumStringRemove.BeforeAfter       >  Combine Before & After
            ' "abc dbef" - RemoveString b  = "c d"

            Dim PosDeleteFrom, numChars As Integer
            Dim oStringBuilder As StringBuilder = New StringBuilder()

            oStringBuilder.Append(Value)

            ' A null or empty RemoveString or Value leaves the text unchanged, except that a null
            ' Value comes back as an empty string.
            If String.IsNullOrEmpty(RemoveString) = False AndAlso String.IsNullOrEmpty(Value) = False Then
                Select Case Operation
                    Case EnumStringRemove.BeginEnd, EnumStringRemove.Begin, EnumStringRemove.[End]
                        ' Matching is case-sensitive. For BeginEnd the end check runs on the text
                        ' already trimmed at the start, so a Value equal to RemoveString ends up
                        ' empty.
                        If Operation <> EnumStringRemove.[End] AndAlso oStringBuilder.ToString.StartsWith(RemoveString) Then
                            Try
                                oStringBuilder.Remove(0, RemoveString.Length)
                            Catch ex As Exception
                                oStringBuilder.Clear()
                            End Try
                        End If

                        If Operation <> EnumStringRemove.Begin Then
                            If oStringBuilder.ToString.EndsWith(RemoveString) Then
                                Try
                                    oStringBuilder.Remove(oStringBuilder.Length - RemoveString.Length, RemoveString.Length)
                                Catch ex As Exception
                                    oStringBuilder.Clear()
                                End Try
                            End If
                        End If

                    Case EnumStringRemove.After, EnumStringRemove.BeforeAfter, EnumStringRemove.Before
                        ' For Before and BeforeAfter, text without RemoveString is cleared
                        ' entirely, while After alone leaves it unchanged.
                        If Operation <> EnumStringRemove.After Then
                            PosDeleteFrom = oStringBuilder.ToString.IndexOf(RemoveString)
                            If PosDeleteFrom >= 0 Then
                                Try
                                    PosDeleteFrom = PosDeleteFrom + RemoveString.Length
                                    oStringBuilder.Remove(0, PosDeleteFrom)
                                Catch ex As Exception
                                    oStringBuilder.Clear()
                                End Try
                            Else
                                oStringBuilder.Clear()
                            End If
                        End If

                        ' BeforeAfter searches again in the text left after Before, so it cuts at
                        ' the second occurrence in the original: "abc dbef" with b becomes "c
                        ' dbef", then "c d".
                        If Operation <> EnumStringRemove.Before Then
                            PosDeleteFrom = oStringBuilder.ToString.IndexOf(RemoveString)
                            If PosDeleteFrom >= 0 Then
                                Try
                                    numChars = oStringBuilder.Length - PosDeleteFrom
                                    oStringBuilder.Remove(PosDeleteFrom, numChars)
                                Catch ex As Exception
                                    oStringBuilder.Clear()
                                End Try
                            End If
                        End If
                End Select
            End If

            Dim Rtn As String = oStringBuilder.ToString
            oStringBuilder.Clear()
            oStringBuilder = Nothing
            Return Rtn
        End Function


        ''' <summary>
        ''' Uses tab for both delimiters. When both delimiters are equal, every end position is also
        ''' a begin position and is dropped as a duplicate. The value then always runs to the end of
        ''' Command, and everything from Element on is removed.
        ''' </summary>
        Public Function _Extract(ByRef Command As String, Element As String) As String

            Return _Extract(Command, Element, vbTab, vbTab)
        End Function
        Public Function _Extract(ByRef Command As String, Element As String,
        DelimiterBegin As String, DelimiterEnd As String) As String
            ' From Command:
            '   find Element followed by DelimiterBegin (case insensitive)
            '   the value ends at the DelimiterEnd that balances the delimiters opened from there
            ' return value without delimiters (DelimiterBegin/DelimiterEnd)
            ' UPDATE Command string: Element, delimiters and value are removed

            ' Exemple 1: Custom Delimiter:
            '   Element = "debug"
            '   DelimiterBegin = "["
            '   DelimiterEnd = "]"
            '   Command = "check product debug[the value]abc[def]"
            ' Result: the value
            '   Command = "check product abc[def]"

            ' Exemple 2: Custom Delimiter: Intelligent parse of End Delimiter
            '   Element = "debug"
            '   DelimiterBegin = "("
            '   DelimiterEnd = ")"
            '   Command = "check product debug(the (value)]abc))"
            ' Result: "the (value)]abc"
            '   Command = "check product )"


            Dim Rtn As String
            Dim CPos As Integer
            Dim sUCmd, sDLmd As String
            Dim typeSeek As clSeek
            Dim Cursor As clCursor
            Dim oComparer As clComparer = New clComparer
            Dim List As List(Of clCursor) = New List(Of clCursor)
            Dim tCursor(-1) As clCursor

            Rtn = String.Empty
            If String.IsNullOrEmpty(Command) = False Then
                ' Element and DelimiterBegin are matched case-insensitively and must be adjacent;
                ' only the first such match is used. When nothing matches, Command is left
                ' unchanged and an empty string is returned.
                typeSeek.lStart = Command.ToUpper.IndexOf(Element.ToUpper & DelimiterBegin.ToUpper)
                If typeSeek.lStart >= 0 Then
                    typeSeek.lOpDelim = typeSeek.lStart + Element.Length + DelimiterBegin.Length

                    sUCmd = Command.ToUpper
                    sDLmd = DelimiterBegin.ToUpper

                    ' Find DelimiterBegin
                    CPos = typeSeek.lStart + Element.Length - 1
                    ' The search starts right after Element, so the first begin cursor is the
                    ' opening delimiter itself.
                    Do  'find Open Delimiters
                        CPos = sUCmd.IndexOf(sDLmd, CPos + 1)
                        If CPos < 0 Then Exit Do
                        Cursor.Pos = CPos
                        Cursor.IsDelimiterBegin = True
                        ' clCursor is a structure, so Add stores a copy and reusing Cursor for
                        ' every match is harmless.
                        List.Add(Cursor)
                    Loop

                    ' Find DelimiterEnd
                    sDLmd = DelimiterEnd.ToUpper
                    CPos = typeSeek.lStart + Element.Length - 1
                    Do  'find Close Delimiters
                        CPos = sUCmd.IndexOf(sDLmd, CPos + 1)
                        If CPos < 0 Then Exit Do
                        Cursor.Pos = CPos
                        Cursor.IsDelimiterBegin = False
                        List.Add(Cursor)
                    Loop

                    If List.Count > 0 Then
                        Try
                            ' sort by Position, then Beginning delimiter before End Delimiter
                            tCursor = List.ToArray
                            ' Sorting merges both lists into text order. Putting begin before end
                            ' at equal Pos is what lets the next loop find same-position pairs
                            ' side by side.
                            Array.Sort(tCursor, oComparer)
                            List.Clear()
                            List.AddRange(tCursor)
                            tCursor = Nothing
                            ReDim tCursor(-1)

                            ' Delete End delimiters on the same pos as a Begin delimiter
                            CPos = List.Count - 1
                            ' Walking backwards keeps RemoveAt from shifting entries not yet
                            ' visited. This matters when an end delimiter can match where a begin
                            ' delimiter does, as with equal delimiters.
                            Do While CPos >= 1
                                If List(CPos).Pos = List(CPos - 1).Pos AndAlso Not List(CPos).IsDelimiterBegin AndAlso List(CPos - 1).IsDelimiterBegin Then
                                    List.RemoveAt(CPos)
                                End If
                                CPos = CPos - 1
                            Loop
                        Catch ex As Exception
                        End Try
                    End If

                    typeSeek.lBalanceOpD = 0
                    ' On Exit For, CPos points at the end delimiter that brings the balance back
                    ' to 0. If the loop runs out, as when the closing delimiter is missing, CPos
                    ' equals List.Count and the value runs to the end of Command.
                    For CPos = 0 To List.Count - 1
                        If List(CPos).IsDelimiterBegin Then
                            typeSeek.lBalanceOpD += 1
                        Else
                            typeSeek.lBalanceOpD -= 1
                        End If
                        If typeSeek.lBalanceOpD = 0 Then Exit For
                    Next

                    If CPos >= List.Count Then
                        typeSeek.lEnd = Command.Length
                    Else
                        typeSeek.lEnd = List(CPos).Pos
                    End If

                    ' Final Element Value without Delimiters Begin & End
                    Rtn = Command.Substring(typeSeek.lOpDelim, typeSeek.lEnd - typeSeek.lOpDelim)

                    ' part before Element
                    If typeSeek.lStart > 0 Then _
                    sUCmd = Command.Substring(0, typeSeek.lStart) Else sUCmd = String.Empty

                    ' Skip over the closing delimiter so it is removed from Command along with the
                    ' value. If the value ran to the end, this passes Command.Length and nothing
                    ' is appended.
                    typeSeek.lEnd = typeSeek.lEnd + DelimiterEnd.Length

                    ' remaining part after extracted Element
                    If typeSeek.lEnd < Command.Length Then
                        Try
                            sUCmd += Command.Substring(typeSeek.lEnd, Command.Length - typeSeek.lEnd)
                        Catch ex As Exception
                        End Try
                    End If

                    ' The parts before and after are joined with no separator added, then trimmed,
                    ' e.g. "check product " and "abc[def]" give "check product abc[def]".
                    Command = sUCmd.Trim
                End If
            End If
            oComparer = Nothing
            typeSeek = Nothing
            tCursor = Nothing
            List.Clear()
            List = Nothing
            sUCmd = Nothing
            sDLmd = Nothing
            Return Rtn
        End Function

        ''' <summary>
        ''' Splitting works on raw bytes before decoding, so oEncoding must encode space and double
        ''' quote as the single bytes 32 and 34. A null oEncoding falls back to Encoding.Default. On
        ''' any failure, including a null vByte, the arguments collected so far are returned.
        ''' </summary>
        Public Function _ExtractArg(vByte As Byte(), oEncoding As System.Text.Encoding) As String()
            ' Extract args from a ByteArray, using oEncoding
            ' only space char is considered as delimiter
            ' each items pass thru ExtractArg
            Dim Rtn() As String
            Dim vRtn As New List(Of String)
            Dim vBList As New List(Of Byte)
            Dim PosSpace As Integer
            Dim bQuoted As Boolean
            Dim Arg As String

            Try
                If oEncoding Is Nothing Then oEncoding = Encoding.Default
                vBList.AddRange(vByte)
                Do
                    'delete spaces before next arg
                    PosSpace = vBList.FindIndex(Function(bt As Byte) bt <> Asc(" "c))
                    If PosSpace > 0 Then vBList.RemoveRange(0, PosSpace)
                    If PosSpace < 0 Then vBList.Clear()
                    If vBList.Count <= 0 Then Exit Do
                    Arg = ExtractArg(oEncoding, vBList, bQuoted)
                    vRtn.Add(Arg)
                Loop
            Catch ex As Exception

            End Try
            Rtn = vRtn.ToArray
            vBList.Clear()
            vRtn.Clear()
            vBList = Nothing
            vRtn = Nothing
            Arg = Nothing
            Return Rtn
        End Function
        ''' <summary>
        ''' Inside a quoted argument a doubled quote does not close it, and both quotes are kept; a
        ''' CR is decoded to a double quote. The argument ends at the closing quote even when no
        ''' space follows, so "ab"cd yields ab, then cd.
        ''' </summary>
        Private Function ExtractArg(oEncoding As System.Text.Encoding, ByRef vBList As List(Of Byte), ByRef Quoted As Boolean) As String
            'extract an arg from vBList, item is removed from vBList (including delimiter)
            'return value without quote (if quoted)
            ' if arg quoted : first space after closing quote is interpreted as delimiter
            ' token enclosed with quote ends with next quote (or EndOf buffer)
            ' "Ab Cde  fGHI"···
            '   "Ab Cde": token extracted
            '   "Ab Cde"   fGHI: token (with delimiter after QuoteClose)
            ' 
            'arg not quoted: end with next delimiter (or EndOf buffer)
            ' Abc DEFgh··
            '   Abc : token with delimiter
            Dim Rtn, Arg As String
            Dim PosQuote As Integer
            Dim Idx As Integer
            Dim pO() As Byte = New Byte() {}
            Dim QF As Boolean

            If vBList(0) = Asc(""""c) Then
                Quoted = True
                Idx = 1
                Do
                    ' The search starts after the opening quote; 34 is the double-quote byte.
                    PosQuote = vBList.IndexOf(CByte(34), Idx)
                    If PosQuote < 0 Then
                        'Add remaining to end of byte array
                        ReDim pO(vBList.Count - 2)
                        vBList.CopyTo(1, pO, 0, pO.Length)
                        QF = True
                        vBList.Clear()
                        Exit Do
                    ElseIf PosQuote = vBList.Count - 1 Then
                        ' if quote is last byte (enclose)
                        'copy remaining, remove element from vBList
                        ReDim pO(vBList.Count - 3)
                        vBList.CopyTo(1, pO, 0, pO.Length)
                        QF = True
                        vBList.Clear()
                        Exit Do
                    ElseIf vBList(PosQuote + 1) <> Asc(""""c) Then
                        '"abc" - next char is not quote
                        ReDim pO(PosQuote - 2)
                        ' pO holds the PosQuote - 1 bytes between the quotes, e.g. "ab" c gives
                        ' PosQuote 3 and 2 bytes.
                        vBList.CopyTo(1, pO, 0, pO.Length)
                        QF = True
                        ' remove arg and closing quote, then leading spaces
                        vBList.RemoveRange(0, PosQuote + 1)
                        Idx = vBList.FindIndex(Function(bt As Byte) bt <> Asc(" "c))
                        If Idx > 0 Then vBList.RemoveRange(0, Idx)
                        Exit Do
                    Else
                        ' doubled quote: continue after it
                        Idx = PosQuote + 2

                    End If
                Loop While Idx < vBList.Count

                ' Reached when a doubled quote ends the buffer. The last byte is taken as the
                ' closing quote, so "ab"" gives ab".
                If Not QF Then
                    ReDim pO(vBList.Count - 3)
                    vBList.CopyTo(1, pO, 0, pO.Length)
                    QF = True
                    vBList.Clear()
                End If
            Else
                Quoted = False
                ' Unquoted: 32 is the space byte. The argument ends at the first space and may
                ' contain quotes, and CR is not decoded here.
                PosQuote = vBList.IndexOf(CByte(32))
                If PosQuote < 0 Then
                    pO = vBList.ToArray
                    vBList.Clear()
                Else
                    ReDim pO(PosQuote - 1)
                    vBList.CopyTo(0, pO, 0, pO.Length)
                    vBList.RemoveRange(0, PosQuote + 1)
                    'return to first not space byte (or empty list)
                    Idx = vBList.FindIndex(Function(bt As Byte) bt <> Asc(" "c))
                    If Idx > 0 Then vBList.RemoveRange(0, Idx)
                End If
            End If

            If pO.Length > 0 Then
                Arg = oEncoding.GetString(pO)
                If QF Then Arg = Arg.Replace(vbCr, """")
            Else
                Arg = String.Empty
            End If
            Rtn = Arg
            pO = Nothing
            Arg = Nothing
            Return Rtn
        End Function

        ''' <summary>
        ''' Extrait les arguments d'une ligne de commande
        ''' </summary>
        ''' <returns>Tableau de chaîne, 1 par argument</returns>
        ''' <remarks></remarks>
        Public Function _ExtractArg(Command As String) As String()
            ' Unquoted arguments are separated by tabs, and quoted ones end at their closing
            ' quote. Spaces inside an unquoted argument are kept, while spaces around arguments
            ' are trimmed. A null Command gives an empty array; a failure returns what was
            ' collected so far.
            Dim Rtn() As String
            Dim lCmd As String = Command
            Dim List As List(Of String) = New List(Of String)
            Dim sArgument As String
            Dim bQuote As Boolean

            Try
                Do
                    lCmd = lCmd.Trim
                    If lCmd.Length <= 0 Then Exit Do

                    sArgument = ExtractArgument(lCmd, bQuote)

                    List.Add(sArgument)
                Loop
            Catch ex As Exception

            End Try

            Rtn = List.ToArray
            List.Clear()
            List = Nothing
            sArgument = Nothing
            lCmd = Nothing
            Return Rtn
        End Function
        ''' <summary>
        ''' Command must be non-empty, as both callers ensure, because its first character is read
        ''' unconditionally. Command is updated to what follows the argument, trimmed.
        ''' </summary>
        Private Function ExtractArgument(ByRef Command As String, ByRef Quote As Boolean) As String
            'Return the First argument, recognized by initial double quote (or not)
            Dim Rtn, lCmd As String
            Dim Pos As Integer


            If Command.Substring(0, 1) = """" Then

                Quote = True
                Dim Idx As Integer = 1

                Do
                    Pos = Command.IndexOf("""", Idx)
                    If Pos < 0 Then
                        lCmd = Command.Substring(1).Replace(vbCr, """")
                        Command = String.Empty
                        Exit Do
                    ElseIf Pos = Command.Length - 1 Then
                        lCmd = Command.Substring(1, Command.Length - 2).Replace(vbCr, """")
                        Command = String.Empty
                        Exit Do
                    Else
                        ' A quote followed by anything but another quote closes the argument. A
                        ' doubled quote is kept as two quotes and the scan resumes after it.
                        If Command.Substring(Pos + 1, 1) <> """" Then
                            lCmd = Command.Substring(1, Pos - 1).Replace(vbCr, """")
                            Command = Command.Remove(0, Pos + 1).Trim
                            Exit Do
                        Else
                            Idx = Pos + 2
                            ' A doubled quote at the very end leaves no closing quote, so the rest
                            ' is taken as is, e.g. "ab"" gives ab"".
                            If Idx >= Command.Length Then
                                lCmd = Command.Substring(1).Replace(vbCr, """")
                                Command = String.Empty
                                Exit Do
                            End If
                        End If
                    End If
                Loop

            Else
                Quote = False
                ' Unquoted arguments end at a tab, not a space, so "a b<tab>c" yields "a b" then
                ' "c".
                Pos = Command.IndexOf(vbTab)

                If Pos < 0 Then
                    lCmd = Command
                    Command = String.Empty
                Else
                    lCmd = Command.Substring(0, Pos)
                    Command = Command.Remove(0, Pos).Trim
                End If
            End If
            Rtn = lCmd

            lCmd = Nothing
            Return Rtn
        End Function
        ''' <summary>
        ''' Extrait un agument nommé
        ''' </summary>
        ''' <param name="Command">La ligne de commande</param>
        ''' <param name="Element">Le nom de l'argument à extraire</param>
        ''' <param name="Delimiter">Le délimiteur pour l'argument</param>
        ''' <returns>Si trouvé, Valeur de l'arguement</returns>
        ''' <remarks>
        ''' Cette fonction extrait un argument et le supprime de la ligne de commande
        ''' Command: "check&lt;tab&gt;-clLogPath:c:\Windows\Temp"
        ''' Element: "-clLogPath"
        ''' Delimiter: ":"
        ''' 
        ''' Renvoie: c:\Windows\Temp
        ''' Command devient: "check"
        ''' </remarks>
        Public Function _ExtractArg(ByRef Command As String,
                                    Element As String,
                                    Optional Delimiter As String = ":") As String
            ' Element and Delimiter are matched case-insensitively as the prefix of a whole
            ' argument. Only the first match is removed, and its value is returned as it follows
            ' the prefix. When nothing matches, an empty string is returned, but Command is still
            ' rebuilt from the parsed arguments, so unquoted separators become tabs.
            Dim Rtn As String
            Dim lLine, lHomogen, lCmd, sArgument, CmdEx As String
            Dim Quote As Boolean
            lLine = String.Empty
            Rtn = String.Empty
            lHomogen = Delimiter.ToUpper
            lCmd = Element.ToUpper
            CmdEx = Command
            Try
                CmdEx = CmdEx.Trim

                Do
                    If CmdEx.Length <= 0 Then
                        Exit Do
                    End If
                    sArgument = ExtractArgument(CmdEx, Quote)
                    If sArgument.ToUpper.StartsWith(lCmd & lHomogen) Then
                        Rtn = sArgument.Substring((lCmd & lHomogen).Length)
                        ' Arguments after the match are appended unparsed, after a tab.
                        If CmdEx.Length > 0 Then lLine &= Chr(09) & CmdEx ' Cmd FinPosition, added 'rest of lCmd
                        Exit Do
                    Else
                        If Quote = False Then
                            lLine &= Chr(09) & sArgument
                        Else
                            lLine &= Chr(32) & """" & sArgument.Replace("""", vbCr) & """"
                        End If
                    End If
                Loop
            Catch ex As Exception

            End Try

            ' Every piece is preceded by a separator, so Trim drops the leading one.
            Command = lLine.Trim
            lLine = Nothing
            lCmd = Nothing
            sArgument = Nothing
            lHomogen = Nothing
            CmdEx = Nothing
            Return Rtn
        End Function
        ''' <summary>
        ''' CR is swapped for ! before the Win32 parse, and every ! is turned into a double quote
        ''' afterwards. A literal ! in sCommandLine therefore also comes back as a double quote.
        ''' </summary>
        Private Function CommandLineToArgs(sCommandLine As String) As String()
            Dim oStringBuilder As StringBuilder = New StringBuilder
            Dim i As Integer
            Dim Argc As Integer
            Dim ArgvPtr As IntPtr
            Dim Rtn As String()
            Dim CmdLinePtr As IntPtr

            Try
                oStringBuilder.Append(sCommandLine)

                oStringBuilder.Replace(vbCr, "!")
                CmdLinePtr = Marshal.StringToHGlobalUni(oStringBuilder.ToString())

                ArgvPtr = CommandLineToArgvW(CmdLinePtr, Argc)
                If ArgvPtr <> IntPtr.Zero Then
                    ReDim Rtn(Argc - 1)
                    For i = 0 To Argc - 1
                        ' Each string is copied out of the argv block before LocalFree releases
                        ' that block, so the order of these steps must stay.
                        Rtn(i) = PtrToStringUni(ReadIntPtr(ArgvPtr, i)).Replace("!", """")
                    Next
                    LocalFree(ArgvPtr)
                    Return Rtn
                Else
                    Return New String() {}
                End If
            Finally
                ' The unmanaged copy of the command line is freed on every path, including when
                ' parsing fails.
                Marshal.FreeHGlobal(CmdLinePtr)
            End Try
        End Function
        Private Function ReadIntPtr(ByVal hglobal As IntPtr, ByVal index As Integer) As IntPtr
            ' Reads one element of a pointer array. In a 64-bit process IntPtr.Size is 8, so index
            ' 2 is at byte offset 16.
            Dim offset As Integer = index * IntPtr.Size

            Return Marshal.ReadIntPtr(hglobal, offset)
        End Function
        Private Function PtrToStringUni(ByVal ptr As IntPtr) As String
            ' A null pointer gives an empty string instead of Nothing.
            If ptr <> IntPtr.Zero Then Return Marshal.PtrToStringUni(ptr) Else Return String.Empty
        End Function

    End Module

End Namespace
