''' <summary>
''' The messages the operator picks from in CustomMsgSelectForm: table tblMessages of
''' data\FBFBServer.mdb.
''' </summary>
Public Class FBFBServerDataSet
    Inherits DataSet

    ''' <summary>
    ''' Created through Tables.Add, so the table belongs to this data set. Its columns and key are
    ''' added by the constructor.
    ''' </summary>
    Public ReadOnly tblMessages As DataTable = Tables.Add("tblMessages")
    ''' <summary>tblMessages' columns beside its key, all text.</summary>
    Friend Shared ReadOnly Text_Columns As String() = {"Text", "Title", "Type", "params"}

    Public Sub New()
        ' ID is added first, so a row given by position runs ID, Text, Title, Type, params. The
        ' tests pass Nothing in the ID place and leave the number to the column's auto-increment.
        With tblMessages.Columns.Add("ID", GetType(Integer))
            ' New rows count down from -1 until their save gives them the database's ID.
            .AutoIncrement = True
            ' The first new row gets -1 and the next gets -2. Update later overwrites each with
            ' the number read back from the database.
            .AutoIncrementSeed = -1
            .AutoIncrementStep = -1
        End With
        For Each name As String In Text_Columns
            ' The default of "" fills any text column a row is given no value for. A row added
            ' with four values, such as (Nothing, "Hello", "hi", "Msg_Blue"), gets params = ""
            ' rather than DBNull.
            tblMessages.Columns.Add(name, GetType(String)).DefaultValue = ""
        Next
        ' The key on ID lets Fill's LoadDataRow find a row already in the table and overwrite it,
        ' instead of adding a second row with the same ID.
        tblMessages.PrimaryKey = {tblMessages.Columns("ID")}
    End Sub
End Class

Namespace FBFBServerDataSetTableAdapters

    ''' <summary>Fills and saves tblMessages through Nickname_DB's connection to the database.</summary>
    Public Class tblMessagesTableAdapter
        Inherits ComponentModel.Component

        ''' <summary>
        ''' When False, Fill merges the database's rows into what the table already holds, matching
        ''' them by ID.
        ''' </summary>
        Public Property ClearBeforeFill As Boolean

        ''' <summary>
        ''' Returns how many rows the reader gave, which is not necessarily how many new rows the
        ''' table gained.
        ''' </summary>
        Public Function Fill(ByVal table As DataTable) As Integer
            If ClearBeforeFill Then table.Clear()
            ' Each command comes from Nickname_DB, so it runs on the connection that class keeps.
            Dim command = Nickname_DB.get_new_command()
            command.CommandText = "SELECT ID, [Text], Title, [Type], params FROM tblMessages"
            Dim reader = command.ExecuteReader()
            Dim n As Integer = 0
            While reader.Read()
                ' The values must follow the table's column order. Passing True accepts the row,
                ' so it loads as Unchanged and the next Update does not write it back.
                table.LoadDataRow(New Object() {reader("ID"), reader("Text"), reader("Title"), reader("Type"), reader("params")}, True)
                n += 1
            End While
            ' The reader is closed before the count is returned.
            reader.Close()
            Return n
        End Function

        ''' <summary>Writes the table's added, changed and deleted rows, and returns how many.</summary>
        Public Function Update(ByVal table As DataTable) As Integer
            ' Totals the rows each statement reports as affected. One edit, one delete and one
            ' insert make 3.
            Dim n As Integer = 0
            ' Deleted rows stay in Rows until AcceptChanges, so they are still met by this loop.
            For Each row As DataRow In table.Rows
                Dim command = Nickname_DB.get_new_command()
                Select Case row.RowState
                    Case DataRowState.Deleted
                        command.CommandText = "DELETE FROM tblMessages WHERE ID = ?"
                        ' A deleted row's current values cannot be read, so its ID is taken from
                        ' the Original version.
                        command.Parameters.AddWithValue("?", row("ID", DataRowVersion.Original))
                    Case DataRowState.Added, DataRowState.Modified
                        ' The "?" markers are bound by position: the four text values, then, for
                        ' UPDATE only, the ID for the WHERE clause.
                        command.CommandText = If(row.RowState = DataRowState.Added, _
                            "INSERT INTO tblMessages ([Text], Title, [Type], params) VALUES (?, ?, ?, ?)", _
                            "UPDATE tblMessages SET [Text] = ?, Title = ?, [Type] = ?, params = ? WHERE ID = ?")
                        ' The database's text columns take no nulls.
                        For Each name As String In FBFBServerDataSet.Text_Columns
                            ' Text_Columns lists the columns in the same order as the SQL, so each
                            ' value lands on its own marker.
                            command.Parameters.AddWithValue("?", If(IsDBNull(row(name)), "", row(name)))
                        Next
                        ' Added last because the WHERE marker comes after the four SET markers.
                        If row.RowState = DataRowState.Modified Then command.Parameters.AddWithValue("?", row("ID"))
                    Case Else
                        ' Unchanged or detached rows run no statement and add nothing to the
                        ' count.
                        Continue For
                End Select
                ' The statement must run before the ID lookup below, so that the inserted row is
                ' already in the table.
                n += command.ExecuteNonQuery()
                ' The negative ID of an inserted row is replaced with the table's largest ID, read
                ' straight after the insert. In the tests, inserts after rows 1 and 2 gave 3.
                If row.RowState = DataRowState.Added Then
                    command = Nickname_DB.get_new_command()
                    command.CommandText = "SELECT Max(ID) FROM tblMessages"
                    row("ID") = command.ExecuteScalar()
                End If
            Next
            ' Turns Deleted rows into removals and all other rows into Unchanged, so running
            ' Update again writes nothing.
            table.AcceptChanges()
            Return n
        End Function
    End Class
End Namespace
