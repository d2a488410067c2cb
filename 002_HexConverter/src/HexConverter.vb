' Turns a text hex dump, organised by sections, into a listing with one little-endian 32-bit word
' per line. GenerateHexOutput, the public entry point, splits the text into tokens and runs a
' state machine over them to collect each word with its section and address. It then writes out
' only the words of the TEXT, DATA and SDATA sections, each byte-swapped by BigToLittleEndian,
' with an "@address" line wherever addresses stop running on by 4. BinaryStrToHex and
' HexToBinaryStr separately convert between binary-digit strings and hex digits.
Imports System.Text.RegularExpressions

''' <summary>
''' Every member is Shared, so the class is used without an instance.
''' </summary>
Public Class HexConverter


    ''' <summary>
    ''' Maps each group of four binary digits to one hex digit, so 64 bits give 16 uppercase hex
    ''' digits.
    ''' </summary>
    Private Shared Function BinaryStrToHex(ByVal BinStr As String) As String
        Dim result As String
        Dim i As Integer
        Dim chr4bit As String

        Dim rxp As Regex

        ' The pattern allows exactly 64 zeros and ones, so every 4-digit group hits one of the
        ' Case arms and chr4bit is always set before it is appended.
        rxp = New Regex("^[01]{64,64}$")

        If Not rxp.IsMatch(BinStr) Then
            Throw New Exception("Binary Input String Is Not In Correct Format")
        End If

        ' "/" yields a Double, and 64 / 4 = 16 is stored exactly.
        Dim iLengthOfHex As Integer = BinStr.Length / 4

        result = ""

        For i = 0 To iLengthOfHex - 1
            Dim Bin4Bit As String = BinStr.Substring(i * 4, 4)
            Select Case (Bin4Bit)

                Case "0000"
                    chr4bit = "0"

                Case "0001"
                    chr4bit = "1"

                Case "0010"
                    chr4bit = "2"

                Case "0011"
                    chr4bit = "3"

                Case "0100"
                    chr4bit = "4"

                Case "0101"
                    chr4bit = "5"

                Case "0110"
                    chr4bit = "6"

                Case "0111"
                    chr4bit = "7"

                Case "1000"
                    chr4bit = "8"

                Case "1001"
                    chr4bit = "9"

                Case "1010"
                    chr4bit = "A"

                Case "1011"
                    chr4bit = "B"

                Case "1100"
                    chr4bit = "C"

                Case "1101"
                    chr4bit = "D"

                Case "1110"
                    chr4bit = "E"

                Case "1111"
                    chr4bit = "F"

            End Select
            result = result & chr4bit

        Next

        Return result

    End Function

    ''' <summary>
    ''' Expands exactly 8 hex digits into a string of 32 binary digits, four per digit, most
    ''' significant first.
    ''' </summary>
    Private Shared Function HexToBinaryStr(ByVal HexStr As String) As String

        If HexStr.Length <> 8 Then
            Throw New Exception("Invalid Hex Input in HexToBinary")
        End If

        ' Uppercasing lets lowercase digits such as "a" match the Case "A" arm.
        HexStr = HexStr.ToUpper

        Dim chr4bit As String
        Dim result As String = ""
        Dim hexDigit As Char

        For i As Integer = 0 To 7

            hexDigit = HexStr.Chars(i)
            ' Reset for each digit, so a character outside 0-9 and A-F adds nothing rather than
            ' repeating the previous group.
            chr4bit = ""
            Select Case (hexDigit)

                Case "0"
                    chr4bit = "0000"

                Case "1"
                    chr4bit = "0001"

                Case "2"
                    chr4bit = "0010"

                Case "3"
                    chr4bit = "0011"

                Case "4"
                    chr4bit = "0100"

                Case "5"
                    chr4bit = "0101"

                Case "6"
                    chr4bit = "0110"

                Case "7"
                    chr4bit = "0111"

                Case "8"
                    chr4bit = "1000"

                Case "9"
                    chr4bit = "1001"

                Case "A"
                    chr4bit = "1010"

                Case "B"
                    chr4bit = "1011"

                Case "C"
                    chr4bit = "1100"

                Case "D"
                    chr4bit = "1101"

                Case "E"
                    chr4bit = "1110"

                Case "F"
                    chr4bit = "1111"

            End Select

            result = result & chr4bit
        Next


        Return result


    End Function

    Public Shared Function GenerateHexOutput(ByVal InputString As String) As String


        InputString = InputString.Trim.ToUpper
        ' Every run of whitespace becomes one carriage return, so the split below yields one token
        ' per word of input.
        InputString = Regex.Replace(InputString, "\s+", Chr(13))
        InputString = InputString.Replace(Chr(10), "")
        Dim arrInputs() As String = InputString.Split(Chr(13))
        Dim iCounter As Integer = 0

        Dim bInSection As Boolean = False
        Dim bInCont As Boolean = False
        Dim strSection As String = ""
        Dim iAddress As Integer = 0
        Dim iRowToken As Integer = 0
        Dim listWords As New System.Collections.ArrayList
        Dim hashAddressRanges As New System.Collections.Hashtable
        Dim hashEndAddressRanges As New System.Collections.Hashtable

        Dim DE As System.Collections.DictionaryEntry
        Dim en As System.Collections.IEnumerator
        Dim startAddress As Integer = 0
        Dim length As Integer = 0
        Dim endAddress As Integer = 0
        For iCounter = 0 To arrInputs.Length - 1
            arrInputs(iCounter) = arrInputs(iCounter).Trim
            ' This is a substring match, so any token containing SECTION arms the next token as a
            ' section name.
            If Regex.IsMatch(arrInputs(iCounter), "SECTION") Then
                bInSection = True
            ElseIf bInSection Then
                ' For example ".text:" has already been uppercased, so the stored section name is
                ' "TEXT".
                strSection = arrInputs(iCounter).Trim(New Char() {CChar(":"), CChar(".")})
                bInCont = True
                bInSection = False
            ElseIf Regex.IsMatch(arrInputs(iCounter), "CONTENTS") Then
                bInCont = False
                iRowToken = 0
                iAddress = 0
                strSection = ""
            ElseIf bInCont And iRowToken = 0 Then
                If Regex.IsMatch(arrInputs(iCounter), "^[0-9A-F]{4,8}$") Then
                    ' Eight digits of 80000000 or more give a negative Integer, which Hex later
                    ' prints back as the same 8 digits.
                    iAddress = Convert.ToInt32(arrInputs(iCounter), 16)
                    iRowToken = iRowToken + 1

                End If

            ElseIf bInCont And iRowToken < 5 Then
                If Regex.IsMatch(arrInputs(iCounter), "^[0-9A-F]{4,8}$") Then
                    ' Each word is stored as "SECTION@ADDRESS:WORD", for example
                    ' "TEXT@00000100:1234ABCD", and split back apart on "@" and ":" below, so
                    ' a section name must not contain "@". A short last word is padded on the
                    ' right, so "9ABC" keeps its bytes 9A and BC at the word's first addresses.
                    listWords.Add(strSection & "@" & Hex(iAddress).PadLeft(8, CChar("0")) & ":" & arrInputs(iCounter).PadRight(8, CChar("0")))
                    ' The first word seen for a section fixes its start address.
                    If Not hashAddressRanges.ContainsKey(strSection) Then
                        hashAddressRanges.Add(strSection, iAddress)
                    End If
                    ' Hashtable.Add throws on a duplicate key, so the old end address is removed
                    ' before the latest one is stored.
                    If hashEndAddressRanges.ContainsKey(strSection) Then
                        hashEndAddressRanges.Remove(strSection)
                    End If
                    hashEndAddressRanges.Add(strSection, iAddress)
                    iRowToken = iRowToken + 1
                    iAddress = iAddress + 4


                Else
                    bInCont = False
                End If
            Else
                If bInCont And Regex.IsMatch(arrInputs(iCounter), "^[0-9A-F]{4,8}$") Then
                    ' When a row already holds its address and four words (iRowToken is 5), a hex
                    ' token is stepped back over so the next pass reads it as the next row's
                    ' address. Once the section's contents have ended, it is skipped.
                    iCounter = iCounter - 1
                End If
                ' Restarts the row so the next hex token is taken as an address.
                iRowToken = 0

            End If

        Next
        en = hashAddressRanges.GetEnumerator
        While (en.MoveNext())
            DE = en.Current
            strSection = CStr(DE.Key)
            startAddress = CInt(hashAddressRanges.Item(strSection))
            endAddress = CInt(hashEndAddressRanges.Item(strSection))
            length = ((endAddress - startAddress) / 4) + 1


        End While
        en = listWords.GetEnumerator
        Dim strFinalOut As String = ""
        Dim iPrev As Integer
        While en.MoveNext
            Dim strLine As String = en.Current
            ' Splits "SECTION@ADDRESS:WORD" back into its three fields.
            Dim arrLine() As String = strLine.Split(CChar("@"))
            Dim strWordSection As String = arrLine(0)
            arrLine = arrLine(1).Split(CChar(":"))
            Dim strAddr As String = arrLine(0)
            Dim strWord As String = arrLine(1)

            ' Words from any other section are collected but not written out.
            If strWordSection.Equals("TEXT") Or strWordSection.Equals("DATA") Or strWordSection.Equals("SDATA") Then

                Dim Addr As Integer = Convert.ToInt32(strAddr, 16)
                ' iPrev starts at 0, so a first word at address 4 gets no "@" line, while one at 0
                ' or 100 does; a gap such as 108 followed by 200 starts a new "@00000200" block.
                If Addr <> iPrev + 4 Then
                    strFinalOut = strFinalOut & "@" & strAddr & vbCrLf
                    iPrev = Addr
                Else
                    iPrev = iPrev + 4
                End If

            End If

            If strWordSection.Equals("TEXT") Or strWordSection.Equals("SDATA") Or strWordSection.Equals("DATA") Then
                strFinalOut = strFinalOut & BigToLittleEndian(strWord) & vbCrLf
            End If

        End While

        Return strFinalOut

    End Function
    ''' <summary>
    ''' Reverses the four byte pairs of an 8-digit word: "1234ABCD" becomes "CDAB3412". Input
    ''' shorter than 8 characters makes Substring throw.
    ''' </summary>
    Private Shared Function BigToLittleEndian(ByVal bigEndianWord As String) As String
        Dim i As Integer
        Dim strResult As String

        For i = 0 To 3
            ' strResult starts as Nothing, which VB concatenation treats as an empty string;
            ' prepending each pair builds the reversed order.
            strResult = bigEndianWord.Substring(i * 2, 2) & strResult

        Next
        Return strResult


    End Function


End Class
