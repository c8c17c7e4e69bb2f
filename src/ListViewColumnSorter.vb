' Sorts the rows of a Windows Forms ListView by one column, either as case-insensitive text or as
' whole numbers. ListViewColumnSorter holds the column index, the mode and the direction. A form
' assigns it as the list's ListViewItemSorter, sets these properties and calls Sort, and the list
' then calls Compare for each pair of rows. Compare reads the chosen column's cell text from both
' rows and passes it to a CaseInsensitiveComparer or to IntegerComparer, then negates the result
' for descending order.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports Npgsql

#Region "Layer list sorting"
Public Class IntegerComparer
    Implements System.Collections.IComparer

    ''' <summary>
    ''' Text that does not parse as an integer counts as 0, so "12" against "3" gives 12 - 3 = 9 and
    ''' puts 3 first, while "abc" sorts level with "0".
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        'Integer based comparison, checks for null entries and does the check based on TryParse
        Dim valx As Integer = 0
        Dim valy As Integer = 0
        If x = y Then
            Return 0
        End If
        ' A missing value always sorts before a present one.
        If x Is Nothing Or y Is Nothing Then
            If x Is Nothing Then
                Return -1
            Else
                Return 1
            End If
        End If
        Int32.TryParse(x.ToString, valx)
        Int32.TryParse(y.ToString, valy)
        Return valx - valy
    End Function
End Class

Public Class ListViewColumnSorter

    Implements System.Collections.IComparer

    ''' <summary>
    ''' Index into each row's SubItems; every row must have a cell at this index or Compare throws.
    ''' </summary>
    Private ColumnToSort As Integer
    Private SortingMode As SortingModeType
    Private OrderOfSort As SortOrder
    Private ObjectCompare As System.Collections.CaseInsensitiveComparer
    Private ObjectIntCompare As IntegerComparer

    Public Sub New()
        ColumnToSort = 0
        SortingMode = SortingModeType.Str
        OrderOfSort = System.Windows.Forms.SortOrder.Ascending
        ObjectCompare = New System.Collections.CaseInsensitiveComparer
        ObjectIntCompare = New IntegerComparer
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        'comparison of x and y values in the listview
        Dim compareResult As Integer
        Dim listviewX As System.Windows.Forms.ListViewItem
        Dim listviewY As System.Windows.Forms.ListViewItem

        ' Cast the objects to be compared to ListViewItem objects
        listviewX = CType(x, System.Windows.Forms.ListViewItem)
        listviewY = CType(y, System.Windows.Forms.ListViewItem)

        If Me.SortingMode = SortingModeType.Str Then
            ' In text mode "12" sorts before "3", because the characters are compared from left to
            ' right.
            compareResult = ObjectCompare.Compare(listviewX.SubItems.Item(ColumnToSort).Text, listviewY.SubItems.Item(ColumnToSort).Text)

        Else

            compareResult = ObjectIntCompare.Compare(listviewX.SubItems.Item(ColumnToSort).Text, listviewY.SubItems.Item(ColumnToSort).Text)


        End If

        ' Return comparison result
        If (OrderOfSort = SortOrder.Ascending) Then
            Return compareResult
        ElseIf (OrderOfSort = SortOrder.Descending) Then
            Return (-compareResult)
        Else
            ' SortOrder.None makes every pair equal, so the resulting row order is not defined.
            Return 0
        End If

    End Function

    Public Property SortColumn() As Integer
        Get
            Return (ColumnToSort)
        End Get
        Set(ByVal value As Integer)
            ColumnToSort = value
        End Set
    End Property

    Public Property SortMode() As SortingModeType
        Get
            Return (SortingMode)
        End Get
        Set(ByVal value As SortingModeType)
            SortingMode = value
        End Set
    End Property

    Public Property Order() As Windows.Forms.SortOrder
        Get
            Return (OrderOfSort)
        End Get
        Set(ByVal Value As Windows.Forms.SortOrder)
            OrderOfSort = Value
        End Set
    End Property

End Class
''' <summary>
''' The constructor uses Str as the default, and SetIDForm picks Numerical for every column except
''' the first.
''' </summary>
Public Enum SortingModeType
    Numerical = 0
    Str = 1
End Enum
#End Region
