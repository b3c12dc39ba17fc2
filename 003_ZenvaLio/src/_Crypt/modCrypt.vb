Imports System.Text

Namespace _Crypt
Public Module modCrypt
    ''' <summary>
    ''' Writes a zero-based number as bijective base-26 column-style text over the 26 codes starting
    ''' at 65: 0 gives code 65, 25 gives code 90, and 26 gives two code-65 characters.
    ''' </summary>
    Public Function _NumberCryptExcel(ByVal Value As Long) As String
        Dim bRet As New System.Text.StringBuilder
        Try
            Dim nValue As Integer

            ' Single-character case; a Value below -65 makes Convert.ToChar throw, and the catch
            ' then returns an empty string.
            If Value < 26 Then
                bRet.Insert(0, Convert.ToChar(65 + Value))
            Else
                Do
                    nValue = (Value Mod 26)
                    ' Subtracting 1 after the division makes every higher digit one-based, which
                    ' is what separates this from plain base 26. For 27, the remainder is 1 and
                    ' Value becomes 0; then the remainder is 0 and Value becomes -1, giving codes
                    ' 65 then 66.
                    Value = Value \ 26 - 1
                    bRet.Insert(0, Convert.ToChar(65 + nValue))
                Loop Until Value < 0
            End If
        Catch ex As Exception
        End Try
        ' The builder is read even after a caught exception, so a failure returns whatever
        ' characters were inserted before it.
        Dim sReturn As String = bRet.ToString
        bRet.Clear()
        bRet = Nothing
        Return sReturn
    End Function
    ''' <summary>
    ''' Inverse of _NumberCryptExcel: reads from the right, weights each one-based position by a
    ''' growing power of 26, then subtracts 1. For two code-65 characters this gives 1 + 1*26 - 1 =
    ''' 26.
    ''' </summary>
    Public Function _NumberDeCryptExcel(ByVal Value As String) As Long
        Dim nRet As Long

        Dim nStart As Long = Value.Length - 1
        Dim nTime As Long = 1
        Dim ij As Long

        Dim nPos As Integer

        Dim vR As Long
        Dim b() As Byte = {65 _
                        , 66 _
                        , 67 _
                        , 68 _
                        , 69 _
                        , 70 _
                        , 71 _
                        , 72 _
                        , 73 _
                        , 74 _
                        , 75 _
                        , 76 _
                        , 77 _
                        , 78 _
                        , 79 _
                        , 80 _
                        , 81 _
                        , 82 _
                        , 83 _
                        , 84 _
                        , 85 _
                        , 86 _
                        , 87 _
                        , 88 _
                        , 89 _
                        , 90 _
                        }

        ' An empty string skips the loop and returns -1. A character not in b gets IndexOf -1 and
        ' adds nothing. A character code above 255 makes Convert.ToByte throw, and nothing here
        ' catches it.
        For ij = nStart To 0 Step -1
            nPos = Array.IndexOf(b, Convert.ToByte(Value.Chars(ij)))
            vR += ((nPos + 1) * nTime)
            nTime *= 26
        Next
        nRet = vR - 1
        b = Nothing
        Return nRet
    End Function
    ''' <summary>
    ''' Encrypts UTF-8 text with TripleDES and returns Base64. The key is the MD5 hash of the ASCII
    ''' key text, which is 16 bytes, a valid TripleDES key size. Any failure, including a Nothing
    ''' argument, yields an empty string rather than an exception.
    ''' </summary>
    Public Function _StrCryptTripleDES(ByVal Value As String, ByVal Key As String) As String
        Dim sRet As String

        Dim sProvider As New Security.Cryptography.TripleDESCryptoServiceProvider
        Dim sCrypto As Security.Cryptography.ICryptoTransform = Nothing
        Dim sMD5 As New Security.Cryptography.MD5CryptoServiceProvider
        Dim vRet As String = String.Empty
        Dim bToCrypt() As Byte
        Dim bMD5Hash() As Byte

        Try
            bToCrypt = Encoding.UTF8.GetBytes(Value)
            ' Encoding.ASCII turns every non-ASCII key character into the same '?' byte before
            ' hashing.
            bMD5Hash = sMD5.ComputeHash(Encoding.ASCII.GetBytes(Key))
            sProvider.Key = bMD5Hash
            ' ECB uses no IV, so the provider's random IV has no effect and the same text and key
            ' always give the same Base64; padding stays at the provider default.
            sProvider.Mode = Security.Cryptography.CipherMode.ECB
            sCrypto = sProvider.CreateEncryptor
            vRet = Convert.ToBase64String(sCrypto.TransformFinalBlock(bToCrypt, 0, bToCrypt.Length))
        Catch ex As Exception
        End Try
        sRet = vRet
        Try
            ' sCrypto is still Nothing if the first block failed before CreateEncryptor; this Try
            ' swallows the resulting NullReferenceException so the cleanup can continue.
            sCrypto.Dispose()
        Catch ex As Exception
        End Try
        Try
            sProvider.Clear()
            sProvider.Dispose()
        Catch ex As Exception
        End Try
        Try
            sMD5.Clear()
            sMD5.Dispose()
        Catch ex As Exception
        End Try
        bMD5Hash = Nothing
        bToCrypt = Nothing
        sProvider = Nothing
        sMD5 = Nothing
        sCrypto = Nothing
        vRet = Nothing
        Return sRet
    End Function
    ''' <summary>
    ''' Reverses _StrCryptTripleDES and needs the same key text, since only its MD5 hash is used.
    ''' Errors such as bad Base64 or a padding failure return an empty string.
    ''' </summary>
    Public Function _StrDeCryptTripleDES(ByVal Value As String, ByVal Key As String) As String
        Dim sRet As String

        Dim sProvider As New Security.Cryptography.TripleDESCryptoServiceProvider
        Dim sCrypto As Security.Cryptography.ICryptoTransform = Nothing
        Dim sMD5 As New Security.Cryptography.MD5CryptoServiceProvider
        Dim vRet As String = String.Empty
        Dim bToCrypt() As Byte
        Dim bToCryptCrypted() As Byte
        Dim bMD5Hash() As Byte

        Try
            bToCrypt = Convert.FromBase64String(Value)
            bMD5Hash = sMD5.ComputeHash(Encoding.ASCII.GetBytes(Key))
            sProvider.Key = bMD5Hash
            sProvider.Mode = Security.Cryptography.CipherMode.ECB
            sCrypto = sProvider.CreateDecryptor
            bToCryptCrypted = sCrypto.TransformFinalBlock(bToCrypt, 0, bToCrypt.Length)
            ' Encoding.UTF8.GetString replaces invalid byte sequences rather than throwing, so a
            ' decryption that succeeds always produces some string.
            vRet = Encoding.UTF8.GetString(bToCryptCrypted)
        Catch ex As Exception
        End Try
        sRet = vRet
        Try
            sCrypto.Dispose()
        Catch ex As Exception
        End Try
        Try
            sProvider.Clear()
            sProvider.Dispose()
        Catch ex As Exception
        End Try
        Try
            sMD5.Clear()
            sMD5.Dispose()
        Catch ex As Exception
        End Try
        bMD5Hash = Nothing
        bToCrypt = Nothing
        bToCryptCrypted = Nothing
        sProvider = Nothing
        sMD5 = Nothing
        sCrypto = Nothing
        vRet = Nothing
        Return sRet
    End Function

    ''' <summary>
    ''' Writes Value in a positional base equal to b.Length, using the entries of b, in order, as
    ''' digit symbols. The Do loop counts the digits as the smallest exponent whose power exceeds
    ''' Value, so 0 comes out as the single digit b(0).
    ''' </summary>
    Public Function _NumberCrypt(ByVal Value As Long) As String

        Dim b() As Byte = {48 _
                      , 65 _
                      , 49 _
                      , 66 _
                      , 50 _
                      , 67 _
                      , 51 _
                      , 68 _
                      , 52 _
                      , 69 _
                      , 53 _
                      , 70 _
                      , 54 _
                      , 71 _
                      , 55 _
                      , 72 _
                      , 56 _
                      , 73 _
                      , 57 _
                      , 74 _
                      , 75 _
                      , 76 _
                      , 77 _
                      , 78 _
                      , 79 _
                      , 80 _
                      , 81 _
                      , 82 _
                      , 83 _
                      , 84 _
                      , 85 _
                      , 86 _
                      , 87 _
                      , 88 _
                      , 89 _
                      , 90 _
                      , 47 _
                      , 92 _
                      , 40 _
                      , 41 _
                      , 91 _
                      , 93 _
                      , 123 _
                      , 125 _
                      , 43 _
                      , 45 _
                      , 61 _
                      , 95 _
                      , 33 _
                      , 46 _
                      , 58 _
                      , 59 _
                      , 64 _
                      , 35 _
                      , 124 _
                      }

        Dim sStr As New System.Text.StringBuilder
        Dim nJ As Long
        Dim nPot As Long
        Dim nPos As Long
        Dim iDecimal As Long = b.Length
        Dim iExp As Long
        Do
            iExp += 1
        Loop Until Math.Pow(iDecimal, iExp) > Value
        For nJ = iExp - 1 To 0 Step -1
            ' Math.Pow returns a Double that is narrowed into a Long here, so very large Values
            ' depend on Double precision.
            nPot = Math.Pow(iDecimal, nJ)
            nPos = Value \ nPot
            ' For a non-negative Value the remainder stays below nPot times the base, so nPos is
            ' always a valid position in b.
            If iDecimal >= nPos Then
                sStr.Append(Convert.ToChar(b(nPos)))
                Value -= nPot * nPos
            End If
        Next
        Dim sReturn As String = sStr.ToString
        sStr.Clear()
        sStr = Nothing
        Erase b
        Return sReturn
    End Function
    ''' <summary>
    ''' Inverse of _NumberCrypt: each character's position in b is its digit, weighted by the base
    ''' raised to its distance from the right end. Characters missing from b (IndexOf -1) are
    ''' skipped, so they read as zero digits, just as position 0 does.
    ''' </summary>
    Public Function _NumberDeCrypt(ByVal Value As String) As Long
        Dim vRet As Long
        Dim nStart As Long = Value.Length - 1
        Dim vR As Long
        Dim nJ As Long
        Dim iDecimal As Long
        Dim nPos As Integer
        Dim b() As Byte = {48 _
                      , 65 _
                      , 49 _
                      , 66 _
                      , 50 _
                      , 67 _
                      , 51 _
                      , 68 _
                      , 52 _
                      , 69 _
                      , 53 _
                      , 70 _
                      , 54 _
                      , 71 _
                      , 55 _
                      , 72 _
                      , 56 _
                      , 73 _
                      , 57 _
                      , 74 _
                      , 75 _
                      , 76 _
                      , 77 _
                      , 78 _
                      , 79 _
                      , 80 _
                      , 81 _
                      , 82 _
                      , 83 _
                      , 84 _
                      , 85 _
                      , 86 _
                      , 87 _
                      , 88 _
                      , 89 _
                      , 90 _
                      , 47 _
                      , 92 _
                      , 40 _
                      , 41 _
                      , 91 _
                      , 93 _
                      , 123 _
                      , 125 _
                      , 43 _
                      , 45 _
                      , 61 _
                      , 95 _
                      , 33 _
                      , 46 _
                      , 58 _
                      , 59 _
                      , 64 _
                      , 35 _
                      , 124 _
                      }

        iDecimal = b.Length
        For nJ = 0 To nStart
            nPos = Array.IndexOf(b, Convert.ToByte(Value.Chars(nJ)))
            If nPos > 0 Then
                vR += nPos * Math.Pow(iDecimal, nStart - nJ)
            End If
        Next

        vRet = vR
        Erase b
        Return vRet
    End Function
    ''' <summary>
    ''' Same positional scheme in base 36 (ten codes 48 to 57, then 26 codes 65 to 90), but on
    ''' Doubles, with each digit found by repeated subtraction. Example: for 37, iExp becomes 2;
    ''' nPot 36 fits once and leaves 1, then nPot 1 fits once, giving b(1) twice.
    ''' </summary>
    Public Function _NumberCryptString36(ByVal Value As Double) As String
        Dim sReturn As String
        Dim s As New System.Text.StringBuilder

        Dim lAscii As Long
        Dim iDecimal As Double
        Dim iExp As Long
        Dim nJ As Double
        Dim nPot As Double
        Dim nPos As Double
        Dim Values As Double
        Dim b As New List(Of Byte)
        For lAscii = 48 To 57
            b.Add(lAscii)
        Next
        For lAscii = 65 To 90
            b.Add(lAscii)
        Next
        iDecimal = b.Count
        Do
            iExp += 1
        Loop Until Math.Pow(iDecimal, iExp) > Value
        For nJ = iExp - 1 To 0 Step -1
            nPot = Math.Pow(iDecimal, nJ)
            ' Values is a scratch copy, so the subtraction loop counts how many nPot fit into
            ' Value without changing Value before the digit is known.
            Values = Value
            nPos = 0
            Do While Values >= nPot
                Values -= nPot
                nPos += 1
            Loop
            If iDecimal >= nPos Then
                ' nPos is already a whole number from the counting loop; Math.Round only turns the
                ' Double into a list index.
                s.Append(Convert.ToChar(b(Math.Round(nPos))))
                Value -= (nPot * nPos)
            End If
        Next
        sReturn = s.ToString
        b.Clear()
        s.Clear()
        s = Nothing
        Return sReturn
    End Function
    ''' <summary>
    ''' Inverse of _NumberCryptString36: the 37 example reads back as 1*36 + 1*1. Unknown characters
    ''' count as zero digits, and an empty string returns 0.
    ''' </summary>
    Public Function _NumberDeCryptString36(ByVal Value As String) As Double
        Dim vRet As Double
        Dim nStart As Long = Value.Length - 1
        Dim vR As Double
        Dim nJ As Long
        Dim iDecimal As Double
        Dim nPos As Double
        Dim lAscii As Long

        Dim b As New List(Of Byte)
        For lAscii = 48 To 57
            b.Add(lAscii)
        Next
        For lAscii = 65 To 90
            b.Add(lAscii)
        Next

        iDecimal = b.Count
        For nJ = 0 To nStart
            nPos = b.IndexOf(Convert.ToByte(Value.Chars(nJ)))
            If nPos > 0 Then
                vR += nPos * Math.Pow(iDecimal, nStart - nJ)
            End If
        Next

        vRet = vR
        b.Clear()
        Return vRet
    End Function
    ''' <summary>
    ''' Returns the next string in base-36 counting order over the same 36 codes. The width stays
    ''' the same unless every digit is already at its maximum.
    ''' </summary>
    Public Function _StringNextString36(ByVal Value As String) As String
        Dim vR As String
        Dim lAscii As Integer
        Dim iActual As Integer

        Dim b As New List(Of Byte)
        Dim sRange As New List(Of Byte)
        Dim iDecimal As New List(Of Byte)
        For lAscii = 48 To 57
            b.Add(lAscii)
        Next
        For lAscii = 65 To 90
            b.Add(lAscii)
        Next
        If Not String.IsNullOrEmpty(Value) Then
            ' The input is split with Encoding.Default, so each resulting byte is one digit. Bytes
            ' outside the 36 codes are replaced with b(0) and count as digit 0.
            sRange.AddRange(System.Text.Encoding.Default.GetBytes(Value))
        End If
        For lAscii = 0 To sRange.Count - 1
            iActual = b.IndexOf(sRange(lAscii))
            If iActual < 0 Then
                iActual = 0
                sRange(lAscii) = b(iActual)
            End If
            iDecimal.Add(iActual)
        Next
        ' An empty or Nothing input becomes a single digit 0, so the result is b(0) alone.
        If iDecimal.Count = 0 Then
            iDecimal.Add(0)
            sRange.Add(0)
        Else
            ' Looks for any digit below the maximum (35); finding none means the increment
            ' overflows every position.
            lAscii = iDecimal.FindIndex(Function(i)
                                            Return i < b.Count - 1
                                        End Function)
            If lAscii < 0 Then
                For iActual = 0 To iDecimal.Count - 1
                    iDecimal(iActual) = 0
                Next
                ' On overflow, every digit becomes 0 and a leading 1 is added, so [35,35] becomes
                ' [1,0,0]. sRange gets a placeholder byte so that both lists keep the same length
                ' for the copy below.
                iDecimal.Insert(0, 1)
                sRange.Insert(0, 0)
            Else
                ' Ripple carry from the right: [1,35] increments its last digit past the maximum,
                ' resets it to 0 and carries, giving [2,0].
                For lAscii = iDecimal.Count - 1 To 0 Step -1
                    iDecimal(lAscii) += 1
                    If iDecimal(lAscii) < b.Count Then
                        Exit For
                    Else
                        iDecimal(lAscii) = 0
                    End If
                Next
            End If
        End If
        ' Rebuilds every byte from its digit value, so replaced characters also come out as table
        ' codes.
        For lAscii = 0 To iDecimal.Count - 1
            sRange(lAscii) = b(iDecimal(lAscii))
        Next
        vR = System.Text.Encoding.Default.GetString(sRange.ToArray)
        b.Clear()
        sRange.Clear()
        iDecimal.Clear()
        Return vR
    End Function
    ''' <summary>
    ''' Encrypts UTF-8 text with DES in ECB mode and returns Base64. The key text is padded with X
    ''' or cut to exactly 8 characters, so "abc" becomes "abcXXXXX" and only the first 8 characters
    ''' count.
    ''' </summary>
    Public Function _StrCryptDES(ByVal Value As String, ByVal Key As String) As String
        Dim sRet As String

        Dim sProvider As New Security.Cryptography.DESCryptoServiceProvider
        Dim sCrypto As Security.Cryptography.ICryptoTransform = Nothing
        Dim vRet As String = String.Empty
        Dim bToCrypt() As Byte
        Dim bKey() As Byte

        Try
            bToCrypt = Encoding.UTF8.GetBytes(Value)
            Key = Key.PadRight(8, "X"c).Substring(0, 8)
            bKey = Encoding.ASCII.GetBytes(Key)
            sProvider.Key = bKey
            sProvider.Mode = Security.Cryptography.CipherMode.ECB
            sCrypto = sProvider.CreateEncryptor
            ' Any failure, such as a Nothing key or value or a key the provider rejects, leaves
            ' vRet empty, and an empty string is returned.
            vRet = Convert.ToBase64String(sCrypto.TransformFinalBlock(bToCrypt, 0, bToCrypt.Length))
        Catch ex As Exception
        End Try
        sRet = vRet
        Try
            sCrypto.Dispose()
        Catch ex As Exception
        End Try
        Try
            sProvider.Clear()
            sProvider.Dispose()
        Catch ex As Exception
        End Try
        bToCrypt = Nothing
        bKey = Nothing
        vRet = Nothing
        sProvider = Nothing
        sCrypto = Nothing
        Return sRet
    End Function
    ''' <summary>
    ''' Reverses _StrCryptDES with the same key shaping; keys that agree in their first 8 characters
    ''' decrypt alike, and any failure returns an empty string.
    ''' </summary>
    Public Function _StrDeCryptDES(ByVal Value As String, ByVal Key As String) As String
        Dim sRet As String

        Dim sProvider As New Security.Cryptography.DESCryptoServiceProvider
        Dim sCrypto As Security.Cryptography.ICryptoTransform = Nothing
        Dim vRet As String = String.Empty
        Dim bToCrypt() As Byte
        Dim bKey() As Byte
        Dim bToCryptCrypted() As Byte

        Try
            bToCrypt = Convert.FromBase64String(Value)
            Key = Key.PadRight(8, "X"c).Substring(0, 8)
            bKey = Encoding.ASCII.GetBytes(Key)
            sProvider.Key = bKey
            sProvider.Mode = Security.Cryptography.CipherMode.ECB
            sCrypto = sProvider.CreateDecryptor
            bToCryptCrypted = sCrypto.TransformFinalBlock(bToCrypt, 0, bToCrypt.Length)
            vRet = Encoding.UTF8.GetString(bToCryptCrypted)
        Catch ex As Exception
        End Try
        sRet = vRet
        Try
            sCrypto.Dispose()
        Catch ex As Exception
        End Try
        Try
            sProvider.Clear()
            sProvider.Dispose()
        Catch ex As Exception
        End Try
        bToCrypt = Nothing
        bKey = Nothing
        bToCryptCrypted = Nothing
        vRet = Nothing
        sProvider = Nothing
        sCrypto = Nothing
        Return sRet
    End Function
    ''' <summary>
    ''' Reverses _StrCryptHex. With bInvert set, it first swaps the two halves back; for an even
    ''' length that swap undoes itself. It then turns each two-digit hex pair into one character
    ''' with Chr.
    ''' </summary>
    Public Function _StrDeCryptHex(ByVal Value As String, ByVal bInvert As Boolean) As String
        Dim sReturn As String
        Dim sRet As String
        Dim h As Integer

        If bInvert Then
            sRet = Value
            ' The / operator gives a Double that is converted back to Integer; only even lengths
            ' split into exactly equal halves.
            h = sRet.Length / 2
            Value = sRet.Substring(h) & sRet.Substring(0, h)
        End If
        sRet = String.Empty
        For i As Integer = 0 To Value.Length - 1 Step 2
            ' Nothing catches errors here, so an odd-length or non-hex input throws out of this
            ' function.
            sRet &= Chr(CInt("&H" & Value.Substring(i, 2)))
        Next i
        sReturn = sRet
        sRet = Nothing
        Return sReturn
    End Function
    ''' <summary>
    ''' Writes each character's Asc code as hex, left-padded to two digits. Codes that need more
    ''' than two digits cannot be split back pair by pair. With bInvert, a result of 4142 becomes
    ''' 4241.
    ''' </summary>
    Public Function _StrCryptHex(ByVal Value As String, ByVal bInvert As Boolean) As String
        Dim sReturn As String
        Dim sRet As String
        Dim sTmp As String
        Dim h As Integer

        sRet = Value
        sTmp = String.Empty
        For h = 0 To sRet.Length - 1
            sTmp &= Hex(Asc(sRet.Substring(h, 1))).PadLeft(2, "0"c)
        Next h
        If bInvert Then
            h = sTmp.Length / 2
            sRet = sTmp.Substring(h) & sTmp.Substring(0, h)
        Else
            sRet = sTmp
        End If
        sReturn = sRet
        sTmp = Nothing
        sRet = Nothing
        Return sReturn
    End Function
End Module
End Namespace
