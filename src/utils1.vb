Option Explicit On 

Imports Microsoft.VisualBasic
Imports System.Web.HttpServerUtility
Imports System.IO.StringWriter
Imports System
Imports System.Data
Imports System.Data.SQLClient
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.TraceContext
Imports System.Text.Encoding
Imports System.Configuration
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Web.Security
Imports System.Net.Mail

Imports Telrorel.Classes
Imports Telrorel.Classes.Session
Imports Telrorel.Classes.Utils

Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.ApplicationBlocks.Data.SQLHelper

''' <summary>
''' String helpers: a shift cipher over digits and letters, tag detection and stripping, entity
''' escaping, a keyed 88-symbol cipher with a character-sum checksum for query strings, random key
''' generation, hex and decimal code conversions, and a GUID fetched from SQL Server. Each instance
''' keeps the cipher key and the last conversion message.
''' </summary>
Public Class utils1
    ''' <summary>
    ''' HexToWord and ASCToWord set this to echo the input they received, and ReturnMessage hands it
    ''' back. It starts empty.
    ''' </summary>
    Public strMessage As String = ""
    ''' <summary>
    ''' Key for EncryptString and DecryptString. Each of its characters, minus 39, is the shift for
    ''' one source position, and the key repeats. An empty key makes both methods return an empty
    ''' string.
    ''' </summary>
    Dim strKey As String = "PLACEHOLDER_QUERYSTRING_KEY"

    ''' <summary>
    ''' Shifts each character over the 36 symbols 0-9 then A-Z, held at indices 1-36. The input is
    ''' upper-cased and has its hyphens removed first. Mode 1 shifts forward and any other mode
    ''' shifts back, so decoding uses the same shift with the other mode. Example with shift 3: Z
    ''' (36) becomes 39, wraps to 3 and gives 2. Decoding 2 gives 3 - 3 = 0, which wraps to 36 and
    ''' gives Z.
    ''' </summary>
    Public Function SimpleEncryptDecrypt(ByVal strSourceString As String, ByVal intShift As Integer, ByVal intMode As Integer) As String
        Dim intCnt, intLetterCode As Integer
        ' Index 0 is never filled, because letters and digits map only to 1-36.
        Dim arrLettersDigits(36) As String
        Dim strReturnString As String

        arrLettersDigits(1) = "0"
        arrLettersDigits(2) = "1"
        arrLettersDigits(3) = "2"
        arrLettersDigits(4) = "3"
        arrLettersDigits(5) = "4"
        arrLettersDigits(6) = "5"
        arrLettersDigits(7) = "6"
        arrLettersDigits(8) = "7"
        arrLettersDigits(9) = "8"
        arrLettersDigits(10) = "9"

        arrLettersDigits(11) = "A"
        arrLettersDigits(12) = "B"
        arrLettersDigits(13) = "C"
        arrLettersDigits(14) = "D"
        arrLettersDigits(15) = "E"
        arrLettersDigits(16) = "F"
        arrLettersDigits(17) = "G"
        arrLettersDigits(18) = "H"
        arrLettersDigits(19) = "I"
        arrLettersDigits(20) = "J"
        arrLettersDigits(21) = "K"
        arrLettersDigits(22) = "L"
        arrLettersDigits(23) = "M"
        arrLettersDigits(24) = "N"
        arrLettersDigits(25) = "O"
        arrLettersDigits(26) = "P"
        arrLettersDigits(27) = "Q"
        arrLettersDigits(28) = "R"
        arrLettersDigits(29) = "S"
        arrLettersDigits(30) = "T"
        arrLettersDigits(31) = "U"
        arrLettersDigits(32) = "V"
        arrLettersDigits(33) = "W"
        arrLettersDigits(34) = "X"
        arrLettersDigits(35) = "Y"
        arrLettersDigits(36) = "Z"

        strSourceString = strSourceString.ToUpper
        strSourceString = Replace(strSourceString, "-", "")

        If intMode = 1 Then 'Noc karakter u tekst i povecati ako intShift drugaciji od nula
            For intCnt = 1 To strSourceString.Length
                intLetterCode = Asc(Mid(strSourceString, intCnt, 1))

                ' Codes from 65 up are letters, so A (65) - 54 = 11. Lower codes are digits, so 0
                ' (48) - 47 = 1. Only one wrap by 36 is applied, so the shift must be 0-36 and the
                ' input must be only digits and letters to stay inside the table.
                If intLetterCode >= 65 Then
                    intLetterCode = intLetterCode - 54
                    intLetterCode = intLetterCode + intShift
                Else
                    intLetterCode = intLetterCode - 47
                    intLetterCode = intLetterCode + intShift
                End If
                If intLetterCode > 36 Then
                    intLetterCode = intLetterCode - 36
                End If

                strReturnString = strReturnString + arrLettersDigits(intLetterCode)
            Next
        Else
            For intCnt = 1 To strSourceString.Length
                intLetterCode = Asc(Mid(strSourceString, intCnt, 1))

                If intLetterCode >= 65 Then
                    intLetterCode = intLetterCode - 54
                    intLetterCode = intLetterCode - intShift
                Else
                    intLetterCode = intLetterCode - 47
                    intLetterCode = intLetterCode - intShift
                End If
                If intLetterCode < 1 Then
                    intLetterCode = intLetterCode + 36
                End If

                strReturnString = strReturnString + arrLettersDigits(intLetterCode)
            Next
        End If
        ' With an empty source the loop never runs, and the unassigned string, Nothing, is
        ' returned.
        Return strReturnString
    End Function
    ''' <summary>
    ''' Returns True once the text contains a '&lt;' followed somewhere later by a '&gt;', as in 'a
    ''' &lt; b &gt; c'. A '&gt;' seen before any '&lt;' is ignored. The scan runs to the end, but
    ''' the result can only change from False to True.
    ''' </summary>
    Function HTMLCheck(ByVal _strInString) As Boolean
        Dim blnReturn As Boolean = False
        Dim intCount As Integer
        Dim strPutStringIn As String = ""
        Dim strLetter As String = ""
        Dim blnBeginHTML As Boolean = False
        Dim blnEndHTML As Boolean = False


        For intCount = 1 To Len(_strInString)

            strLetter = Mid(_strInString, intCount, 1)
            If strLetter = "<" Then
                blnBeginHTML = True
                strPutStringIn = strLetter
            End If

            If strLetter = ">" Then
                If blnBeginHTML = True Then
                    blnEndHTML = True
                    strPutStringIn = strPutStringIn & strLetter
                End If
            End If

            If strLetter <> "<" And strLetter <> ">" Then
                If blnBeginHTML Then
                    strPutStringIn = strPutStringIn & strLetter
                End If
            End If

            If blnBeginHTML = True And blnEndHTML = True Then
                blnReturn = True
                strPutStringIn = ""
                blnBeginHTML = False
                blnEndHTML = False
            End If


        Next
        Return blnReturn
    End Function

    ''' <summary>
    ''' Strips tags using two flags. blnEndTag marks being inside a '&lt;', and blnTags marks that
    ''' its '&gt;' was seen; both reset together. Trace of 'a&lt;b&gt;c': 'a' is kept, '&lt;' opens,
    ''' 'b' is dropped, '&gt;' closes and is not kept, and 'c' is kept, giving 'ac'. A '&gt;'
    ''' outside any tag is kept, and text after an unclosed '&lt;' is dropped to the end.
    ''' </summary>
    Function HTMLToPlainText(ByVal _strInString As String) As String
        Dim intCount As Integer
        Dim strLetter As String
        Dim strHTML As String = ""
        Dim strReturn As String = ""
        Dim blnEndTag As Boolean = False
        Dim blnTags As Boolean = False

        For intCount = 1 To Len(_strInString)
            strLetter = Mid(_strInString, intCount, 1)
            ' A second '<' while still inside a tag writes out the pending text held in strHTML
            ' instead of opening a new tag.
            If strLetter = "<" Then
                If blnEndTag = True Then
                    strReturn = strReturn & strHTML
                    strHTML = ""
                Else
                    blnEndTag = True
                    If blnTags = False Then
                        strHTML = strHTML & strLetter
                    End If
                End If
            End If

            ' Outside a tag this flag is cleared again at once, so the '>' reaches the append
            ' below.
            If strLetter = ">" Then
                blnTags = True
                'append the html

                If blnEndTag = False Then
                    blnTags = False
                End If


            End If

            If blnEndTag = False And blnTags = False Then
                strReturn = strReturn & strLetter
            End If

            If blnEndTag = True And blnTags = True Then
                blnEndTag = False
                blnTags = False
            End If
        Next

        Return strReturn
    End Function

    ''' <summary>
    ''' The ampersand is escaped first so the entities added by the later replacements are not
    ''' escaped again: a&lt;"b becomes a&amp;lt;&amp;quot;b. Apostrophes are left as they are.
    ''' </summary>
    Function ConvertToSpecialChars(ByVal _strInString As String) As String

        _strInString = Replace(_strInString, "&", "&amp;")
        _strInString = Replace(_strInString, Chr(34), "&quot;")
        _strInString = Replace(_strInString, ">", "&gt;")
        _strInString = Replace(_strInString, "<", "&lt;")

        Return _strInString

    End Function

    Function GUIDGen() As String
        Dim prmGUID As SqlParameter
        Dim intAffectedRows As Integer

        prmGUID = New SqlParameter("@myid", SqlDbType.UniqueIdentifier, 16, "myid")
        prmGUID.Direction = ParameterDirection.Output
        intAffectedRows = ExecuteNonQuery(ConfigurationSettings.AppSettings("CRMDSN"), CommandType.StoredProcedure, "sp_guidgen1", prmGUID)
        Return prmGUID.Value.ToString
    End Function

    ''' <summary>
    ''' Turns every apostrophe into a double-quote character. The return type is Object because none
    ''' is declared.
    ''' </summary>
    Function ConvertQuotes(ByVal strIn As String)
        strIn = Replace(strIn, "'", Chr(34))
        Return strIn
    End Function

    ''' <summary>
    ''' Builds a key of the requested length from codes 39-126, the same 88-symbol range
    ''' EncryptString works in. Each character reads four random bytes as an unsigned 32-bit number,
    ''' takes it modulo 88 and adds 39. For example, 100 gives 100 mod 88 = 12, which becomes code
    ''' 51.
    ''' </summary>
    Function QSKeyGen(ByVal intKeyLength)
        Dim intCount As Integer
        Dim intMinChar As Integer = 39
        Dim intMaxChar As Integer = 126
        Dim intCharCode As Integer
        Dim rngKey As New RNGCryptoServiceProvider
        Dim bytRandom(3) As Byte

        Dim strGeneratedKey As String = ""

        For intCount = 1 To CInt(intKeyLength)
            rngKey.GetBytes(bytRandom)
            intCharCode = CInt(BitConverter.ToUInt32(bytRandom, 0) Mod CUInt(intMaxChar - intMinChar + 1)) + intMinChar
            strGeneratedKey = strGeneratedKey & Chr(intCharCode) & ""
        Next

        Return strGeneratedKey

    End Function

    ''' <summary>
    ''' Shifts each character within the 88 codes 39-126. The source character and the key character
    ''' at the same position are each reduced by 39, added, wrapped modulo 88 and raised by 39.
    ''' Example: A (65 → 26) with key C (67 → 28) gives 54, so the output is ']' (93). Only
    ''' characters in that range come back unchanged, and an empty source or key yields "".
    ''' </summary>
    Function EncryptString(ByVal strSourceString As String) As String
        Dim intCount, intCorrectoNum, intTempCode, intIndexKey, intIndexSource, intIndexDifference, intTempCode1 As Integer
        Dim strEncrypt As String = ""

        If strSourceString <> "" And strKey <> "" Then

            ' '&' is stored as '*', and DecryptString turns every '*' back into '&', so a '*'
            ' already in the source also comes back as '&'.
            strSourceString = Replace(strSourceString, "&", "*")

            intIndexDifference = 0

            For intCount = 1 To Len(strSourceString)

                ' intIndexDifference counts finished passes over the key, and intTempCode is their
                ' total length, so intCount - intTempCode is the position within the current pass.
                ' With a 3-character key, positions 1-3 use key characters 1-3, position 4
                ' restarts at 1, and position 5 uses 5 - 3 = 2.
                intTempCode = intIndexDifference * Len(strKey)

                If intCount - intTempCode > Len(strKey) Then
                    intIndexDifference = intIndexDifference + 1
                    intIndexKey = 1
                Else
                    intIndexKey = intCount - intTempCode
                End If

                intCorrectoNum = Asc(Mid(strKey, intIndexKey, 1)) - 39

                intTempCode1 = Asc(Mid(strSourceString, intCount, 1)) - 39

                intIndexSource = intTempCode1 + intCorrectoNum

                ' Both offsets lie in 0-87, so their sum is at most 174 and one subtraction of 88
                ' is enough.
                If intIndexSource > 87 Then
                    intIndexSource = intIndexSource - 88
                End If

                intIndexSource = intIndexSource + 39

                strEncrypt = strEncrypt & Chr(intIndexSource)

            Next

        End If


        Return strEncrypt
    End Function

    ''' <summary>
    ''' Reverses EncryptString with the same key walk. It subtracts the key offset and adds 88 when
    ''' the result goes below zero. Example: ']' (93 → 54) minus C (28) gives 26, which is A.
    ''' </summary>
    Function DecryptString(ByVal strSourceString As String) As String
        Dim intCount, intCorrectoNum, intNcode, intIndexKey As Integer
        Dim strDecrypt As String = ""
        Dim intIndexSource, intTempCode, intTempCode1, intIndexDifference As Integer

        If strSourceString <> "" And strKey <> "" Then

            intIndexDifference = 0

            For intCount = 1 To Len(strSourceString)

                intTempCode = intIndexDifference * Len(strKey)

                If intCount - intTempCode > Len(strKey) Then
                    intIndexDifference = intIndexDifference + 1
                    intIndexKey = 1
                Else
                    intIndexKey = intCount - intTempCode
                End If

                intCorrectoNum = Asc(Mid(strKey, intIndexKey, 1)) - 39

                intTempCode1 = Asc(Mid(strSourceString, intCount, 1)) - 39

                intIndexSource = intTempCode1 - intCorrectoNum

                If intIndexSource < 0 Then
                    intIndexSource = intIndexSource + 88
                End If

                intIndexSource = intIndexSource + 39

                strDecrypt = strDecrypt & Chr(intIndexSource)

            Next

            ' '&' is restored only after every character is decoded, and only in the non-empty
            ' branch.
            strDecrypt = Replace(strDecrypt, "*", "&")
        End If
        
        Return strDecrypt
    End Function

    ''' <summary>
    ''' Decrypts an encrypted query string, reads its checksum field and compares it with
    ''' CalcCheckSum of the rest. Example: 'ID=5&amp;CHECKSUM=255' yields 255, and removing
    ''' '&amp;CHECKSUM=255' leaves 'ID=5'. Its codes 73+68+61+53 sum to 255, so the result is True.
    ''' A missing or non-numeric checksum counts as 0.
    ''' </summary>
    Public Function ValidateQSCheckSum(ByVal strSourceString As String)
        Dim blnReturn As Boolean
        Dim intCheckSum, intCalculatedCheckSum As Integer
        Dim strDecryptedString As String
        Dim strCheckSum As String

        strDecryptedString = DecryptString(strSourceString)
        strCheckSum = RequestDString("checksum", strDecryptedString)

        If IsNumeric(strCheckSum) = False Then
            intCheckSum = 0
        Else
            intCheckSum = CInt(strCheckSum)
        End If

        ' The text to remove is rebuilt from the parsed number with CStr, so it matches only when
        ' the checksum is written without leading zeros.
        strDecryptedString = Replace(strDecryptedString, "&CHECKSUM=" & CStr(intCheckSum), "")
        intCalculatedCheckSum = CalcCheckSum(strDecryptedString)

        If Int(intCheckSum) = Int(intCalculatedCheckSum) Then
            blnReturn = True
        Else
            blnReturn = False
        End If

        Return blnReturn
    End Function

    ''' <summary>
    ''' Plain sum of character codes, so order is ignored: 'AB' and 'BA' both give 131. Empty input
    ''' gives 0.
    ''' </summary>
    Public Function CalcCheckSum(ByVal strSourceString As String) As Integer
        Dim intCount, intOutPut As Integer

        intOutPut = 0
        If strSourceString <> "" Then

            For intCount = 1 To Len(strSourceString)
                intOutPut = intOutPut + Asc(Mid(strSourceString, intCount, 1))
            Next

        End If

        Return intOutPut
    End Function

    ''' <summary>
    ''' Returns the value of a name=value field, matching the name without regard to case. The value
    ''' keeps its original case and runs to the next '&amp;' or the end. A missing field gives "".
    ''' </summary>
    Public Function RequestDString(ByVal strFieldName As String, ByVal strSourceString As String) As String
        Dim strReturn As String = ""
        Dim intPos As Integer
        Dim blnData As Boolean = False

        ' The name is matched whole, between a leading & (or the start) and its =.
        intPos = InStr("&" & UCase(strSourceString), "&" & UCase(strFieldName) & "=")

        If intPos <> 0 Then
            ' The '&' prefixed to the searched text shifts positions by one, which cancels against
            ' the '&' itself. In 'ID=5&CHECKSUM=255' the match is at 6, and 6 + 8 + 1 = 15 is the
            ' first digit of the value in the unprefixed string.
            intPos = intPos + Len(strFieldName) + 1

            Do
                If intPos > Len(strSourceString) Then
                    blnData = True
                Else
                    Dim strLetter As String = Mid(strSourceString, intPos, 1)
                    If strLetter <> "&" Then
                        strReturn = strReturn + strLetter
                        intPos = intPos + 1
                    Else
                        blnData = True
                    End If
                End If
            Loop While blnData = False

        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Joins each character's hex code without padding, so 'AB' gives '4142'. A code below 16 gives
    ''' a single digit, which HexToWord's two-character reading does not pair back.
    ''' </summary>
    Function WordToHex(ByVal strEncKey)
        Dim chrChar As String
        Dim intChar As String
        Dim hexChar As String
        ' This local strKey hides the class-level cipher key inside this function.
        Dim strKey As String = ""
        Dim intCnt, intLength As Integer

        chrChar = ""
        intChar = ""
        hexChar = ""
        strKey = ""

        intLength = Len(strEncKey)

        For intCnt = 1 To intLength
            chrChar = Mid(strEncKey, intCnt, 1)
            intChar = Asc(chrChar)
            hexChar = Hex(intChar)
            strKey = strKey + hexChar

        Next

        WordToHex = strKey

    End Function


    ''' <summary>
    ''' Reads the input as two-character hex pairs and turns each into a character through
    ''' FromHexToDecimal, so '4142' gives 'AB'. It also stores its input in strMessage for
    ''' ReturnMessage.
    ''' </summary>
    Function HexToWord(ByVal strAscKey)
        Dim intCnt, intLength As Integer
        Dim strAscChar, strHotkey As String
        Dim intChar As Integer
        Dim chrChar As String
        Dim strDecKey As String

        strAscChar = ""
        strHotkey = ""
        chrChar = ""
        intChar = 0
        strDecKey = ""


        strMessage = "strAscKey=" & strAscKey

        intLength = Len(strAscKey) / 2

        For intCnt = 1 To intLength

            strHotkey = Mid(strAscKey, ((2 * intCnt) - 2) + 1, 2)

            intChar = FromHexToDecimal(strHotkey)
            chrChar = Chr(intChar)

            strDecKey = strDecKey + chrChar

        Next

        Return strDecKey

    End Function
    ''' <summary>
    ''' Combines the two digits as high * 16 + low, so '4F' gives 4 * 16 + 15 = 79. The left digit
    ''' is compared as text against '9': digits go through CInt and letters through HexaToDigit.
    ''' </summary>
    Public Function FromHexToDecimal(ByVal HexaString) As Integer
        Dim leftInt As Integer
        Dim rightInt As Integer
        Dim leftString As String
        Dim rightString As String
        Dim decimalNumber As Integer

        leftString = Left(HexaString, 1)
        rightString = Right(HexaString, 1)

        If leftString <= "9" Then
            leftInt = (CInt(leftString) * 16)
        Else
            leftInt = HexaToDigit(leftString) * 16
        End If

        rightInt = HexaToDigit(rightString)

        decimalNumber = leftInt + rightInt

        FromHexToDecimal = decimalNumber

        Exit Function

    End Function
    ''' <summary>
    ''' Lowercase letters or any other character match no Case, so the function returns its default,
    ''' 0.
    ''' </summary>
    Public Function HexaToDigit(ByVal strHexaChar) As Integer

        Select Case strHexaChar
            Case "0" : HexaToDigit = 0
            Case "1" : HexaToDigit = 1
            Case "2" : HexaToDigit = 2
            Case "3" : HexaToDigit = 3
            Case "4" : HexaToDigit = 4
            Case "5" : HexaToDigit = 5
            Case "6" : HexaToDigit = 6
            Case "7" : HexaToDigit = 7
            Case "8" : HexaToDigit = 8
            Case "9" : HexaToDigit = 9
            Case "A" : HexaToDigit = 10
            Case "B" : HexaToDigit = 11
            Case "C" : HexaToDigit = 12
            Case "D" : HexaToDigit = 13
            Case "E" : HexaToDigit = 14
            Case "F" : HexaToDigit = 15
        End Select
    End Function
    ''' <summary>
    ''' Joins each character's decimal code, so 'AB' gives '6566'. Codes below 10 add one digit and
    ''' codes of 100 or more add three, so only codes 10-99 split back into pairs in ASCToWord.
    ''' </summary>
    Function WordToASC(ByVal strEncKey) As String
        Dim chrChar As String
        Dim intChar As String
        Dim hexChar As String
        ' The class-level key is hidden here as in WordToHex. intChar is a String, so + joins text
        ' rather than adding numbers.
        Dim strKey As String = ""
        Dim intCnt, intLength As Integer

        chrChar = ""
        intChar = ""
        hexChar = ""
        strKey = ""

        intLength = Len(strEncKey)

        For intCnt = 1 To intLength
            chrChar = Mid(strEncKey, intCnt, 1)
            intChar = Asc(chrChar)
            strKey = strKey + intChar
        Next
       
        Return strKey


    End Function

    ''' <summary>
    ''' Reads the input as two-digit decimal codes: '6566' gives 'AB' and a '00' pair gives a space.
    ''' An odd length is padded with a trailing '0', so '656' is read as 65 and 60. A non-numeric
    ''' pair makes CInt throw, and the whole result becomes "".
    ''' </summary>
    Function ASCToWord(ByVal strAscKey) As String
        Dim intCnt, intLength As Integer
        Dim strAscChar, strHotkey As String
        Dim intChar As Integer
        Dim chrChar As String
        Dim strDecKey As String
        Dim intMod As Integer


        strAscChar = ""
        strHotkey = ""
        chrChar = ""
        intChar = 0
        strDecKey = ""

        intMod = Len(strAscKey) Mod 2
        If intMod > 0 Then
            strAscKey = strAscKey & "0"
        End If

        strMessage = "strAscKey=" & strAscKey

        intLength = Len(strAscKey) / 2


        Try
            For intCnt = 1 To intLength

                strHotkey = Mid(strAscKey, ((2 * intCnt) - 2) + 1, 2)

                If CInt(strHotkey) > 0 Then
                    chrChar = Chr(CInt(strHotkey))
                Else
                    chrChar = " "
                End If
                strDecKey = strDecKey + chrChar
             
            Next
        Catch ex As Exception
            strDecKey = ""
        End Try
        
        Return strDecKey

    End Function

    ''' <summary>
    ''' Returns what HexToWord or ASCToWord last stored, or "" if neither has run on this instance.
    ''' </summary>
    Public Function ReturnMessage() As String
        Return strMessage

    End Function

End Class
