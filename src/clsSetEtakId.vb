' Adds an ArcMap command that writes numbers from a database sequence into an integer ID field of
' the selected feature layers. OnCreate subscribes to document events, and each new or opened
' document rereads the INI file next to the assembly and rebuilds the where clause that marks an
' ID as empty. OnClick rereads the INI and looks for a map dataset whose Oracle or PostgreSQL
' workspace holds the configured sequence. It then lists each selected layer that has the ID
' field, with its total and empty counts, and shows SetIDForm. The form gets this instance and
' calls AssignIDs, which stores one new sequence value in each matching feature.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports System.Windows.Forms
Imports System.Drawing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI

<ComClass(clsSetEtakId.ClassId, clsSetEtakId.InterfaceId, clsSetEtakId.EventsId), _
 ProgId("SetEtakId.clsSetEtakId")> Partial Public Class clsSetEtakId
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to ArcMap's command
    ''' category.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Runs on COM unregistration and removes the class from the same category that
    ''' RegisterFunction added it to.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in the format string produce literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid}, which is the CLSID form the category registrar works on.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These GUIDs identify the COM class, its interface and its events interface through the
    ''' ComClass attribute. Changing ClassId registers a different command.
    ''' </summary>
    Public Const ClassId As String = "AE4FE44E-FE24-478C-93F4-B8AFC1B56767"
    Public Const InterfaceId As String = "162F53EB-5906-4BF1-82AB-54580110B8BA"
    Public Const EventsId As String = "210DC9AA-C985-40DC-8CAA-5C9E37C212F7"
    ''' <summary>
    ''' This is the ArcMap application passed to OnCreate. GetSequenceDataset reads the document
    ''' datasets through it.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_docEvents As IDocumentEvents_Event
    Private MxDoc As IMxDocument
    ''' <summary>
    ''' LoadConf sets this from the INI key edit_session. AssignIDs goes by the form's EditSession
    ''' check box, not by this field.
    ''' </summary>
    Public edit_session As Boolean
    ''' <summary>
    ''' Both dictionaries are keyed by layer name. AcceptedLayers holds only the layers that passed
    ''' AcceptLayer, and AssignIDs walks that dictionary.
    ''' </summary>
    Private Layers As Dictionary(Of String, ESRI.ArcGIS.Carto.ILayer)
    Private AcceptedLayers As Dictionary(Of String, ESRI.ArcGIS.Carto.ILayer)
    ''' <summary>
    ''' SeqName may be schema-qualified ("schema.name"). GetSequenceDataset splits it at the first
    ''' dot, but AssignIDs uses the whole string.
    ''' </summary>
    Private SeqName As String
    Private pg_password, pg_server, pg_database, pg_port, pg_user_id As String
    ''' <summary>
    ''' OnClick sets this to the dataset whose workspace holds the sequence. AssignIDs reads the
    ''' DBMS type and the query workspace from it, so OnClick must succeed first.
    ''' </summary>
    Private IDSeqDS As IDataset
    Private ETAKIDFieldName As String
    ''' <summary>
    ''' These are the entries of the INI key empty_values, split on commas. Each entry is either
    ''' NULL or a literal that CreateFilterString puts into SQL as it stands.
    ''' </summary>
    Private ETAKIDEmptyValues As New ArrayList
    ''' <summary>
    ''' Only DocNewOpen sets this, on the new-document and open-document events. The LoadConf call
    ''' in OnClick therefore does not rebuild the filter from a changed empty_values.
    ''' </summary>
    Private FilterStr As String

    ''' <summary>
    ''' This is the ANSI INI reader from kernel32. It writes the value, or lpDefault if the key is
    ''' missing, into the caller's preallocated buffer and returns the number of characters copied.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
    (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
    ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer


    Public Sub New()
        MyBase.New()
        m_category = "QUADAZA" 'localizable
        m_caption = "Set ETAK ID" 'localizable
        m_message = "SetEtakID version 2.0" 'localizable
        m_toolTip = "SetEtakID version 2.0" 'localizable
        m_name = "SetEtakID_version_2_0" 'unique id, non-localizable
        m_enabled = True
        m_checked = False

        Try
            ' The image is loaded from an embedded resource named after the class type, here
            ' clsSetEtakId.bmp. If that resource is missing, HandleError shows the error and the
            ' command gets no bitmap.
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
        Catch ex As Exception
            HandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The hook is the IApplication. Its document is cast to IDocumentEvents_Event so the handlers
    ''' below fire on new, open and close.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_pApp = hook
        MxDoc = m_pApp.Document
        m_docEvents = m_pApp.Document
        AddHandler m_docEvents.NewDocument, AddressOf DocumentEvents_NewDocument
        AddHandler m_docEvents.OpenDocument, AddressOf DocumentEvents_OpenDocument
        AddHandler m_docEvents.CloseDocument, AddressOf DocumentEvents_CloseDocument
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The INI is reread on every click, so connection and field settings changed since the
            ' document opened apply at once.
            LoadConf()
            ' The sequence is checked before any layer is examined. If no workspace in the map
            ' holds it, the command stops without opening the form.
            IDSeqDS = GetSequenceDataset()
            If IDSeqDS Is Nothing Then
                MsgBox("Puudub andmebaasiühendus, kust saaks ETAK_ID uusi väärtuseid!", MsgBoxStyle.Information)
                Exit Sub
            End If

            Dim vorm As New SetIDForm

            ' GetLayers returns Nothing after it has shown its own message, so a silent exit is
            ' enough here.
            Layers = GetLayers()
            If Layers Is Nothing Then Exit Sub
            ' This gives the form a reference back to this command, which lets it call AssignIDs
            ' with the accepted layers collected below.
            vorm.SetETAKID = Me
            vorm.LayerList.Items.Clear()
            AcceptedLayers = New Dictionary(Of String, ILayer)
            Dim Layer As IFeatureLayer
            Dim fc As IFeatureClass
            ' GetLayers adds only IFeatureLayer objects, so the cast to IFeatureLayer holds. Two
            ' accepted layers with the same name make AcceptedLayers.Add throw, and the Catch
            ' reports it.
            For Each Klayer As KeyValuePair(Of String, ILayer) In Layers
                Layer = Klayer.Value
                If AcceptLayer(Layer) Then
                    fc = Layer.FeatureClass
                    AcceptedLayers.Add(Layer.Name, Layer)
                    Dim AllFC, NeedFixFC As Long
                    AllFC = GetFeatureCount(fc, True)
                    ' The second count uses FilterStr. It is -1 when no empty values are
                    ' configured or when counting fails.
                    NeedFixFC = GetFeatureCount(fc, False)

                    ' Each list row holds the layer name, the total feature count and the count of
                    ' features still needing an ID.
                    Dim str(2) As String
                    str(0) = Layer.Name
                    str(1) = AllFC
                    str(2) = NeedFixFC
                    Dim item As New ListViewItem(str)

                    vorm.LayerList.Items.Add(item)
                End If
            Next

            ' Show opens the form without blocking, so this method returns while the form stays
            ' open.
            vorm.Show()
        Catch ex As Exception
            HandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This releases the application COM reference that OnCreate stored.
    ''' </summary>
    Private Sub DocumentEvents_CloseDocument()
        Try
            Runtime.InteropServices.Marshal.ReleaseComObject(m_pApp)
        Catch ex As Exception
            HandleError(ex)
        End Try

    End Sub

    Private Sub DocumentEvents_NewDocument()
        Try
            DocNewOpen()
        Catch ex As Exception
            HandleError(ex)
        End Try

    End Sub

    Private Sub DocumentEvents_OpenDocument()
        Try
            DocNewOpen()
        Catch ex As Exception
            HandleError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' GetFrame(1) of the current stack is the method that called HandleError, so the box names
    ''' that method. The exception's own trace, with file details, follows it.
    ''' </summary>
    Public Sub HandleError(ByVal Ex As Exception)
        Dim xStackTrace As StackTrace = New StackTrace(Ex, True)
        Dim mStackTrace As StackTrace = New StackTrace()
        MsgBox(String.Format("Viga tekkis protseduuris {0}{1}Veateade: {2}{3}Asukoht:{4}{5}", _
        mStackTrace.GetFrame(1).GetMethod.Name, vbNewLine, Ex.Message, vbNewLine, vbNewLine, _
        xStackTrace.ToString), MsgBoxStyle.Critical, "Set ETAK_ID viga")
    End Sub

    Private Sub DocNewOpen()
        Try
            LoadConf()
            ' The filter depends on ETAKIDFieldName and ETAKIDEmptyValues, so LoadConf must run
            ' first.
            FilterStr = CreateFilterString()

        Catch ex As Exception
            HandleError(ex)
        End Try
    End Sub

    Private Sub LoadConf()
        Try
            ' The INI file is set_etakid.ini in the directory of the running application, and
            ' every key is read from its [setetakid] section.
            Dim appName As String = My.Application.Info.DirectoryPath + "\set_etakid.ini"
            SeqName = GetConfParamString(appName, "setetakid", "sequence", "kala")
            ETAKIDFieldName = GetConfParamString(appName, "setetakid", "id_fieldname", "kala")
            edit_session = GetConfParamBool(appName, "setetakid", "edit_session", False)
            Dim emptyvalues_str As String = GetConfParamString(appName, "setetakid", "empty_values", "kala")
            ' For example, empty_values=NULL,0 gives the entries "NULL" and "0". The entries are
            ' not trimmed.
            Dim values As String() = Split(emptyvalues_str, ",")
            Dim i As Integer
            ETAKIDEmptyValues = New ArrayList
            For i = 0 To UBound(values)
                ETAKIDEmptyValues.Add(values(i))
            Next


            ' These settings build the Npgsql connection string used both to look up and to draw
            ' from a PostgreSQL sequence. Port falls back to 5432.
            pg_server = GetConfParamString(appName, "setetakid", "pg_server", "kala")
            pg_database = GetConfParamString(appName, "setetakid", "pg_database", "kala")
            pg_port = GetConfParamString(appName, "setetakid", "pg_port", "5432")
            pg_user_id = GetConfParamString(appName, "setetakid", "pg_user_id", "kala")
            pg_password = GetConfParamString(appName, "setetakid", "pg_password", "kala")
        Catch ex As Exception
            HandleError(ex)
        End Try
    End Sub

    Private Function GetConfParamString(ByVal ConfFile As String, ByVal Section As String, _
    ByVal ParamName As String, ByVal def As String) As String
        Dim nLen As Integer
        Dim pStr As String
        Dim rVal As Integer

        ' pStr is filled with 255 spaces so the API has a buffer of that size to write into.
        ' Longer values are cut to fit.
        nLen = 255
        pStr = Space(nLen)

        rVal = GetPrivateProfileString(Section, _
        ParamName, def, pStr, nLen, ConfFile)

        If rVal < 0 Then
            GetConfParamString = ""
            MsgBox("Ei saa lugeda seadistusparameetrit " + ParamName _
            + " failist " + ConfFile + " sektsioonist " + Section)
        Else
            ' The API puts a null character after the value, and the rest of the buffer stays
            ' spaces. TrimComplete removes both, because it drops every trailing character with
            ' code 32 or lower.
            GetConfParamString = TrimComplete(pStr)
        End If
    End Function

    Private Function GetSequenceDataset() As IDataset
        Try

            Dim docDataSet As IDocumentDatasets = DirectCast(m_pApp.Document, _
            IDocumentDatasets)
            Dim dsEnum As IEnumDataset = docDataSet.Datasets
            Dim fw As IFeatureWorkspace
            Dim qd As IQueryDef
            Dim c As ICursor
            Dim r As IRow
            dsEnum.Reset()
            Dim ds As IDataset = dsEnum.Next
            ' The loop returns the first dataset that qualifies. A dataset qualifies when a valid
            ' top-level layer of the focus map has its name, its workspace is a remote Oracle or
            ' PostgreSQL database, and the sequence exists there.
            While Not ds Is Nothing
                Dim InsideMap As Boolean = False
                Dim map As IMap = MxDoc.FocusMap
                Dim i As Integer
                For i = 0 To map.LayerCount - 1
                    Dim la As ILayer = map.Layer(i)
                    ' The first top-level layer with the dataset's name decides. An invalid layer
                    ' rules the dataset out even if a later layer has the same name.
                    If la.Name = ds.Name Then
                        'Here I dont' use Dataset.ValidateName, because it does not
                        'give result I expect
                        If Not la.Valid Then
                            InsideMap = False
                            Exit For
                        Else
                            InsideMap = True
                            Exit For
                        End If
                    End If
                Next
                If InsideMap = True Then
                    ' File and personal geodatabase workspaces are skipped here, so only a
                    ' database server can supply IDs.
                    If ds.Workspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                        fw = DirectCast(ds.Workspace, IFeatureWorkspace)
                        Dim dbci As IDatabaseConnectionInfo2 = DirectCast(fw, IDatabaseConnectionInfo2)

                        Dim tmpstr() As String
                        Dim seqn As String
                        ' Split stops after the first dot. For example, "gis.etak_seq" gives
                        ' tmpstr = {"gis", "etak_seq"} and seqn = "etak_seq", while "etak_seq"
                        ' alone gives a single element and seqn = SeqName.
                        tmpstr = Split(SeqName, ".", 2)
                        If UBound(tmpstr) = 0 Then
                            seqn = SeqName
                        Else
                            seqn = tmpstr(1)
                        End If

                        If dbci.ConnectionDBMS = esriConnectionDBMS.esriDBMS_Oracle Then
                            qd = fw.CreateQueryDef
                            qd.SubFields = "count(1)"
                            ' Oracle keeps unquoted names in upper case, so seqn is upper-cased.
                            ' Only the sequence name is matched, not its owner.
                            qd.WhereClause = "sequence_name='" + UCase(seqn) + "'"
                            qd.Tables = "sys.all_sequences"

                            c = qd.Evaluate
                            r = c.NextRow
                            If Not r Is Nothing Then
                                ' A count of exactly 1 is required. With zero matches, or with the
                                ' same name under several owners, the loop moves on to the next
                                ' dataset.
                                If r.Value(0) = 1 Then
                                    r = Nothing
                                    c = Nothing
                                    qd = Nothing
                                    docDataSet = Nothing
                                    fw = Nothing
                                    dsEnum = Nothing
                                    GetSequenceDataset = ds
                                    Exit Function
                                End If

                            End If
                        ElseIf dbci.ConnectionDBMS = esriConnectionDBMS.esriDBMS_PostgreSQL Then
                            ' This connection comes from the INI settings, not from the ArcGIS
                            ' workspace. A failure to open it ends the whole search with Nothing
                            ' rather than trying further datasets.
                            Dim conn As String = "Server=" + pg_server + ";Database=" + pg_database + ";Port=" + pg_port + ";User Id=" + pg_user_id + ";Password=" + pg_password + ";"
                            Dim trycon As Npgsql.NpgsqlConnection

                            Try
                                trycon = New Npgsql.NpgsqlConnection(conn)
                                trycon.Open()
                            Catch ex As Exception
                                MsgBox("PostgreSQL andmebaasiga ei saada ühendust!" & vbCrLf & "Kontrollige andmebaasiühenduse seadistusi parameetrite failis.", MsgBoxStyle.Exclamation, "Set ETAK_ID viga")
                                GetSequenceDataset = Nothing
                                Exit Function
                            End Try

                            ' This runs over a separate Npgsql connection built from the INI
                            ' settings, not over the ArcGIS workspace connection, and closes it
                            ' again. tmpstr(0) is taken as the schema and seqn as the sequence
                            ' name; a name without a schema is looked up in public.
                            Dim sqlstr As String = "select count(1) from pg_catalog.pg_statio_all_sequences " & _
                            "where relname = @relname and schemaname = @schemaname"

                            Dim trycom As New Npgsql.NpgsqlCommand(sqlstr, trycon)
                            trycom.Parameters.AddWithValue("@relname", seqn)
                            trycom.Parameters.AddWithValue("@schemaname", If(UBound(tmpstr) = 0, "public", tmpstr(0)))
                            Try
                                If trycom.ExecuteScalar() = 1 Then
                                    r = Nothing
                                    c = Nothing
                                    qd = Nothing
                                    docDataSet = Nothing
                                    fw = Nothing
                                    dsEnum = Nothing
                                    GetSequenceDataset = ds
                                    Exit Function
                                End If
                            Finally
                                trycon.Close()
                            End Try


                        End If
                    End If
                End If
                ' An error while moving to the next dataset ends the search as if the list had run
                ' out.
                Try
                    ds = dsEnum.Next
                Catch
                    Exit While
                End Try
            End While
            r = Nothing
            c = Nothing
            qd = Nothing
            docDataSet = Nothing
            fw = Nothing
            GetSequenceDataset = Nothing
            Exit Function
        Catch ex As Exception
            HandleError(ex)
            GetSequenceDataset = Nothing
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' The form calls this after OnClick has filled IDSeqDS, SeqName, FilterStr and AcceptedLayers.
    ''' Each feature that matches FilterStr in each accepted layer gets one new sequence value.
    ''' </summary>
    Public Sub AssignIDs(ByRef vorm As SetIDForm)
        Dim trycon As Npgsql.NpgsqlConnection = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor
            Dim qd As IQueryDef = Nothing
            Dim fw As IFeatureWorkspace = DirectCast(IDSeqDS.Workspace, IFeatureWorkspace)
            Dim dbci As IDatabaseConnectionInfo2 = DirectCast(fw, IDatabaseConnectionInfo2)
            Dim trycom As Npgsql.NpgsqlCommand = Nothing
            Dim FeatureID As Long

            ' The statement that draws numbers is prepared once here, before the layer loop. For
            ' Oracle it is a query def on dual, and for PostgreSQL it is a command on one
            ' connection that stays open for the whole run.
            If dbci.ConnectionDBMS = esriConnectionDBMS.esriDBMS_Oracle Then
                qd = fw.CreateQueryDef
                ' Here the full SeqName, schema included, is used. For example, "gis.etak_seq"
                ' selects gis.etak_seq.NEXTVAL.
                qd.SubFields = SeqName + ".NEXTVAL"
                qd.Tables = "sys.dual"
            ElseIf dbci.ConnectionDBMS = esriConnectionDBMS.esriDBMS_PostgreSQL Then
                Dim conn As String = "Server=" + pg_server + ";Database=" + pg_database + ";Port=" + pg_port + ";User Id=" + pg_user_id + ";Password=" + pg_password + ";"
                trycon = New Npgsql.NpgsqlConnection(conn)
                ' The cast to regclass resolves the name text, with or without a schema, to the
                ' sequence, and nextval then advances it by one.
                trycom = New Npgsql.NpgsqlCommand("select nextval(CAST(@seqname AS regclass))", trycon)
                trycom.Parameters.AddWithValue("@seqname", SeqName)
                trycon.Open()
            End If

            For Each KLayer As KeyValuePair(Of String, ILayer) In AcceptedLayers
                Dim Layer As IFeatureLayer = KLayer.Value
                vorm.FeaturePanel.Text = KLayer.Key

                Dim FC As IFeatureClass = Layer.FeatureClass
                Dim FCDS As IDataset = DirectCast(FC, IDataset)
                Dim wsEdit As IWorkspaceEdit = DirectCast(FCDS.Workspace, IWorkspaceEdit)

                ' StartEditing(True) opens an edit session with undo and redo. StopEditing(True)
                ' after the loop saves it. Without the check box, Store writes each feature
                ' directly.
                If vorm.EditSession.Checked Then
                    wsEdit.StartEditing(True)
                End If

                Dim qf As IQueryFilter = New QueryFilter
                qf.WhereClause = FilterStr

                Dim ETAKIDField As Integer = FC.FindField(ETAKIDFieldName)
                ' AcceptLayer also matches the alias, but FindField matches only the field name,
                ' so a layer accepted through its alias stops the run here. Layers handled earlier
                ' keep their new IDs, and this layer's edit session ends unsaved.
                If ETAKIDField = -1 Then
                    ' This early Exit Sub still runs the Finally block, so the PostgreSQL
                    ' connection is closed.
                    If vorm.EditSession.Checked Then
                        wsEdit.StopEditing(False)
                    End If
                    Cursor.Current = Cursors.Default
                    MsgBox("Kihil " + Layer.Name + " puudub väli " + ETAKIDFieldName, MsgBoxStyle.Critical)
                    Exit Sub
                End If

                Dim feature As IFeature

                ' Only features whose ID is one of the configured empty values are visited.
                ' Features that already have a real ID keep it.
                Dim fcursor As IFeatureCursor = FC.Search(qf, False)
                feature = fcursor.NextFeature()
                Dim current As Long = 1
                vorm.ProgressBar.Visible = True
                vorm.ProgressBar.Value = 0
                vorm.ProgressBar.Minimum = 0
                vorm.ProgressBar.Maximum = 100
                ' This total is used only for the progress display. For example, with 200
                ' features, the 50th sets the bar to 25.
                Dim total As Long = FC.FeatureCount(qf)

                ' Each feature is wrapped in its own edit operation, so one undo step covers one
                ' ID assignment.
                While Not feature Is Nothing
                    If vorm.EditSession.Checked Then
                        wsEdit.StartEditOperation()
                    End If

                    ' One database round trip is made per feature, and a value is consumed even if
                    ' the following Store fails.
                    If dbci.ConnectionDBMS = esriConnectionDBMS.esriDBMS_Oracle Then
                        Dim c As ICursor = qd.Evaluate
                        Dim r As IRow = c.NextRow
                        FeatureID = r.Value(0)
                        Runtime.InteropServices.Marshal.ReleaseComObject(c)
                    ElseIf dbci.ConnectionDBMS = esriConnectionDBMS.esriDBMS_PostgreSQL Then
                        FeatureID = CLng(trycom.ExecuteScalar())
                    End If

                    ' The value goes into the field found by exact name. The numbers in one layer
                    ' follow the cursor's order.
                    feature.Value(ETAKIDField) = FeatureID
                    feature.Store()

                    If vorm.EditSession.Checked Then
                        wsEdit.StopEditOperation()
                    End If

                    vorm.ProgressBar.Value = (current / total) * 100
                    ' Str puts a leading space before positive numbers, so the panel reads, for
                    ' example, " 50/200".
                    vorm.LayerPanel.Text = Str(current) & "/" & total
                    ' The refresh and the DoEvents call that follows let the form repaint and
                    ' handle its events between features.
                    vorm.StatusStrip.Refresh()

                    'now force the application to refresh
                    System.Windows.Forms.Application.DoEvents()

                    feature = fcursor.NextFeature()
                    current = current + 1

                End While

                If vorm.EditSession.Checked Then
                    wsEdit.StopEditing(True)
                End If
            Next

            ' The connection is closed here on success and again in Finally, which also covers
            ' early exits and errors.
            If dbci.ConnectionDBMS = esriConnectionDBMS.esriDBMS_PostgreSQL Then
                trycon.Close()
            End If
            Cursor.Current = Cursors.Default
            MsgBox("ETAK ID korrektsed väärtused omistatud", MsgBoxStyle.Information)
            ' The form is closed only after every accepted layer has been processed. After an
            ' error or a missing field it stays open.
            vorm.Close()
        Catch ex As Exception
            HandleError(ex)
        Finally
            If Not trycon Is Nothing Then
                trycon.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The layers come from the table of contents selection, not from the whole map.
    ''' </summary>
    Private Function GetLayers() As Dictionary(Of String, ILayer)
        Try
            Dim contentsView As IContentsView = MxDoc.CurrentContentsView
            Dim llayer As ILayer
            Dim llist As New Dictionary(Of String, ILayer)

            ' A DBNull selection counts as no selection.
            If Not IsDBNull(contentsView.SelectedItem) Then
                Dim selectedItem As Object = contentsView.SelectedItem
                ' A single selected feature layer arrives as the layer itself, and a multiple
                ' selection arrives as an ISet.
                If TypeOf selectedItem Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                    llayer = selectedItem
                    llist.Add(llayer.Name, llayer)
                ElseIf TypeOf selectedItem Is ESRI.ArcGIS.esriSystem.ISet Then
                    Dim objSet As ESRI.ArcGIS.esriSystem.ISet
                    Dim i As Integer
                    Dim setItem As Object
                    objSet = CType(selectedItem, ESRI.ArcGIS.esriSystem.ISet)
                    objSet.Reset()
                    ' The set is read with Reset and then Count calls to Next. Items that are not
                    ' feature layers are skipped without a message, so the result may be empty.
                    For i = 0 To objSet.Count - 1
                        setItem = objSet.Next
                        If TypeOf setItem Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                            llayer = setItem
                            llist.Add(llayer.Name, llayer)
                        End If
                    Next i
                Else
                    ' This branch is reached when the selected item is neither a feature layer nor
                    ' a set.
                    MsgBox("Valitud kaardikiht ei sisalda vektorandmeid." & vbCrLf & _
                    "Vali üks või mitu vektorandmete kaardikihti!", MsgBoxStyle.Information)
                    Return Nothing
                End If
                GetLayers = llist
            Else
                MsgBox("Vali üks või mitu vektorandmete kaardikihti!", MsgBoxStyle.Information)
                Return Nothing
            End If
        Catch ex As Exception
            HandleError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A layer is accepted when a field's name or alias matches ETAKIDFieldName, ignoring case, and
    ''' that field has type esriFieldTypeInteger.
    ''' </summary>
    Private Function AcceptLayer(ByVal layer As IFeatureLayer) As Boolean
        Dim accept As Boolean = False
        Try
            Dim fc As IFeatureClass = layer.FeatureClass
            Dim j As Long
            For j = 0 To fc.Fields.FieldCount - 1
                ' Small-integer, double and string fields with the matching name do not qualify.
                If (UCase(fc.Fields.Field(j).Name) = UCase(ETAKIDFieldName) Or _
                   UCase(fc.Fields.Field(j).AliasName) = UCase(ETAKIDFieldName)) And _
                   fc.Fields.Field(j).Type = esriFieldType.esriFieldTypeInteger _
                Then
                    accept = True
                    Exit For
                End If
            Next
            AcceptLayer = accept
            Exit Function

        Catch ex As Exception
            ' An exception, for example from a layer whose feature class cannot be read, rejects
            ' the layer after the error has been shown.
            HandleError(ex)
            Return False
        End Try
    End Function

    Private Function GetFeatureCount(ByVal fc As IFeatureClass, ByVal All As Boolean) As Long
        Try
            If All Then
                ' A null filter counts every feature in the class.
                GetFeatureCount = fc.FeatureCount(Nothing)
            Else
                Dim totalempty As Long
                If ETAKIDEmptyValues.Count = 0 Then
                    ' -1 marks that no empty values are configured, so there is nothing to count.
                    totalempty = -1
                Else
                    Dim myFilter As IQueryFilter
                    myFilter = New QueryFilter
                    myFilter.WhereClause = FilterStr
                    ' This is the same filter that AssignIDs uses, so the number shown equals the
                    ' number of features that will get new IDs.
                    totalempty = fc.FeatureCount(myFilter)
                End If
                GetFeatureCount = totalempty
            End If
            Exit Function
        Catch ex As Exception
            HandleError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' For example, field ETAK_ID with empty_values=NULL,0,-1 gives "ETAK_ID is null OR ETAK_ID=0
    ''' OR ETAK_ID=-1".
    ''' </summary>
    Private Function CreateFilterString() As String
        Try
            Dim filter As String
            ' Nothing is returned after a prompt. GetFeatureCount then reports -1 and AssignIDs
            ' runs with this filter.
            If ETAKIDEmptyValues.Count = 0 Then
                MsgBox("Milline on ETAK ID tühi väärtus?")
                Return Nothing
            Else
                ' Only an entry that is exactly NULL, in any case, becomes an "is null" test.
                ' Every other entry is inserted unquoted, so it must be a valid SQL literal for
                ' the field.
                If UCase(ETAKIDEmptyValues(0)) = "NULL" Then
                    filter = ETAKIDFieldName + " is null"
                Else
                    filter = ETAKIDFieldName + " = " & ETAKIDEmptyValues(0)
                End If

                Dim i As Integer
                ' The remaining entries are joined with OR, so a feature matching any one of them
                ' counts as empty.
                For i = 1 To ETAKIDEmptyValues.Count - 1
                    If UCase(ETAKIDEmptyValues(i)) = "NULL" Then
                        filter = filter + " OR " + ETAKIDFieldName + " is null"
                    Else
                        filter = filter + " OR " + ETAKIDFieldName + "=" & ETAKIDEmptyValues(i)
                    End If
                Next
                Return filter
            End If
        Catch ex As Exception
            HandleError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The default is passed to the API as the text "true" or "false", so a missing key parses the
    ''' same way as a written one.
    ''' </summary>
    Private Function GetConfParamBool(ByVal ConfFile As String, ByVal Section As String, _
    ByVal ParamName As String, ByVal def As Boolean) As Boolean
        Dim nLen As Integer
        Dim pStr As String
        Dim rVal As Integer
        Dim sDefaultValue As String
        Dim returnValue As String
        nLen = 255
        pStr = Space(nLen)
        If def = True Then
            sDefaultValue = "true"
            rVal = GetPrivateProfileString(Section, _
            ParamName, sDefaultValue, pStr, nLen, ConfFile)
        Else
            sDefaultValue = "false"
            rVal = GetPrivateProfileString(Section, _
            ParamName, sDefaultValue, pStr, nLen, ConfFile)
        End If

        If rVal < 0 Then
            MsgBox("Ei saa lugeda seadistusparameetrit " + ParamName _
            + " failist " + ConfFile + " sektsioonist " + Section)
            ' This exits the application when the API reports a negative length.
            Application.Exit()
        End If
        returnValue = LCase(TrimComplete(pStr))
        ' Only "true", "on" or a value that Val reads as 1 count as true, ignoring case. Anything
        ' else, including "yes", gives False.
        If returnValue = "true" Or returnValue = "on" Or Val(returnValue) = 1 Then
            GetConfParamBool = True
        Else
            GetConfParamBool = False
        End If
    End Function

    ''' <summary>
    ''' Every character with a code of 32 or lower is treated as whitespace, which includes control
    ''' characters and null characters.
    ''' </summary>
    Public Function TrimComplete(ByVal sValue As String) As String
        Dim sTmp As String
        Dim sRes As String
        Dim i As Long
        Dim n As Long
        sRes = sValue
        n = sValue.Length
        If n > 0 Then
            'vasaku poole whitespace'id maha
            For i = 1 To n
                sTmp = Mid(sRes, i, 1)
                ' This scan finds the first visible character. For example, "  ab  " stops at
                ' position 3.
                If Asc(sTmp) > 32 Then
                    Exit For
                End If
            Next i
            ' When no visible character is found, the loop ends with i = n + 1, and the string is
            ' blank.
            If i > n Then
                Return ""
            End If
            sRes = Mid(sRes, i)
            'Parema poole whitespace'id maha
            n = sRes.Length
            If n > 0 Then
                ' This scan works backwards from the end to the last visible character. For
                ' example, "ab  " stops at position 2, and Left keeps "ab".
                For i = n To 1 Step -1
                    sTmp = Mid(sRes, i, 1)
                    If Asc(sTmp) > 32 Then
                        Exit For
                    End If
                Next i
            End If
            sRes = Left(sRes, i)
        End If
        Return sRes
    End Function
End Class
