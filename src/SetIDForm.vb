' Dialog built around the LayerList ListView that hands itself to a clsSetEtakId object when the
' Assign button is pressed. The constructor installs a ListViewColumnSorter on LayerList. Clicking
' a header updates that sorter, marks the header with an arrow and re-sorts. The first showing of
' the form sorts with the sorter's defaults.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports System.Windows.Forms
Imports System.Diagnostics
Public Class SetIDForm
    ''' <summary>
    ''' The caller must assign this before Assign is clicked, because the click passes this form to
    ''' its AssignIDs.
    ''' </summary>
    Public SetETAKID As clsSetEtakId
    Public ColumnSorter As ListViewColumnSorter


    Public Sub New()
        'Initialize form, set comparer
        MyBase.new()
        Me.InitializeComponent()
        ColumnSorter = New ListViewColumnSorter
        ' From here on the list calls ColumnSorter.Compare whenever it sorts.
        Me.LayerList.ListViewItemSorter = ColumnSorter
    End Sub

    Private Sub SetIDForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub AssignButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AssignButton.Click
        SetETAKID.AssignIDs(Me)
    End Sub

    Private Sub CancelB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelB.Click
        'cancels process.
        Me.Close()
    End Sub
    Private Sub LayerList_ColumnClick(ByVal Sender As System.Object, ByVal E As System.Windows.Forms.ColumnClickEventArgs) Handles LayerList.ColumnClick
        Try
            ' Strips the two spaces and the arrow that an earlier click added to the previously
            ' sorted header, so the markers never pile up.
            If ColumnSorter.SortColumn <> -1 Then
                LayerList.Columns(ColumnSorter.SortColumn).Text = LayerList.Columns(ColumnSorter.SortColumn).Text.TrimEnd(" ▲▼".ToCharArray)
            End If
            ' SortColumn starts at 0, so the first click on column 0 switches it straight to
            ' descending.
            If E.Column = ColumnSorter.SortColumn Then
                ' Reverse the current sort direction for this column.
                If (ColumnSorter.Order = SortOrder.Ascending) Then
                    ColumnSorter.Order = System.Windows.Forms.SortOrder.Descending
                    With LayerList.Columns(E.Column)
                        .Text += "  ▼"
                    End With
                Else
                    ColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending
                    With LayerList.Columns(E.Column)
                        .Text += "  ▲"
                    End With
                End If
            Else
                ' Set the column number that is to be sorted; default to ascending.
                ColumnSorter.SortColumn = E.Column
                ' The first column is compared as text and every other column as integers, so in
                ' those columns "10" follows "9".
                If E.Column = 0 Then
                    ColumnSorter.SortMode = SortingModeType.Str
                Else
                    ColumnSorter.SortMode = SortingModeType.Numerical
                End If

                ColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending
                With LayerList.Columns(E.Column)
                    .Text += "  ▲"
                End With
            End If
            ' Perform the sort with these new sort options.
            Me.LayerList.Sort()

        Catch Ex As Exception
            ' Any error while sorting, such as a row with fewer cells than the column index, is
            ' shown in a message box instead of propagating.
            Windows.Forms.MessageBox.Show("Viga sorteerimisel!", "Set ETAK_ID viga!", _
                                                                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub SetIDForm_Shown(ByVal Sender As System.Object, ByVal E As System.EventArgs) Handles MyBase.Shown
        ' This first sort uses the constructor defaults (column 0, text, ascending), and no arrow
        ' appears on that header yet.
        LayerList.Sort()
    End Sub

    Private Sub LayerList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles LayerList.SelectedIndexChanged
    End Sub
End Class
