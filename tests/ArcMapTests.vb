Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports SetEtakId

''' <summary>
''' The command as a user starts it: the start builds ArcMap's document on tables made here, hands
''' it to the command, opens it and clicks the command.
''' </summary>
Public Class ArcMapTests
    Implements IDisposable

    ''' <summary>
    ''' Dispose runs first so that forms and tables left by a test that failed midway are cleared
    ''' before the tables are rebuilt.
    ''' </summary>
    Public Sub New()
        Dispose()
        ' layer_a has 4 rows, 3 of them with no usable id (NULL twice, 0 once), and layer_b has 2
        ' with 1, read back as "layer_a 4 3" and "layer_b 2 1"; the sequence is made only if
        ' missing because one test drops and recreates it.
        Sql("CREATE SEQUENCE IF NOT EXISTS public.etak_id_seq",
            "CREATE TABLE layer_a (objectid integer PRIMARY KEY, etak_id integer)",
            "INSERT INTO layer_a VALUES (1, NULL), (2, 0), (3, 500), (4, NULL)",
            "CREATE TABLE layer_b (objectid integer PRIMARY KEY, etak_id integer)",
            "INSERT INTO layer_b VALUES (1, 0), (2, 7)",
            "CREATE TABLE layer_text (objectid integer PRIMARY KEY, etak_id text)",
            "CREATE TABLE layer_alias (objectid integer PRIMARY KEY, tunnus integer)",
            "COMMENT ON COLUMN layer_alias.tunnus IS 'ETAK_ID'",
            "INSERT INTO layer_alias VALUES (1, NULL)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The forms are copied to a list first because closing one removes it from
        ' Application.OpenForms during the loop.
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
            form.Close()
        Next
        Sql("DROP TABLE IF EXISTS layer_a, layer_b, layer_text, layer_alias")
    End Sub

    ''' <summary>Starts the command on the document and clicks it; returns the dialog it shows.</summary>
    Private Shared Function Click(ByVal mx As MxApplication, ByVal messages As List(Of String)) As SetIDForm
        messages.AddRange(Host.Messages(Sub() ArcMap.Start(mx).OnClick()))
        ' SingleOrDefault gives Nothing when the click shows no dialog, which the message test
        ' checks, and throws if two are open, so a test closes its dialog before clicking again.
        Return Application.OpenForms.OfType(Of SetIDForm).SingleOrDefault()
    End Function

    <Fact>
    Public Sub ANewDocumentBuildsTheEmptyIdFilter()
        ' The other tests open the document; this one makes it new instead.
        Dim mx As MxApplication = ArcMap.OpenMap(Connection, "layer_a")
        Dim messages As List(Of String) = Host.Messages(Sub()
                                                            Dim command As New clsSetEtakId
                                                            command.OnCreate(mx)
                                                            ' New raises NewDocument in place of the
                                                            ' OpenDocument event that ArcMap.Start raises
                                                            ' through Open.
                                                            mx.Document.New()
                                                            command.OnClick()
                                                        End Sub)
        Assert.Empty(messages)
        Assert.Equal({"layer_a 4 3"}, Rows(Application.OpenForms.OfType(Of SetIDForm).Single().LayerList))
    End Sub

    <Fact>
    Public Sub ClickListsTheSelectedLayersThatHaveAnIntegerId()
        Dim messages As New List(Of String)
        ' layer_text is left out because its etak_id is text, and the rows come back ordered by
        ' name even though layer_b was selected first.
        Dim dialog As SetIDForm = Click(ArcMap.OpenMap(Connection, "layer_b", "layer_text", "layer_a"), messages)
        Assert.Empty(messages)
        Assert.Equal({"layer_a 4 3", "layer_b 2 1"}, Rows(dialog.LayerList))
        ' A click closes the connection that looked for the sequence, so the next click reuses it.
        dialog.Close()
        Click(ArcMap.OpenMap(Connection, "layer_a"), messages)
        ' pg_stat_activity keeps the last query of idle connections, so exactly one other backend
        ' showing the sequence lookup means both clicks used the same pooled connection.
        Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM pg_stat_activity WHERE query LIKE '%pg_statio_all_sequences%' AND pid <> pg_backend_pid()")(0)))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub AssignGivesEachEmptyFeatureTheNextSequenceValue(ByVal editSession As Boolean)
        ' nextval takes one value itself, so the four empty features should receive before + 1 to
        ' before + 4.
        Dim before As Long = Sql("SELECT nextval('public.etak_id_seq')")(0)
        Dim messages As New List(Of String)
        Dim dialog As SetIDForm = Click(ArcMap.OpenMap(Connection, "layer_a", "layer_b"), messages)
        dialog.EditSession.Checked = editSession
        messages.AddRange(Host.Messages(AddressOf dialog.AssignButton.PerformClick))
        Assert.Equal({"ETAK ID korrektsed väärtused omistatud"}, messages)
        Assert.True(dialog.IsDisposed)
        Dim a As List(Of Object) = Sql("SELECT etak_id FROM layer_a ORDER BY objectid")
        Dim b As List(Of Object) = Sql("SELECT etak_id FROM layer_b ORDER BY objectid")
        Assert.Equal({500, 7}, {a(2), b(1)})
        ' The empty features are NULL, 0 and NULL in layer_a and 0 in layer_b; the order in which
        ' they get ids is not fixed, so the ids are sorted before comparing.
        Assert.Equal({before + 1, before + 2, before + 3, before + 4}, {a(0), a(1), a(3), b(0)}.Select(Function(id) CLng(id)).OrderBy(Function(id) id))
    End Sub

    <Fact>
    Public Sub CancelClosesTheDialogAndChangesNoRow()
        Dim messages As New List(Of String)
        Dim dialog As SetIDForm = Click(ArcMap.OpenMap(Connection, "layer_a"), messages)
        dialog.CancelB.PerformClick()
        Assert.True(dialog.IsDisposed)
        Assert.Equal({DBNull.Value, 0, 500, DBNull.Value}, Sql("SELECT etak_id FROM layer_a ORDER BY objectid"))
    End Sub

    <Fact>
    Public Sub MessagesTellWhatIsMissing()
        Dim messages As New List(Of String)
        Dim mx As MxApplication = ArcMap.OpenMap(Connection, "layer_a")
        ' With nothing selected the table of contents gives DBNull.Value, and the command answers
        ' with a message and no dialog.
        mx.Document.CurrentContentsView.Selection.Clear()
        Assert.Null(Click(mx, messages))
        Assert.Equal({"Vali üks või mitu vektorandmete kaardikihti!"}, messages)

        messages.Clear()
        mx = ArcMap.OpenMap(Connection, "layer_a")
        ' The only selected item becomes a layer with no feature class, which puts the
        ' no-vector-data line ahead of the same request.
        mx.Document.CurrentContentsView.Selection(0) = New RasterLayer("ortofoto")
        Assert.Null(Click(mx, messages))
        Assert.Equal({"Valitud kaardikiht ei sisalda vektorandmeid." & vbCrLf & "Vali üks või mitu vektorandmete kaardikihti!"}, messages)

        messages.Clear()
        ' Without the sequence the command reports a missing connection for new ETAK_ID values;
        ' the sequence is created again before the last case.
        Sql("DROP SEQUENCE public.etak_id_seq")
        Assert.Null(Click(ArcMap.OpenMap(Connection, "layer_a"), messages))
        Assert.Equal({"Puudub andmebaasiühendus, kust saaks ETAK_ID uusi väärtuseid!"}, messages)

        ' The alias matches, but the empty-ID filter names a column that the table lacks.
        messages.Clear()
        Sql("CREATE SEQUENCE public.etak_id_seq")
        Dim dialog As SetIDForm = Click(ArcMap.OpenMap(Connection, "layer_alias"), messages)
        Assert.StartsWith("Viga tekkis protseduuris GetFeatureCount", Assert.Single(messages))
        ' Assigning then names the missing etak_id field and must leave tunnus NULL.
        Assert.Equal({"Kihil layer_alias puudub väli etak_id"}, Host.Messages(AddressOf dialog.AssignButton.PerformClick))
        Assert.Equal({DBNull.Value}, Sql("SELECT tunnus FROM layer_alias"))
    End Sub
End Class
