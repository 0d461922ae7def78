Imports System.Runtime.InteropServices

Module m_MyFunctions

	'-----------------------------------------------------------------------------------
	' convert the string to mitigate string (cut NULL (ch 0) symbols and others)
	'-----------------------------------------------------------------------------------
	Public Sub szTrimNull(ByRef st As String)
		Dim st_pos As Integer

		' The string is cut at the first null, so "abc" followed by nulls becomes "abc". A string
		' with no null is left as is.
		st_pos = InStr(st, vbNullChar)
		If st_pos > 0 Then
			st = Left(st, st_pos - 1)
		End If
	End Sub

	'----------------------------------------------------------------------------------------
	' Global Function: ChNum
	' Parameters: the_str - string to check
	'             ch - char to find
	' Description: Count number of symbol 'ch' in string 'the_str'
	'----------------------------------------------------------------------------------------
	Function ChNum(ByVal the_str As String, ByVal ch As String) As Integer
		Dim ch_num As Integer = 0

		For i As Integer = 0 To the_str.Length - 1
			' A char is compared with the whole of ch, so a ch longer than one character never
			' matches.
			If the_str(i) = ch Then
				ch_num += 1
			End If
		Next

		Return ch_num
	End Function

	'--------------------------------------------------------------------------------------------------
	' Global Function: ChNumDelim
	' Parameters: the_str - string to check
	'             ch - delimeter
	' Description: Count number of delimeters 'ch' in string 'str'
	'--------------------------------------------------------------------------------------------------
	Function ChNumDelim(ByVal the_str As String, ByVal the_delim As String) As Integer
		' The count of pieces after Split minus one. "a;b;c" with ";" gives 2, and a trailing
		' delimiter still counts.
		Return UBound(Split(the_str, the_delim))
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: MinTrim
	' Parameters: str - input/output string
	' Description: Cut the small space from string
	'-------------------------------------------------------------------------------------------------
	Function MinTrim(ByVal str As String) As String
		Dim s As String = Trim(str)

		' Each pass joins one run of spaces into a single space, so "  a   b " becomes "a b". Tabs
		' are not touched.
		While InStr(s, "  ") <> 0
			s = Trim(Left(s, InStr(s, "  ") - 1)) + " " + Trim(Right(s, Len(s) - InStr(s, "  ")))
		End While

		Return s
	End Function


	'-------------------------------------------------------------------------------------------------
	' Global Function: AddUsingDelimiter
	' Parameters: str_to_add - string to add
	'             str_base - base string
	'             Delimiter - delimeters marker
	' Description: Add string to string using delimeter
	'-------------------------------------------------------------------------------------------------
	Function AddUsingDelimiter(ByVal str_to_add As String, ByVal str_base As String, ByVal Delimiter As String) As String
		' An empty base returns the new part alone, with no leading delimiter. Note that the base
		' is the second argument.
		If str_base = "" Then
			AddUsingDelimiter = str_to_add
		Else
			AddUsingDelimiter = str_base & Delimiter & str_to_add
		End If
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: InCorrectDir
	' Parameters: strPath - folder path
	' Description: The folder path without trailing backslashes; a drive root keeps its own ("C:\")
	'-------------------------------------------------------------------------------------------------
	Function InCorrectDir(ByVal strPath As String) As String
		InCorrectDir = strPath.TrimEnd("\"c)
		If Len(InCorrectDir) = 2 And Right(InCorrectDir, 1) = ":" Then InCorrectDir = InCorrectDir & "\"
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: IsItNumber
	' Parameters: strString - input string
	' Result: True - is number, False - is no number
	' Description: Check string on Integer number
	'-------------------------------------------------------------------------------------------------
	Function IsItNumber(ByVal strString As String) As Boolean
		IsItNumber = False
		If strString = "" Then Exit Function

		Dim I As Integer
		For I = 1 To Len(strString)
			' Only ASCII digits pass, so a sign, point or space gives False. True does not mean
			' the value fits in an Integer.
			If InStr(1, "0123456789", Mid(strString, I, 1)) = 0 Then Exit Function
		Next
		IsItNumber = True
	End Function


	'-------------------------------------------------------------------------------------------------
	' Global Function: AddFieldToStr
	' Parameters: str - input string
	'             Field - name of addition field
	'             field_value - value
	' Description: Adding field to the end of string (using ";" as delimeteter)
	'-------------------------------------------------------------------------------------------------
	Function AddFieldToStr(ByVal str As String, ByVal Field As String, ByVal field_value As String) As String
		Dim s As String = str

		' The field is appended even if it is already there, and GetFieldFromStr then returns the
		' first copy.
		If Len(s) > 0 Then
			AddFieldToStr = s & ";" & Field & "=" & field_value
		Else
			AddFieldToStr = Field & "=" & field_value
		End If
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: HasFieldInStr
	' Parameters: the_str - input string
	'             Field - field name
	' Result: TRUE - field exists in the string; FALSE - no
	' Description: Check the field in the parameters string
	'-------------------------------------------------------------------------------------------------
	Function HasFieldInStr(ByVal the_str As String, ByVal Field As String) As Boolean
		HasFieldInStr = False

		' check if exist any field
		If InStr(the_str, Field & "=") > 0 Then
			HasFieldInStr = True
		End If

	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: GetFieldFromStr
	' Parameters: the_str - input string
	'             Field - field name
	' Result: returns result string if field exists or "" if not 
	' Description: Return value of the field in the parameters string
	'-------------------------------------------------------------------------------------------------
	Function GetFieldFromStr(ByVal the_str As String, ByVal Field As String) As String
		Dim s As String = the_str
		GetFieldFromStr = ""

		' check if exist any field
		If InStr(s, Field & "=") > 0 Then
			' Keep the text after "Field=". For "a=1;b=22" and Field "b": InStr is 5, and 8 - 5 -
			' 1 = 2 chars gives "22".
			s = Trim(Right(s, Len(s) - InStr(s, Field & "=") - Len(Field)))

			' cut other fields if any
			If InStr(s, ";") > 0 Then
				s = Trim(Left(s, InStr(s, ";") - 1))
			End If

			GetFieldFromStr = s
		End If
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: RemoveFieldFromStr
	' Parameters: the_str - input string
	'             Field - field name
	' Result: Return new string
	' Description: Remove the field from the parameters string
	'-------------------------------------------------------------------------------------------------
	Function RemoveFieldFromStr(ByVal the_str As String, ByVal Field As String, Optional ByVal removelasttz As Boolean = False) As String
		Dim s As String = the_str

		' check if exist any field
		If InStr(s, Field & "=") > 0 Then
			Dim st, st1 As String

			' cut a left part
			st = Left(s, InStr(s, Field & "=") - 1)

			' cut right part
			st1 = Right(s, Len(s) - InStr(s, Field & "=") + 1)
			' Drop the field up to and including its ";". Removing b from "a=1;b=2;c=3" gives
			' "a=1;c=3".
			If InStr(st1, ";") > 0 Then
				st1 = Right(st1, Len(st1) - InStr(st1, ";"))
			Else
				st1 = ""
			End If

			RemoveFieldFromStr = st & st1
			' Removing the last field leaves a trailing ";", so "a=1;b=2" without b gives "a=1;".
			' This flag strips it.
			If removelasttz Then
				If Right(RemoveFieldFromStr, 1) = ";" Then
					RemoveFieldFromStr = Left(RemoveFieldFromStr, Len(RemoveFieldFromStr) - 1)
				End If
			End If
		Else
			RemoveFieldFromStr = s
		End If

	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: Get Option of the parameters string
	' Parameters: str - parameter string
	' Result: Command line options
	' Description: Separate Option as /Option="Value"
	'-------------------------------------------------------------------------------------------------
	Function GetOptionFromStr(ByVal str As String, ByVal Field As String) As String
		Dim s As String = str

		GetOptionFromStr = ""

		' check if exist any field
		If InStr(s, "/" & Field & "=") > 0 Then
			' The extra -1 covers the "/". For "/port=COM1 /baud=9600" and "port": 21 - 1 - 4 - 1
			' = 15 chars gives "COM1 /baud=9600".
			s = Trim(Right(s, Len(s) - InStr(s, "/" & Field & "=") - Len(Field) - 1))

			' cut other fields if any
			If InStr(s, "/") > 0 Then
				s = Trim(Left(s, InStr(s, "/") - 1))
			End If

			GetOptionFromStr = s
		End If
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: Get Option of the parameters string
	' Parameters: str - parameter string
	' Result: Command line options
	' Description: Separate Option as /Option="Value"
	'-------------------------------------------------------------------------------------------------
	Function GetOptionFromStrFix(ByVal str As String, ByVal Field As String) As String
		Dim s As String = str

		GetOptionFromStrFix = ""

		' check if exist any field
		If InStr(s, "/" & Field & "=") > 0 Then
			s = Right(s, Len(s) - InStr(s, "/" & Field & "=") - Len(Field) - 1)

			' cut other fields if any
			If InStr(s, " /") > 0 Then
				s = Trim(Left(s, InStr(s, " /") - 1))
			End If

			GetOptionFromStrFix = Trim(s)
		End If
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: Get Option of the parameters string
	' Parameters: str - parameter string
	' Result: Command line options
	' Description: Separate Option as /Option="Value"
	'-------------------------------------------------------------------------------------------------
	Function GetSingleOptionFromStr(ByVal str As String, ByVal Field As String) As String
		Dim s As String = str

		GetSingleOptionFromStr = ""

		' check if exist any field
		If InStr(s, "/" & Field & "=") > 0 Then
			' The value runs to the end of the string, so this suits the last option or a value
			' with spaces and slashes.
			s = Trim(Right(s, Len(s) - InStr(s, "/" & Field & "=") - Len(Field) - 1))
			GetSingleOptionFromStr = s
		End If
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: Has Option of the parameters string
	' Parameters: str - parameter string
	' Result: Command line options
	' Description: Separate Option as /Option="Value"
	'-------------------------------------------------------------------------------------------------
	Function HasOptionFromStr(ByVal str As String, ByVal Field As String) As Boolean
		Dim s As String = str

		HasOptionFromStr = False

		' check if exist any field
		If InStr(s, "/" & Field) > 0 Then
			HasOptionFromStr = True
		End If
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: Has Option of the parameters string
	' Parameters: str - parameter string
	' Result: Command line options
	' Description: Separate Option as /Option="Value"
	'-------------------------------------------------------------------------------------------------
	Function HasOptionExFromStr(ByVal str As String, ByVal Field As String) As Boolean
		Dim s As String = str

		HasOptionExFromStr = False

		' check if exist any field
		If InStr(s, "/" & Field & "=") > 0 Then
			HasOptionExFromStr = True
		End If
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: Has Option of the parameters string
	' Parameters: str - parameter string
	' Result: Command line options
	' Description: Separate Option as /Option="Value"
	'-------------------------------------------------------------------------------------------------
	Function HasOptionOrValueFromStr(ByVal str As String, ByVal Field As String) As Boolean
		Dim s As String = str

		HasOptionOrValueFromStr = False

		' check if exist any field
		If InStr(s, "/" & Field & "=") > 0 Then
			HasOptionOrValueFromStr = True
		ElseIf InStr(MinTrim(s), "=" & MinTrim(Field) & " /") > 0 Then
			HasOptionOrValueFromStr = True
		ElseIf InStr(s, "=" & Field & "/") > 0 Then
			HasOptionOrValueFromStr = True
		ElseIf Right(s, Len(Field) + 1) = "=" & Field Then
			HasOptionOrValueFromStr = True
		End If

	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: MyTimeDiff
	' Parameters: startDate - begin date
	'             endDate - final date
	' Result: Return string like as 0:03:55
	' Description: Return string difference between current time and start time
	'-------------------------------------------------------------------------------------------------
	Public Function MyTimeDiff(ByVal startDate As DateTime, ByVal endDate As DateTime) As String

		' Days are dropped, so 1 day 2:03:04 gives "2:03:04". If endDate is earlier, the parts
		' come out negative.
		Dim depTime As TimeSpan = endDate - startDate
		Dim strDuration = String.Format("{0}:{1:D2}:{2:D2}", _
										depTime.Hours, _
										depTime.Minutes, _
										depTime.Seconds)

		Return strDuration
	End Function

	'-------------------------------------------------------------------------------------------------
	' Global Function: MyTimeDiffMinSec
	' Parameters: startDate - begin date
	'             endDate - final date
	' Result: Return string like as 3:55
	' Description: Return string difference between current time and start time
	'-------------------------------------------------------------------------------------------------
	Public Function MyTimeDiffMinSec(ByVal startDate As DateTime, ByVal endDate As DateTime) As String

		Dim depTime As TimeSpan = endDate - startDate
		' Hours are folded into minutes but days are dropped, so 1:03:55 gives "63:55".
		Dim strDuration = String.Format("{0}:{1:D2}", _
										depTime.Hours * 60 + depTime.Minutes, _
										depTime.Seconds)
		Return strDuration
	End Function


	'-------------------------------------------------------------------------------------------------
	' Global Function: MyTimeDiffWithDaysToHours
	' Parameters: startDate - begin date
	'             endDate - final date
	' Result: Return string like as 0:03:55
	' Description: Return string difference between current time and start time
	'-------------------------------------------------------------------------------------------------
	Public Function MyTimeDiffWithDaysToHours(ByVal startDate As DateTime, ByVal endDate As DateTime) As String

		Dim depTime As TimeSpan = endDate - startDate
		' Days are folded into hours, so 1 day 2:03:04 gives "26:03:04".
		Dim strDuration = String.Format("{0}:{1:D2}:{2:D2}", _
										depTime.Days * 24 + depTime.Hours, _
										depTime.Minutes, _
										depTime.Seconds)
		Return strDuration
	End Function


	'-------------------------------------------------------------------------------------------------
	' Global Function: EnumHasFlag
	' Parameters: mask - source mask
	'             flags - Destination check mask
	' Result: True - mask contains all flags
	' Description: Return Enum Has Flags
	'-------------------------------------------------------------------------------------------------
	Function EnumHasFlag(ByVal mask As System.Enum, ByVal flags As System.Enum) As Boolean
		' True only when every bit of flags is set in mask, so zero flags always gives True.
		' Convert.ToInt32 throws OverflowException for values outside Int32.
		Return ((Convert.ToInt32(mask) And Convert.ToInt32(flags)) = Convert.ToInt32(flags))
	End Function

End Module
