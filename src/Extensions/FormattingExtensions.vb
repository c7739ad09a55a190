Namespace Extensions
Public Module FormattingExtensions

    ''' <summary>
    '''     Checks if itemToFormat is even a valid date
    '''     According to the formats specified
    ''' </summary>
    ''' <param name="itemToFormat"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension>
    Public Function AutoFormatDate(ByVal itemToFormat As String) As String
        Dim TheDate As Date
        Dim newDate As String = ""

        If itemToFormat = "" Then
            AutoFormatDate = ""
            Exit Function
        End If

        ' ## MACRO CODES for dates ##
        ' Handling macro codes T - Today Date, Y - Yesterday's date,
        ' Day of the week (Sun, Mon, Tue, Wed, Thu, Fri, Sat) and it resolves to that day of the current week.
        ' =============================================================================================================

        Select Case itemToFormat.ToUpper
            Case "T", "TODAY"
                TheDate = Now()
                newDate = TheDate.ToShortDateString

            Case "Y", "YESTERDAY"
                TheDate = Now()
                TheDate = TheDate.AddDays(-1)
                newDate = TheDate.ToShortDateString

            Case "SUN"
                TheDate = Now() : TheDate = TheDate.AddDays(-(Now().DayOfWeek))
                newDate = TheDate.ToShortDateString

            Case "MON"
                ' The weekday codes resolve within the current Sunday-to-Saturday week, so the
                ' result can be a future date. For example, on a Wednesday (DayOfWeek 3), MON is
                ' AddDays(-2) and SAT is AddDays(3).
                TheDate = Now() : TheDate = TheDate.AddDays(1 - Now().DayOfWeek)
                newDate = TheDate.ToShortDateString

            Case "TUE"
                TheDate = Now() : TheDate = TheDate.AddDays(2 - Now().DayOfWeek)
                newDate = TheDate.ToShortDateString

            Case "WED"
                TheDate = Now() : TheDate = TheDate.AddDays(3 - Now().DayOfWeek)
                newDate = TheDate.ToShortDateString

            Case "THU"
                TheDate = Now() : TheDate = TheDate.AddDays(4 - Now().DayOfWeek)
                newDate = TheDate.ToShortDateString

            Case "FRI"
                TheDate = Now() : TheDate = TheDate.AddDays(5 - Now().DayOfWeek)
                newDate = TheDate.ToShortDateString

            Case "SAT"
                TheDate = Now() : TheDate = TheDate.AddDays(6 - Now().DayOfWeek)
                newDate = TheDate.ToShortDateString

        End Select

        ' A slash means the text goes straight to CDate. If that fails, the exception is swallowed
        ' and newDate keeps whatever it held.
        If InStr(1, itemToFormat, "/") > 0 Then
            Try
                Dim dateFormatted As Date = CDate(itemToFormat)
                newDate = dateFormatted.ToString()
            Catch ex As Exception

            End Try
        Else
            ' First Case when mmdd given
            If Len(itemToFormat) = 4 Then
                newDate = Mid(itemToFormat, 1, 2) & "/" & Mid(itemToFormat, 3, 2) &
                "/" & Str(Year(Today))

                ' Second Case when mmddyy given
            ElseIf Len(itemToFormat) = 6 Then
                newDate = Mid(itemToFormat, 1, 2) & "/" & Mid(itemToFormat, 3, 2) &
                "/" & Mid(itemToFormat, 5, 2)

                ' Third Case when mmddyyyy given
            ElseIf Len(itemToFormat) = 8 Then
                ' skipping dotted dates like 25.03.11
                If Not itemToFormat.Contains(".") Then
                    newDate = Mid(itemToFormat, 1, 2) & "/" & Mid(itemToFormat, 3, 2) &
                  "/" & Mid(itemToFormat, 5, 4)
                End If
            End If
        End If

        ' IsDate and DateValue read the text by the current culture. Output is always MM/dd/yyyy.
        If IsDate(newDate) Then
            Return Format(DateValue(newDate), "MM/dd/yyyy")
        Else
            ' The fallback runs only when no candidate was built. For example, "25.03.11" matches
            ' the pattern and goes to TryParse.
            If String.IsNullOrEmpty(newDate) Then
                Dim dateRegex As New Text.RegularExpressions.Regex("[0-9]{2}\.[0-9]{2}\.[0-9]{2,4}")
                If dateRegex.IsMatch(itemToFormat) Then
                    Dim match As String = dateRegex.Match(itemToFormat).Value
                    Dim extractedDate As Date
                    If DateTime.TryParse(match, extractedDate) Then Return extractedDate.ToString("MM/dd/yyyy")
                End If
            End If
        End If

        ' Input that resolves to no date gives an empty string rather than an exception.
        Return String.Empty
    End Function

    ''' <summary>
    ''' This method is to format time to save space in the table
    ''' </summary>
    ''' <param name="timeToFormat">The input time which will be formatted</param>
    ''' <returns>formatted time - HH:MM AM/PM</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Function AutoFormatTime(ByVal timeToFormat As String) As String
        If String.IsNullOrEmpty(timeToFormat) Then Return String.Empty
        Dim retval As String

        Dim Hours As String = ""
        Dim Minutes As String = ""
        Dim Modifier As String = ""

        ' The option must be exactly "yes" to select the format with seconds. Any other value uses
        ' hours and minutes only.
        If Not (Repository.Options.GetValueFromOptions(Utilities.OptionKeys.AKeys(Of OptionKeys.FormattingKeys).Instance().UseLongTimeFormat) = "yes") Then
            ' the user does not want to format as long time with seconds regardless of whether they are asking
            ' for it or not
            If (timeToFormat.IndexOf(":") > 0) And (timeToFormat.IndexOf("am") + timeToFormat.IndexOf("AM") +
                timeToFormat.IndexOf("pm") + timeToFormat.IndexOf("PM")) > 0 And timeToFormat.Length >= 7 Then
                Hours = Left(timeToFormat, timeToFormat.IndexOf(":"))
                Minutes = Mid(timeToFormat, timeToFormat.IndexOf(":") + 2, 2)
                Modifier = Right(timeToFormat, 2).ToUpper
            End If
            ' Second Case only Hours specified e.g. 837 for 8:37 am or 1154 for 11:54
            If (timeToFormat.Length = 3) Then

                Hours = Left(timeToFormat, 1)
                Minutes = Right(timeToFormat, 2)
            End If
            If (timeToFormat.Length = 4 And timeToFormat.IndexOf(":") < 0) Then
                Hours = Left(timeToFormat, 2)
                Minutes = Right(timeToFormat, 2)
            End If
            If (timeToFormat.Length = 4 And timeToFormat.IndexOf(":") = 1) Then
                Hours = Left(timeToFormat, 1)
                Minutes = Right(timeToFormat, 2)
            End If

            If (timeToFormat.Length = 5 And timeToFormat.IndexOf(":") = 2) Then
                Hours = Left(timeToFormat, 2)
                Minutes = Right(timeToFormat, 2)
            End If

            ' Cleaning up Time
            If Hours.Length = 2 And Left(Hours, 1) = "0" Then Hours = Right(Hours, 1)

            ' Formatting time again
            If Val(Hours) >= 1 And Val(Hours) <= 12 And Val(Minutes) >= 0 And Val(Minutes) <= 59 Then

                ' If no AM/PM modifier is given, set it by default
                If Modifier = "" Then
                    ' With no marker, 6 to 11 becomes AM, and 12 and 1 to 5 become PM, so "12:00"
                    ' means noon.
                    If Val(Hours) >= 6 And Val(Hours) <= 11 Then ' Any time between 6:00 and 11:59 AM is assumed to be AM
                        Modifier = "AM"
                    Else
                        ' Populate other time range with defaults as PM (or 1pm - 6am will be pm
                        Modifier = "PM"
                    End If
                End If

                retval = Hours & ":" & Minutes & " " & Modifier

            Else
                retval = ""
            End If
        Else
            Dim Seconds As String = ""
            Dim HoursAndMinutes As String = ""
            If (timeToFormat.IndexOf(":") > 0) And (timeToFormat.IndexOf("am") + timeToFormat.IndexOf("AM") +
                timeToFormat.IndexOf("pm") + timeToFormat.IndexOf("PM")) > 0 And timeToFormat.Length >= 7 And timeToFormat.Length < 10 And
                timeToFormat.IndexOf(":") = timeToFormat.LastIndexOf(":") Then
                ' no seconds specified
                Modifier = Right(timeToFormat, 2).ToUpper
                ' Adds zero seconds before the marker, with or without a space before it. For
                ' example, "8:37 pm" and "8:37pm" become "8:37:00 PM", which then passes the
                ' seconds check below.
                timeToFormat = timeToFormat.Substring(0, timeToFormat.Length - 2).TrimEnd() + ":00 " + Modifier
            End If
            ' First Case = Seconds specified
            If (timeToFormat.LastIndexOf(":") > 0) And (timeToFormat.IndexOf("am") + timeToFormat.IndexOf("AM") +
                timeToFormat.IndexOf("pm") + timeToFormat.IndexOf("PM")) > 0 And timeToFormat.Length >= 9 Then
                Modifier = Right(timeToFormat, 2).ToUpper

                timeToFormat = timeToFormat.Substring(0, timeToFormat.Length - 2).TrimEnd()
                Seconds = Right(timeToFormat, timeToFormat.Length - (timeToFormat.LastIndexOf(":") + 1))
                HoursAndMinutes = timeToFormat.Substring(0, timeToFormat.Length - (Seconds.Length + 1))

                Hours = Left(HoursAndMinutes, HoursAndMinutes.IndexOf(":"))
                Minutes = Mid(HoursAndMinutes, HoursAndMinutes.IndexOf(":") + 2, 2)

            End If
            ' A plain H:MM or HH:MM time gets zero seconds, so the digit-only cases below never read it.
            If timeToFormat Like "#:##" Or timeToFormat Like "##:##" Then timeToFormat &= ":00"
            ' Second Case only Hours specified e.g. 837 for 8:37 am or 1154 for 11:54
            If (timeToFormat.Length = 5) Then
                Hours = Left(timeToFormat, 1)
                Minutes = Mid(timeToFormat, 2, 2)
                Seconds = Right(timeToFormat, 2)
            End If
            If (timeToFormat.Length = 6 And timeToFormat.IndexOf(":") < 0) Then
                Hours = Left(timeToFormat, 2)
                Minutes = Mid(timeToFormat, 3, 2)
                Seconds = Right(timeToFormat, 2)
            End If

            If (timeToFormat.Length = 7 And timeToFormat.LastIndexOf(":") = 4) Then
                Hours = Left(timeToFormat, 1)
                Minutes = Mid(timeToFormat, 3, 2)
                Seconds = Right(timeToFormat, 2)
            End If

            If (timeToFormat.Length = 8 And timeToFormat.LastIndexOf(":") = 5) Then
                Hours = Left(timeToFormat, 2)
                Minutes = Mid(timeToFormat, 4, 2)
                Seconds = Right(timeToFormat, 2)
            End If


            ' Cleaning up Time
            If Hours.Length = 2 And Left(Hours, 1) = "0" Then Hours = Right(Hours, 1)

            If Val(Hours) >= 1 And Val(Hours) <= 12 And Val(Minutes) >= 0 And Val(Minutes) <= 59 Then

                ' If no AM/PM modifier is given, set it by default
                If Modifier = "" Then
                    If Val(Hours) >= 6 And Val(Hours) <= 11 Then ' Any time between 6:00 and 11:59 AM is assumed to be AM
                        Modifier = "AM"
                    Else
                        ' Populate other time range with defaults as PM (or 1pm - 6am will be pm
                        Modifier = "PM"
                    End If
                End If

                retval = Hours & ":" & Minutes & ":" & Seconds & " " & Modifier

            Else
                retval = ""
            End If
        End If

        ' Final check is done against a fixed date. Any result that IsDate rejects becomes empty.
        If Not IsDate("1/1/2000" & " " & retval) Then
            retval = ""
        End If

        Return retval
    End Function

    ''' <summary>
    ''' return the suffixed number (1st,2nd,3rd, etc)
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Function Suffixed(ByVal value As Integer) As String
        ' Zero and negative values are returned without a suffix.
        If value > 0 Then
            Select Case True
                ' Select Case True takes the first branch that holds, so the 11–13 test must stay
                ' ahead of the last-digit tests. That gives 11th, 112th and 113th, but 21st, 22nd
                ' and 23rd.
                Case value Mod 100 = 11 Or value Mod 100 = 12 Or value Mod 100 = 13
                    Return value.ToString + "th"
                Case value Mod 10 = 1
                    Return value.ToString + "st"
                Case value Mod 10 = 2
                    Return value.ToString + "nd"
                Case value Mod 10 = 3
                    Return value.ToString + "rd"
                Case Else
                    Return value.ToString + "th"
            End Select
        End If
        Return CStr(value)
    End Function

    ''' <summary>
    ''' return full word suffix of first to twentieth when given up to 20
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Function FullWordSuffix(ByVal value As Integer) As String
        ' Values outside 1 to 20 give an empty string.
        Select Case value
            Case 1
                Return "First"
            Case 2
                Return "Second"
            Case 3
                Return "Third"
            Case 4
                Return "Fourth"
            Case 5
                Return "Fifth"
            Case 6
                Return "Sixth"
            Case 7
                Return "Seventh"
            Case 8
                Return "Eighth"
            Case 9
                Return "Ninth"
            Case 10
                Return "Tenth"
            Case 11
                Return "Eleventh"
            Case 12
                Return "Twelfth"
            Case 13
                Return "Thirteenth"
            Case 14
                Return "Fourteenth"
            Case 15
                Return "Fifteenth"
            Case 16
                Return "Sixteenth"
            Case 17
                Return "Seventeenth"
            Case 18
                Return "Eighteenth"
            Case 19
                Return "Nineteenth"
            Case 20
                Return "Twentieth"
            Case Else
                Return String.Empty
        End Select

    End Function


    ''' <summary>
    ''' Replaces tags with given values
    ''' </summary>
    ''' <param name="formattableText"></param>
    ''' <param name="tag">Just the tag name without braces ([]), only a-z, A-Z, 0-9</param>
    ''' <param name="replacementValue">The number you intend to replace the tag with</param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Sub ReplaceTags(ByRef formattableText As String, ByVal tag As String, ByVal replacementValue As String)
        Dim digitRegEx As New Text.RegularExpressions.Regex("(\d+)") ' only uses digits

        ' pass in a tag that is letters only. We are going to extract the potential padding
        ' from the tag itself and in the sample file. [C:4] - [C] is the tag, [:4] is padding
        Dim regEx As New Text.RegularExpressions.Regex("\[" & tag.Replace("[", "").Replace("]", "") & "(:+\d+)?\]")

        For Each matchtag As Text.RegularExpressions.Match In regEx.Matches(formattableText)
            Dim onlyTag As String = matchtag.Value
            ' getting require padding if there is one.
            Dim requiredpadding As Integer = CInt(Val(digitRegEx.Match(matchtag.Groups(1).Value).Value))
            Dim newValue As String

            ' PadLeft never cuts. A value longer than the padding goes in whole, so "[C:2]" with
            ' "12345" gives "12345".
            If requiredpadding > 0 Then
                newValue = replacementValue.PadLeft(requiredpadding, "0"c) ' get the value you want to replace with.
            Else
                newValue = replacementValue
            End If

            ' The matches come from the text as it was before this loop, and reassigning the
            ' string does not change them. Replace also covers every other copy of the same tag
            ' text.
            formattableText = formattableText.Replace(onlyTag, newValue)
        Next
    End Sub

End Module
End Namespace
