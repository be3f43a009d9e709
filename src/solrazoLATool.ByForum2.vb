' Builds a ranked topic table on the Data_df_byforum sheet from post data on Data_df_bypost, then
' logs how long the run took on Data_info. Formulas are first assembled as strings in arrays,
' while a label on frm shows a dot animation, and are then written to J and L:O in two bulk
' assignments. The P formulas come last because they read the L values.
Option Explicit On
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Module solrazoLATool
    Private Sub step_3_3_9_DF_byforum2()

        Dim starttime As Date = Date.Now
        Globals.Application.Worksheets("Data_df_byforum").select()
        'progress bar
        Dim Lrow As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.range("E:E")) - 1
        Dim topicposts(0 To Lrow - 1, 0) As Object
        Dim topicinfo(0 To Lrow - 1, 0 To 3) As Object
        Dim progressbartext As String = ""
        Dim basetext = frm.Label1.Text

        For i = 0 To Lrow - 1
            ' J counts the posts whose B matches this row's E and whose O is at least 1.
            topicposts(i, 0) = "=COUNTIFS(Data_df_bypost!B:B,Data_df_byforum!E" & i + 2 & ",Data_df_bypost!O:O,"">= 1"")"

            ' ROWS grows 1, 2, 3 down the rows, so LARGE picks the next-largest J, and the COUNTIF
            ' factor skips topics already listed above, so tied counts each appear once.
            topicinfo(i, 0) = "=INDEX($E$2:$E$" & Lrow + 1 & ",MATCH(1,INDEX(($J$2:$J$" & Lrow + 1 & "=LARGE($J$2:$J$" & Lrow + 1 & ",ROWS($L$1:L" & i + 1 & ")))*(COUNTIF($L$1:L" & i + 1 & ",$E$2:$E$" & Lrow + 1 & ")=0),),0))"
            topicinfo(i, 1) = "=INDEX(F:F,MATCH(L" & i + 2 & ",E:E,0))"
            topicinfo(i, 2) = "=INDEX(I:I,MATCH(L" & i + 2 & ",E:E,0))"
            topicinfo(i, 3) = "=INDEX(J:J,MATCH(L" & i + 2 & ",E:E,0))"
            Select Case i Mod 10 'modulus, the 1s digit of i. If the inicator is for loop is i then this conditional cycled creates the ... animastion.
                Case 0 : progressbartext = ""
                Case 1 : progressbartext = "."
                Case 2 : progressbartext = ".."
                Case 3 : progressbartext = "..."
                Case 4 : progressbartext = "...."
                Case 5 : progressbartext = "....."
                Case 6 : progressbartext = "......"
                Case 7 : progressbartext = "......."
                Case 8 : progressbartext = "........"
                Case 9 : progressbartext = "........."
            End Select
            frm.Label1.Text = basetext + progressbartext
            frm.Update()
        Next
        With Globals.Application.ActiveSheet
            .range("J2:J" & Lrow + 1).value = topicposts
            .range("L2:O" & Lrow + 1).value = topicinfo
        End With

        For i = 0 To Lrow - 1
            ' IF over a whole column needs array evaluation; P gives the largest S among posts
            ' matching L.
            Globals.Application.ActiveSheet.range("P" & i + 2).FormulaArray = "=MAX(IF(Data_df_bypost!B:B=L" & i + 2 & ",Data_df_bypost!S:S))"
        Next
        With Globals.Application.Worksheets("Data_info")
            ' This is the row below the last entry, provided column A has no gaps.
            Dim Lrow2 As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim endtime As Date = Date.Now
            Dim duration As TimeSpan = endtime - starttime
            .Range("A" & Lrow2 & ":B" & Lrow2).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, duration.ToString("hh\:mm\:ss")}

        End With

    End Sub

End Module
