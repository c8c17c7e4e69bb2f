' Test helpers: the database that set_etakid.ini names, the dialog's rows, and the message boxes
' that the command opens.
Imports System.Reflection
Imports Npgsql

Friend Module Host
    Public Const Connection As String = "Host=localhost;Database=setetakid;Username=setetakid;Password=setetakid"

    ''' <summary>Runs each statement; returns the first column of the last one's rows.</summary>
    Public Function Sql(ByVal ParamArray statements() As String) As List(Of Object)
        Dim values As New List(Of Object)
        Using database As New NpgsqlConnection(Connection)
            database.Open()
            For Each statement As String In statements
                values.Clear()
                Using command As New NpgsqlCommand(statement, database), reader As NpgsqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        values.Add(reader(0))
                    End While
                End Using
            Next
        End Using
        Return values
    End Function

    ''' <summary>Each row of the list as its cells joined by spaces.</summary>
    Public Function Rows(ByVal list As ListView) As String()
        Return list.Items.Cast(Of ListViewItem).Select(Function(item) String.Join(" ", item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(cell) cell.Text))).ToArray()
    End Function

    ''' <summary>Runs the action, reading and closing every message box it opens; returns their texts.</summary>
    Public Function Messages(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(form) form.GetType().Name = "MessageBoxForm").ToList()
                                           texts.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function
End Module
