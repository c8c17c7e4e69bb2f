Imports System.Reflection
Imports Microsoft.Win32
Imports SetEtakId

Public Class CommandTests

    <Fact>
    Public Sub RegisterListsTheCommandInArcMapsCategoryAndUnregisterRemovesIt()
        ' The key is the class's Implemented Categories entry under HKEY_CLASSES_ROOT, which
        ' registration must create and unregistration must delete.
        Dim key As String = "CLSID\{AE4FE44E-FE24-478C-93F4-B8AFC1B56767}\Implemented Categories\{B56A7C42-83D4-11D2-A2E9-080009B6F22B}"
        ' This writes to the real registry, and the unregister call below removes the entry again.
        clsSetEtakId.RegisterFunction(GetType(clsSetEtakId))
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(key))
        clsSetEtakId.UnregisterFunction(GetType(clsSetEtakId))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(key))
    End Sub

    <Fact>
    Public Sub HeaderClicksSortNamesAsTextAndCountsAsNumbers()
        Using dialog As New SetIDForm
            dialog.Show()
            For Each row As String() In {({"a", "100", "2"}), ({"C", "12", "1"}), ({"b", "3", "0"})}
                dialog.LayerList.Items.Add(New ListViewItem(row))
            Next
            ' The first click on the count column sorts ascending by number (3, 12, 100) rather
            ' than as text, where "100" would come before "12". It also marks that header with an
            ' up arrow.
            ClickHeader(dialog, 1)
            Assert.Equal({"b 3 0", "C 12 1", "a 100 2"}, Rows(dialog.LayerList))
            Assert.Equal({"Andmekiht", "Objekte kokku  ▲", "ETAK ID määramata"}, Headers(dialog))
            ' Clicking the same column again reverses the order and flips its arrow to point down.
            ClickHeader(dialog, 1)
            Assert.Equal({"a 100 2", "C 12 1", "b 3 0"}, Rows(dialog.LayerList))
            Assert.Equal({"Andmekiht", "Objekte kokku  ▼", "ETAK ID määramata"}, Headers(dialog))
            ' The name column sorts ignoring case, so "C" follows "b". The arrow moves to the
            ' clicked header and is removed from the others.
            ClickHeader(dialog, 0)
            Assert.Equal({"a 100 2", "b 3 0", "C 12 1"}, Rows(dialog.LayerList))
            Assert.Equal({"Andmekiht  ▲", "Objekte kokku", "ETAK ID määramata"}, Headers(dialog))
        End Using
    End Sub

    <Fact>
    Public Sub CountsCompareNothingFirstAndUnreadableTextAsZero()
        Dim comparer As New IntegerComparer
        Assert.Equal(0, comparer.Compare(Nothing, Nothing))
        ' Nothing sorts before any value, even "0".
        Assert.True(comparer.Compare(Nothing, "0") < 0)
        Assert.True(comparer.Compare("0", Nothing) > 0)
        ' "-" is not a number, so it compares as zero and ties with "0".
        Assert.Equal(0, comparer.Compare("-", "0"))
    End Sub

    ''' <summary>A click on a column header, as the list raises it.</summary>
    Private Shared Sub ClickHeader(ByVal dialog As SetIDForm, ByVal column As Integer)
        ' OnColumnClick is protected, so it is reached through reflection. It raises ColumnClick
        ' just as a mouse click does, which runs the form's sorting handler.
        GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog.LayerList, {New ColumnClickEventArgs(column)})
    End Sub

    Private Shared Function Headers(ByVal dialog As SetIDForm) As String()
        ' The texts come back in column order and include any sort arrow.
        Return dialog.LayerList.Columns.Cast(Of ColumnHeader).Select(Function(header) header.Text).ToArray()
    End Function
End Class
