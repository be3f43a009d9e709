' Stand-in for Microsoft Excel: sparkline groups. Nothing is drawn; each group keeps its type, its
' source data as given and the cells it was added on. They are kept per sheet; a range's
' SparklineGroups are the groups whose location meets the range.
Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Worksheet
        ''' <summary>The sheet's sparkline groups, in the order added.</summary>
        Friend ReadOnly SparklineGroupList As New List(Of SparklineGroup)
    End Class

    Partial Public Class Range
        Public ReadOnly Property SparklineGroups As SparklineGroups
            Get
                Return New SparklineGroups(Sheet, Areas)
            End Get
        End Property
    End Class

    ''' <summary>The sparkline groups that meet a range.</summary>
    Public Class SparklineGroups
        Private ReadOnly sheet As Worksheet
        Private ReadOnly areas As List(Of Area)

        Friend Sub New(sheet As Worksheet, areas As List(Of Area))
            Me.sheet = sheet
            Me.areas = areas
        End Sub

        Private Function Meeting() As List(Of SparklineGroup)
            Return sheet.SparklineGroupList.Where(Function(g) AreaMath.Intersects(g.Location.Areas, areas)).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Meeting().Count
            End Get
        End Property

        ''' <summary>The group at that 1-based position.</summary>
        Default Public ReadOnly Property Item(Index As Object) As SparklineGroup
            Get
                Dim groups = Meeting()
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > groups.Count Then
                    Throw New System.Runtime.InteropServices.COMException("Unable to get the Item property of the SparklineGroups class")
                End If
                Return groups(i - 1)
            End Get
        End Property

        ''' <summary>Adds a group of sparklines on the range, one a row or column, drawn from SourceData.</summary>
        Public Function Add(Type As Object, SourceData As Object) As SparklineGroup
            Dim group As New SparklineGroup(CType(Type, XlSparkType), CStr(SourceData), New Range(sheet, areas.ToList()))
            sheet.SparklineGroupList.Add(group)
            Return group
        End Function
    End Class

    ''' <summary>One sparkline group: its type, its source data as given and the cells it stands on.</summary>
    Public Class SparklineGroup
        Public ReadOnly Property Type As XlSparkType
        Public ReadOnly Property SourceData As String
        Public ReadOnly Property Location As Range

        Friend Sub New(type As XlSparkType, sourceData As String, location As Range)
            Me.Type = type
            Me.SourceData = sourceData
            Me.Location = location
        End Sub
    End Class

End Namespace
