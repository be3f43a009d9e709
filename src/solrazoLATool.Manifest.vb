Partial Module solrazoLATool

    ''' <summary>
    ''' Lists every resource of imsmanifest.xml in Data_info E:G, one row per resource under a
    ''' header in row 1: E the resource type, F its identifier (the .dat file name without
    ''' extension), G "-". The readers scan E from row 1 with CountA, so the rows have no gaps,
    ''' and only rows with G = "-" pass the discussion board filter of runDFData.
    ''' </summary>
    Private Sub step_1_1_3_read_imsmanifest()
        Dim time_start As DateTime = DateTime.Now
        Dim str_path As String = Globals.Application.Worksheets("Data_info").range("B2").value

        Dim xmlDoc
        Dim objRootNode, oNode

        xmlDoc = CreateObject("MSXML2.DOMDocument")
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False
        xmlDoc.Load(str_path & "\imsmanifest.xml")

        objRootNode = xmlDoc.DocumentElement

        ' The second child of the root holds the resource elements, as step_1_2_3 reads it.
        Dim int_count_res As Integer = objRootNode.ChildNodes.Item(1).ChildNodes.Length
        Dim arr_res(,) As Object
        ReDim arr_res(int_count_res - 1, 2)

        Dim int_count_arr As Integer = 0
        For Each oNode In objRootNode.ChildNodes.Item(1).ChildNodes
            ' Attributes are read by position, as in step_1_2_3: the identifier is the third
            ' attribute and the type the fourth.
            arr_res(int_count_arr, 0) = oNode.Attributes.Item(3).Value
            arr_res(int_count_arr, 1) = oNode.Attributes.Item(2).Value
            arr_res(int_count_arr, 2) = "-"
            int_count_arr = int_count_arr + 1
        Next oNode
        xmlDoc = Nothing

        Dim wsData_info As Object
        wsData_info = Globals.Application.Worksheets("Data_info")
        wsData_info.Range("E1:G1").Value = {"Resource type", "Resource identifier", "Mark"}
        ' One write for all rows: with 12 resources the 0-based 12 x 3 array fills E2:G13.
        If int_count_res > 0 Then
            wsData_info.Range("E2:G" & int_count_res + 1).Value = arr_res
        End If

        Dim lastRow_infoSheet As Integer
        ' Next free row, assuming column A has no gaps.
        lastRow_infoSheet = Globals.Application.WorksheetFunction.CountA(wsData_info.range("A:A")) + 1

        Dim time_end As DateTime = DateTime.Now
        Dim subtract_time As TimeSpan = time_end - time_start
        wsData_info.Range("A" & lastRow_infoSheet & ":" & "B" & lastRow_infoSheet).Value = {System.Reflection.MethodBase.GetCurrentMethod().Name, subtract_time.ToString("hh\:mm\:ss")}
        wsData_info = Nothing
    End Sub

End Module
