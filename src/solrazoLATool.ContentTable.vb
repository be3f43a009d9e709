' Builds a content table on the Data_contentTable sheet from an unpacked course package. Item
' references and titles are cut from the raw text of the manifest's first top-level section. Each
' resource in the second section is matched to those references to fill its type, and for document
' resources the content id is read from the matching .dat file. Rows titled "--TOP--" then pass
' their content id to the row above and are deleted, and the run time is appended to Data_info.
Partial Module solrazoLATool

    Private Sub step_1_2_3_read_contentTable()
        '1. content_id/title/type (delete elements) (key='--TOP--')-row
        Dim time_start As DateTime = DateTime.Now
        ' Folder that must hold imsmanifest.xml and one .dat file per referenced resource.
        Dim str_path As String = Globals.Application.Worksheets("Data_info").range("B2").value
        Globals.Application.Worksheets("Data_contentTable").Select()

        Dim xmlDoc, xmlDoc1
        Dim objRootNode, objRootNode1, oNode2

        xmlDoc = CreateObject("MSXML2.DOMDocument")
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False
        xmlDoc.Load(str_path & "\imsmanifest.xml")

        objRootNode = xmlDoc.DocumentElement

        Globals.Application.ActiveSheet.Cells(1, 1).Value = "filename"
        Globals.Application.ActiveSheet.Cells(1, 2).Value = "type"
        Globals.Application.ActiveSheet.Cells(1, 3).Value = "content id"
        Globals.Application.ActiveSheet.Cells(1, 4).Value = "Title"
        Globals.Application.ActiveSheet.Cells(1, 5).Value = "No. of views"

        Dim str_oNodes As String
        ' The first section is handled as plain XML text, not as nodes, so each "<item " piece
        ' below is parsed with Split.
        str_oNodes = objRootNode.ChildNodes.Item(0).XML

        Dim arr_idr(), arr_title()
        Dim arr_str_oNodes
        arr_str_oNodes = Split(str_oNodes, "<item ")

        Dim int_count_item As Integer
        ' Counts references by length difference: for a 1300-character string that shrinks to 1261
        ' without them, (1300 - 1261) / 13 = 3 items.
        int_count_item = (Len(str_oNodes) - Len(Replace(str_oNodes, "identifierref", ""))) / Len("identifierref")

        ' The upper bound is the item count, so the arrays have one spare slot; sheet rows 2 to
        ' count + 1 receive the items.
        ReDim arr_idr(int_count_item), arr_title(int_count_item)

        Dim int_count_arr As Integer
        Dim int_position As Integer
        If Not InStr(int_count_item, ".") Then
            int_count_arr = 0
            For Each item In arr_str_oNodes
                If InStr(item, "identifierref") <> 0 Then
                    ' For a piece containing identifierref="res00002" this yields res00002, the
                    ' text between the opening quote and the next quote.
                    arr_idr(int_count_arr) = Split(Split(item, "identifierref=" & Chr(34))(1), Chr(34))(0) 'Get the idr attribute
                    arr_title(int_count_arr) = Split(Split(item, "<title>")(1), "</title>")(0)
                    Globals.Application.ActiveSheet.Cells(int_count_arr + 2, 1).Value = arr_idr(int_count_arr)
                    ' Titles come from raw XML text, so entities stay escaped; only &amp; is
                    ' converted back.
                    Globals.Application.ActiveSheet.Cells(int_count_arr + 2, 4).Value = Replace(arr_title(int_count_arr), "&amp;", "&")
                    int_count_arr = int_count_arr + 1
                End If
            Next item
        End If

        For Each oNode2 In objRootNode.ChildNodes.Item(1).ChildNodes
            For Each item In arr_idr
                ' Attributes are read by position, so index 2 must hold the reference and index 3
                ' the type in each resource element.
                If oNode2.Attributes.Item(2).Value = item Then
                    ' The reference's index in arr_idr selects its sheet row, index + 2.
                    int_position = returnPositionArray(arr_idr, item)
                    Globals.Application.ActiveSheet.Cells(int_position + 2, 2).Value = oNode2.Attributes.Item(3).Value
                    'Get type=resource .bb
                    If oNode2.Attributes.Item(3).Value = "resource/x-bb-document" Then

                        xmlDoc1 = CreateObject("MSXML2.DOMDocument")

                        xmlDoc1.async = False
                        xmlDoc1.validateOnParse = False
                        xmlDoc1.resolveExternals = False
                        ' The .dat file is named after the reference and must sit in the same
                        ' folder as the manifest.
                        xmlDoc1.Load(str_path & "\" & item & ".dat")
                        objRootNode1 = xmlDoc1.DocumentElement
                        Globals.Application.ActiveSheet.Cells(int_position + 2, 3).Value = objRootNode1.Attributes.Item(0).Value 'Content ID

                        xmlDoc1 = Nothing
                    End If
                End If
            Next item
        Next oNode2
        xmlDoc = Nothing
        Globals.Application.Range("D1").Select()

        For int_count_arr = 1 To int_count_item
            ' From D1, Offset(k, 0) is Title row k + 1 and Offset(k, -1) is column C. A "--TOP--"
            ' row copies its content id to the row above, and row 2 is skipped because the header
            ' sits above it.
            If Globals.Application.ActiveCell.Offset(int_count_arr, 0).Value.ToString = "--TOP--" And int_count_arr > 1 Then
                Globals.Application.ActiveCell.Offset(int_count_arr - 1, -1).Value = Globals.Application.ActiveCell.Offset(int_count_arr, -1).Value
            End If
        Next int_count_arr

        For int_count_arr = 1 To int_count_item
            ' Walks from the bottom up so that a deletion never shifts rows still to be checked;
            ' for three items it checks rows 4, 3 and then 2.
            If Globals.Application.ActiveCell.Offset(int_count_item - int_count_arr + 1, 0).Value.ToString = "--TOP--" Then
                Globals.Application.ActiveSheet.Rows(int_count_item - int_count_arr + 1 + 1).EntireRow.Delete()
            End If
        Next int_count_arr

        Dim wsData_info As Object
        wsData_info = Globals.Application.Worksheets("Data_info")
        Dim lastRow_infoSheet As Integer
        ' The next free row assumes that column A of Data_info has no gaps.
        lastRow_infoSheet = Globals.Application.WorksheetFunction.CountA(wsData_info.range("A:A")) + 1

        Dim time_end As DateTime = DateTime.Now
        Dim subtract_time As TimeSpan = time_end - time_start
        ' Logs this method's name and its elapsed time as hh:mm:ss.
        wsData_info.Range("A" & lastRow_infoSheet & ":" & "B" & lastRow_infoSheet).Value = {System.Reflection.MethodBase.GetCurrentMethod().Name, subtract_time.ToString("hh\:mm\:ss")}
        wsData_info = Nothing
    End Sub

End Module
