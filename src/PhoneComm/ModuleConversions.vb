Option Strict Off
Option Explicit On

Namespace PhoneComm
Module ModuleConversions

    ''' <summary>
    ''' The result is exactly 2 x NumberofBytesRequired digits: short values get leading zeros and
    ''' long ones keep the rightmost digits. -1 returns the digits unchanged. Example: (10, 1) gives
    ''' "0A" and (300, 1) gives "2C" from "12C". Returns "" on exception.
    ''' </summary>
    Public Function Dec2Hex(ByVal DecimalNumber As Double, ByVal NumberofBytesRequired As Integer) As String

        Dim sTemp As String

        Try

            ''NOTE TO DATA ANALYST: If you program this in Hyper + ADO, you must code the conversion
            ''                       of a decimal number to a hex string yourself.
            ''                       It is not possible to write this into a SQL statement in Hyper

            sTemp = Hex(DecimalNumber)

            If Len(sTemp) = NumberofBytesRequired * 2 Or NumberofBytesRequired = -1 Then
                ''nothing here... we don't need to manipulate the result.
            ElseIf Len(sTemp) > NumberofBytesRequired * 2 Then
                ''need to trim the output.  Take the rightmost characters.
                sTemp = Right(sTemp, NumberofBytesRequired * 2)
            Else
                ''add in leading zeros.
                sTemp = New String("0"c, NumberofBytesRequired * 2 - Len(sTemp)) & sTemp
            End If

            Return sTemp

        Catch ex As Exception

            Return ""

        End Try

    End Function

    'Convert a Hex string to decimal
	Public Function Hex2Dec(ByVal HexNumber As String) As Long
        'In the VB Programming language, the character string '&H' is appended to the
        'front of a number to instruct VB to treat the number as a hex value.  For
        'Example: A = &H1234
		
		Try
        'therfore, to pass HexNumber to the VB based Val() function, a character
        'string must be appended to the front and end of the hexnumber after which
        'we can pass it to the val() function

			Hex2Dec = CLng(Val("&H" & HexNumber & "&"))
		Catch Ex As Exception
			' Tries again without the trailing "&"; -999 when both forms fail.
			Try
				Hex2Dec = CLng(Val("&H" & HexNumber))
			Catch Ex2 As Exception
				Hex2Dec = -999 ''if decimal values gets too big.
			End Try
		End Try
		
	End Function

    ''' <summary>
    ''' Negative values are turned into their unsigned two's-complement form for 16, 32 or 64 bits,
    ''' chosen by range. Example: -1 becomes 65535, then "1111111111111111". DecNum is ByRef but is
    ''' not changed.
    ''' </summary>
    Public Function Dec2Bin(ByRef DecNum As Long) As String
        Dim NumString As String
        Dim BaseTwoString As String
        Dim NewNum As Long
        Dim BinNum As Long
        Dim DecWidth As Integer

        Try
            NewNum = DecNum
            If DecNum < 0 Then
                Select Case DecNum
                    Case Is >= -32768
                        NewNum = CLng(65536.0# + DecNum)
                    Case Is >= -2147483648
                        NewNum = CLng(4294967296.0# + DecNum)
                    Case Is >= Long.MinValue
                        ' The 64-bit form does not fit a Long, so its 64 digits come straight from
                        ' the value's own bits.
                        Return Convert.ToString(DecNum, 2)
                End Select
            End If

            BaseTwoString = ""

            ' Bits come out least significant first, a 1 whenever halving leaves ".5", and are
            ' reversed below. Str adds a leading space, hence Trim.
            Do
                NumString = Str(CDbl(NewNum) / 2)
                BinNum = 0
                If InStr(NumString, ".5") <> 0 Then BinNum = 1
                BaseTwoString = BaseTwoString & Trim(Str(BinNum))
                NewNum = Int(CDbl(NewNum) / 2)
            Loop While NewNum > 0


            BaseTwoString = StrReverse(BaseTwoString)
            DecWidth = Len(BaseTwoString)

            ' Width follows the range of the original value: 5 gives "0000000000000101", while
            ' 40000 gets 32 digits.
            Select Case DecNum
                Case -32768 To 32767
                    Dec2Bin = New String("0"c, 16 - DecWidth) & BaseTwoString
                Case -2147483648 To 2147483647
                    Dec2Bin = New String("0"c, 32 - DecWidth) & BaseTwoString
                Case Else
                    Dec2Bin = New String("0"c, 64 - DecWidth) & BaseTwoString
            End Select

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Pads BinNum in place to 16, 32 or 64 digits, so the caller's string changes. A leading 1 is
    ''' read as the sign: "1111111111111111" gives 65535 - 65536 = -1, and "101" gives 5. Returns
    ''' -999 when a character is not numeric or the result does not fit an Integer.
    ''' </summary>
    Public Function Bin2Dec(ByRef BinNum As String) As Integer

        Dim i As Integer
        Dim Width As Short
        Dim DecVal, Base As Long
        Dim SignBit As Short

        Try

            Width = Len(BinNum)
            SignBit = 0

            Select Case Width
                Case Is <= 16
                    BinNum = New String("0"c, 16 - Width) & BinNum
                    Base = 65536
                Case Is <= 32
                    BinNum = New String("0"c, 32 - Width) & BinNum
                    Base = 4294967296
                Case Else
                    BinNum = New String("0"c, 64 - Width) & BinNum
            End Select

            Width = Len(BinNum)
            If CDbl(Mid(BinNum, 1, 1)) = 1 Then SignBit = 1
            DecVal = 0
            For i = 1 To Width
                DecVal = DecVal + (CDbl(Mid(BinNum, i, 1)) * (2 ^ (Width - i)))
            Next i


            If SignBit = 1 Then
                ' Make Negative Number
                Bin2Dec = CInt(DecVal - Base)
            Else
                Bin2Dec = CInt(DecVal)
            End If

        Catch ex As Exception
            Return -999
        End Try

    End Function
	
	''' <summary>
	''' HexIn is ByRef and gets a leading zero in place when its length is odd. Zero bytes become
	''' spaces, or are dropped when ZeroasNull is True. Example: "414200" gives "AB ". A failure
	''' inside the loop returns an error message as the text, not "".
	''' </summary>
	Public Function Hex2Ascii(ByRef HexIn As String, Optional ByVal ZeroasNull As Boolean = False) As String
		
		Dim RetVal As String
		Dim CharCode As Short
		Dim HexLen As Short
		Dim i As Integer
		
		Try
			Try
				'-- If odd number of digits, add a 0 to beginning of hex number
				HexLen = Len(HexIn) Mod 2
				If HexLen = 1 Then
					HexIn = "0" & HexIn
				End If
				
				RetVal = ""
				
				'-- Loop once for each pair of digits in the hex number
				For i = 1 To Len(HexIn) / 2
					CharCode = CShort(Hex2Dec(Mid(HexIn, (i * 2) - 1, 2)))
					If CharCode = 0 Then
						If Not ZeroasNull Then
							RetVal = RetVal & " " '' Display spaces instead of nulls
						Else
							RetVal = RetVal & ""
						End If
					Else
						RetVal = RetVal & Chr(CharCode)
					End If
				Next i
			Catch
				RetVal = "Error during Hex2Ascii conversion"
			End Try
			
			Hex2Ascii = RetVal
		Catch ex As Exception
            Hex2Ascii = ""
        End Try
	End Function
	
	''' <summary>
	''' Two hex digits per character, with a zero added for codes below 16. Empty input returns
	''' Nothing, not "".
	''' </summary>
	Public Function Ascii2Hex(ByVal data As String) As String
		Dim strRet As String = Nothing '' return result string
		Dim strSubL As String = Nothing '' sub left string of data
		Do While data.Length > 0
			'' separate the data
			strSubL = data.Substring(0, 1)
			''ASCII converted to Character Code
			strSubL = Asc(strSubL)
			''Character Code converted to hexadecimal string
			strSubL = Hex(strSubL)
			If strSubL.Length = 1 Then
				strSubL = "0" + strSubL
			End If
			data = data.Substring(1, data.Length - 1)
			strRet += strSubL
		Loop
       Return strRet

    End Function

End Module
End Namespace
