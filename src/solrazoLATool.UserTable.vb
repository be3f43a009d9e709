' Builds the user table sheet from an exported course archive. The folder comes from cell B2 of
' Data_info, and the file name comes from column F beside the "course/x-bb-user" entry in column
' E. MSXML parses the .dat file, and each record's id, key and combined name are gathered into
' parallel arrays, which are then written to Data_userTable from row 2. The method's name and
' elapsed time are then logged on the next free row of Data_info.
Imports ExcelDna.Integration
Imports Microsoft.Office.Interop
Imports System.Reflection.MethodBase

Partial Module solrazoLATool

    Private Sub step_1_2_1_userTable()
        Dim tStart As Date = Now
        ' Selecting Data_info matters, because every ActiveSheet reference reads this sheet until
        ' Data_userTable is selected further down.
        Application.Worksheets("Data_info").Select()
        Dim path As String = Application.ActiveSheet.range("B2").value

        'userTable
        Dim userTable_filename As String = ""
        ' CountA counts the non-empty cells in column E, so the scan covers rows 1 to that count
        ' and relies on the column having no gaps; if no row matches, the file name stays empty.
        Dim numQ As Integer = Application.WorksheetFunction.CountA(Application.ActiveSheet.range("E:E"))
        For q As Integer = 1 To numQ
            If Application.ActiveSheet.range("E" & q).value = "course/x-bb-user" Then
                userTable_filename = Application.ActiveSheet.range("F" & q).value
                Exit For
            End If
        Next
        Application.Worksheets("Data_userTable").Select()

        Dim xmlDoc = CreateObject("MSXML2.DOMDocument")
        xmlDoc.async = False
        xmlDoc.validateOnParse = False
        xmlDoc.resolveExternals = False
        xmlDoc.Load(path & "\" & userTable_filename & ".dat")
        Dim root = xmlDoc.DocumentElement
        Dim q2 As Integer = 1
        numUser_UT = 0

        ' The bound is an upper index, so each array has Length + 1 slots; the loop that writes
        ' the sheet below leaves out the last one, which stays empty.
        Dim arr_name(root.ChildNodes.Length)
        Dim arr_userName(root.ChildNodes.Length)
        Dim arr_userPK(root.ChildNodes.Length)
        ' numUser_UT is shared module state that advances only on a NAMES element, so within each
        ' record USERNAME must come before NAMES for both to land in the same slot.
        For Each child In root.ChildNodes
            For Each child2 In child.ChildNodes
                If child2.BaseName = "USERNAME" Then
                    arr_userName(numUser_UT) = child2.Attributes.Item(0).value
                    arr_userPK(numUser_UT) = cutXML(child2.ParentNode.XML)
                End If

                If child2.BaseName = "NAMES" Then
                    ' ChildNodes.Item is zero-based, so the first child of NAMES is never read.
                    Dim gName As String = cutXML(child2.ChildNodes.Item(1).XML)
                    Dim mName As String = cutXML(child2.ChildNodes.Item(2).XML)
                    Dim fName As String = cutXML(child2.ChildNodes.Item(3).XML)
                    Dim nick As String = cutXML(child2.ChildNodes.Item(4).XML)
                    Dim full As String = cutXML(child2.ChildNodes.Item(5).XML)
                    gName = addSpace(gName)
                    mName = addSpace(mName)
                    fName = addSpace(fName)
                    nick = addSpace(nick)
                    arr_name(numUser_UT) = gName & mName & fName & nick & full
                    numUser_UT += 1
                End If
                q2 = q2 + 1
            Next
        Next

        xmlDoc = Nothing

        With CType(Application.ActiveSheet, Excel.Worksheet)
            .Cells(1, 1).Value = "user id"
            .Cells(1, 2).Value = "user pk"
            .Cells(1, 3).Value = "user name"
            ' For example, three records give an upper bound of 3, filling rows 2 to 4 from
            ' indices 0 to 2 under the header row.
            For q2 = 1 To UBound(arr_userName)
                .Cells(q2 + 1, 1).Value = arr_userName(q2 - 1)
                .Cells(q2 + 1, 2).Value = arr_userPK(q2 - 1)
                .Cells(q2 + 1, 3).Value = arr_name(q2 - 1)
            Next
        End With

        With Application.Worksheets("Data_info")
            ' The non-empty count of column A plus one is the first free row, provided the column
            ' has no gaps.
            Dim q1 As Integer = Application.WorksheetFunction.CountA(.range("A:A")) + 1

            Dim tEnd As Date = Now
            Dim tUsed As TimeSpan = tEnd - tStart
            .Range("A" & q1 & ":B" & q1).Value = {GetCurrentMethod.Name, tUsed.ToString("hh\:mm\:ss")}
        End With
    End Sub

End Module
