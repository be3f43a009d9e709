' Gathers student email addresses from the selected worksheet cells, shows a per-sheet
' description, and provides helpers for the tool's worksheet data. The email routines either fill
' a form's text box or build an Outlook draft. Most helpers work on arrays read from worksheet
' ranges, which are 1-based, or on arrays built in code, which are 0-based, and each helper
' expects one of the two. finalgrade picks one of the grade_* scanners from the attempt rule in
' the result table; each scanner reads the same attempt layout. fun_countPreviousMsg calls
' fun_countPreviousMsgCase repeatedly to work out how forum posts nest in the exported XML.
Imports System.IO.Compression
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Partial Module solrazoLATool

    ''' <summary>
    ''' Appends every selected cell value, with the student domain and "; " after it, to the form's
    ''' text box, then shows the form. A comma in the selection address means several areas, e.g.
    ''' "$A$1:$A$3,$C$5" splits into "$A$1:$A$3" and "$C$5".
    ''' </summary>
    Public Sub emailStudents1()
        Dim myEmailform As New emailList
        Dim Emailaddress As Object
        If InStr(Application.Selection.address, ",") Then
            Emailaddress = Split(Application.Selection.address, ",")
            For Each address As Object In Emailaddress
                ' A colon marks a multi-cell area, whose Value is a 1-based 2-D array; a single
                ' cell gives a scalar, so it is handled in the Else branch.
                If InStr(address, ":") Then
                    Dim arr_emailaddress(,) As Object = Application.ActiveSheet.range(address).value
                    ' Cells are visited row by row, left to right within each row, so addresses
                    ' appear in that order.
                    For i As Integer = 1 To UBound(arr_emailaddress, 1)
                        For j As Integer = 1 To UBound(arr_emailaddress, 2)
                            myEmailform.TextBox1.Text = myEmailform.TextBox1.Text & arr_emailaddress(i, j) & "@students.example; "
                        Next
                    Next
                Else
                    Dim temp_emailaddress As String = Application.ActiveSheet.range(address).value
                    myEmailform.TextBox1.Text = myEmailform.TextBox1.Text & temp_emailaddress & "@students.example; "
                End If
            Next
        Else

            ' With only one area, the same multi-cell versus single-cell split is applied to the
            ' selection itself.
            If InStr(Application.Selection.address, ":") Then
                Dim arr_emailaddress(,) As Object = Application.Selection.value
                For i As Integer = 1 To UBound(arr_emailaddress, 1)
                    For j As Integer = 1 To UBound(arr_emailaddress, 2)
                        myEmailform.TextBox1.Text = myEmailform.TextBox1.Text & arr_emailaddress(i, j) & "@students.example; "
                    Next
                Next
            Else
                Dim temp_emailaddress As String = Application.Selection.value
                myEmailform.TextBox1.Text = myEmailform.TextBox1.Text & temp_emailaddress & "@students.example; "
            End If


        End If

        ' The form is shown even when nothing was appended.
        myEmailform.Show()

    End Sub

    ''' <summary>
    ''' Builds an Outlook mail draft addressed to every selected cell value plus the student domain,
    ''' then displays it for the user to edit and send.
    ''' </summary>
    Public Sub emailStudents2()
        ' Selection.Value is stored in a 2-D array here, so this routine works with a selection of
        ' more than one cell.
        Dim Emailaddress(,) As Object = Application.Selection.value
        Dim o As Object
        ' Late binding through CreateObject lets this code use Outlook without a compile-time
        ' reference to its library.
        o = CreateObject("Outlook.Application")
        If Not o Is Nothing Then
            Dim mailItm As Object

            ' 0 is the Outlook mail item type.
            mailItm = o.CreateItem(0)
            Dim str As String = ""
            For i As Integer = 1 To UBound(Emailaddress, 1)
                For j As Integer = 1 To UBound(Emailaddress, 2)
                    str = str & " ; " & Emailaddress(i, j) & "@students.example"
                Next
            Next
            mailItm.To = str
            mailItm.subject = "Subject"
            mailItm.body = "Dear students,"
            MsgBox("Outlook will be opened.", MsgBoxStyle.OkOnly, "Email via Outlook")
            ' Display opens the draft on screen; nothing is sent from here.
            mailItm.Display()


        End If

    End Sub
    Public Sub aboutSheet_fun()
        ' the function is to show the description about the sheet
        Dim myaboutSheet As New aboutSheet
        ' The sheet name chooses the caption and text; names not listed, and not starting with
        ' "Predict (", leave the form's default text.
        Select Case Application.ActiveSheet.name
            Case "Overview"
                myaboutSheet.GroupBox1.Text = "Overview"
                myaboutSheet.Label1.Text = "The ""Overview"" worksheet shows a summary of course usage for a specified period - the default is from the first to last action recorded for the course. Users can set the specified period for analysis by editing the information in the cells highlighted with green. Both the date and time should be specified: if a date but no time is entered, the default time will be ""00:00:0"". Figures in this worksheet and in the ""Stud_Usage"" and ""Correlation"" worksheets will then be automatically calculated for the period specified."
            Case "Stud_Usage"
                myaboutSheet.GroupBox1.Text = "Student usage"
                myaboutSheet.Label1.Text = "The ""Stud_Usage"" worksheet shows clicks on course features and materials for individual students within the specified period. The total number of clicks are also calculated at the bottom of the table.  Green and Red triangles indicate students whose usage of a feature is in the top or bottom 5% of the class respectively. This data can be copied to other files for further exploration or analysis."
            Case "GradeCenter"
                myaboutSheet.GroupBox1.Text = "Grade Center"
                myaboutSheet.Label1.Text = "The ""GradeCenter"" worksheet shows marks for individual students for each assessment recorded in GradeCenter at the date the Bb course was archived. These grades are the same regardless of the period specified for analysis. This data can be copied to other files for further exploration or analysis."
            Case "Correlation"
                myaboutSheet.GroupBox1.Text = "Correlation"
                myaboutSheet.Label1.Text = "The ""Correlation"" worksheet shows the correlation between marks in the Grade Center and students’ usage within the Bb course. This can help you to understand what pairs of variables are related and how strong the relationship is. The correlations reported are calculated based on usage data for the period specified and the marks in the Grade Center as at the date the Bb course was archived. The higher intensity of the colour indicates the greater absolute value of the correlation. The cell highlighted with red and green represents negative correlation and positive correlation, repsectively."
            Case "DiscussionForum"
                myaboutSheet.GroupBox1.Text = "Discussion forum"
                myaboutSheet.Label1.Text = "The ""DiscussionForum"" worksheet shows a summary of individual students’ participation in each forum, including number of views and posts and word count for posts. Users can specify the analysis period by changing the date and time in the cells highlighted in red.  " & _
                    "The default period is from the earliest to last post in the discussion forum.  If a date but no time is specified, the default time will be ""00:00:00"". The content of the posts created in the forums can be exported for further analysis. " & vbCrLf & vbCrLf & "Note:" & vbCrLf & "Type of behaviour:  The specified period is divided into three equal parts and students are classified as either " & _
                    "Active in all three periods, Active at the beginning of the period, Active in the middle or Active at the end." & vbCrLf & vbCrLf & "Type of author:  Students are classified as either No show " & _
                    "if they have no posts or views, Read only if they only view posts, Top 20% active if the sum of their post and views is >80% of other students, Bottom 10% if the sum of their posts and views is < 90% of other students"
            Case Else
                ' Prediction sheets have generated names, so they are matched on their first nine
                ' characters rather than on the full name.
                If Left(Application.ActiveSheet.name, 9) = "Predict (" Then
                    myaboutSheet.GroupBox1.Text = "Prediction"
                    myaboutSheet.Label1.Text = "The ""Predict"" worksheet shows the results of the multiple linear regression for one selected dependent variable (which must be numeric) and one or more factors.  No model assumptions are checked. The larger the R-square value (range is 0-100%) the better the regression model fits the observations. Factors that are statistically useful predictors will be indicated as ""Significant"" in the column labelled Significant Factors and their importance ranked in the next column. Unstandardised Beta values represent the increase in the dependent variable with a one-unit increase in a factor controlling for other factors in the model. Both the line chart and scatterplot show the difference between actual and predicted values for the dependent variable."
                End If
        End Select

        myaboutSheet.Show()
    End Sub


    ''' <summary>
    ''' Returns the worksheet with the given name, creating and naming a new one when it does not
    ''' exist.
    ''' </summary>
    Private Function AddSheetIfMissing(ByVal Name As String) As Excel.Worksheet
        ' With errors ignored, looking up a sheet that does not exist leaves the result as Nothing
        ' instead of raising, and that triggers the Add below.
        On Error Resume Next
        AddSheetIfMissing = Application.Worksheets(Name)
        If AddSheetIfMissing Is Nothing Then
            AddSheetIfMissing = Application.Worksheets.Add
            AddSheetIfMissing.Name = Name
        End If

    End Function

    ''' <summary>
    ''' Returns the text between the first and second double quotes, e.g. name="Smith" x gives
    ''' Smith. If the input has fewer than two quotes, the result is "".
    ''' </summary>
    Private Function cutXML(ByVal namepart As Object) As String

        ' this function is to split the names 
        If namepart <> "" Then
            ' Drops everything up to and including the first quote, so name="Smith" x becomes
            ' Smith" x.
            namepart = Right(namepart, Len(namepart) - InStr(namepart, """"))
            ' Keeps text up to and including the next quote (Smith"). If no quote is left, InStr
            ' gives 0 and Left returns "".
            namepart = Left(namepart, InStr(namepart, """"))
            If namepart <> "" Then
                cutXML = Left(namepart, Len(namepart) - 1)
            Else
                cutXML = ""
            End If
        Else
            cutXML = ""
        End If
    End Function
    ''' <summary>
    ''' Appends a trailing space to a non-empty name part so concatenated parts stay separated; an
    ''' empty part adds nothing.
    ''' </summary>
    Private Function addSpace(ByVal namepart As Object) As String
        ' this function is to add the "space" in case of no struture of the names

        If namepart <> "" Then
            addSpace = namepart & " "
        Else
            addSpace = ""
        End If

    End Function


    ''' <summary>
    ''' Linear search of a 0-based 1-D array for an exact match. It returns the first matching
    ''' index, or -1 when there is none.
    ''' </summary>
    Private Function returnPositionArray(ByVal arr As Object, ByVal pattern As String) As Integer
        'this function is to return the row number to be extracted from an array
        Dim i As Integer
        For i = 0 To UBound(arr, 1)
            If arr(i) = pattern Then
                returnPositionArray = i
                Exit Function
            End If
        Next
        returnPositionArray = -1

    End Function

    ''' <summary>
    ''' Searches the first column of a 1-based 2-D array such as a range value. It returns the first
    ''' matching row, or 0 when no row matches, which can never be a valid row here.
    ''' </summary>
    Private Function returnPositionArray1(ByVal arr As Object, ByVal pattern As String) As Integer
        'this function is to return the row number to be extracted from an 2D-array
        Dim i As Integer
        For i = 1 To UBound(arr, 1)
            If arr(i, 1) = pattern Then
                returnPositionArray1 = i
                Exit Function
            End If
        Next
        returnPositionArray1 = 0

    End Function

    ''' <summary>
    ''' The values of a range as a 1-based 2-D array. A one-cell range's Value is a scalar, so it is
    ''' put into a 1-based 1x1 array by hand.
    ''' </summary>
    Private Function rangeValueArray(ByVal rng As Object) As Object(,)
        If rng.Count > 1 Then Return rng.Value
        ' The lower bounds of {1, 1} make this array indexable like the arrays Excel returns, so
        ' callers can loop from 1 either way.
        Dim arr As Object(,) = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
        arr(1, 1) = rng.Value
        Return arr
    End Function

    ''' <summary>
    ''' Converts a 1-based column number to its letter name by repeated base-26 steps with no zero
    ''' digit, e.g. 28 gives AB and 26 gives Z.
    ''' </summary>
    Private Function ColumnLetter(ByVal ColumnNumber As Long) As String
        ' this function is used to transfer the number to letter in excel
        Dim n As Long
        Dim c As Byte
        Dim s As String
        n = ColumnNumber
        Do
            ' Subtracting 1 first maps the remainder to 0..25. For 28: c = 27 Mod 26 = 1, giving
            ' "B", and n becomes (28 - 1) \ 26 = 1.
            c = ((n - 1) Mod 26)
            ' 65 is the character code of "A", so each letter is built on the left of the earlier
            ' ones; the next pass on n = 1 gives c = 0, so "A" is added, making "AB".
            s = Chr(c + 65) & s
            n = (n - c) \ 26
        Loop While n > 0
        ColumnLetter = s
    End Function

    ''' <summary>
    ''' Among the attempts whose fields 0 and 1 match column i of result, it returns {grade, time}
    ''' for the latest completed attempt. The attempt table is 0-based with one attempt per column:
    ''' field 2 holds the grade, field 6 the time, field 7 the status, field 8 a flag and field 9 an
    ''' override marker. An attempt marked "Override" wins at once. If nothing matches, the grade is
    ''' "" and the time is the default Date.
    ''' </summary>
    Private Function grade_last(ByVal source As Object(,), ByVal result As Object(,), ByVal i As Integer) As Object()

        On Error GoTo err_handler
        Dim grade As String = ""
        Dim row As Integer = -1
        Dim time As Date
        Dim first As Boolean
        Dim second As Boolean
        Dim third As Boolean
        Dim fourth As Boolean
        Dim fifth As Boolean
        Dim i_counter As Integer = 0
        ' The loop runs over attempts, so it uses the second dimension of the table.
        For j As Integer = 0 To UBound(source, 2)
            first = source(0, j) = result(0, i)
            second = source(1, j) = result(1, i)
            third = source(7, j) = "Completed"
            fourth = source(8, j) = "false"
            fifth = source(9, j) = "Override"
            ' The override check comes before the completion checks, so an override is taken even
            ' if its attempt is not completed.
            If first And second Then
                If fifth Then
                    grade = source(2, j)
                    time = source(6, j)
                    Exit For
                End If
                If third And fourth Then
                    ' row = -1 serves as the marker for "nothing chosen yet".
                    If row = -1 Then
                        row = j
                        grade = source(2, j)
                        time = source(6, j)
                    Else
                        ' A later time in field 6 replaces the attempt chosen so far; ties keep
                        ' the earlier column.
                        If source(6, row) < source(6, j) Then
                            row = j
                            grade = source(2, j)
                            time = source(6, j)
                        End If
                    End If
                End If
            End If
            ' i_counter advances in step with j, so the error handler can report the time field of
            ' the attempt being read when the error occurred.
            i_counter = i_counter + 1
        Next
        Dim arr_result(1) As Object
        arr_result(0) = grade
        arr_result(1) = time
        Return arr_result
err_handler:
        MsgBox(source(6, i_counter))
    End Function
    ''' <summary>
    ''' Uses the same matching and override rules as grade_last, but keeps the completed attempt
    ''' with the highest grade in field 2. With no match, it returns 0.0 and the default Date.
    ''' </summary>
    Private Function grade_high(ByVal source As Object(,), ByVal result As Object(,), ByVal i As Integer) As Object()
        Dim grade As Double = 0.0
        Dim row As Integer = -1
        Dim time As Date
        Dim first As Boolean
        Dim second As Boolean
        Dim third As Boolean
        Dim fourth As Boolean
        Dim fifth As Boolean
        For j As Integer = 0 To UBound(source, 2)
            first = source(0, j) = result(0, i)
            second = source(1, j) = result(1, i)
            third = source(7, j) = "Completed"
            fourth = source(8, j) = "false"
            fifth = source(9, j) = "Override"
            If first And second Then
                If fifth Then
                    grade = source(2, j)
                    time = source(6, j)
                    Exit For
                End If
                If third And fourth Then
                    If row = -1 Then
                        row = j
                        grade = source(2, j)
                        time = source(6, j)
                    Else
                        ' A negative difference means attempt j scored higher, e.g. 60 - 75 = -15,
                        ' so j becomes the chosen attempt. Equal grades keep the earlier one.
                        If source(2, row) - source(2, j) < 0 Then
                            row = j
                            grade = source(2, j)
                            time = source(6, j)
                        End If

                    End If

                End If
            End If

        Next
        Dim arr_result(1) As Object
        arr_result(0) = grade
        arr_result(1) = time
        Return arr_result
    End Function
    ''' <summary>
    ''' Like grade_high, but keeps the completed attempt with the lowest grade.
    ''' </summary>
    Private Function grade_low(ByVal source As Object(,), ByVal result As Object(,), ByVal i As Integer) As Object()
        Dim grade As Double = 0.0
        Dim row As Integer = -1
        Dim time As Date
        Dim first As Boolean
        Dim second As Boolean
        Dim third As Boolean
        Dim fourth As Boolean
        Dim fifth As Boolean
        For j As Integer = 0 To UBound(source, 2)
            first = source(0, j) = result(0, i)
            second = source(1, j) = result(1, i)
            third = source(7, j) = "Completed"
            fourth = source(8, j) = "false"
            fifth = source(9, j) = "Override"
            If first And second Then
                If fifth Then
                    grade = source(2, j)
                    time = source(6, j)
                    Exit For
                End If
                If third And fourth Then
                    If row = -1 Then
                        row = j
                        grade = source(2, j)
                        time = source(6, j)
                    Else
                        ' A positive difference means attempt j scored lower, e.g. 75 - 60 = 15,
                        ' so j replaces the chosen attempt.
                        If source(2, row) - source(2, j) > 0 Then
                            row = j
                            grade = source(2, j)
                            time = source(6, j)
                        End If

                    End If

                End If
            End If

        Next
        Dim arr_result(1) As Object
        arr_result(0) = grade
        arr_result(1) = time
        Return arr_result
    End Function
    ''' <summary>
    ''' Like grade_last, but keeps the completed attempt with the earliest time. Its times go
    ''' through CDate before they are compared.
    ''' </summary>
    Private Function grade_first(ByVal source As Object(,), ByVal result As Object(,), ByVal i As Integer) As Object()
        Dim grade As String = ""
        Dim row As Integer = -1
        Dim time As Date
        Dim first As Boolean
        Dim second As Boolean
        Dim third As Boolean
        Dim fourth As Boolean
        Dim fifth As Boolean
        For j As Integer = 0 To UBound(source, 2)
            first = source(0, j) = result(0, i)
            second = source(1, j) = result(1, i)
            third = source(7, j) = "Completed"
            fourth = source(8, j) = "false"
            fifth = source(9, j) = "Override"
            If first And second Then
                If fifth Then
                    grade = source(2, j)
                    time = source(6, j)
                    Exit For
                End If
                If third And fourth Then
                    If row = -1 Then
                        row = j
                        grade = source(2, j)
                        time = source(6, j)
                    Else
                        If CDate(source(6, row)) > CDate(source(6, j)) Then
                            row = j
                            grade = source(2, j)
                            time = source(6, j)
                        End If

                    End If

                End If
            End If

        Next
        Dim arr_result(1) As Object
        arr_result(0) = grade
        arr_result(1) = time
        Return arr_result
    End Function

    ''' <summary>
    ''' Chooses how to reduce a user's attempts to one grade from the rule text in result(3, i), and
    ''' returns {grade, time}. An unknown rule gives two empty strings.
    ''' </summary>
    Private Function finalgrade(ByVal source As Object(,), ByVal result As Object(,), ByVal i As Integer) As Object()

        Dim temp_arr(1) As Object
        Select Case result(3, i)
            Case Is = "Last"
                temp_arr = grade_last(source, result, i)
            Case Is = "Highest"
                temp_arr = grade_high(source, result, i)
            Case Is = "Lowest"
                temp_arr = grade_low(source, result, i)
            Case Is = "First"
                temp_arr = grade_first(source, result, i)
            Case Is = "Average"
                ' For "Average", it returns a worksheet formula instead of a value. The formula
                ' refers to row i + 2 of columns L and M, e.g. i = 0 gives L2 and M2, and it
                ' averages column D over rows matching both, with H "Completed" and I "FALSE".
                temp_arr(0) = "=averageifs(D:D,A:A,L" & i + 2 & ",B:B,M" & i + 2 & ",H:H,""Completed"",I:I,""FALSE"")"
                temp_arr(1) = ""
            Case Else
                temp_arr(0) = ""
                temp_arr(1) = ""

        End Select
        Return temp_arr
    End Function

    ''' <summary>
    ''' Counts the closing "&lt;/MSG&gt;" tags between the opening tags of the previous post and the
    ''' current post in the XML. It returns -1 when the previous post is not found or does not come
    ''' before the current one.
    ''' </summary>
    Private Function fun_countPreviousMsgCase(ByVal wholeXML As String, ByVal currentPostID As String, ByVal previousPostID As String) As Integer
        Dim previousPosition As Integer = InStr(wholeXML, "<MSG id=" & """_" & previousPostID & "_1" & """" & ">")
        Dim currentPosition As Integer = InStr(wholeXML, "<MSG id=" & """_" & currentPostID & "_1" & """" & ">")
        If currentPosition - previousPosition > 0 And previousPosition <> 0 Then
            Dim temp_msg As String = Mid(wholeXML, previousPosition, currentPosition - previousPosition)
            ' The count comes from how much the text shrinks when the tag is removed, divided by
            ' the tag's length of 6; e.g. two closing tags shorten it by 12, giving 2.
            Dim layer As Integer = (Len(temp_msg) - Len(Replace(temp_msg, "</MSG>", ""))) / 6
            If InStr(layer, ".") <> 0 Then
                fun_countPreviousMsgCase = -1
                Exit Function
            ElseIf layer >= 1 Then
                fun_countPreviousMsgCase = layer
                Exit Function

            Else
                fun_countPreviousMsgCase = 0
                Exit Function

            End If

        Else
            fun_countPreviousMsgCase = -1
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Walks back from row i_current through the post IDs in row 5 of arrayDF, one step at a time.
    ''' It stops at the first earlier post whose closing-tag count is less than the number of steps
    ''' taken, and returns that count. It returns 0 once it runs past the start of the array.
    ''' </summary>
    Private Function fun_countPreviousMsg(ByVal wholeXML As String, ByVal arrayDF As Object(,), ByVal i_current As Integer) As Integer
        Dim i_previous As Integer
        Dim searching As Boolean
        searching = True
        i_previous = 1
        While (searching)

            If i_current >= i_previous Then
                Dim returnVal As Integer = fun_countPreviousMsgCase(wholeXML, arrayDF(5, i_current), arrayDF(5, i_current - i_previous))
                ' Example: one step back with no closing tags in between returns 0. A count of 1
                ' or more after one step makes the search try two steps back, and so on.
                If returnVal < i_previous Then
                    fun_countPreviousMsg = returnVal
                    searching = False
                Else
                    searching = True
                    i_previous = i_previous + 1
                End If
            Else
                fun_countPreviousMsg = 0
                searching = False
            End If
        End While
    End Function
    ''' <summary>
    ''' Strips tag-like text from a string with a VBScript regular expression, e.g.
    ''' "&lt;p&gt;Hi&lt;/p&gt;" becomes "Hi".
    ''' </summary>
    Function RemoveHTMLtag(ByVal str_temp As String) As String

        Dim obj_regexp As Object = CreateObject("vbscript.regexp")
        With obj_regexp
            ' The pattern matches "<", any number of "!", then any run of characters other than
            ' angle brackets, then ">", so a comment marker like "<!" is covered too.
            .pattern = "<!*[^<>]*>"
            .MultiLine = True
            .Global = True
            .IgnoreCase = True
        End With
        RemoveHTMLtag = obj_regexp.Replace(str_temp, "")

    End Function
    ''' <summary>
    ''' Returns a new 0-based array with the two dimensions swapped, so source(j, i) ends up at
    ''' result(i, j).
    ''' </summary>
    Private Function fun_transpose(ByVal source As Object(,)) As Object(,)
        Dim result(UBound(source, 2), UBound(source, 1)) As Object
        For i As Integer = 0 To UBound(source, 2)
            For j As Integer = 0 To UBound(source, 1)
                result(i, j) = source(j, i)
            Next
        Next

        fun_transpose = result
    End Function
    ''' <summary>
    ''' Looks up a course membership key in column 5 of a 1-based user table and returns column 4 of
    ''' the first matching row, or "Unknown" when no row matches.
    ''' </summary>
    Private Function checkrole(ByVal userTable As Object(,), ByVal coursemembershipPK As String) As String
        For i As Integer = 1 To UBound(userTable, 1)
            If userTable(i, 5) = coursemembershipPK Then
                checkrole = userTable(i, 4)
                Exit Function
            End If
        Next
        checkrole = "Unknown"
    End Function

End Module
