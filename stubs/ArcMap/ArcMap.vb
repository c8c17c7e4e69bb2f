' Stand-in for ArcMap, the host program, doing only its part for the command: it builds a
' document whose map has one layer per table, selects them all in the table of contents,
' creates the command, hands it the application, opens the document and clicks the command.
' "/register" and "/unregister" do regasm's part.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports SetEtakId
Imports System.Windows.Forms

Public Module ArcMap

    Public Function Main(ByVal args() As String) As Integer
        If args.Length = 1 AndAlso args(0) = "/register" Then
            clsSetEtakId.RegisterFunction(GetType(clsSetEtakId))
        ElseIf args.Length = 1 AndAlso args(0) = "/unregister" Then
            clsSetEtakId.UnregisterFunction(GetType(clsSetEtakId))
        ElseIf args.Length >= 2 Then
            Start(OpenMap(args(0), args.Skip(1).ToArray())).OnClick()
            ' The dialog is modeless: ArcMap's message loop runs it until it is closed.
            If Application.OpenForms.Count > 0 Then Application.Run(Application.OpenForms(0))
        Else
            Console.Error.WriteLine("ArcMap.exe ""<Npgsql connection string>"" table [table ...] | /register | /unregister")
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>An application whose document's map has a layer on each table, all selected.</summary>
    Public Function OpenMap(ByVal connectionString As String, ByVal ParamArray tables() As String) As MxApplication
        Dim workspace As New PostgreSqlWorkspace(connectionString)
        Dim application As New MxApplication
        For Each table As String In tables
            Dim layer As New FeatureLayer(New PostgreSqlFeatureClass(workspace, table))
            application.Document.FocusMap.AddLayer(layer)
            application.Document.CurrentContentsView.Selection.Add(layer)
        Next
        Return application
    End Function

    ''' <summary>Creates the command, hands it the application and opens the document.</summary>
    Public Function Start(ByVal application As MxApplication) As clsSetEtakId
        Dim command As New clsSetEtakId
        command.OnCreate(application)
        application.Document.Open()
        Return command
    End Function

End Module
