' Provides text-parsing helpers built around sets of up to six delimiters, passed either as
' literal characters or as keywords such as "SPACE", "COMMA" or "LINEFEED" that each routine maps
' to the matching character before scanning. Strings_StringWithoutJunk trims delimiters from both
' ends. Strings_GetNextString and Strings_StringBeforeDelimiter call it first and then take the
' first token. Strings_GetNextString also removes that token from its ByRef input, so repeated
' calls walk through the string, and Strings_SplitStringIntoArray relies on this to fill its
' array. The index-based readers advance a caller-held zero-based position instead of shortening
' the string, while the remaining functions cut text around a marker, optionally matching
' case-insensitively through UCase.
Option Explicit On

Public Module StringProcedures
    ''' <summary>
    ''' Values above 26 wrap by repeated subtraction, so 27 and 53 both become 1. Adding 96 then
    ''' lands on the lowercase ASCII codes: 1 + 96 = 97 = "a" and 26 + 96 = 122 = "z". Callers must
    ''' pass 1 or more, because values at or below 26 go to Chr unchanged.
    ''' </summary>
    Public Function LetterOfAlphabet(ByVal i As Integer) As String
        'This function returns the nth letter of the alphabet
        'assumes 1=a

        Do While i > 26
            i = i - 26
        Loop

        LetterOfAlphabet = Chr(i + 96)
    End Function


    ''' <summary>
    ''' Scans with the 1-based Mid one character at a time and returns at the first comma. An empty
    ''' string skips the loop and gives False.
    ''' </summary>
    Public Function CommaInString(ByVal strToSearch As String) As Boolean
        Dim i As Integer
        For i = 1 To Len(strToSearch)
            If Mid(strToSearch, i, 1) = "," Then
                CommaInString = True
                Exit Function
            End If
        Next i
        CommaInString = False
    End Function


    ''' <summary>
    ''' Takes the first token of CompleteString into FirstString and leaves CompleteString holding
    ''' only what follows, with its leading delimiters already removed, so the next call yields the
    ''' next token. Example with Junk1 "COMMA": ",ab,,cd" is trimmed to "ab,,cd", FirstString
    ''' becomes "ab", the remainder ",,cd" is stripped to "cd". An empty or all-delimiter input
    ''' gives FirstString "" and leaves CompleteString empty.
    ''' </summary>
    Public Sub Strings_GetNextString(ByRef CompleteString As String, ByRef FirstString As String, Optional ByVal Junk1 As String = "", Optional ByVal Junk2 As String = "", Optional ByVal Junk3 As String = "", Optional ByVal Junk4 As String = "", Optional ByVal Junk5 As String = "", Optional ByVal Junk6 As String = "")
        Dim strTempChar As String
        Dim intLastCharacter As Integer
        Dim strTempChar2 As String
        Dim j As Integer
        Dim strTemp As String
        Dim k As Integer
        Dim intFirstCharacter As Integer
        Dim strTemp2, strTemp3, strTemp4, strTemp5, strTemp6 As String
        Dim strEndOfLine As String

        'Get rid of junk at beginning of the string
        CompleteString = Strings_StringWithoutJunk(CompleteString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)

        'Convert junk to something that the rest of this function
        'can understand
        strTemp = Junk1
        ' Keywords become their characters. Any other value, including a literal delimiter such as
        ' "," or an empty string, passes through unchanged and is used as given. LINEFEED also
        ' sets strEndOfLine to a carriage return, so both halves of a CR LF pair count as
        ' delimiters in the scans below.
        Select Case strTemp
            Case "SPACE"
                Junk1 = " "
            Case "TAB"
                Junk1 = Chr(9)
            Case "FSLASH"
                Junk1 = "/"
            Case "BSLASH"
                Junk1 = Chr(92)
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = ","
            Case "COLON"
                Junk1 = ":"
            Case "LINEFEED"
                Junk1 = Chr(10)
                strEndOfLine = Chr(13)
        End Select

        ' The same mapping is repeated for Junk2 to Junk6, and the empty Case "" and Case Else
        ' leave the value as passed. Unused delimiters stay "" and never match below, because Mid
        ' here always returns exactly one character.
        strTemp2 = Junk2
        Select Case strTemp2
            Case "SPACE"
                Junk2 = " "
            Case "TAB"
                Junk2 = Chr(9)
            Case "FSLASH"
                Junk2 = "/"
            Case "BSLASH"
                Junk2 = Chr(92)
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = ","
            Case "COLON"
                Junk2 = ":"
            Case "LINEFEED"
                Junk2 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select
        strTemp3 = Junk3
        Select Case strTemp3
            Case "SPACE"
                Junk3 = " "
            Case "TAB"
                Junk3 = Chr(9)
            Case "FSLASH"
                Junk3 = "/"
            Case "BSLASH"
                Junk3 = Chr(92)
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = ","
            Case "COLON"
                Junk3 = ":"
            Case "LINEFEED"
                Junk3 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select

        strTemp4 = Junk4
        Select Case strTemp4
            Case "SPACE"
                Junk4 = " "
            Case "TAB"
                Junk4 = Chr(9)
            Case "FSLASH"
                Junk4 = "/"
            Case "BSLASH"
                Junk4 = Chr(92)
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = ","
            Case "COLON"
                Junk4 = ":"
            Case "LINEFEED"
                Junk4 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select
        strTemp5 = Junk5
        Select Case strTemp5
            Case "SPACE"
                Junk5 = " "
            Case "TAB"
                Junk5 = Chr(9)
            Case "FSLASH"
                Junk5 = "/"
            Case "BSLASH"
                Junk5 = Chr(92)
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = ","
            Case "COLON"
                Junk5 = ":"
            Case "LINEFEED"
                Junk5 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select

        strTemp6 = Junk6
        Select Case strTemp6
            Case "SPACE"
                Junk6 = " "
            Case "TAB"
                Junk6 = Chr(9)
            Case "FSLASH"
                Junk6 = "/"
            Case "BSLASH"
                Junk6 = Chr(92)
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = ","
            Case "COLON"
                Junk6 = ":"
            Case "LINEFEED"
                Junk6 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select

        ' j counts the characters before the first delimiter. Leading delimiters were already
        ' trimmed, so j is the token length. If no delimiter occurs, j is the whole length and the
        ' token is the entire remainder.
        For intLastCharacter = 1 To Len(CompleteString)
            strTempChar = Mid(CompleteString, intLastCharacter, 1)
            Select Case strTempChar
                Case Junk1
                    Exit For
                Case Junk2
                    Exit For
                Case Junk3
                    Exit For
                Case Junk4
                    Exit For
                Case Junk5
                    Exit For
                Case Junk6
                    Exit For
                Case strEndOfLine
                    Exit For
                Case Else
                    j = j + 1
            End Select
        Next intLastCharacter
        ' Left with j = 0 gives "", which only happens when CompleteString is empty at this point.
        FirstString = Left(CompleteString, j)

        'Remove the first String from the complete string
        CompleteString = Right(CompleteString, Len(CompleteString) - j)

        'Remove junk characters at beginning of remaining string
        k = 0
        ' Strips the full run of delimiters that separates this token from the next, so ",," or a
        ' CR LF pair is consumed as one separator. The next call then starts on a token character.
        For intFirstCharacter = 1 To Len(CompleteString)
            strTempChar2 = Mid(CompleteString, intFirstCharacter, 1)
            Select Case strTempChar2
                Case Junk1
                    k = k + 1
                Case Junk2
                    k = k + 1
                Case Junk3
                    k = k + 1
                Case Junk4
                    k = k + 1
                Case Junk5
                    k = k + 1
                Case Junk6
                    k = k + 1
                Case strEndOfLine
                    k = k + 1
                Case Else
                    Exit For
            End Select
        Next intFirstCharacter
        CompleteString = Right(CompleteString, Len(CompleteString) - k)

    End Sub


    ''' <summary>
    ''' Works in two passes over the same delimiters. The first counts tokens, the array is sized to
    ''' that count, and Strings_GetNextString is called once per slot to peel each token off the
    ''' front. CompleteString is ByRef, so the caller's variable is consumed by the split. Unused
    ''' delimiter parameters default to the Char value Nothing (character code 0). Both passes treat
    ''' that character as a delimiter, because CStr passes it on as a one-character string, so
    ''' counting and splitting stay in step.
    ''' </summary>
    Public Function Strings_SplitStringIntoArray(ByRef CompleteString As String, Optional ByVal Delimiter1 As Char = Nothing, Optional ByVal Delimiter2 As Char = Nothing, Optional ByVal Delimiter3 As Char = Nothing, Optional ByVal Delimiter4 As Char = Nothing, Optional ByVal Delimiter5 As Char = Nothing, Optional ByVal Delimiter6 As Char = Nothing) As String()

        Dim i, NumberOfAvailableStrings As Integer
        Dim blnInString As Boolean
        Dim blnWasInString As Boolean
        Dim LongLength As Integer
        Dim FunctionReturnValue() As String
        blnWasInString = False
        NumberOfAvailableStrings = 0
        LongLength = CompleteString.Length
        For i = 0 To LongLength - 1

            Dim ch As Char
            ' Reads the string by zero-based Substring, unlike the 1-based Mid used by the helpers
            ' it calls.
            ch = CChar(CompleteString.Substring(i, 1))
            Select Case ch
                Case Delimiter1
                    blnInString = False
                Case Delimiter2
                    blnInString = False
                Case Delimiter3
                    blnInString = False
                Case Delimiter4
                    blnInString = False
                Case Delimiter5
                    blnInString = False
                Case Delimiter6
                    blnInString = False
                Case Else
                    blnInString = True
            End Select

            ' A token is counted only where a non-delimiter follows a delimiter or the start of
            ' the string. blnWasInString begins False, so a token at position 0 counts. Example
            ' "a,,b" with ",": rises at "a" and "b" give 2, and the empty field between the commas
            ' is not counted.
            If blnInString = True And blnWasInString = False Then

                NumberOfAvailableStrings = NumberOfAvailableStrings + 1
            End If
            blnWasInString = blnInString
        Next i

        'initialize array
        ReDim FunctionReturnValue(NumberOfAvailableStrings - 1 - 0)

        ' With no tokens the ReDim upper bound is -1, which gives an empty array, and this loop
        ' does not run.
        For i = 0 To NumberOfAvailableStrings - 1
            Strings_GetNextString(CompleteString, FunctionReturnValue(i), CStr(Delimiter1), CStr(Delimiter2), CStr(Delimiter3), CStr(Delimiter4), CStr(Delimiter5), CStr(Delimiter6))
        Next i

        Strings_SplitStringIntoArray = FunctionReturnValue
    End Function


    ''' <summary>
    ''' Shares a zero-based index with the caller. The first loop skips delimiters from index, the
    ''' second measures the run of non-delimiters, and that run is returned. On return index points
    ''' at the delimiter that ended the token, not past it, and the next call's first loop skips
    ''' over it. Example "ab,cd," with ",": from index 0 it returns "ab" and leaves index at 2. The
    ''' next call returns "cd" with index 5. Every read is Substring(index, 1) without a length
    ''' check, so the last token must be followed by a delimiter inside the string.
    ''' </summary>
    Public Function Strings_ReadNextString(ByRef longstring As String, ByRef index As Integer, ByRef delimiter1 As String, Optional ByRef delimiter2 As String = "", Optional ByRef delimiter3 As String = "", Optional ByRef delimiter4 As String = "", Optional ByRef delimiter5 As String = "", Optional ByRef delimiter6 As String = "") As String
        'this function is useful for reading client files

        '<<C:\Program Files\Microsoft Visual Studio\VB98\Readme.htm; MS Visual Basic Documentation; Visual Basic Controls and Objects; Visual Basic Language; Statements; If...Then...Else Statement>>


        Dim startstring As Integer
        Dim notfound As Boolean
        Dim lengthofstring As Integer

        notfound = True

        ' Unused delimiters default to "" and never equal a one-character Substring, so only the
        ' delimiters actually passed can stop this skip.
        Do While True
            notfound = True
            If longstring.Substring(index, 1) = delimiter1 Then notfound = False
            If longstring.Substring(index, 1) = delimiter2 Then notfound = False
            If longstring.Substring(index, 1) = delimiter3 Then notfound = False
            If longstring.Substring(index, 1) = delimiter4 Then notfound = False
            If longstring.Substring(index, 1) = delimiter5 Then notfound = False
            If longstring.Substring(index, 1) = delimiter6 Then notfound = False
            If notfound = True Then
                ' startstring fixes where the token begins. The second loop only moves index
                ' forward from here.
                startstring = index
                Exit Do
            End If
            index = index + 1
        Loop

        ' lengthofstring starts at 0 and grows once per non-delimiter. On exit it equals index -
        ' startstring.
        Do While True
            notfound = True
            If longstring.Substring(index, 1) = delimiter1 Then notfound = False
            If longstring.Substring(index, 1) = delimiter2 Then notfound = False
            If longstring.Substring(index, 1) = delimiter3 Then notfound = False
            If longstring.Substring(index, 1) = delimiter4 Then notfound = False
            If longstring.Substring(index, 1) = delimiter5 Then notfound = False
            If longstring.Substring(index, 1) = delimiter6 Then notfound = False

            If notfound = True Then
                lengthofstring = lengthofstring + 1
            End If
            If notfound = False Then
                Exit Do
            End If
            index = index + 1
        Loop

        ' Slices the token from the original text. longstring itself is never modified, even
        ' though it is passed ByRef.
        Strings_ReadNextString = longstring.Substring(startstring, lengthofstring)

    End Function


    ''' <summary>
    ''' Moves the shared index forward until it rests on one of the delimiters, and leaves it
    ''' unchanged if it already does. The caller reads the updated index through ByRef. As in
    ''' Strings_ReadNextString, a delimiter must occur at or after index before the end of
    ''' longstring.
    ''' </summary>
    Public Function Strings_MoveIndexToNext(ByRef longstring As String, ByRef index As Integer, ByRef delimiter1 As String, Optional ByRef delimiter2 As String = "", Optional ByRef delimiter3 As String = "", Optional ByRef delimiter4 As String = "", Optional ByRef delimiter5 As String = "", Optional ByRef delimiter6 As String = "") As String
        Dim notfound As Boolean

        notfound = True

        Do While True
            notfound = True
            If longstring.Substring(index, 1) = delimiter1 Then notfound = False
            If longstring.Substring(index, 1) = delimiter2 Then notfound = False
            If longstring.Substring(index, 1) = delimiter3 Then notfound = False
            If longstring.Substring(index, 1) = delimiter4 Then notfound = False
            If longstring.Substring(index, 1) = delimiter5 Then notfound = False
            If longstring.Substring(index, 1) = delimiter6 Then notfound = False
            If notfound = False Then
                Exit Do
            End If
            index = index + 1
        Loop

    End Function


    ''' <summary>
    ''' Returns the text between the first str1 and the next str2 after it. The two flags decide
    ''' whether each marker is kept. Example "x[ab]y" with "[" and "]": indexStart is 1 and indexEnd
    ''' is 4. With no flags, Substring(2, 2) gives "ab". With both flags, Substring(1, 4) gives
    ''' "[ab]". Either marker missing gives "".
    ''' </summary>
    Public Function Strings_StringBetween(ByRef strToSearch As String, ByRef str1 As String, ByRef str2 As String, Optional ByRef blnIncludeBeginningString As Boolean = False, Optional ByRef blnIncludeEndString As Boolean = False) As String

        Dim indexStart, indexEnd As Integer
        indexStart = strToSearch.IndexOf(str1)
        ' The end marker is searched from the end of the start marker, so the same marker can close
        ' the range: "'ab'" with "'" for both gives "ab".
        indexEnd = strToSearch.IndexOf(str2, Math.Min(indexStart + Len(str1), Len(strToSearch)))

        ' indexEnd was computed before indexStart is checked. When str1 is absent, that search
        ' result is never used, because this branch returns first.
        If indexStart = -1 Then
            Strings_StringBetween = ""
        ElseIf indexEnd = -1 Then
            Strings_StringBetween = ""
        ElseIf blnIncludeBeginningString = False And blnIncludeEndString = False Then
            Strings_StringBetween = strToSearch.Substring(indexStart + Len(str1), indexEnd - indexStart - Len(str1))
        ElseIf blnIncludeBeginningString = False And blnIncludeEndString = True Then
            Strings_StringBetween = strToSearch.Substring(indexStart + Len(str1), indexEnd - indexStart - Len(str1) + Len(str2))
        ElseIf blnIncludeBeginningString = True And blnIncludeEndString = False Then
            Strings_StringBetween = strToSearch.Substring(indexStart, indexEnd - indexStart)
        ElseIf blnIncludeBeginningString = True And blnIncludeEndString = True Then
            Strings_StringBetween = strToSearch.Substring(indexStart, (indexEnd - indexStart + Len(str2)))
        Else

        End If

        '<<C:\Program Files\Microsoft Visual Studio\VB98\Readme.htm; MS Visual Basic Documentation; Visual Basic Controls and Objects; Visual Basic Language; Statements; If...Then...Else Statement>>

    End Function


    ''' <summary>
    ''' Returns the first token after trimming but, since CompleteString is ByVal, the caller's
    ''' string keeps it. Unlike Strings_GetNextString, each Junk value must be a keyword, or empty
    ''' for Junk2 to Junk6. Any literal character, and an empty Junk1, raises error 9999. LINEFEED
    ''' here does not add carriage return to the token scan. The initial trim still removes leading
    ''' CR characters, but a token ending in CR LF keeps its CR.
    ''' </summary>
    Public Function Strings_StringBeforeDelimiter(ByVal CompleteString As String, Optional ByVal Junk1 As String = "", Optional ByVal Junk2 As String = "", Optional ByVal Junk3 As String = "", Optional ByVal Junk4 As String = "", Optional ByVal Junk5 As String = "", Optional ByVal Junk6 As String = "") As String
        'Gets the first string from the complete string.
        'There are six limiters: junk1 - junk6.
        'If there is no limiter, leave Junk variable empty (i.e. do not pass).
        'If a space is a delimeter, pass the literal string: "SPACE".
        'If a comma is a delimter, pass the literal string: "COMMA".
        'Similiarily for "TAB", "FSLASH" (=/), "BSLASH" (=\), and ":" (="COLON").
        'If variable, replace any single quote with double quote by using the "chr(34)" function to insert a quote.

        Dim strTempChar As String
        Dim intLastCharacter As Integer
        Dim j As Integer
        Dim strTemp As String
        Dim strTemp2, strTemp3, strTemp4, strTemp5, strTemp6 As String

        'Strip variables of junk
        CompleteString = Strings_StringWithoutJunk(CompleteString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)

        ' Strings_StringWithoutJunk above already received the raw keywords and mapped them
        ' itself. This mapping only serves the token scan below.
        strTemp = Junk1
        Select Case strTemp
            Case "SPACE"
                Junk1 = " "
            Case "TAB"
                Junk1 = Chr(9)
            Case "FSLASH"
                Junk1 = "/"
            Case "BSLASH"
                Junk1 = Chr(92)
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = ","
            Case "COLON"
                Junk1 = ":"
            Case "LINEFEED"
                Junk1 = Chr(10)
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        strTemp2 = Junk2
        Select Case strTemp2
            Case "SPACE"
                Junk2 = " "
            Case "TAB"
                Junk2 = Chr(9)
            Case "FSLASH"
                Junk2 = "/"
            Case "BSLASH"
                Junk2 = Chr(92)
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = ","
            Case "COLON"
                Junk2 = ":"
            Case "LINEFEED"
                Junk2 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        strTemp3 = Junk3
        Select Case strTemp3
            Case "SPACE"
                Junk3 = " "
            Case "TAB"
                Junk3 = Chr(9)
            Case "FSLASH"
                Junk3 = "/"
            Case "BSLASH"
                Junk3 = Chr(92)
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = ","
            Case "COLON"
                Junk3 = ":"
            Case "LINEFEED"
                Junk3 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select
        strTemp4 = Junk4
        Select Case strTemp4
            Case "SPACE"
                Junk4 = " "
            Case "TAB"
                Junk4 = Chr(9)
            Case "FSLASH"
                Junk4 = "/"
            Case "BSLASH"
                Junk4 = Chr(92)
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = ","
            Case "COLON"
                Junk4 = ":"
            Case "LINEFEED"
                Junk4 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select
        strTemp5 = Junk5
        Select Case strTemp5
            Case "SPACE"
                Junk5 = " "
            Case "TAB"
                Junk5 = Chr(9)
            Case "FSLASH"
                Junk5 = "/"
            Case "BSLASH"
                Junk5 = Chr(92)
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = ","
            Case "COLON"
                Junk5 = ":"
            Case "LINEFEED"
                Junk5 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select
        strTemp6 = Junk6
        Select Case strTemp6
            Case "SPACE"
                Junk6 = " "
            Case "TAB"
                Junk6 = Chr(9)
            Case "FSLASH"
                Junk6 = "/"
            Case "BSLASH"
                Junk6 = Chr(92)
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = ","
            Case "COLON"
                Junk6 = ":"
            Case "LINEFEED"
                Junk6 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        'Get first string
        For intLastCharacter = 1 To Len(CompleteString)
            ' j counts characters up to the first delimiter. When none is found, the whole trimmed
            ' string is returned.
            strTempChar = Mid(CompleteString, intLastCharacter, 1)
            Select Case strTempChar
                Case Junk1
                    Exit For
                Case Junk2
                    Exit For
                Case Junk3
                    Exit For
                Case Junk4
                    Exit For
                Case Junk5
                    Exit For
                Case Junk6
                    Exit For
                Case Else
                    j = j + 1
            End Select
        Next intLastCharacter
        Strings_StringBeforeDelimiter = Left(CompleteString, j)
        'It does NOT remove the first String from the complete string
        'Unlike GetNextString
    End Function


    ''' <summary>
    ''' Returns everything after the first occurrence of FirstString, or "" if it does not occur.
    ''' With blnIgnoreCase, only the search is done on upper-cased copies. The slice comes from the
    ''' original, so its case is kept, and the index lines up as long as UCase keeps the length.
    ''' Example "Name: Bob" with "name: " and blnIgnoreCase True: index 0, result "Bob".
    ''' </summary>
    Public Function Strings_StringAfterString(ByVal CompleteString As String, ByVal FirstString As String, Optional ByVal blnIgnoreCase As Boolean = False) As String

        Dim index As Integer

        If blnIgnoreCase = True Then
            Dim CompleteStringUpper, FirstStringUpper As String
            CompleteStringUpper = UCase(CompleteString)
            FirstStringUpper = UCase(FirstString)
            index = CompleteStringUpper.IndexOf(FirstStringUpper)
        Else
            index = CompleteString.IndexOf(FirstString)
        End If
        If index = -1 Then
            Strings_StringAfterString = ""
        Else
            Strings_StringAfterString = CompleteString.Substring(index + Len(FirstString))
        End If

        '<<C:\Program Files\Microsoft Visual Studio\VB98\Readme.htm;
        'MS Visual Basic Documentation; Visual Basic Controls and Objects;
        'Visual Basic Language; Statements; If...Then...Else Statement>>
    End Function


    ''' <summary>
    ''' Slides a window of Len(strShort) across strLong with zero-based Substring and compares it
    ''' exactly. If strShort is longer than strLong, the loop is empty and the result is False. An
    ''' empty strShort matches at i = 0 and gives True.
    ''' </summary>
    Public Function Strings_StringContainsString(ByVal strLong As String, ByVal strShort As String) As Boolean

        'Searches for a short string in a long string.
        'Returns true if short string is present in long string.
        'This function used to be called "StringInString"; it was
        'renamed to something more easily understood.

        'This function (and accompanying code) is taken from
        'a Microsoft article at
        'http://support.microsoft.com/support/kb/articles/q94/6/4.asp

        Dim i, j As Integer
        j = Len(strShort)
        For i = 0 To Len(strLong) - j
            If strLong.Substring(i, j) = strShort Then
                Strings_StringContainsString = True
                Exit Function
            End If
        Next i
        Strings_StringContainsString = False

    End Function


    ''' <summary>
    ''' Locates FirstString, case-folded when asked, cuts the text after it from the original
    ''' string, and hands that to Strings_GetNextString with the same Junk arguments. Delimiters
    ''' right after the marker are therefore skipped and only the next token is returned. Example
    ''' "Total: 42 items" with "Total:" and "SPACE": the cut is " 42 items", the trim leaves "42
    ''' items", result "42".
    ''' </summary>
    Public Function Strings_FirstStringAfterString(ByVal CompleteString As String, ByVal FirstString As String, ByVal blnIgnoreCase As Boolean, Optional ByVal Junk1 As String = "", Optional ByVal Junk2 As String = "", Optional ByVal Junk3 As String = "", Optional ByVal Junk4 As String = "", Optional ByVal Junk5 As String = "", Optional ByVal Junk6 As String = "") As String

        Dim CompleteStringUpper, FirstStringUpper As String
        Dim index As Integer
        Dim tempString, FirstStringAfterString As String
        If blnIgnoreCase = True Then
            CompleteStringUpper = UCase(CompleteString)
            FirstStringUpper = UCase(FirstString)
        Else
            CompleteStringUpper = CompleteString
            FirstStringUpper = FirstString
        End If
        ' When blnIgnoreCase is False, these variables simply hold the originals, so one IndexOf
        ' call serves both cases.
        index = CompleteStringUpper.IndexOf(FirstStringUpper)
        If index = -1 Then
            Strings_FirstStringAfterString = ""
        Else
            tempString = CompleteString.Substring(index + Len(FirstString))
            Strings_GetNextString(tempString, FirstStringAfterString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)
            Strings_FirstStringAfterString = FirstStringAfterString
        End If

    End Function


    ''' <summary>
    ''' Returns the text before the first occurrence of FirstString. Left with index 0 returns ""
    ''' both when the marker opens the string and when it is absent, so callers cannot tell these
    ''' apart from the result.
    ''' </summary>
    Public Function Strings_StringBeforeString(ByVal CompleteString As String, ByVal FirstString As String, ByVal blnIgnoreCase As Boolean) As String
        Dim CompleteStringUpper, FirstStringUpper As String
        Dim index As Integer
        If blnIgnoreCase = True Then
            CompleteStringUpper = UCase(CompleteString)
            FirstStringUpper = UCase(FirstString)
            index = CompleteStringUpper.IndexOf(FirstStringUpper)
        Else
            index = CompleteString.IndexOf(FirstString)
        End If
        If index = -1 Then
            Strings_StringBeforeString = ""
        Else
            Strings_StringBeforeString = Left(CompleteString, index)
        End If

        '<<C:\Program Files\Microsoft Visual Studio\VB98\Readme.htm;
        'MS Visual Basic Documentation; Visual Basic Controls and Objects;
        'Visual Basic Language; Statements; If...Then...Else Statement>>
    End Function

    ''' <summary>
    ''' Trims delimiter characters from both ends and leaves everything between them untouched,
    ''' using the same keyword mapping as Strings_GetNextString. Example "  ab " with "SPACE": the
    ''' leading pass counts 2 and leaves "ab ", the trailing pass counts 1 and leaves "ab". Carriage
    ''' return from LINEFEED is only trimmed at the start.
    ''' </summary>
    Public Function Strings_StringWithoutJunk(ByVal strInput As String, Optional ByVal Junk1 As String = "", Optional ByVal Junk2 As String = "", Optional ByVal Junk3 As String = "", Optional ByVal Junk4 As String = "", Optional ByVal Junk5 As String = "", Optional ByVal Junk6 As String = "") As String

        Dim strTempChar, strTemp As String
        Dim i As Integer
        Dim strTempChar2 As String
        Dim intWhichDirection As Integer
        Dim strEndOfLine As String
        Dim strTemp2, strTemp3, strTemp4, strTemp5, strTemp6 As String

        'Convert junk to something that the rest of this function
        'can understand
        strTemp = Junk1
        ' Same mapping as in the tokenizers. Values that are not keywords stay as literal
        ' delimiters, and empty ones never match a single character.
        Select Case strTemp
            Case "SPACE"
                Junk1 = " "
            Case "TAB"
                Junk1 = Chr(9)
            Case "FSLASH"
                Junk1 = "/"
            Case "BSLASH"
                Junk1 = Chr(92)
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = ","
            Case "COLON"
                Junk1 = ":"
            Case "LINEFEED"
                Junk1 = Chr(10)
                strEndOfLine = Chr(13)
        End Select
        strTemp2 = Junk2
        Select Case strTemp2
            Case "SPACE"
                Junk2 = " "
            Case "TAB"
                Junk2 = Chr(9)
            Case "FSLASH"
                Junk2 = "/"
            Case "BSLASH"
                Junk2 = Chr(92)
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = ","
            Case "COLON"
                Junk2 = ":"
            Case "LINEFEED"
                Junk2 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select

        strTemp3 = Junk3
        Select Case strTemp3
            Case "SPACE"
                Junk3 = " "
            Case "TAB"
                Junk3 = Chr(9)
            Case "FSLASH"
                Junk3 = "/"
            Case "BSLASH"
                Junk3 = Chr(92)
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = ","
            Case "COLON"
                Junk3 = ":"
            Case "LINEFEED"
                Junk3 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select

        strTemp4 = Junk4
        Select Case strTemp4
            Case "SPACE"
                Junk4 = " "
            Case "TAB"
                Junk4 = Chr(9)
            Case "FSLASH"
                Junk4 = "/"
            Case "BSLASH"
                Junk4 = Chr(92)
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = ","
            Case "COLON"
                Junk4 = ":"
            Case "LINEFEED"
                Junk4 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select

        strTemp5 = Junk5
        Select Case strTemp5
            Case "SPACE"
                Junk5 = " "
            Case "TAB"
                Junk5 = Chr(9)
            Case "FSLASH"
                Junk5 = "/"
            Case "BSLASH"
                Junk5 = Chr(92)
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = ","
            Case "COLON"
                Junk5 = ":"
            Case "LINEFEED"
                Junk5 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select

        strTemp6 = Junk6
        Select Case strTemp6
            Case "SPACE"
                Junk6 = " "
            Case "TAB"
                Junk6 = Chr(9)
            Case "FSLASH"
                Junk6 = "/"
            Case "BSLASH"
                Junk6 = Chr(92)
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = ","
            Case "COLON"
                Junk6 = ":"
            Case "LINEFEED"
                Junk6 = Chr(10)
                strEndOfLine = Chr(13)
            Case ""
            Case Else
        End Select

        ' i counts consecutive delimiters from position 1 and stops at the first other character.
        ' Right then drops that many. An all-delimiter string comes out empty.
        If Len(strInput) > 0 Then

            For intWhichDirection = 1 To Len(strInput)
                strTempChar = Mid(strInput, intWhichDirection, 1)
                Select Case strTempChar
                    Case Junk1
                        i = i + 1
                    Case Junk2
                        i = i + 1
                    Case Junk3
                        i = i + 1
                    Case Junk4
                        i = i + 1
                    Case Junk5
                        i = i + 1
                    Case Junk6
                        i = i + 1
                    Case strEndOfLine
                        i = i + 1
                    Case Else
                        Exit For
                End Select
            Next intWhichDirection
            strInput = Right(strInput, Len(strInput) - i)

        End If

        ' i is reset so the trailing count does not include the leading one.
        i = 0
        ' Counts delimiters backward from the last character. The first pass left a non-delimiter
        ' at position 1, and the trailing set is a subset of the leading one, so this loop always
        ' stops before reaching position 0.
        If Len(strInput) > 0 Then
            For intWhichDirection = Len(strInput) To 0 Step -1
                strTempChar2 = Mid(strInput, intWhichDirection, 1)
                Select Case strTempChar2
                    Case Junk1
                        i = i + 1
                    Case Junk2
                        i = i + 1
                    Case Junk3
                        i = i + 1
                    Case Junk4
                        i = i + 1
                    Case Junk5
                        i = i + 1
                    Case Junk6
                        i = i + 1
                    Case Else
                        Exit For
                End Select
            Next intWhichDirection
            strInput = Left(strInput, Len(strInput) - i)

        End If

        Strings_StringWithoutJunk = strInput

    End Function


    ''' <summary>
    ''' Builds a row of N hyphens by repeated concatenation. An N of 0 or less skips the loop, so no
    ''' hyphens are added.
    ''' </summary>
    Public Function Strings_Line(ByVal N As Integer) As String
        Dim i As Integer
        Dim strTemp As String
        For i = 1 To N
            strTemp = strTemp & "-"
        Next i
        Strings_Line = strTemp
    End Function


    ''' <summary>
    ''' Returns the text after the last backslash. Example "C:\dir\file.txt": the length is 15 and
    ''' the last backslash is at 6, so Right takes 15 - 6 - 1 = 8 characters, "file.txt". The String
    ''' "\" is converted to a one-character array for LastIndexOfAny.
    ''' </summary>
    Public Function Strings_FileNameFromPath(ByVal strPath As String) As String
        Dim strTemp As String
        If strPath.IndexOf("\") > -1 Then
            strTemp = Right(strPath, strPath.Length - strPath.LastIndexOfAny("\") - 1)
            Strings_FileNameFromPath = strTemp
        Else
            'error
        End If
    End Function

End Module
