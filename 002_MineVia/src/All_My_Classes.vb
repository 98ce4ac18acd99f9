Imports System.Data.OleDb

''' <summary>
''' Static lookups and updates over tblUsers (one row per nickname) and tblUsersLocation (cookie and
''' IP rows per visitor).
''' </summary>
Public Class Nickname_DB

    ''' <summary>
    ''' One connection is opened on first use, kept open, and shared by every command. The database
    ''' path depends on the current working directory when that first call happens.
    ''' </summary>
    Private Shared connection As OleDbConnection = Nothing
    ''' <summary>
    ''' Each call returns a new command on the shared connection.
    ''' </summary>
    Public Shared Function get_new_command() As OleDbCommand

        If connection Is Nothing Then
            connection = New OleDbConnection()

            Dim strConnection As String

            ' Change the file path as needed
            ' (location of .mdb file).
            strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + System.IO.Directory.GetCurrentDirectory + "\data\FBFBServer.mdb"
            ' Every occurrence of "\asp" is removed from the path. For example,
            ' "C:\site\asp\data\FBFBServer.mdb" becomes "C:\site\data\FBFBServer.mdb".
            strConnection = strConnection.Replace("\asp", "")

            Dim Use_Java_DB As Boolean = True
            If Not Use_Java_DB Then strConnection = strConnection.Replace("il\www", "il")

            connection.ConnectionString = strConnection
            connection.Open()
        End If

        Dim command As OleDbCommand

        command = connection.CreateCommand()
        command.Connection = connection

        Return command
    End Function

    ''' <summary>
    ''' Only the first matching row is read. When there is no row, Nothing converts to False.
    ''' </summary>
    Public Shared Function Is_Male_by_Nickname(ByVal Nickname As String) As Boolean
        Dim command = Nickname_DB.get_new_command
        command.CommandText = "SELECT Is_Male FROM tblUsers where Nickname = ?"
        ' A Nothing nickname is searched as an empty string.
        command.Parameters.AddWithValue("?", If(Nickname, ""))
        Dim reader As OleDbDataReader = command.ExecuteReader()

        Dim db_Is_Male = Nothing
        If reader.HasRows Then
            reader.Read()

            db_Is_Male = reader.Item("Is_Male")
        End If
        reader.Close()

        Return db_Is_Male
    End Function

    ''' <summary>
    ''' Returns Object; the first active row's asp_cookie, or Nothing if none is found.
    ''' </summary>
    Public Shared Function get_asp_cookie_by_flash_cookie(ByVal flash_cookie As String)
        Dim command = Nickname_DB.get_new_command
        command.CommandText = "SELECT asp_cookie FROM tblUsersLocation Where flash_cookie = ? And Obsolete = 0"
        command.Parameters.AddWithValue("?", If(flash_cookie, ""))
        Dim reader As OleDbDataReader = command.ExecuteReader()

        If reader.HasRows Then
            reader.Read()
            Dim asp_cookie = reader.Item("asp_cookie")
            reader.Close()

            Return asp_cookie
        End If
        reader.Close()

        Return Nothing
    End Function

    Public Shared Function get_flash_cookie_by_asp_cookie(ByVal asp_cookie As String)
        Dim command = Nickname_DB.get_new_command
        ' Rows with an empty flash_cookie are skipped, so an asp-only row never yields "".
        command.CommandText = "SELECT flash_cookie FROM tblUsersLocation Where asp_cookie = ? And flash_cookie <> """" And Obsolete = 0"
        command.Parameters.AddWithValue("?", If(asp_cookie, ""))
        Dim reader As OleDbDataReader = command.ExecuteReader()

        If reader.HasRows Then
            reader.Read()
            Dim flash_cookie = reader.Item("flash_cookie")
            reader.Close()

            Return flash_cookie
        End If
        reader.Close()

        Return Nothing
    End Function

    Public Shared Function get_Nickname_by_ID(ByVal Id As String) As String
        Dim cmd = Nickname_DB.get_new_command()
        Dim sql As String = "SELECT Nickname FROM tblUsers where ID = ?"
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("?", If(Id, ""))
        Dim reader As OleDbDataReader = cmd.ExecuteReader()
        If reader.HasRows Then
            reader.Read()
            Dim Nickname As String = reader.Item("Nickname")
            reader.Close()

            Return Nickname
        End If
        reader.Close()
        Return Nothing
    End Function

    Public Shared Sub assign_Nickname(ByVal Nickname As String, ByVal ip_port As String, ByVal asp_cookie As String, ByVal flash_cookie As String)
        Dim IP = ip_port.Split(":")(0)

        Dim command As OleDbCommand
        Dim User_ID As Long
        Dim reader As OleDbDataReader
        ' The loop makes at most two passes. If the nickname is missing, the first pass inserts it
        ' and the next pass selects it back to get its ID.
        While True
            ''''''''''' clienr connected.
            command = Nickname_DB.get_new_command

            User_ID = 0
            command.CommandText = "SELECT ID FROM tblUsers Where Nickname = ?"
            command.Parameters.AddWithValue("?", If(Nickname, ""))
            reader = command.ExecuteReader()
            ''''', testing Unique name.
            If reader.HasRows Then
                reader.Read()
                User_ID = reader.Item("ID")

                ' Update IP.
                Dim command_update_IP = Nickname_DB.get_new_command()
                command_update_IP.CommandText = "Update tblUsers Set IP = ? Where Id = " & User_ID
                command_update_IP.Parameters.AddWithValue("?", IP)
                Dim n = command_update_IP.ExecuteNonQuery()

                ' Or, not OrElse, is used, so reader.Read() always runs. A second row for the same
                ' nickname counts as a duplicate even when the IP update succeeded.
                If n <> 1 Or reader.Read() Then ' the table tblUsers is not unique by name. not alright.
                    Throw New Exception("duplicate Nicknames in tblUsers: " & Nickname & ".")
                End If
                Exit While

            End If
            reader.Close()

            command = Nickname_DB.get_new_command()
            command.CommandText = "Insert Into tblUsers (IP, Nickname) Values (?, ?)"
            command.Parameters.AddWithValue("?", IP)
            command.Parameters.AddWithValue("?", If(Nickname, ""))
            command.ExecuteNonQuery()
        End While
        ' The reader of the pass that found the nickname is closed here.
        reader.Close()

        ' Handle Cookies table.
        Dim added As Boolean = add_New_User_Location_Row(User_ID, IP, asp_cookie, flash_cookie)

        If Not added Then


            ' This reuses the command from the last loop pass, so its parameters are cleared
            ' first. The row is matched by its cookies as add_New_User_Location_Row found it.
            ' Exactly one active location row must match, otherwise an exception is thrown.
            command.Parameters.Clear()
            command.CommandText = "Update tblUsersLocation Set User_ID = """ & User_ID & """ Where " & Cookies_Condition(command, asp_cookie, flash_cookie) & " And Obsolete = 0"
            Dim numrows = command.ExecuteNonQuery()
            If numrows <> 1 Then
                Throw New Exception("wrong number rows (" & numrows & ")" & ")returned from: " & command.CommandText)
            End If

        End If
    End Sub

    ''' <summary>
    ''' The row is kept but flagged. Every lookup filters on Obsolete = 0, so flagged rows are no
    ''' longer found.
    ''' </summary>
    Public Shared Sub Mark_Row_As_Obsolete_In_Users_Location(ByVal ID As Integer)
        Dim command = Nickname_DB.get_new_command
        command.CommandText = "Update tblUsersLocation Set Obsolete = """ & 1 & """ Where ID = " & ID
        command.ExecuteNonQuery()
    End Sub

    ''' If more than on row has te same flash_cookie, then all those rows will be marked as obsolete and then a new row will be opened(with current data in VB.net).
    Private Shared Function Mark_Obsolete_Rows(ByVal flash_cookie As String) As Integer
        Dim command = Nickname_DB.get_new_command

        command.CommandText = "Update tblUsersLocation Set Obsolete = 1 Where flash_cookie = ? And Obsolete = 0"
        command.Parameters.AddWithValue("?", If(flash_cookie, ""))
        Dim NumOfChanges = command.ExecuteNonQuery()
        If NumOfChanges > 1 Then
            Throw New Exception("too many obsolete rows.")
        End If
        Return NumOfChanges
    End Function

    ''' <summary>
    ''' The condition "(asp_cookie = ? Or flash_cookie = ?)" for the cookies given; an empty or
    ''' Nothing cookie is not matched. Their values are added to the command's parameters.
    ''' </summary>
    Private Shared Function Cookies_Condition(ByVal command As OleDbCommand, ByVal asp_cookie As String, ByVal flash_cookie As String) As String
        ' The literal False keeps the WHERE clause valid when only a flash cookie is given, as in
        ' "(False Or flash_cookie = ?)". Parameters are positional, so they must be added in this
        ' order: asp cookie first, then flash cookie.
        Dim asp_cookie_part = IIf(asp_cookie = "", "False", "asp_cookie = ?")
        Dim flash_cookie_part = IIf(flash_cookie = "", "", " Or flash_cookie = ?")
        If asp_cookie <> "" Then command.Parameters.AddWithValue("?", asp_cookie)
        If flash_cookie <> "" Then command.Parameters.AddWithValue("?", flash_cookie)
        Return "(" & asp_cookie_part & flash_cookie_part & ")"
    End Function

    ' IP parameter is just used for debugging.(if an error occured we can print the IP to the log file).
    ' Retruns true if a new row inserted. False if an existing row is found. 
    Private Shared Function add_New_User_Location_Row(ByVal User_ID As Integer, ByVal IP As String, ByVal asp_cookie As String, ByVal flash_cookie As String) As Boolean
        If asp_cookie = "" And flash_cookie = "" Then
            Throw New Exception("both asp_cookie and flash_cookie are empty.")
        End If

        Dim added_row As Boolean = False
        Dim command = Nickname_DB.get_new_command

        command.CommandText = "SELECT * FROM tblUsersLocation Where " & Cookies_Condition(command, asp_cookie, flash_cookie) & " And Obsolete = 0"
        Dim reader As OleDbDataReader = command.ExecuteReader()

        ' The first active row matching either cookie is kept. Its asp_cookie is overwritten when
        ' a different non-empty one arrives.
        If reader.Read() Then

            Dim db_asp_cookie As String = reader.Item("asp_cookie")
            If asp_cookie = "" OrElse asp_cookie = db_asp_cookie Then
                ' No need to update. 
            Else
                Dim db_ID = reader.Item("ID")
                '''update asp_cookie.
                command = Nickname_DB.get_new_command
                command.CommandText = "Update tblUsersLocation Set " & _
                                       "asp_cookie = ?" & _
                                      " Where ID = " & db_ID
                command.Parameters.AddWithValue("?", asp_cookie)
                Dim ret = command.ExecuteNonQuery
                If ret < 1 Then
                    Throw New Exception("Bug: Update asp_cookie failed.")
                End If
            End If

            ' A second matching row is deleted. Only the first row read is kept from this pass.
            If reader.Read() Then
                ''''' delete exising rows for the same user, except the first one(Reading column From the first one).
                Dim ID = reader.Item("ID")

                command = Nickname_DB.get_new_command
                command.CommandText = "Delete From tblUsersLocation Where id = " & ID
                Dim n = command.ExecuteNonQuery

                If n < 1 Then
                    Throw New Exception("Could not delete: " & command.CommandText)
                End If
            End If

            If flash_cookie Is Nothing Then
                ''''' Set existing flash_cookie instead of empty(""). 
                command = Nickname_DB.get_new_command
                command.CommandText = "SELECT flash_cookie FROM tblUsersLocation Where asp_cookie = ? And Obsolete = 0"
                command.Parameters.AddWithValue("?", If(asp_cookie, ""))

                Dim reader_ As OleDbDataReader = command.ExecuteReader()
                If reader_.Read() Then
                    flash_cookie = reader_.Item("flash_cookie")
                    If reader_.Read() Then
                        Throw New Exception("too many rows for: " & command.CommandText)
                    End If
                End If
                reader_.Close()

            End If

            added_row = False
        Else
            ' Before the insert, any active row with this flash cookie is retired, so at most one
            ' active row carries it. An empty flash cookie is no cookie, and retires nothing.
            If flash_cookie <> "" Then Mark_Obsolete_Rows(flash_cookie)

            command = Nickname_DB.get_new_command
            ' Each new row starts with Hits = 1. First_Seen is the text form of Now.
            command.CommandText = "Insert Into tblUsersLocation (User_ID, IP, asp_cookie, flash_cookie, Hits, First_Seen, Obsolete) " & _
                                  "Values (" & User_ID & ", ?, ?, ?, 1, """ & Now & """, """ & 0 & """)"
            command.Parameters.AddWithValue("?", If(IP, ""))
            command.Parameters.AddWithValue("?", If(asp_cookie, ""))
            command.Parameters.AddWithValue("?", If(flash_cookie, ""))
            Dim n = command.ExecuteNonQuery()
            If n <> 1 Then
                Throw New Exception("Insert Into tblUsersLocation failed.")
            End If

            added_row = True
        End If
        reader.Close()
        Return added_row
    End Function


    Public Function get_Nickname_by_ID(ByVal ID As Integer)
        Dim command = Nickname_DB.get_new_command
        command.CommandText = "SELECT Nickname FROM tblUsers WHERE ID = """ & ID & """"
        Dim reader As OleDbDataReader = command.ExecuteReader()
        If reader.HasRows Then
            reader.Read()

            Dim Nickname = reader.Item("Nickname")
            reader.Close()

            Return Nickname
        End If
        reader.Close()

        Return Nothing
    End Function

    Public Shared Function get_Nickname_by_ip_port(ByVal ip_port As String)
        Try
            ' Any failure, including an ip_port with no tab, returns Nothing.
            Return Manager_Main_Form.ht_by_ip_port.Item(ip_port).tab.Text
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    Public Shared Function get_Nickname_by_soc(ByVal ip_port As String)
        ' Failures here are not caught, so they reach the caller.
        Dim ti As Tab_Info = Manager_Main_Form.ht_by_ip_port.Item(ip_port)
        Return ti.tab.Text
    End Function

    Public Shared Function get_Nickname_by_asp_cookie(ByVal asp_cookie As String, Optional ByRef Nickname_Id As Integer = Nothing) As String
        Dim command = Nickname_DB.get_new_command
        ' Jet treats False as 0, which matches the other queries' Obsolete = 0.
        command.CommandText = "SELECT U.Nickname, U.ID FROM tblUsersLocation As UL Inner Join tblUsers As U On U.ID = UL.User_Id Where UL.asp_cookie = ? And UL.Obsolete=False"
        command.Parameters.AddWithValue("?", If(asp_cookie, ""))
        Dim reader As OleDbDataReader = command.ExecuteReader()

        If reader.HasRows Then
            reader.Read()
            Nickname_Id = reader.Item("ID")

            Dim Nickname = reader.Item("Nickname")
            reader.Close()

            Return Nickname
        End If
        reader.Close()

        Return Nothing
    End Function


    Public Function get_Nickname_by_flash_cookie(ByVal flash_cookie As String, Optional ByRef Nickname_Id As Integer = Nothing) As String
        Dim command = Nickname_DB.get_new_command
        command.CommandText = "SELECT U.Nickname, U.ID FROM tblUsersLocation As UL Inner Join tblUsers As U On U.ID = UL.User_Id Where UL.flash_cookie = ? And UL.Obsolete=False"
        command.Parameters.AddWithValue("?", If(flash_cookie, ""))
        Dim reader As OleDbDataReader = command.ExecuteReader()

        If reader.HasRows Then
            reader.Read()
            Nickname_Id = reader.Item("ID")

            Dim Nickname = reader.Item("Nickname")
            reader.Close()

            Return Nickname
        End If
        reader.Close()

        Return Nothing
    End Function

    Public Shared Function get_Nickname_by_Cookie(ByVal asp_cookie As String, ByVal flash_cookie As String, Optional ByRef Nickname_Id As Integer = Nothing)
        Dim Nickname As String = Nickname_DB.get_Nickname_by_asp_cookie(asp_cookie, Nickname_Id)
        ' Nothing compares equal to "" here, so a missing or empty nickname from the asp cookie
        ' falls through to the flash cookie lookup.
        If Nickname <> "" Then
            Return Nickname
        End If

        Dim db As New Nickname_DB
        Nickname = db.get_Nickname_by_flash_cookie(flash_cookie, Nickname_Id)

        Return Nickname
    End Function

    Private Shared Function get_UserID_by_Nickname(ByVal Nickname As String) As Integer
        Dim command = Nickname_DB.get_new_command
        command.CommandText = "SELECT ID FROM tblUsers WHERE Nickname = ?"
        command.Parameters.AddWithValue("?", If(Nickname, ""))
        Dim reader As OleDbDataReader = command.ExecuteReader()
        If reader.HasRows Then
            reader.Read()
            Dim User_ID = reader.Item("ID")
            reader.Close()

            Return User_ID
        End If
        reader.Close()

        ' Nothing converts to 0 in the Integer result.
        Return Nothing
    End Function

    ''' <summary>
    ''' add_New_User_Location_Row runs first. The hit count is updated only when it reports an
    ''' existing row instead of inserting one.
    ''' </summary>
    Private Shared Sub Update_User_Location_Hits(ByVal db_UserLocation_ID As Integer, ByVal User_ID As Integer, ByVal IP As String, ByVal asp_cookie As String, ByVal flash_cookie As String, ByVal db_Hits As Integer)
        '''Not added. should update Hits.
        ''''''Not Unique. (multiple cookie entries for the same user).
        Dim added As Boolean = add_New_User_Location_Row(User_ID, IP, asp_cookie, flash_cookie)
        Dim n As Integer
        If Not added Then ''''' add => Update Hits.
            Dim command = Nickname_DB.get_new_command
            Dim asp_cookie_part = IIf(asp_cookie = "", "", ", asp_cookie = ?")

            ' Hits is the old count plus one, so db_Hits 4 is written as Hits = 5. The flash
            ' cookie is set, and the row made active again, only when flash_cookie is non-empty.
            ' SET order must match the order the parameters are added.
            command.CommandText = "Update tblUsersLocation Set " & _
                         "User_ID = " & User_ID & _
                         ", Hits = " & db_Hits + 1 & _
                         asp_cookie_part & _
                         ", Last_Seen = """ & Now & """" & _
                         IIf(flash_cookie = "", "", ", flash_cookie = ?, Obsolete = 0") & _
                                " Where ID = " & db_UserLocation_ID ' Not asp_cookie, since it is an empty string(else Not added would be false). 
            If asp_cookie <> "" Then command.Parameters.AddWithValue("?", asp_cookie)
            If flash_cookie <> "" Then command.Parameters.AddWithValue("?", flash_cookie)
            n = command.ExecuteNonQuery
            If n <> 1 Then
                Throw New Exception("Bug: Update returned " & n & " rows and not one.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both cookies must be non-Nothing; an empty string means the cookie is absent. Rows are
    ''' cleaned up first and only then is the visitor's location row updated or added. The cleanup
    ''' needs both cookies present.
    ''' </summary>
    Public Shared Sub handle_Received_Cookie(ByVal IP As String, ByVal asp_cookie As String, ByVal flash_cookie As String, ByVal Nickname As String)
        If asp_cookie Is Nothing Then
            Throw New Exception("asp_cookie is Nothing.")
        End If
        If flash_cookie Is Nothing Then
            Throw New Exception("flash_cookie is Nothing.")
        End If


        ' Remove flash_cookie from all other rows.
        If flash_cookie <> "" And asp_cookie <> "" Then
            Dim cmd = Nickname_DB.get_new_command
            cmd.CommandText = "Select Count(Id) From tblUsersLocation Where flash_cookie = ? And Obsolete = 0"
            cmd.Parameters.AddWithValue("?", flash_cookie)
            Dim NumRowsWithFlashCookie = cmd.ExecuteScalar
            ' ExecuteScalar returns Object, so this comparison is late-bound.
            If NumRowsWithFlashCookie > 0 Then
                ' The flash cookie is already recorded, so rows holding this asp cookie with no
                ' flash cookie are dropped.
                cmd.CommandText = "Delete From tblUsersLocation Where flash_cookie = """" And asp_cookie = ?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", asp_cookie)
                cmd.ExecuteNonQuery()
            End If

            ' Active rows that have this flash cookie under a different non-empty asp cookie are
            ' retired. Rows with an empty asp_cookie are left alone.
            cmd.CommandText = "Select ID From tblUsersLocation Where asp_cookie <> '' And asp_cookie <> ? And flash_cookie = ? And Obsolete = 0"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", asp_cookie)
            cmd.Parameters.AddWithValue("?", flash_cookie)
            Dim reader = cmd.ExecuteReader
            While reader.Read()
                '''''' if admin login manually (without clicking on the face link in the applet, then we should save the flash_cookie(which he got from ashx) in the row which he gots from flash_cookie. 
                Dim ID As Integer = reader.Item("ID")
                Nickname_DB.Mark_Row_As_Obsolete_In_Users_Location(ID)

            End While
            reader.Close()

        End If

        ' With no nickname, the first row matching either cookie gets its hits updated. If no row
        ' matches, a row is added with User_ID 0.
        If Nickname Is Nothing Then
            ''''' no Nickname yet. 
            Dim command As OleDbCommand = Nickname_DB.get_new_command

            Dim asp_cookie_part = IIf(asp_cookie = "", "", "asp_cookie = ? Or ")

            command.CommandText = "SELECT ID, User_ID, Hits, asp_cookie, flash_cookie FROM tblUsersLocation WHERE (" & asp_cookie_part & " flash_cookie = ?) And Obsolete = 0"
            If asp_cookie <> "" Then command.Parameters.AddWithValue("?", asp_cookie)
            command.Parameters.AddWithValue("?", flash_cookie)
            Dim reader As OleDbDataReader = command.ExecuteReader()

            If reader.HasRows Then
                reader.Read()
                Dim db_UserLocation_ID As Integer = reader.Item("ID")
                Dim db_User_ID As Integer = reader.Item("User_ID")
                Dim db_Hits As Integer = reader.Item("Hits")
                Dim db_asp_cookie As String = reader.Item("asp_cookie")
                Dim db_flash_cookie As String = reader.Item("flash_cookie")

                ' Update row.
                Update_User_Location_Hits(db_UserLocation_ID, db_User_ID, IP, asp_cookie, flash_cookie, db_Hits)
                If reader.Read() Then
                    ''''''' there must not be two rows inside tblUsersLocation for a coookie.
                End If
            Else
                Dim added As Boolean = add_New_User_Location_Row(Nothing, IP, asp_cookie, flash_cookie)
                If Not added Then
                End If
            End If
            reader.Close()

        Else ' Nickname specified. 
            ' An unknown nickname gives 0 here, so the query below looks for User_ID 0.
            Dim User_ID = Nickname_DB.get_UserID_by_Nickname(Nickname)

            Dim command As OleDbCommand = Nickname_DB.get_new_command
            command.CommandText = "SELECT ID, Hits, IP, asp_cookie, flash_cookie FROM tblUsersLocation WHERE User_ID = " & User_ID & " And Obsolete = 0 And (flash_cookie = null Or flash_cookie = ?)"
            command.Parameters.AddWithValue("?", flash_cookie)
            Dim reader As OleDbDataReader = command.ExecuteReader()
            If reader.HasRows Then
                reader.Read()
                Dim db_UserLocation_ID As Integer = reader.Item("ID")
                Dim db_Hits As Integer = reader.Item("Hits")
                Dim db_IP As String = reader.Item("IP")
                Dim db_asp_cookie As String = reader.Item("asp_cookie")
                Dim db_flash_cookie As String = reader.Item("flash_cookie")

                ' A user may have only one active row for a given flash cookie.
                If reader.Read() Then
                    Throw New Exception("too many rows returned from: " & command.CommandText)
                End If

                ' A blank or unchanged asp cookie just counts a hit. A different one retires the
                ' row and starts a new one for the same user.
                If asp_cookie = "" Or asp_cookie = db_asp_cookie Then
                    Update_User_Location_Hits(db_UserLocation_ID, User_ID, IP, asp_cookie, flash_cookie, db_Hits)
                Else
                    ''''' if admin login manually (without clicking on the face link in the applet, then we should save the flash_cookie(which he got from ashx) in the row which he gots from flash_cookie. 
                    Nickname_DB.Mark_Row_As_Obsolete_In_Users_Location(db_UserLocation_ID)
                    Nickname_DB.add_New_User_Location_Row(User_ID, IP, asp_cookie, flash_cookie)
                End If

            Else
                add_New_User_Location_Row(User_ID, IP, asp_cookie, flash_cookie)

            End If
            reader.Close()
        End If

    End Sub

End Class

''' <summary>
''' Per-tab state for one open conversation, keyed by ip_port in Manager_Main_Form.ht_by_ip_port.
''' </summary>
Public Class Tab_Info
    Public tab As TabPage
    Public bg_col As Color
    Public text_box As TextBox
    Public red_blick As Boolean = False
    Public red_blick_count As Short = 0
    Public green_blick As Boolean = False
    Public has_critic_data As Boolean = False
    Public has_unread_message As Boolean = False
    Public last_ping As DateTime = Now
    Public force_sent As Boolean = False 'For avoid doing some time-consuming calculations again and again inside a loop.
    Public ip_port As String
    Public closed As Boolean = False

    Public asp_cookie As String
    Public flash_cookie As String

    Public Sub New(ByVal ip_port As String, ByVal tab As TabPage, ByVal bg_col As Color, ByVal tb As TextBox, ByVal Nickname As String)
        Me.ip_port = ip_port
        Me.tab = tab
        Me.bg_col = bg_col
        Me.text_box = tb
    End Sub
End Class

Public Class Utils

    ''' <summary>
    ''' A fixed en-US culture keeps the month abbreviations in English whatever the machine's
    ''' culture.
    ''' </summary>
    Private Shared EngFormat As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-us")
    Public Shared Function CurDateTimeString() As String
        ' Day without a leading zero, abbreviated month, two-digit year, 24-hour time.
        Return DateTime.Now.ToString("d MMM yy HH:mm", EngFormat)
    End Function

    Public Shared Function CurTimeString() As String
        ' The current culture is used here; HH gives 24-hour time.
        Return DateTime.Now.ToString("HH:mm:ss")
    End Function

    Public Shared Sub ShowMessageBoxAtPointer(ByVal txt As String)
        ' The warning box uses right-to-left reading and alignment with an empty caption.
        MessageBox.Show(txt, "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, _
      MessageBoxOptions.RightAlign Or MessageBoxOptions.RtlReading, False)
    End Sub

    Public Shared Sub ScrollTextboxToBottom(ByVal tb As TextBox)
        ' Moving the caret to the end with nothing selected makes ScrollToCaret show the last
        ' line.
        tb.SelectionStart = tb.Text.Length
        tb.SelectionLength = 0
        tb.ScrollToCaret()
    End Sub

    Public Shared Function Is_IP(ByVal ip As String) As Boolean
        Dim reg = "^[0-9]+\.[0-9]+\.[0-9]+\.[0-9]+$"
        If System.Text.RegularExpressions.Regex.IsMatch(ip, reg) Then

            Return True
        End If

        Return False
    End Function
End Class
