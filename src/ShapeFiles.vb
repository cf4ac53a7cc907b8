' Evaluates one simple query condition against a single attribute record held as fixed-width text,
' and returns True when the record satisfies it. The condition is scanned for its operator, and
' the text before the operator names a field. That field's start in the record is found by summing
' the widths of the fields listed before it in mvarShapeFields. The field's slice of the record
' and the literal after the operator are then both converted according to the field type, so that
' the final comparison works on values of the same kind. Only one condition is handled per call.
Partial Public Class ShapeFiles


#Region "Query Functions"

    ''' <summary>
    ''' Takes vString, a condition such as NAME = 'Smith', and vData, one record's attribute text
    ''' with fields laid side by side at their declared widths. Returns True when the record's value
    ''' for the named field satisfies the condition. Neither argument is changed, even though both
    ''' are passed ByRef.
    ''' </summary>
    Private Function ResolveSQLFromText(ByRef vString As String, ByRef vData As String) As Boolean


        '---------------------------------------------------------------------------------------
        ' Procedure : Resolve a SQL Query from Text
        ' Purpose   : This code is lifted from the original ESRI SQLResolve DLL. It has been
        '           : modified to suit.
        '           :
        '           : It takes a SQL string containing ESRI SQL format for a dBase file and
        '           : returns True/False depending on the match. The function expects the Vstring
        '           : variable to represent the data to be checked for a match as a string.
        '           :
        '           : The new version of the function has been modified to use the VBA InStr
        '           : command to find the operators.
        '---------------------------------------------------------------------------------------
        '
        Dim mvarFieldName As String
        ' Operator text found in the condition. It is used both to split the condition into field
        ' name and literal and to choose the comparison at the end.
        Dim mvarOperator As String
        Dim mvarOperatorStart As Integer
        ' Literal from the condition after conversion to the field's type. For IN and LIKE on
        ' Number fields it stays as text.
        Dim mvarValue As Object
        ' Value read from the record for the named field, converted the same way as the literal.
        ' DBNull marks a blank or zero value so that IS NULL can detect it.
        Dim mvarTestValue As Object
        Dim mvarDataString As String

        ' Field index. The search loop leaves it on the field whose name matched.
        Dim mvarPosition As Short
        ' Running total of the widths of the fields before the matched one, which is the
        ' zero-based start of its data in vData.
        Dim mvarFieldStart As Short
        ' Holds the two day digits and a trailing space while a stored date is rebuilt.
        Dim mvarDay As String
        Dim mvarExponent As Short
        ' Holds the month number read from a stored date.
        Dim mvarMonthNumber As Short
        Dim mvarDayMonth As String
        Dim mvarYear As String

        mvarFieldName = Nothing
        mvarValue = System.DBNull.Value
        mvarTestValue = System.DBNull.Value
        mvarDataString = Nothing
        mvarDay = Nothing

        mvarPosition = 0
        mvarFieldStart = 0
        mvarExponent = 0
        mvarDayMonth = Nothing
        mvarMonthNumber = 0
        mvarOperator = Nothing

        Dim mvarSubString As String
        Dim mvarSubList As String

        ' Inverted match flag: True means no match yet. Positive operators clear it on a match,
        ' NOT operators start it at False and set it on a match, and the function returns its
        ' negation.
        Dim mvarStatement As Boolean
        mvarSubString = Nothing
        mvarStatement = True

        '
        ' Resolve SQL statement to test for filter
        '   ESRI Syntax assumed:
        '   Field = Value
        '   Field <> Value     "!="
        '   Field >= Value
        '   Field <= Value
        '   Field >  Value
        '   Field <  Value
        '   Field IN (value, value, value....)
        '   Field NOT IN (value, value, value....)
        '   Field LIKE 'ABC%'     (Either %%, %string, string% or a combination)
        '   Field NOT LIKE 

        '       SQLResolve can have more than one statement linked with "Or"
        '       There is no option to have more than one statement in the SQL string without
        '       commas (i.e. if using "In (a,b,c,d,e).
        '       So the string is not resolved into two strings first.

        '** Correctly resolved the operator in string
        If InStr(vString, "!=") > 0 Then
            ' Two-character operators are tested before =, < and >, so a condition using <= or >=
            ' is not taken as a plain = or <.
            mvarOperator = "!="
        ElseIf InStr(vString, "<>") > 0 Then
            mvarOperator = "<>"
        ElseIf InStr(vString, "<=") > 0 Then
            mvarOperator = "<="
        ElseIf InStr(vString, ">=") > 0 Then
            mvarOperator = ">="
        ElseIf InStr(vString, "=") > 0 Then
            mvarOperator = "="
        ElseIf InStr(vString, "<") > 0 Then
            mvarOperator = "<"
        ElseIf InStr(vString, ">") > 0 Then
            mvarOperator = ">"
        ElseIf InStr(vString, " NOT IN ") > 0 Then
            ' The negated word operators are tested first because each positive form also occurs
            ' inside its negated form: " IN " is contained in " NOT IN ", and " IS NULL" in " NOT
            ' IS NULL".
            mvarOperator = "NOT IN"
        ElseIf InStr(vString, " NOT LIKE ") > 0 Then
            mvarOperator = "NOT LIKE"
        ElseIf InStr(vString, " NOT IS NULL") > 0 Then
            mvarOperator = "NOT IS NULL"
        ElseIf InStr(vString, " IN ") > 0 Then
            mvarOperator = "IN"
        ElseIf InStr(vString, " LIKE ") > 0 Then
            mvarOperator = "LIKE"
        ElseIf InStr(vString, " IS NULL") > 0 Then
            mvarOperator = "IS NULL"
        Else
            mvarFieldName = Nothing
        End If
        ' A word operator is found with the space before it, so IN is not taken from a field name
        ' such as PIN.
        mvarOperatorStart = IIf(mvarOperator Like "[A-Z]*", InStr(vString, " " & mvarOperator) + 1, InStr(vString, mvarOperator))

        '** Find left value
        mvarFieldName = Trim(Left(vString, mvarOperatorStart - 1))

        '** Remove brackets if they are there (for memo field support)
        If Left(mvarFieldName, 1) = "[" And Right(mvarFieldName, 1) = "]" Then
            ' The field name is the trimmed text before the operator. In NAME = 'Smith' the = is
            ' at position 6, so the first 5 characters give NAME. Surrounding square brackets are
            ' then dropped, so [NOTES] and NOTES name the same field.
            mvarFieldName = Mid(mvarFieldName, 2, Len(mvarFieldName) - 2)
        End If

        '** Find start position of the field

        '** Add up the field positions

        For mvarPosition = 1 To mvarShapeFields.Count
            ' Widths of the fields before the match are accumulated. For fields ID (width 5) and
            ' NAME (width 20), a query on NAME exits with mvarFieldStart 5, and the data is read
            ' from vData position 6 for 20 characters, then trimmed.
            If mvarShapeFields.Item(mvarPosition).FieldName = mvarFieldName Then Exit For
            mvarFieldStart = mvarFieldStart + mvarShapeFields.Item(mvarPosition).FieldSize
        Next

        '* Get the value out

        mvarDataString = Trim(Mid(vData, mvarFieldStart + 1, mvarShapeFields.Item(mvarPosition).FieldSize))

        ' The field type decides how both the literal and the record text are converted. Field
        ' types not listed here leave both values as DBNull.
        Select Case mvarShapeFields.Item(mvarFieldName).FieldType

            Case ShapeFileField.enumFieldTypes.Character
                ' The text after the operator is Len(vString) minus the operator's end position.
                ' In NAME = 'Smith' (14 characters, operator at 6, width 1) that is the last 8
                ' characters, trimmed to 'Smith'.
                mvarValue = Trim(Right(vString, Len(vString) - (mvarOperatorStart + (Len(mvarOperator) - 1))))

                '* Remove any quotes around the string
                If Left(mvarValue, 1) = "'" Or Left(mvarValue, 1) = """" Then
                    ' Only the first character is tested for a quote, but one character is removed
                    ' from each end, so 'Smith' becomes Smith.
                    mvarValue = Mid(mvarValue, 2, (Len(mvarValue)) - 2)
                End If

                '* Remove spaces at the end of the data so this is seen as blank
                mvarTestValue = RTrim(mvarDataString)

            Case ShapeFileField.enumFieldTypes.Number
                ' IN, NOT IN, LIKE and NOT LIKE keep the literal as text so the list or pattern can
                ' be taken apart later. Other operators read it with Val, which stops at the first
                ' character it cannot use.
                If Not mvarOperator Like "*IN" And Not mvarOperator Like "*LIKE" Then
                    mvarValue = Val(Trim(Right(vString, Len(vString) - (mvarOperatorStart + (Len(mvarOperator) - 1)))))
                Else
                    mvarValue = Trim(Right(vString, Len(vString) - (mvarOperatorStart + (Len(mvarOperator) - 1))))
                End If

                '** v2.1 Mods for 'locale' aware decimal separator
                If Not mvarDataString = Nothing Then
                    ' Val only accepts a period as the decimal separator. When the stored number
                    ' contains mvarDbfDelimiter, the whole and fractional parts are therefore read
                    ' separately and joined.
                    If InStr(mvarDataString, mvarDbfDelimiter) > 0 Then
                        ' Example with ',' as the delimiter: -12,5 gives Val(-12) = -12 and a sign
                        ' of -1 from the leading minus. The fraction 5 has one digit after the
                        ' delimiter, giving 0.5, so the result is -12 + -1 * 0.5 = -12.5. Taking
                        ' the sign from the first character makes the fraction negative along with
                        ' a negative whole part, also when that part is 0 as in -0,5.
                        mvarTestValue = Val(Left(mvarDataString, InStr(mvarDataString, mvarDbfDelimiter) - 1)) + IIf(Left(mvarDataString, 1) = "-", -1, 1) * Val(Right(mvarDataString, (Len(mvarDataString)) - InStr(mvarDataString, mvarDbfDelimiter))) * 10 ^ (-(Len(mvarDataString) - InStr(mvarDataString, mvarDbfDelimiter)))
                    Else
                        mvarTestValue = Val(mvarDataString)
                    End If
                Else
                    ' A blank number field becomes DBNull, which IS NULL and NOT IS NULL test for.
                    ' Comparing with Nothing is true for an empty string in Visual Basic.
                    mvarTestValue = System.DBNull.Value
                End If

            Case ShapeFileField.enumFieldTypes.Logical
                '*** Field = value
                Select Case UCase(Trim(Right(vString, Len(vString) - (mvarOperatorStart + (Len(mvarOperator) - 1)))))
                    ' TRUE, T, YES and Y in any letter case give True. Every other literal,
                    ' including FALSE, gives False.
                    Case "TRUE"
                        mvarValue = True
                    Case "T"
                        mvarValue = True
                    Case "YES"
                        mvarValue = True
                    Case "Y"
                        mvarValue = True
                    Case Else
                        mvarValue = False
                End Select

                ' The stored value counts as True when it is Y, y, T or t. N, n, F, f, ? and blank
                ' all give False.
                If mvarDataString <> Nothing And InStr("YyTt", mvarDataString) > 0 Then
                    mvarTestValue = True
                Else
                    mvarTestValue = False
                End If

            Case ShapeFileField.enumFieldTypes.DateTime
                ' The literal is converted with CDate, so the formats it accepts follow the
                ' current culture. IS NULL and NOT IS NULL have no literal.
                If Not mvarOperator Like "*IS NULL" Then mvarValue = CDate(Trim(Right(vString, Len(vString) - (mvarOperatorStart + (Len(mvarOperator) - 1)))))

                If mvarDataString <> Nothing Then
                    ' A stored date whose digits read as zero is treated as blank and becomes
                    ' DBNull.
                    If Val(mvarDataString) = 0 Then
                        mvarTestValue = System.DBNull.Value
                    Else
                        '* Parse mvarDataString to VB Date format
                        If mvarInternationalData Then

                            ' With mvarInternationalData set, the eight digits are read as day,
                            ' month, year (DDMMYYYY); otherwise they are read as year, month, day
                            ' (YYYYMMDD). Either way the parts are rebuilt as day, English month
                            ' name and year, read with the invariant culture.
                            mvarDay = Left(mvarDataString, 2) & " "
                            mvarMonthNumber = Val(Mid(mvarDataString, 3, 2))
                            mvarYear = Right(mvarDataString, 4)
                        Else
                            mvarDay = Right(mvarDataString, 2) & " "
                            mvarMonthNumber = Val(Mid(mvarDataString, 5, 2))
                            mvarYear = Left(mvarDataString, 4)
                        End If

                        ' The month number selects the month name that follows the day text.
                        Select Case mvarMonthNumber
                            Case 1
                                mvarDayMonth = mvarDay & "January "
                            Case 2
                                mvarDayMonth = mvarDay & "February "
                            Case 3
                                mvarDayMonth = mvarDay & "March "
                            Case 4
                                mvarDayMonth = mvarDay & "April "
                            Case 5
                                mvarDayMonth = mvarDay & "May "
                            Case 6
                                mvarDayMonth = mvarDay & "June "
                            Case 7
                                mvarDayMonth = mvarDay & "July "
                            Case 8
                                mvarDayMonth = mvarDay & "August "
                            Case 9
                                mvarDayMonth = mvarDay & "September "
                            Case 10
                                mvarDayMonth = mvarDay & "October "
                            Case 11
                                mvarDayMonth = mvarDay & "November "
                            Case 12
                                mvarDayMonth = mvarDay & "December "
                        End Select
                        mvarTestValue = Date.Parse(mvarDayMonth & mvarYear, Globalization.CultureInfo.InvariantCulture)
                    End If
                Else
                    mvarTestValue = System.DBNull.Value
                End If

            ' The literal and the stored text are parsed the same way: any E exponent is split
            ' off, the mantissa is read with the delimiter-aware method, and a nonzero exponent
            ' scales the mantissa by a power of ten.
            Case ShapeFileField.enumFieldTypes.Float
                ' Exponent appears in middle of number.
                ' Exponent appears at end of number, but is separated by 'E' (or 'D' depending on locale
                '** Two standard number formats exist (i.e. value or value & E (& decimals) including negatives)

                If mvarDataString <> Nothing Then
                    mvarValue = Trim(Right(vString, Len(vString) - (mvarOperatorStart + (Len(mvarOperator) - 1))))

                    ' v2.1 Check for exponent character... not Val then!
                    If InStr(UCase(mvarValue), "E") > 0 Then
                        ' Example: 1.5E3 gives exponent 3 from the text after E and mantissa 1.5,
                        ' so the value becomes 1.5 * 10 ^ 3 = 1500. With '.' as the delimiter, the
                        ' mantissa 1.5 is read as 1 + 1 * 5 * 10 ^ -1.
                        mvarExponent = Val(Right(mvarValue, Len(mvarValue) - InStr(UCase(mvarValue), "E")))
                        mvarValue = Left(mvarValue, InStr(UCase(mvarValue), "E") - 1)
                        If InStr(mvarValue, mvarDbfDelimiter) > 0 Then
                            mvarValue = Val(Left(mvarValue, InStr(mvarValue, mvarDbfDelimiter) - 1)) + IIf(Left(mvarValue, 1) = "-", -1, 1) * Val(Right(mvarValue, (Len(mvarValue)) - InStr(mvarValue, mvarDbfDelimiter))) * 10 ^ (-(Len(mvarValue) - InStr(mvarValue, mvarDbfDelimiter)))
                        Else
                            mvarValue = Val(mvarValue)
                        End If
                        If mvarExponent <> 0 Then mvarValue = mvarValue * 10 ^ mvarExponent
                    ElseIf InStr(mvarValue, mvarDbfDelimiter) > 0 Then
                        mvarValue = Val(Left(mvarValue, InStr(mvarValue, mvarDbfDelimiter) - 1)) + IIf(Left(mvarValue, 1) = "-", -1, 1) * Val(Right(mvarValue, (Len(mvarValue)) - InStr(mvarValue, mvarDbfDelimiter))) * 10 ^ (-(Len(mvarValue) - InStr(mvarValue, mvarDbfDelimiter)))
                    Else
                        mvarValue = Val(mvarValue)
                    End If

                    ' The stored text goes through the same exponent and delimiter handling as the
                    ' literal, so the two compare as numbers.
                    If InStr(UCase(mvarDataString), "E") > 0 Then
                        mvarExponent = Val(Right(mvarDataString, Len(mvarDataString) - InStr(UCase(mvarDataString), "E")))

                        mvarDataString = Left(mvarDataString, InStr(UCase(mvarDataString), "E") - 1)
                        If InStr(mvarDataString, mvarDbfDelimiter) > 0 Then
                            mvarTestValue = Val(Left(mvarDataString, InStr(mvarDataString, mvarDbfDelimiter) - 1)) + IIf(Left(mvarDataString, 1) = "-", -1, 1) * Val(Right(mvarDataString, (Len(mvarDataString)) - InStr(mvarDataString, mvarDbfDelimiter))) * 10 ^ (-(Len(mvarDataString) - InStr(mvarDataString, mvarDbfDelimiter)))
                        Else
                            mvarTestValue = Val(mvarDataString)
                        End If
                        If mvarExponent <> 0 Then mvarTestValue = mvarTestValue * 10 ^ mvarExponent
                    Else
                        If InStr(mvarDataString, mvarDbfDelimiter) > 0 Then
                            mvarTestValue = Val(Left(mvarDataString, InStr(mvarDataString, mvarDbfDelimiter) - 1)) + IIf(Left(mvarDataString, 1) = "-", -1, 1) * Val(Right(mvarDataString, (Len(mvarDataString)) - InStr(mvarDataString, mvarDbfDelimiter))) * 10 ^ (-(Len(mvarDataString) - InStr(mvarDataString, mvarDbfDelimiter)))
                        Else
                            mvarTestValue = Val(mvarDataString)
                        End If
                    End If
                Else
                    ' For a blank float field both the record value and the literal stay DBNull.
                    mvarTestValue = System.DBNull.Value
                End If

        End Select

        '** Test Value now contains the actual value in the .dbf
        '** for the field in the shape file
        '** mvarValue now contains the type converted value contained in the value

        ' A blank value (DBNull) matches IS NULL alone; every other operator gives no match.
        If IsDBNull(mvarTestValue) And mvarOperator <> "IS NULL" Then Return False

        Select Case UCase(mvarOperator)
            Case "="
                ' Each test clears mvarStatement on success, and the final negation turns that
                ' into True.
                If mvarTestValue = mvarValue Then mvarStatement = False

            Case "<"
                If mvarTestValue < mvarValue Then mvarStatement = False

            Case "<="
                If mvarTestValue <= mvarValue Then mvarStatement = False

            Case ">"
                If mvarTestValue > mvarValue Then mvarStatement = False

            Case ">="
                If mvarTestValue >= mvarValue Then mvarStatement = False

            Case "<>", "!="
                If mvarTestValue <> mvarValue Then mvarStatement = False

            ' Only a leading or trailing % or * is treated as a wildcard. Any other % or * is
            ' compared as an ordinary character.
            Case "LIKE"
                '** Different tests for % at start, at finish, both start and finish
                If Left(mvarValue, 1) = "%" Or Left(mvarValue, 1) = "*" Then
                    If Right(mvarValue, 1) = "%" Or Right(mvarValue, 1) = "*" Then
                        ' Example: %ABC% loses one character from each end and matches any stored
                        ' text that contains ABC.
                        If InStr(mvarTestValue, Mid(mvarValue, 2, (Len(mvarValue)) - 2)) > 0 Then mvarStatement = False
                    Else
                        ' value = "%abcd" test on "zABCD"
                        If Right(mvarTestValue, Len(mvarValue) - 1) = Right(mvarValue, Len(mvarValue) - 1) Then mvarStatement = False
                    End If
                ElseIf Right(mvarValue, 1) = "%" Or Right(mvarValue, 1) = "*" Then
                    ' value = "abcd%" test on "abcdEFGH"
                    If Left(mvarTestValue, Len(mvarValue) - 1) = Left(mvarValue, Len(mvarValue) - 1) Then mvarStatement = False
                Else
                    ' No % test, assume normal equals operation
                    If mvarTestValue = mvarValue Then mvarStatement = False
                End If

            Case "NOT LIKE"
                ' Starts at False and is set True by a match, so the negated result is False only
                ' when the pattern matches. The pattern tests are the same as for LIKE.
                mvarStatement = False
                If Left(mvarValue, 1) = "%" Or Left(mvarValue, 1) = "*" Then
                    If Right(mvarValue, 1) = "%" Or Right(mvarValue, 1) = "*" Then
                        If InStr(mvarTestValue, Mid(mvarValue, 2, (Len(mvarValue)) - 2)) > 0 Then mvarStatement = True
                    Else
                        ' value = "%abcd" test on "zABCD"
                        If Right$(mvarTestValue, Len(mvarValue) - 1) = Right(mvarValue, Len(mvarValue) - 1) Then mvarStatement = True
                    End If
                ElseIf Right(mvarValue, 1) = "%" Or Right(mvarValue, 1) = "*" Then
                    ' value = "abcd%" test on "abcdEFGH"
                    If Left(mvarTestValue, Len(mvarValue) - 1) = Left(mvarValue, Len(mvarValue) - 1) Then mvarStatement = True
                Else
                    ' No % test, assume normal not equals operation
                    If mvarTestValue = mvarValue Then mvarStatement = True
                End If

            Case "IN"
                ' The literal is the bracketed list, for example ('A', 'B', 'C'). Mid drops the
                ' first and last characters, leaving 'A', 'B', 'C'.
                mvarSubList = Mid(mvarValue, 2, (Len(mvarValue)) - 2)
                ' Each pass takes the text before the next comma as one item and keeps the rest. A
                ' quote of either kind is removed from each end of the item before it is compared
                ' with the record value.
                Do While InStr(mvarSubList, ",") > 0
                    mvarSubString = Trim(Left(mvarSubList, InStr(mvarSubList, ",") - 1))
                    mvarSubList = Right(mvarSubList, (Len(mvarSubList)) - InStr(mvarSubList, ","))

                    If Left(mvarSubString, 1) = "'" Then
                        mvarSubString = Right$(mvarSubString, Len(mvarSubString) - 1)
                    End If

                    If Right(mvarSubString, 1) = "'" Then
                        mvarSubString = Left(mvarSubString, Len(mvarSubString) - 1)
                    End If

                    If Left(mvarSubString, 1) = """" Then
                        mvarSubString = Right(mvarSubString, Len(mvarSubString) - 1)
                    End If

                    If Right(mvarSubString, 1) = """" Then
                        mvarSubString = Left(mvarSubString, Len(mvarSubString) - 1)
                    End If

                    If mvarTestValue = mvarSubString Then
                        mvarStatement = False
                        Exit Do
                    End If
                Loop

                ' The last item has no comma after it, so it is still in mvarSubList after the loop
                ' and is checked only when no earlier item matched. For (1, 2, 3) the loop checks
                ' 1 and 2, and this block checks 3.
                If mvarStatement = True Then
                    mvarSubList = Trim(mvarSubList)

                    If Left(mvarSubList, 1) = "'" Then
                        mvarSubList = Right(mvarSubList, Len(mvarSubList) - 1)
                    End If

                    If Right(mvarSubList, 1) = "'" Then
                        mvarSubList = Left(mvarSubList, Len(mvarSubList) - 1)
                    End If

                    If Left(mvarSubList, 1) = """" Then
                        mvarSubList = Right(mvarSubList, Len(mvarSubList) - 1)
                    End If

                    If Right(mvarSubList, 1) = """" Then
                        mvarSubList = Left(mvarSubList, Len(mvarSubList) - 1)
                    End If

                    If mvarTestValue = mvarSubList Then mvarStatement = False
                End If

            Case "NOT IN"
                ' Mirror of IN: starts at False and is set True when a listed item matches, so the
                ' negated result is False for listed values.
                mvarStatement = False
                mvarSubList = Mid(mvarValue, 2, (Len(mvarValue)) - 2)
                Do While InStr(mvarSubList, ",") > 0
                    mvarSubString = Trim(Left(mvarSubList, InStr(mvarSubList, ",") - 1))
                    mvarSubList = Right(mvarSubList, (Len(mvarSubList)) - InStr(mvarSubList, ","))

                    If Left(mvarSubString, 1) = "'" Then
                        mvarSubString = Right$(mvarSubString, Len(mvarSubString) - 1)
                    End If

                    If Right(mvarSubString, 1) = "'" Then
                        mvarSubString = Left(mvarSubString, Len(mvarSubString) - 1)
                    End If

                    If Left(mvarSubString, 1) = """" Then
                        mvarSubString = Right(mvarSubString, Len(mvarSubString) - 1)
                    End If

                    If Right(mvarSubString, 1) = """" Then
                        mvarSubString = Left(mvarSubString, Len(mvarSubString) - 1)
                    End If

                    If mvarTestValue = mvarSubString Then
                        mvarStatement = True
                        Exit Do
                    End If
                Loop

                If mvarStatement = False Then
                    mvarSubList = Trim(mvarSubList)

                    If Left(mvarSubList, 1) = "'" Then
                        mvarSubList = Right(mvarSubList, Len(mvarSubList) - 1)
                    End If

                    If Right(mvarSubList, 1) = "'" Then
                        mvarSubList = Left(mvarSubList, Len(mvarSubList) - 1)
                    End If

                    If Left(mvarSubList, 1) = """" Then
                        mvarSubList = Right(mvarSubList, Len(mvarSubList) - 1)
                    End If

                    If Right(mvarSubList, 1) = """" Then
                        mvarSubList = Left(mvarSubList, Len(mvarSubList) - 1)
                    End If

                    If mvarTestValue = mvarSubList Then mvarStatement = True
                End If

            Case "IS NULL"
                ' In the Character and Logical cases the record value is never DBNull, so IS NULL
                ' can only succeed for other field types.
                If IsDBNull(mvarTestValue) Then mvarStatement = False

            Case "NOT IS NULL"
                If Not IsDBNull(mvarTestValue) Then mvarStatement = False
        End Select

        ' mvarStatement is False after a successful test, so its negation returns True for a
        ' matching record.
        ResolveSQLFromText = Not mvarStatement
    End Function

#End Region


End Class
