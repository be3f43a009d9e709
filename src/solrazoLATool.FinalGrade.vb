' Builds a per-student grade table on Data_grades from columns A to J. It keeps the first row for
' each distinct pair of column A and B values, drops pairs whose column B is "no ID", asks
' finalgrade for each kept entry's grade and date, and writes the results to L:P. It then logs the
' elapsed time on Data_info.
Imports LAtool2_3.Functions
Imports ExcelDna.Integration
Imports System.Windows.Forms
Imports System.IO 'to add a filesystemobject to import the text file and study text 
Imports System.Math
Imports System.Reflection
Partial Module solrazoLATool
    Private Sub step_2_3_1_finalGrade()

        Dim startTime As DateTime = DateTime.Now 'timer

        Application.Worksheets("Data_grades").select
        Application.ActiveSheet.Range("L1").select

        Dim A_count As Integer

        With Application.ActiveSheet
        .Range("L1:P1").Value = New String() {"Grade Title", "Student Name", "Grade", "Aggregation", "Datetime(attempt)"}
        End With


        ' With no data in A2 only the headers are written, and no timing entry is logged.
        If Application.ActiveSheet.range("A2").value = "" Then
            Exit Sub
        End If


        ' CountA counts the non-empty cells in column A minus the header, so A1 to A5 filled gives
        ' 4 rows, read as A2:J5.
        If Application.ActiveSheet.range("A3").value = "" Then
            A_count = 1
        Else
            A_count = Application.WorksheetFunction.CountA(Application.ActiveSheet.Range("A:A")) - 1
        End If


        Dim A_student(A_count - 1) As Object
        Dim matchStudentFlag As Boolean = True
        Dim firstOrNotFlag As Boolean = True

        A_student(0) = 1

        ' Transpose yields a 1-based array indexed (column, row); the loop below copies it so that
        ' data_c(c, i) is column c of data row i, counted from 0.
        Dim data_r As Object(,) = Application.WorksheetFunction.Transpose(Application.ActiveSheet.range("A2:J" & (A_count + 1)).value)

        'cv 2-d of data
        Dim data_c(UBound(data_r, 1) - 1, UBound(data_r, 2) - 1) As Object
        Dim m As Integer, n As Integer

        For m = 1 To UBound(data_r, 1)
            For n = 1 To UBound(data_r, 2)
                data_c(m - 1, n - 1) = data_r(m, n)

            Next
        Next

        '07.07
        'for a_student(i) = 0, means the student is repeated
        For i = 0 To (A_count - 1)
            A_student(i) = 0
            matchStudentFlag = True
            firstOrNotFlag = True
            ' A row is marked 1 only if no earlier row shares its column A and B values, so the
            ' pairs (x,y), (x,y), (x,z) give 1, 0, 1.
            For j = 0 To i - 1
                If data_c(0, i) = data_c(0, j) And data_c(1, i) = data_c(1, j) Then
                    matchStudentFlag = False
                    Exit For
                End If
            Next
            If matchStudentFlag And firstOrNotFlag Then
                A_student(i) = 1
            End If
        Next

        '----- out put the re data------
        Dim tempString1 As String = ""

        ' Sized by the distinct pairs; columns left empty by skipped "no ID" entries are never
        ' written out.
        Dim Data_q(4, (Application.WorksheetFunction.Sum(A_student) - 1)) As Object

        Dim count_data_q As Integer = 0
        For i = 0 To (A_count - 1)
            If A_student(i) = 1 And data_c(1, i) <> "no ID" Then

                Data_q(0, count_data_q) = data_c(0, i) 'ID
                Data_q(1, count_data_q) = data_c(1, i) 'name
                Data_q(2, count_data_q) = 0
                '07.07
                Data_q(3, count_data_q) = data_c(5, i) 'Question Title
                Data_q(4, count_data_q) = "" 'Grade Date

                count_data_q = count_data_q + 1
            End If


        Next
        'end 1

        Dim gradeAndDate As Object() = New Object(1) {}

        For i = 0 To count_data_q - 1
            ' finalgrade returns a two-element array of grade, then date.
            gradeAndDate = finalgrade(data_c, Data_q, i)
            'for (grade, date)
            Data_q(2, i) = gradeAndDate(0)

            Data_q(4, i) = gradeAndDate(1)

        Next
        'end new
        '='++++++++++++++++++++++++++++++++++++++
        'to out put the table for student grade analysis
        '08-08
        If count_data_q > 0 Then Application.ActiveSheet.Range("L2:P" & (count_data_q + 1)).value = Application.WorksheetFunction.Transpose(Data_q)

        'write the timing information on info_sheet.
        Dim infoSheetRef As Object = Application.Worksheets("Data_info")
        ' The log row goes just below the count of non-empty cells in Data_info column A.
        Dim infoIndex As Integer = Application.WorksheetFunction.CountA(infoSheetRef.range("A:A")) + 1
        Dim myTimeSpan As TimeSpan = DateTime.Now - startTime 'timer
        infoSheetRef.Range("A" & infoIndex & ":B" & infoIndex).Value = New String() {MethodBase.GetCurrentMethod().Name, myTimeSpan.ToString("hh\:mm\:ss")}
        infoSheetRef = Nothing
    End Sub

End Module
