' Fills the "Data_df_byforum" sheet from XML .dat exports, then logs this method's name and run
' time on "Data_info". Columns A and B list each conference with its GROUPID. Columns D to F hold
' one conference ID, forum ID and title per forum file. Each file is parsed with a late-bound
' MSXML DOM, and values are gathered in arrays so each column is written in one range assignment.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Module solrazoLATool

    ''' <summary>
    ''' filepath must not end in a backslash, because one is added. filename_DF is an array of base
    ''' names without the ".dat" extension.
    ''' </summary>
    Private Sub step_3_2_2_DF_byforum(ByVal filepath As String, ByVal fileName_DF_list_conference As String, ByVal filename_DF As Object)
        Dim d1 As System.DateTime = Date.Now
        Globals.Application.Worksheets("Data_df_byforum").Select()
        Globals.Application.ActiveSheet.range("A1:F1").value = New String() {"conference ID", "Group ID", "", "Conference ID", "Discussion forum ID", "Discussion forum title"}
        Dim xmlDoc As Object
        xmlDoc = CreateObject("MSXML2.DOMDocument")
        ' Synchronous loading ensures DocumentElement is ready as soon as Load returns.
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False
        xmlDoc.Load(filepath & "\" & fileName_DF_list_conference & ".dat")
        Dim root As Object
        root = xmlDoc.DocumentElement
        Dim c_length As Integer
        c_length = root.ChildNodes.length

        ' These are n-by-1 arrays, so assigning one to a single-column range fills it row by row.
        Dim field1(c_length - 1, 0) As Object
        Dim field2(c_length - 1, 0) As Object
        Dim c As Integer
        Dim temp1 As Object
        For c = 0 To c_length - 1 Step 1
            field1(c, 0) = root.ChildNodes.item(c).attributes.item(0).text
            For temp1 = 0 To root.ChildNodes.item(c).ChildNodes.length - 1
                ' If a node has no GROUPID child, its cell stays empty. If it has several, the
                ' last one wins.
                If root.ChildNodes.item(c).childnodes.item(temp1).baseName = "GROUPID" Then
                    field2(c, 0) = root.ChildNodes.item(c).ChildNodes.item(temp1).Attributes.item(0).text
                End If
            Next
        Next


        xmlDoc = Nothing
        With Globals.Application.ActiveSheet
            .Range("A2:A" & c_length + 1).value = field1
            .Range("B2:B" & c_length + 1).value = field2
        End With


        Dim temp_conference_ID(,) As Object
        ReDim temp_conference_ID(UBound(filename_DF), 0)
        Dim temp_forum_ID(UBound(filename_DF), 0)
        Dim temp_forum_title(UBound(filename_DF), 0)


        ' c_length now holds the upper bound rather than a count, hence the +2 below. For example,
        ' UBound 4 means five files, written to D2:D6.
        c_length = UBound(filename_DF)

        Dim n As Integer
        For n = 0 To UBound(filename_DF)
            xmlDoc = CreateObject("MSXML2.DOMDocument")
            xmlDoc.async = False
            xmlDoc.validateOnParse = False
            xmlDoc.resolveExternals = False
            xmlDoc.Load(filepath & "\" & filename_DF(n) & ".dat")
            root = xmlDoc.DocumentElement
            ' Values are read by fixed position: the first child holds the conference ID, the root
            ' attribute holds the forum ID, and the second child holds the title.
            temp_conference_ID(n, 0) = root.ChildNodes.item(0).attributes.item(0).text
            temp_forum_ID(n, 0) = root.attributes.item(0).text
            temp_forum_title(n, 0) = root.ChildNodes.item(1).attributes.item(0).text
            xmlDoc = Nothing
        Next


        With Globals.Application.ActiveSheet
            .Range("D2:D" & c_length + 2).value = temp_conference_ID
            .Range("E2:E" & c_length + 2).value = temp_forum_ID
            .Range("F2:F" & c_length + 2).value = temp_forum_title
        End With


        Dim info_row As Integer
        With Globals.Application.Worksheets("Data_info")
            ' The next free row assumes column A has no gaps. For example, three filled cells give
            ' row 4.
            info_row = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1
            Dim d2 As System.DateTime = Date.Now
            Dim used_time As System.TimeSpan
            used_time = d2 - d1
            ' The backslashes escape the colons in the TimeSpan custom format.
            .Range("A" & info_row & ":B" & info_row).Value = New String() {System.Reflection.MethodBase.GetCurrentMethod().Name, used_time.ToString("hh\:mm\:ss")}
        End With

    End Sub

End Module
