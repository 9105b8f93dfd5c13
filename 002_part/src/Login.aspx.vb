Imports System.Data.SqlClient
Imports System.Configuration

Partial Class Account_Login
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Empty, so all of the page's logic runs in trylogin when Button1 is clicked.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
    ''' <summary>
    ''' Handles the login button. It filters both text boxes and reads every login9 row whose text
    ''' column equals the filtered name. For each row it either completes a login (audit entry,
    ''' counter reset, table cleanup, session, redirect) or records a failed attempt and advances
    ''' the lockout counter. On failure the page label is the only feedback; on success the page is
    ''' left through the redirect.
    ''' </summary>
    Protected Sub trylogin(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim myname As String
        ' The name is trimmed, then passed through a fixed chain of Replace calls, each deleting
        ' every occurrence of one sequence. The result is used for the lookup, both audit entries,
        ' the counter updates and the session, so all of them see the same filtered value.
        ' Example: " ad'min " becomes "ad'min" after Trim and "admin" after the next line.
        myname = Trim(TextBox1.Text)
        myname = Replace(myname, "'", "")
        myname = Replace(myname, "»", "")
        myname = Replace(myname, "«", "")
        ' Each Replace works on the text the previous steps left, so order matters. Example: "-'-"
        ' loses its quote above and becomes "--", which this step then removes, leaving "".
        myname = Replace(myname, "--", "")
        myname = Replace(myname, "%", "")
        myname = Replace(myname, "*", "")
        ' Only the lower- and upper-case spellings listed here are targeted, and each includes its
        ' space. After Trim, a keyword at the very start of the name has no leading space, so it
        ' does not match " from".
        myname = Replace(myname, " from", "")
        myname = Replace(myname, " FROM", "")
        myname = Replace(myname, "select ", "")
        myname = Replace(myname, "SELECT ", "")
        myname = Replace(myname, "update ", "")
        myname = Replace(myname, "UPDATE ", "")
        myname = Replace(myname, "drop ", "")
        myname = Replace(myname, "DROP ", "")

        Dim mypsw As String
        ' The password goes through exactly the same trim-and-delete chain as the name. The stored
        ' password is only trimmed when it is read below, so a login can match only when the
        ' stored value contains none of the deleted sequences.
        mypsw = Trim(TextBox2.Text)
        mypsw = Replace(mypsw, "'", "")
        mypsw = Replace(mypsw, "»", "")
        mypsw = Replace(mypsw, "«", "")
        mypsw = Replace(mypsw, "--", "")
        mypsw = Replace(mypsw, "%", "")
        mypsw = Replace(mypsw, "*", "")
        mypsw = Replace(mypsw, " from", "")
        mypsw = Replace(mypsw, " FROM", "")
        mypsw = Replace(mypsw, "select ", "")
        mypsw = Replace(mypsw, "SELECT ", "")
        mypsw = Replace(mypsw, "update ", "")
        mypsw = Replace(mypsw, "UPDATE ", "")
        mypsw = Replace(mypsw, "drop ", "")
        mypsw = Replace(mypsw, "DROP ", "")

        ' These hold the current row's stored password, its enabled flag and its failed-attempt
        ' count. They are overwritten for every row the loop reads, so the failure branch always
        ' uses the count of the row just read.
        Dim mypsw2 As String
        Dim webo As Boolean
        Dim wiwwdeny As Decimal
        ' Every database step opens its own connection from the DefaultConnection entry. This
        ' outer connection keeps its reader open while the nested statements run on separate
        ' connections, so the nested work does not wait for the reader to close.
        Using connection As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            ' The columns are read by position 0 to 3 with typed getters, so the SELECT order is
            ' fixed. psw must be a string column, webo a bit column and wiwwdeny a decimal or
            ' numeric column, and a NULL in any of them makes its getter throw.
            Dim command As New SqlCommand("SELECT text, psw, webo, wiwwdeny FROM login9 where text = @text;", connection)
            ' The name is sent as a parameter. The If turns a Nothing name into an empty string;
            ' VB's Replace returns Nothing for an empty input, for example when the box held only
            ' spaces.
            command.Parameters.AddWithValue("@text", If(myname, ""))
            connection.Open()
            Dim reader As SqlDataReader = command.ExecuteReader()
            ' For an unknown name, the final else branch only sets the failure message. No audit
            ' row is written and no counter changes, because there is no row to update.
            If reader.HasRows Then
                ' Each row with this name is handled separately. With duplicate names, a
                ' non-matching row logs a failure and bumps the count of every row with that name
                ' before a later matching row can log the user in.
                While reader.Read()
                    ' Writes to the process console, not the page, and shows the password column
                    ' as *** instead of its value.
                    Console.WriteLine(reader.GetString(0) & vbTab & "***" & vbTab & reader.GetBoolean(2) & vbTab & reader.GetDecimal(3))
                    ' Trimming the stored value makes leading or trailing spaces in the column,
                    ' such as padding, irrelevant to the comparison.
                    mypsw2 = Trim(reader.GetString(1))
                    webo = reader.GetBoolean(2)
                    wiwwdeny = reader.GetDecimal(3)
                    ' Success needs both an exact match with the trimmed stored password and webo
                    ' being true. A disabled account therefore goes to the failure branch even
                    ' with the right password, and that attempt is logged as a failure.
                    If mypsw2 = mypsw And webo Then
                        ' The audit insert runs first, so a successful login is recorded even if a
                        ' later cleanup statement throws and the redirect never happens.
                        Using connectionServer9 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer9 As SqlCommand
                            ' Only the user is a parameter. The timestamp is built as text: the
                            ' first ten characters of the server's current date string, whose
                            ' format depends on the server culture, then a space and the long time
                            ' string. The database must be able to convert that text into dtime0.
                            ' The fixed text records the event kind, and kl is set to 1.
                            commandServer9 = New SqlCommand("INSERT INTO syslog (dtime0,usr,inout,kl) VALUES ( '" & Left(Now.Date.ToString, 10) & " " & Now.ToLongTimeString & "',@usr,'вход через веб-клиент',1)", connectionServer9)
                            commandServer9.Parameters.AddWithValue("@usr", myname)
                            connectionServer9.Open()
                            ' ExecuteReader also runs statements that return no rows. The reader
                            ' is closed at once because only the side effect matters.
                            Dim readerServer9 As SqlDataReader = commandServer9.ExecuteReader()
                            readerServer9.Close()
                            connectionServer9.Close()
                        End Using
                        Using connectionServer0 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' A correct login clears the failed-attempt count for every login9 row
                            ' with this name, so the lockout below counts only failures since the
                            ' last success.
                            Dim commandServer0 As New SqlCommand("UPDATE login9 SET wiwwdeny=0 where text = @text;", connectionServer0)
                            commandServer0.Parameters.AddWithValue("@text", myname)
                            connectionServer0.Open()
                            commandServer0.ExecuteNonQuery()
                        End Using

                        ' From here to the session assignment, each block empties one column in
                        ' one table (vx, [is], vnu, vxot1, vxot2, vnot1, vnot2) wherever its
                        ' trimmed value equals the literal '.  .'. These statements cover whole
                        ' tables, not just this user, and run on every successful login, one after
                        ' another, each on its own connection.
                        Using connectionServer10 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' Only outer spaces are trimmed, so the two inner spaces must match
                            ' exactly. Example: ' .  . ' is emptied, but '. .' with one inner
                            ' space is left as is.
                            Dim commandServer10 As New SqlCommand("update vx set Datt0='' where LTRIM(RTRIM(datt0))='.  .';", connectionServer10)
                            connectionServer10.Open()
                            Dim readerServer10 As SqlDataReader = commandServer10.ExecuteReader()
                            readerServer10.Close()
                            connectionServer10.Close()
                        End Using
                        Using connectionServer11 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer11 As New SqlCommand("update vx set Datish0='' where LTRIM(RTRIM(Datish0))='.  .';", connectionServer11)
                            connectionServer11.Open()
                            Dim readerServer11 As SqlDataReader = commandServer11.ExecuteReader()
                            readerServer11.Close()
                            connectionServer11.Close()
                        End Using
                        Using connectionServer12 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer12 As New SqlCommand("update vx set dapo0='' where LTRIM(RTRIM(dapo0))='.  .';", connectionServer12)
                            connectionServer12.Open()
                            Dim readerServer12 As SqlDataReader = commandServer12.ExecuteReader()
                            readerServer12.Close()
                            connectionServer12.Close()
                        End Using
                        Using connectionServer13 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer13 As New SqlCommand("update vx set Dresol0='' where LTRIM(RTRIM(Dresol0))='.  .';", connectionServer13)
                            connectionServer13.Open()
                            Dim readerServer13 As SqlDataReader = commandServer13.ExecuteReader()
                            readerServer13.Close()
                            connectionServer13.Close()
                        End Using
                        Using connectionServer14 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer14 As New SqlCommand("update vx set Nashdat0='' where LTRIM(RTRIM(Nashdat0))='.  .';", connectionServer14)
                            connectionServer14.Open()
                            Dim readerServer14 As SqlDataReader = commandServer14.ExecuteReader()
                            readerServer14.Close()
                            connectionServer14.Close()
                        End Using
                        Using connectionServer15 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer15 As New SqlCommand("update vx set dkk0='' where LTRIM(RTRIM(dkk0))='.  .';", connectionServer15)
                            connectionServer15.Open()
                            Dim readerServer15 As SqlDataReader = commandServer15.ExecuteReader()
                            readerServer15.Close()
                            connectionServer15.Close()
                        End Using
                        Using connectionServer16 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer16 As New SqlCommand("update vx set Dsnk0='' where LTRIM(RTRIM(Dsnk0))='.  .';", connectionServer16)
                            connectionServer16.Open()
                            Dim readerServer16 As SqlDataReader = commandServer16.ExecuteReader()
                            readerServer16.Close()
                            connectionServer16.Close()
                        End Using
                        Using connectionServer17 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer17 As New SqlCommand("update vx set dakka0='' where LTRIM(RTRIM(dakka0))='.  .';", connectionServer17)
                            connectionServer17.Open()
                            Dim readerServer17 As SqlDataReader = commandServer17.ExecuteReader()
                            readerServer17.Close()
                            connectionServer17.Close()
                        End Using
                        Using connectionServer18 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' The table name is bracketed because IS is a reserved word in T-SQL.
                            Dim commandServer18 As New SqlCommand("update [is] set Datt0='' where LTRIM(RTRIM(datt0))='.  .';", connectionServer18)
                            connectionServer18.Open()
                            Dim readerServer18 As SqlDataReader = commandServer18.ExecuteReader()
                            readerServer18.Close()
                            connectionServer18.Close()
                        End Using
                        Using connectionServer19 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer19 As New SqlCommand("update [is] set Dvxo0='' where LTRIM(RTRIM(Dvxo0))='.  .';", connectionServer19)
                            connectionServer19.Open()
                            Dim readerServer19 As SqlDataReader = commandServer19.ExecuteReader()
                            readerServer19.Close()
                            connectionServer19.Close()
                        End Using
                        Using connectionServer1A As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer1A As New SqlCommand("update [is] set dpol0='' where LTRIM(RTRIM(dpol0))='.  .';", connectionServer1A)
                            connectionServer1A.Open()
                            Dim readerServer1A As SqlDataReader = commandServer1A.ExecuteReader()
                            readerServer1A.Close()
                            connectionServer1A.Close()
                        End Using
                        Using connectionServer1B As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer1B As New SqlCommand("update [is] set Dsk0='' where LTRIM(RTRIM(Dsk0))='.  .';", connectionServer1B)
                            connectionServer1B.Open()
                            Dim readerServer1B As SqlDataReader = commandServer1B.ExecuteReader()
                            readerServer1B.Close()
                            connectionServer1B.Close()
                        End Using
                        Using connectionServer1C As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer1C As New SqlCommand("update [is] set datisp0='' where LTRIM(RTRIM(datisp0))='.  .';", connectionServer1C)
                            connectionServer1C.Open()
                            Dim readerServer1C As SqlDataReader = commandServer1C.ExecuteReader()
                            readerServer1C.Close()
                            connectionServer1C.Close()
                        End Using
                        Using connectionServer1D As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer1D As New SqlCommand("update [is] set dakka0='' where LTRIM(RTRIM(dakka0))='.  .';", connectionServer1D)
                            connectionServer1D.Open()
                            Dim readerServer1D As SqlDataReader = commandServer1D.ExecuteReader()
                            readerServer1D.Close()
                            connectionServer1D.Close()
                        End Using

                        Using connectionServer20 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer20 As New SqlCommand("update vnu set Datt0='' where LTRIM(RTRIM(datt0))='.  .';", connectionServer20)
                            connectionServer20.Open()
                            Dim readerServer20 As SqlDataReader = commandServer20.ExecuteReader()
                            readerServer20.Close()
                            connectionServer20.Close()
                        End Using
                        Using connectionServer21 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer21 As New SqlCommand("update vnu set dapo0='' where LTRIM(RTRIM(dapo0))='.  .';", connectionServer21)
                            connectionServer21.Open()
                            Dim readerServer21 As SqlDataReader = commandServer21.ExecuteReader()
                            readerServer21.Close()
                            connectionServer21.Close()
                        End Using
                        Using connectionServer22 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer22 As New SqlCommand("update vnu set Dsk0='' where LTRIM(RTRIM(Dsk0))='.  .';", connectionServer22)
                            connectionServer22.Open()
                            Dim readerServer22 As SqlDataReader = commandServer22.ExecuteReader()
                            readerServer22.Close()
                            connectionServer22.Close()
                        End Using
                        Using connectionServer23 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer23 As New SqlCommand("update vnu set datisp0='' where LTRIM(RTRIM(datisp0))='.  .';", connectionServer23)
                            connectionServer23.Open()
                            Dim readerServer23 As SqlDataReader = commandServer23.ExecuteReader()
                            readerServer23.Close()
                            connectionServer23.Close()
                        End Using
                        Using connectionServer24 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer24 As New SqlCommand("update vnu set dakka0='' where LTRIM(RTRIM(dakka0))='.  .';", connectionServer24)
                            connectionServer24.Open()
                            Dim readerServer24 As SqlDataReader = commandServer24.ExecuteReader()
                            readerServer24.Close()
                            connectionServer24.Close()
                        End Using

                        ' The four report-style tables vxot1, vxot2, vnot1 and vnot2 each get the
                        ' same cleanup on datres0 and srok0 only.
                        Using connectionServer25 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer25 As New SqlCommand("update vxot1 set datres0='' where LTRIM(RTRIM(datres0))='.  .';", connectionServer25)
                            connectionServer25.Open()
                            Dim readerServer25 As SqlDataReader = commandServer25.ExecuteReader()
                            readerServer25.Close()
                            connectionServer25.Close()
                        End Using
                        Using connectionServer26 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer26 As New SqlCommand("update vxot1 set srok0='' where LTRIM(RTRIM(srok0))='.  .';", connectionServer26)
                            connectionServer26.Open()
                            Dim readerServer26 As SqlDataReader = commandServer26.ExecuteReader()
                            readerServer26.Close()
                            connectionServer26.Close()
                        End Using
                        Using connectionServer27 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer27 As New SqlCommand("update vxot2 set datres0='' where LTRIM(RTRIM(datres0))='.  .';", connectionServer27)
                            connectionServer27.Open()
                            Dim readerServer27 As SqlDataReader = commandServer27.ExecuteReader()
                            readerServer27.Close()
                            connectionServer27.Close()
                        End Using
                        Using connectionServer28 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer28 As New SqlCommand("update vxot2 set srok0='' where LTRIM(RTRIM(srok0))='.  .';", connectionServer28)
                            connectionServer28.Open()
                            Dim readerServer28 As SqlDataReader = commandServer28.ExecuteReader()
                            readerServer28.Close()
                            connectionServer28.Close()
                        End Using
                        Using connectionServer29 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer29 As New SqlCommand("update vnot1 set datres0='' where LTRIM(RTRIM(datres0))='.  .';", connectionServer29)
                            connectionServer29.Open()
                            Dim readerServer29 As SqlDataReader = commandServer29.ExecuteReader()
                            readerServer29.Close()
                            connectionServer29.Close()
                        End Using
                        Using connectionServer2A As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer2A As New SqlCommand("update vnot1 set srok0='' where LTRIM(RTRIM(srok0))='.  .';", connectionServer2A)
                            connectionServer2A.Open()
                            Dim readerServer2A As SqlDataReader = commandServer2A.ExecuteReader()
                            readerServer2A.Close()
                            connectionServer2A.Close()
                        End Using
                        Using connectionServer2B As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer2B As New SqlCommand("update vnot2 set datres0='' where LTRIM(RTRIM(datres0))='.  .';", connectionServer2B)
                            connectionServer2B.Open()
                            Dim readerServer2B As SqlDataReader = commandServer2B.ExecuteReader()
                            readerServer2B.Close()
                            connectionServer2B.Close()
                        End Using
                        Using connectionServer2C As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer2C As New SqlCommand("update vnot2 set srok0='' where LTRIM(RTRIM(srok0))='.  .';", connectionServer2C)
                            connectionServer2C.Open()
                            Dim readerServer2C As SqlDataReader = commandServer2C.ExecuteReader()
                            readerServer2C.Close()
                            connectionServer2C.Close()
                        End Using
                        ' The session values are set only after every statement above has
                        ' succeeded; an exception above leaves the handler with the session
                        ' untouched. "usverr" receives the filtered name, not the raw text box
                        ' value.
                        Session("identy") = "Yes"
                        Session("usverr") = myname
                        ' The one-argument Redirect ends the response, so the loop does not reach
                        ' further rows and the reader.Close after the loop is skipped. The Using
                        ' blocks still dispose their connections as control leaves them.
                        Response.Redirect("~/Default.aspx")
                        'если пароль правильный, то переход на default страницу, определяющую веб-сервис
                    Else
                        ' This is the same message as for an unknown name, so the page does not
                        ' say whether the name or the password was wrong.
                        Label1.Text = "Неправильные имя пользователя или пароль!"
                        Using connectionServer9 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim commandServer9 As SqlCommand
                            ' The timestamp is built the same way as in the success entry and only
                            ' the event text differs, so both outcomes share one syslog layout.
                            commandServer9 = New SqlCommand("INSERT INTO syslog (dtime0,usr,inout,kl) VALUES ( '" & Left(Now.Date.ToString, 10) & " " & Now.ToLongTimeString & "',@usr,'неудачная попытка входа через веб-клиент',1)", connectionServer9)
                            commandServer9.Parameters.AddWithValue("@usr", myname)
                            connectionServer9.Open()
                            Dim readerServer9 As SqlDataReader = commandServer9.ExecuteReader()
                            readerServer9.Close()
                            connectionServer9.Close()
                        End Using
                        ' The lockout uses the count read before this attempt. Starting from 0,
                        ' failures raise it to 1, 2, 3 and then 4. The next failure finds 4, which
                        ' is greater than 3, and sets webo to 0 instead of incrementing. From then
                        ' on even the right password fails, and each further failure sets webo to
                        ' 0 again, since the count stays at 4.
                        If wiwwdeny > 3 Then
                            Using connectionServer As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                ' Like the counter updates, this affects every row with this name.
                                Dim commandServer As New SqlCommand("UPDATE login9 SET webo=0 where text = @text;", connectionServer)
                                commandServer.Parameters.AddWithValue("@text", myname)
                                connectionServer.Open()
                                Dim readerServer As SqlDataReader = commandServer.ExecuteReader()
                                readerServer.Close()
                                connectionServer.Close()
                            End Using
                        Else
                            Using connectionServer1 As New SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                ' Str formats the new count with a leading space for non-negative
                                ' numbers and a period as the decimal separator regardless of
                                ' culture. Example: a stored 2 becomes " 3", which goes straight
                                ' into the SQL as a numeric literal.
                                Dim commandServer1 As New SqlCommand("UPDATE login9 SET wiwwdeny=" & Str(wiwwdeny + 1) & " where text = @text;", connectionServer1)
                                commandServer1.Parameters.AddWithValue("@text", myname)
                                connectionServer1.Open()
                                Dim readerServer1 As SqlDataReader = commandServer1.ExecuteReader()
                                readerServer1.Close()
                                connectionServer1.Close()
                            End Using
                        End If
                    End If
                End While
            Else
                ' This output goes to the console only; the user sees the label text set next.
                Console.WriteLine("No rows found.")
                Label1.Text = "Неправильные имя пользователя или пароль!"
            End If
            ' Reached only when no redirect happened: the name was unknown, or every row for it
            ' failed.
            reader.Close()
            connection.Close()
        End Using


    End Sub
    ''' <summary>
    ''' Looks up a named entry in the application's connectionStrings configuration; every
    ''' connection on this page asks for "DefaultConnection".
    ''' </summary>
    Private Shared Function GetConnectionStringByName(name As String) As String
        ' Assume failure.
        Dim returnValue As String = Nothing

        ' Look for the name in the connectionStrings section.
        Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(name)

        ' If found, return the connection string.
        If Not settings Is Nothing Then
            ' The configured string is returned as is, without checks.
            returnValue = settings.ConnectionString
        End If

        ' Returns Nothing when the name is not configured. A SqlConnection built from that fails
        ' when Open is called, so the login handler throws before any query runs.
        Return returnValue
    End Function
End Class
