''' <summary>
''' Provides string and date helpers. GetValueBetweenTags pulls out the text between a pair of tags
''' and can cut that pair out of its source string. IsValidDateTimeValue checks a fixed-width
''' date-time string and converts it to a DateTime.
''' </summary>
Public Module mdFunctions
    ''' <summary>
    ''' Trims whatString in place even when nothing is removed. Example:
    ''' "&lt;ID&gt;7&lt;/ID&gt;rest" with removeFromMain True gives start 0, end 5 and length
    ''' 5-0-4=1, returns "7" and leaves "rest". isFirstTag and isLastTag require the tags at the
    ''' very start or end, or the result is empty.
    ''' </summary>
    Public Function GetValueBetweenTags(ByRef whatString As String, ByVal startTag As String, ByVal endTag As String, ByVal isFirstTag As Boolean, ByVal isLastTag As Boolean, ByVal removeFromMain As Boolean) As String
        whatString = whatString.Trim()
        Dim startTagIdx As Integer = whatString.IndexOf(startTag, System.StringComparison.CurrentCultureIgnoreCase)
        Dim endTagIdx As Integer
        If startTagIdx < 0 Then
            Return ""
        ElseIf isFirstTag AndAlso startTagIdx > 0 Then
            Return ""
        End If
        ' The end tag is searched from the beginning of the string, so the first occurrence of
        ' each tag is the one used.
        endTagIdx = whatString.IndexOf(endTag, System.StringComparison.CurrentCultureIgnoreCase)
        If endTagIdx < 0 Then
            Return ""
        ElseIf isLastTag AndAlso endTagIdx + endTag.Length < whatString.Length Then
            Return ""
        End If

        Dim msgValue As String = whatString.Substring(startTagIdx + startTag.Length, endTagIdx - startTagIdx - startTag.Length)
        If removeFromMain Then
            Dim remainder As String = ""
            If startTagIdx > 0 Then
                remainder = whatString.Substring(0, startTagIdx)
            End If
            If endTagIdx + endTag.Length < whatString.Length Then
                remainder += whatString.Substring(endTagIdx + endTag.Length)
            End If
            whatString = remainder.Trim()
        End If
        Return msgValue

    End Function
    Public Function IsValidDateTimeValue(ByVal whatDateTime As String, ByRef whatDate As Nullable(Of DateTime)) As Boolean
        whatDate = Nothing
        whatDateTime = whatDateTime.Trim()
        ' Expects 15 characters: an 8-digit yyyyMMdd date, one character at index 8 that is
        ' skipped, then a 6-character time part.
        If whatDateTime.Length <> 15 Then Return False

        Dim dtePart As String = whatDateTime.Substring(0, 8).Trim()
        Dim timePart As String = whatDateTime.Substring(9).Trim()
        If dtePart.Length <> 8 OrElse Not IsNumeric(dtePart) Then Return False

        Dim dateValue As Integer = CInt(dtePart)
        ' Example: 20240315 gives year 2024, month (20240315-20240000)\100 = 3 and day 15. A day
        ' such as 31 in February passes these checks, but the DateTime constructor then throws, so
        ' the function returns False.
        If dateValue < 20150101 OrElse dateValue > 21001231 Then Return False

        Dim year As Integer = dateValue \ 10000
        Dim month As Integer = (dateValue - year * 10000) \ 100
        Dim day As Integer = dateValue - year * 10000 - month * 100
        If month < 1 OrElse month > 12 Then Return False
        Dim hour As Integer
        Dim minute As Integer
        Dim second As Integer
        ' Hour comes from the first two characters of the time part and minute from characters 3
        ' and 4; a parse failure is swallowed and leaves that field at 0.
        If timePart.Length > 0 Then
            Try
                hour = CInt(timePart.Substring(0, 2))
                minute = CInt(timePart.Substring(3, 2))

            Catch ex As Exception

            End Try
        End If
        Dim errX As Exception = Nothing
        Try
            whatDate = New DateTime(year, month, day, hour, minute, second)
        Catch excp As Exception
            errX = excp
        End Try

        If errX Is Nothing Then
            Return True
        End If
        whatDate = Nothing
        Return False

    End Function

End Module
