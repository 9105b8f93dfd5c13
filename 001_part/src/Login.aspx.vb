Imports System.Configuration
Imports Npgsql

Partial Class Account_Login
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Does nothing on load, so the page only shows its controls until Button1 posts back and
    ''' trylogin runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    ''' <summary>
    ''' Handles the login button. It cleans the name and password, reads the matching login9 rows,
    ''' and handles each row in turn. A matching password on a row whose webo is true does four
    ''' things: it logs the entry to syslog, resets wiwwdeny to 0, runs the table-wide UPDATEs
    ''' below, and fills Session before redirecting. Any other row shows the error label, logs a
    ''' failed attempt, and either raises wiwwdeny or sets webo FALSE. When no row has that name,
    ''' only the label is set.
    ''' </summary>
    Protected Sub trylogin(sender As Object, e As EventArgs) Handles Button1.Click

        ' Each Replace below works on the result of the one before, so the order of the list
        ' matters. For example, "a-'-b" loses the quote first and becomes "a--b", and the later
        ' "--" step then gives "ab". Under the default Option Compare Binary, only the exact
        ' lower-case and upper-case spellings listed are removed, so "Select " is kept.
        Dim myname As String = Trim(TextBox1.Text)
        ' wiwwdeny and nono are filled from columns 3 and 4 of each row read. nono stays 0 when no
        ' row is found, but it is read only on the success path.
        Dim wiwwdeny, nono As Decimal
        nono = 0
        ' Strings.Replace returns Nothing when its input is zero-length. An empty or all-space
        ' name therefore becomes Nothing from here on, which is why the query parameter below maps
        ' Nothing back to "".
        myname = Replace(myname, "'", "")
        myname = Replace(myname, "»", "")
        myname = Replace(myname, "«", "")
        myname = Replace(myname, "--", "")
        myname = Replace(myname, "%", "")
        myname = Replace(myname, "*", "")
        ' " from" is removed only with its leading space, and "select ", "update " and "drop "
        ' only with their trailing space. A word at the start of the text, or one with no space
        ' next to it, stays.
        myname = Replace(myname, " from", "")
        myname = Replace(myname, " FROM", "")
        myname = Replace(myname, "select ", "")
        myname = Replace(myname, "SELECT ", "")
        myname = Replace(myname, "update ", "")
        myname = Replace(myname, "UPDATE ", "")
        myname = Replace(myname, "drop ", "")
        myname = Replace(myname, "DROP ", "")
        ' The password goes through the same trimming and removals. So the value compared with the
        ' stored psw is the processed input, and a stored psw that still holds any of the removed
        ' substrings can never equal it.
        Dim mypsw As String = Trim(TextBox2.Text)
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

        ' Each connection string comes from GetConnectionStringByName, which may return Nothing.
        ' The Using disposes this connection when the block ends, and that includes the exception
        ' Response.Redirect raises to end the request.
        Using connection As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
            ' Columns are read back by position, so this order (text, psw, webo, wiwwdeny, nono)
            ' must match the GetString, GetBoolean and GetDecimal calls in the loop.
            Dim commandstring0 As String = "SELECT text, psw, webo, wiwwdeny, nono FROM login9 where text = @name;"
            Dim command As NpgsqlCommand = New NpgsqlCommand(commandstring0, connection)
            ' If(myname, "") turns the Nothing that Replace gives for an empty name into an empty
            ' string.
            command.Parameters.AddWithValue("@name", If(myname, ""))
            connection.Open()

            Dim mypsw2 As String
            Dim webo As Boolean
            ' This reader keeps the first connection busy while the loop runs. An Npgsql
            ' connection cannot run a second command while a reader is open on it, so every write
            ' below opens its own new connection.
            Dim reader As NpgsqlDataReader = command.ExecuteReader()
            If reader.HasRows Then 'Проверка наличия строк в результатах запроса
                ' When several login9 rows share the same text, each is checked in turn. A failed
                ' row logs and updates the counter before the next row is read. A successful row
                ' redirects, which ends the request, so no later rows are processed.
                While reader.Read()
                    ' Writes to the process console, not to the page. The password column is
                    ' printed as "***" instead of its value.
                    Console.WriteLine(reader.GetString(0) & vbTab & "***" & vbTab & reader.GetBoolean(2) & vbTab & reader.GetDecimal(3) & vbTab & reader.GetDecimal(4))
                    ' The stored password is trimmed before comparing, so trailing spaces in the
                    ' column do not stop a match. In VB a Nothing input compares equal to "".
                    mypsw2 = Trim(reader.GetString(1))
                    webo = reader.GetBoolean(2)
                    wiwwdeny = reader.GetDecimal(3)
                    nono = reader.GetDecimal(4)

                    ' Both conditions must hold. A correct password on a row whose webo is false
                    ' goes to the Else branch and counts as a failed attempt there.
                    If mypsw2 = mypsw And webo = True Then
                        ' Only r1 to r30 are declared here. The readers for steps 31 to 36 are
                        ' declared inside their own blocks.
                        Dim r1, r2, r3, r4, r5, r6, r7, r8, r9, r10, r11, r12, r13, r14, r15, r16, r17, r18, r19, r20, r21, r22, r23, r24, r25, r26, r27, r28, r29, r30 As NpgsqlDataReader
                        Using connection1 As NpgsqlConnection = New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' The timestamp is the first ten characters of the current culture's
                            ' date string, then a space, then the long time string. That is only a
                            ' full date when the culture's date part is ten characters long. kl is
                            ' always TRUE, and only the user name is passed as a parameter.
                            Dim commandstring = "INSERT INTO syslog (dtime0,usr,inout,kl) VALUES ( '" & Left(Now.Date.ToString, 10) & " " & Now.ToLongTimeString & "',@name,'вход через веб-клиент',TRUE)"
                            Dim command1 As NpgsqlCommand = New NpgsqlCommand(commandstring, connection1)
                            command1.Parameters.AddWithValue("@name", myname)

                            connection1.Open()
                            ' ExecuteReader is used only to run the statement. Its reader is
                            ' closed at once without reading, and the same pattern repeats for
                            ' every UPDATE below.
                            r1 = command1.ExecuteReader()

                            r1.Close()
                            connection1.Close()
                        End Using

                        Using connection0 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' Resets the failure counter on success, so wiwwdeny counts failed
                            ' attempts since the last successful login.
                            Dim command0 As NpgsqlCommand = New NpgsqlCommand("UPDATE login9 SET wiwwdeny=0 where text = @name;", connection0)
                            command0.Parameters.AddWithValue("@name", myname)
                            connection0.Open()
                            command0.ExecuteNonQuery()
                        End Using

                        Using connection2 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' From here on, 35 UPDATEs each run on their own connection with no
                            ' shared transaction, and every statement affects every qualifying row
                            ' of its table on each successful login. If one statement throws, the
                            ' earlier ones stay applied, and the Session values and redirect below
                            ' are never reached. This first group of eight turns NULL into '' in
                            ' ish doppol1 to doppol4 and ndoppol1 to ndoppol4.
                            Dim command2 As NpgsqlCommand = New NpgsqlCommand("update ish set doppol1='' where doppol1 IS NULL;", connection2)
                            connection2.Open()
                            r2 = command2.ExecuteReader()
                            r2.Close()
                            connection2.Close()
                        End Using

                        Using connection3 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command3 As NpgsqlCommand = New NpgsqlCommand("update ish set ndoppol1='' where ndoppol1 IS NULL;", connection3)
                            connection3.Open()
                            r3 = command3.ExecuteReader()
                            r3.Close()
                            connection3.Close()
                        End Using

                        Using connection4 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command4 As NpgsqlCommand = New NpgsqlCommand("update ish set doppol2='' where doppol2 IS NULL;", connection4)
                            connection4.Open()
                            r4 = command4.ExecuteReader()
                            r4.Close()
                            connection4.Close()
                        End Using

                        Using connection5 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command5 As NpgsqlCommand = New NpgsqlCommand("update ish set ndoppol2='' where ndoppol2 IS NULL;", connection5)
                            connection5.Open()
                            r5 = command5.ExecuteReader()
                            r5.Close()
                            connection5.Close()
                        End Using

                        Using connection6 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command6 As NpgsqlCommand = New NpgsqlCommand("update ish set doppol3='' where doppol3 IS NULL;", connection6)
                            connection6.Open()
                            r6 = command6.ExecuteReader()
                            r6.Close()
                            connection6.Close()
                        End Using

                        Using connection7 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command7 As NpgsqlCommand = New NpgsqlCommand("update ish set ndoppol3='' where ndoppol3 IS NULL;", connection7)
                            connection7.Open()
                            r7 = command7.ExecuteReader()
                            r7.Close()
                            connection7.Close()
                        End Using

                        Using connection8 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command8 As NpgsqlCommand = New NpgsqlCommand("update ish set doppol4='' where doppol4 IS NULL;", connection8)
                            connection8.Open()
                            r8 = command8.ExecuteReader()
                            r8.Close()
                            connection8.Close()
                        End Using

                        Using connection9 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command9 As NpgsqlCommand = New NpgsqlCommand("update ish set ndoppol4='' where ndoppol4 IS NULL;", connection9)
                            connection9.Open()
                            r9 = command9.ExecuteReader()
                            r9.Close()
                            connection9.Close()
                        End Using

                        Using connection10 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' This group replaces values whose trimmed text equals the literal '.
                            ' .' (a dot, two spaces, a dot) with ''. LTRIM(RTRIM(...)) makes
                            ' surrounding spaces irrelevant to the match. PostgreSQL folds
                            ' unquoted identifiers to lower case, so Datt0 and datt0 name the same
                            ' column.
                            Dim command10 As NpgsqlCommand = New NpgsqlCommand("update vx set Datt0='' where LTRIM(RTRIM(datt0))='.  .';", connection10)
                            connection10.Open()
                            r10 = command10.ExecuteReader()
                            r10.Close()
                            connection10.Close()
                        End Using

                        Using connection11 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command11 As NpgsqlCommand = New NpgsqlCommand("update vx set Datish0='' where LTRIM(RTRIM(Datish0))='.  .';", connection11)
                            connection11.Open()
                            r11 = command11.ExecuteReader()
                            r11.Close()
                            connection11.Close()
                        End Using

                        Using connection12 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command12 As NpgsqlCommand = New NpgsqlCommand("update vx set dapo0='' where LTRIM(RTRIM(dapo0))='.  .';", connection12)
                            connection12.Open()
                            r12 = command12.ExecuteReader()
                            r12.Close()
                            connection12.Close()
                        End Using

                        Using connection13 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command13 As NpgsqlCommand = New NpgsqlCommand("update vx set Dresol0='' where LTRIM(RTRIM(Dresol0))='.  .';", connection13)
                            connection13.Open()
                            r13 = command13.ExecuteReader()
                            r13.Close()
                            connection13.Close()
                        End Using

                        Using connection14 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command14 As NpgsqlCommand = New NpgsqlCommand("update vx set Nashdat0='' where LTRIM(RTRIM(Nashdat0))='.  .';", connection14)
                            connection14.Open()
                            r14 = command14.ExecuteReader()
                            r14.Close()
                            connection14.Close()
                        End Using

                        Using connection15 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' The vx group covers eight columns: Datt0, Datish0, dapo0, Dresol0,
                            ' Nashdat0, dkk0, Dsnk0 and dakka0.
                            Dim command15 As NpgsqlCommand = New NpgsqlCommand("update vx set dkk0='' where LTRIM(RTRIM(dkk0))='.  .';", connection15)
                            connection15.Open()
                            r15 = command15.ExecuteReader()
                            r15.Close()
                            connection15.Close()
                        End Using

                        Using connection16 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command16 As NpgsqlCommand = New NpgsqlCommand("update vx set Dsnk0='' where LTRIM(RTRIM(Dsnk0))='.  .';", connection16)
                            connection16.Open()
                            r16 = command16.ExecuteReader()
                            r16.Close()
                            connection16.Close()
                        End Using

                        Using connection17 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command17 As NpgsqlCommand = New NpgsqlCommand("update vx set dakka0='' where LTRIM(RTRIM(dakka0))='.  .';", connection17)
                            connection17.Open()
                            r17 = command17.ExecuteReader()
                            r17.Close()
                            connection17.Close()
                        End Using

                        Using connection18 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' The same '.  .' clearing, now on six ish columns: Datt0, Dvxo0,
                            ' dpol0, Dsk0, datisp0 and dakka0.
                            Dim command18 As NpgsqlCommand = New NpgsqlCommand("update ish set Datt0='' where LTRIM(RTRIM(datt0))='.  .';", connection18)
                            connection18.Open()
                            r18 = command18.ExecuteReader()
                            r18.Close()
                            connection18.Close()
                        End Using

                        Using connection19 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command19 As NpgsqlCommand = New NpgsqlCommand("update ish set Dvxo0='' where LTRIM(RTRIM(Dvxo0))='.  .';", connection19)
                            connection19.Open()
                            r19 = command19.ExecuteReader()
                            r19.Close()
                            connection19.Close()
                        End Using

                        Using connection20 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command20 As NpgsqlCommand = New NpgsqlCommand("update ish set dpol0='' where LTRIM(RTRIM(dpol0))='.  .';", connection20)
                            connection20.Open()
                            r20 = command20.ExecuteReader()
                            r20.Close()
                            connection20.Close()
                        End Using

                        Using connection21 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command21 As NpgsqlCommand = New NpgsqlCommand("update ish set Dsk0='' where LTRIM(RTRIM(Dsk0))='.  .';", connection21)
                            connection21.Open()
                            r21 = command21.ExecuteReader()
                            r21.Close()
                            connection21.Close()
                        End Using

                        Using connection22 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command22 As NpgsqlCommand = New NpgsqlCommand("update ish set datisp0='' where LTRIM(RTRIM(datisp0))='.  .';", connection22)
                            connection22.Open()
                            r22 = command22.ExecuteReader()
                            r22.Close()
                            connection22.Close()
                        End Using

                        Using connection23 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command23 As NpgsqlCommand = New NpgsqlCommand("update ish set dakka0='' where LTRIM(RTRIM(dakka0))='.  .';", connection23)
                            connection23.Open()
                            r23 = command23.ExecuteReader()
                            r23.Close()
                            connection23.Close()
                        End Using

                        Using connection24 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' Five vnu columns follow: Datt0, dapo0, Dsk0, datisp0 and dakka0.
                            Dim command24 As NpgsqlCommand = New NpgsqlCommand("update vnu set Datt0='' where LTRIM(RTRIM(datt0))='.  .';", connection24)
                            connection24.Open()
                            r24 = command24.ExecuteReader()
                            r24.Close()
                            connection24.Close()
                        End Using

                        Using connection25 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command25 As NpgsqlCommand = New NpgsqlCommand("update vnu set dapo0='' where LTRIM(RTRIM(dapo0))='.  .';", connection25)
                            connection25.Open()
                            r25 = command25.ExecuteReader()
                            r25.Close()
                            connection25.Close()
                        End Using

                        Using connection26 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command26 As NpgsqlCommand = New NpgsqlCommand("update vnu set Dsk0='' where LTRIM(RTRIM(Dsk0))='.  .';", connection26)
                            connection26.Open()
                            r26 = command26.ExecuteReader()
                            r26.Close()
                            connection26.Close()
                        End Using

                        Using connection27 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command27 As NpgsqlCommand = New NpgsqlCommand("update vnu set datisp0='' where LTRIM(RTRIM(datisp0))='.  .';", connection27)
                            connection27.Open()
                            r27 = command27.ExecuteReader()
                            r27.Close()
                            connection27.Close()
                        End Using

                        Using connection28 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command28 As NpgsqlCommand = New NpgsqlCommand("update vnu set dakka0='' where LTRIM(RTRIM(dakka0))='.  .';", connection28)
                            connection28.Open()
                            r28 = command28.ExecuteReader()
                            r28.Close()
                            connection28.Close()
                        End Using

                        Using connection29 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' The last eight statements clear datres0 and srok0 in each of vxot1,
                            ' vxot2, vnot1 and vnot2.
                            Dim command29 As NpgsqlCommand = New NpgsqlCommand("update vxot1 set datres0='' where LTRIM(RTRIM(datres0))='.  .';", connection29)
                            connection29.Open()
                            r29 = command29.ExecuteReader()
                            r29.Close()
                            connection29.Close()
                        End Using

                        Using connection30 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command30 As NpgsqlCommand = New NpgsqlCommand("update vxot1 set srok0='' where LTRIM(RTRIM(srok0))='.  .';", connection30)
                            connection30.Open()
                            r30 = command30.ExecuteReader()
                            r30.Close()
                            connection30.Close()
                        End Using

                        Using connection31 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command31 As NpgsqlCommand = New NpgsqlCommand("update vxot2 set datres0='' where LTRIM(RTRIM(datres0))='.  .';", connection31)
                            connection31.Open()
                            ' From step 31 on, the reader is a local declared inside its own Using
                            ' block rather than one of r1 to r30. It is used the same way.
                            Dim r31 As NpgsqlDataReader = command31.ExecuteReader()
                            r31.Close()
                            connection31.Close()
                        End Using

                        Using connection32 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command32 As NpgsqlCommand = New NpgsqlCommand("update vxot2 set srok0='' where LTRIM(RTRIM(srok0))='.  .';", connection32)
                            connection32.Open()
                            Dim r32 As NpgsqlDataReader = command32.ExecuteReader()
                            r32.Close()
                            connection32.Close()
                        End Using

                        Using connection33 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command33 As NpgsqlCommand = New NpgsqlCommand("update vnot1 set datres0='' where LTRIM(RTRIM(datres0))='.  .';", connection33)
                            connection33.Open()
                            Dim r33 As NpgsqlDataReader = command33.ExecuteReader()
                            r33.Close()
                            connection33.Close()
                        End Using

                        Using connection34 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command34 As NpgsqlCommand = New NpgsqlCommand("update vnot1 set srok0='' where LTRIM(RTRIM(srok0))='.  .';", connection34)
                            connection34.Open()
                            Dim r34 As NpgsqlDataReader = command34.ExecuteReader()
                            r34.Close()
                            connection34.Close()
                        End Using

                        Using connection35 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command35 As NpgsqlCommand = New NpgsqlCommand("update vnot2 set datres0='' where LTRIM(RTRIM(datres0))='.  .';", connection35)
                            connection35.Open()
                            Dim r35 As NpgsqlDataReader = command35.ExecuteReader()
                            r35.Close()
                            connection35.Close()
                        End Using

                        Using connection36 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command36 As NpgsqlCommand = New NpgsqlCommand("update vnot2 set srok0='' where LTRIM(RTRIM(srok0))='.  .';", connection36)
                            connection36.Open()
                            Dim r36 As NpgsqlDataReader = command36.ExecuteReader()
                            r36.Close()
                            connection36.Close()
                        End Using

                        ' The session is filled only after every UPDATE above has succeeded.
                        ' identy gets "Yes", usverr gets the cleaned name, and usverrnom gets the
                        ' Decimal nono read from the matching row.
                        Session("identy") = "Yes"
                        Session("usverr") = myname
                        Session("usverrnom") = nono
                        ' Response.Redirect ends the response by throwing, so the reader.Close and
                        ' connection.Close at the end of the method are not run on this path. The
                        ' enclosing Using blocks still dispose the reader's connection.
                        Response.Redirect("~/Default.aspx")

                    Else
                        ' The same message is used for a wrong password, a disabled account and an
                        ' unknown name. The page cannot tell these cases apart.
                        Label1.Text = "Неправильные имя пользователя или пароль!"
                        Using connection4 As NpgsqlConnection = New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                            ' Same timestamp format as the success entry, with the failure text in
                            ' inout. It is written for every non-matching row, including rows
                            ' whose webo is already false.
                            Dim commandstring = "INSERT INTO syslog (dtime0,usr,inout,kl) VALUES ( '" + Left(Now.Date.ToString, 10) + " " + Now.ToLongTimeString + "',@name,'неудачная попытка входа через веб-клиент',TRUE)"
                            Dim command4 As NpgsqlCommand = New NpgsqlCommand(commandstring, connection4)
                            command4.Parameters.AddWithValue("@name", myname)

                            connection4.Open()
                            Dim r4 As NpgsqlDataReader
                            r4 = command4.ExecuteReader()

                            r4.Close()
                            connection4.Close()
                        End Using

                        ' The test uses the counter value read from this row, before any
                        ' increment. Starting from 0, failures one to four store 1, 2, 3 and 4.
                        ' The fifth failure sees 4 > 3 and sets webo FALSE while leaving the
                        ' counter at 4. From then on, every attempt fails through this branch and
                        ' sets webo FALSE again, and nothing in this method sets it back to true.
                        If wiwwdeny > 3 Then
                            Using connection5 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command5 As NpgsqlCommand = New NpgsqlCommand("UPDATE login9 SET webo=FALSE where text = @name;", connection5)
                                command5.Parameters.AddWithValue("@name", myname)
                                connection5.Open()
                                Dim r5 As NpgsqlDataReader = command5.ExecuteReader()
                                r5.Close()
                                connection5.Close()
                            End Using
                        Else
                            Using connection5 As New NpgsqlConnection(GetConnectionStringByName("DefaultConnection"))
                                ' Str puts a leading space before a non-negative number and always
                                ' uses "." as the decimal separator. For example, Str(2D) gives "
                                ' 2", so the SQL reads "wiwwdeny= 2".
                                Dim command5 As NpgsqlCommand = New NpgsqlCommand("UPDATE login9 SET wiwwdeny=" & Str(wiwwdeny + 1) & " where text = @name;", connection5)
                                command5.Parameters.AddWithValue("@name", myname)
                                connection5.Open()
                                Dim r5 As NpgsqlDataReader = command5.ExecuteReader()
                                r5.Close()
                                connection5.Close()
                            End Using
                        End If
                    End If
                End While

            Else
                ' An unknown name writes no syslog entry and changes no counter. The console line
                ' goes to the process output only.
                Console.WriteLine("No rows found.")
                Label1.Text = "Неправильные имя пользователя или пароль!"
            End If
            ' These lines run only after a failed row or when no row was found. The page then
            ' renders again with Label1 showing the error.
            reader.Close()
            connection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Looks up a named entry in the configuration file's connectionStrings section and returns its
    ''' ConnectionString. It returns Nothing when no entry has that name. The method is Shared and
    ''' keeps no state, so trylogin calls it again for each of its many connections, and each call
    ''' repeats the lookup for "DefaultConnection".
    ''' </summary>
    Private Shared Function GetConnectionStringByName(ByVal name As String) As String
        ' Assume failure.
        Dim connectionString As String = Nothing

        ' Look for the name in the connectionStrings section.
        Dim settings As ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings(name)

        ' If found, return the connection string.
        If Not settings Is Nothing Then
            connectionString = settings.ConnectionString
        End If

        Return connectionString
    End Function
End Class
