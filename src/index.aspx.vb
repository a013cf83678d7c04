Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls

''' <summary>
''' Login page. On first load it refills the user name from cookies. On the button click it checks
''' the name and password against the Contacts table, records an ADMIN row in the sessions table
''' that verifyadmin later requires, sets or clears the remember-me cookies, and redirects to the
''' page chosen by the checks.
''' </summary>
Public Class index
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim pwremembercookie As HttpCookie
        Dim textbox12cookie As HttpCookie

        ' Cookies are applied only on the first request; on postbacks the boxes keep what the user
        ' typed.
        If Me.IsPostBack = False Then
            ' Retrieve the User Name from the cookie if it exists.  Otherwise, leave 
            '  the textbox blank:
            Dim myCookies As HttpCookieCollection = Request.Cookies
            pwremembercookie = myCookies("PWRemember")
            textbox12cookie = myCookies("TextBox12")

            ' There is no PWRemember cookie, which is also the case after a login without
            ' remember-me because that login expires it, so the form starts empty.
            If IsNothing(pwremembercookie) = True Then
                login.Text = ""
                psword.Text = ""
                CheckBox1.Checked = False
            Else

                ' "F" means remember-me was turned off, so the stored user name is ignored even if
                ' a TextBox12 cookie is still present.
                If pwremembercookie.Value = "F" Then
                    login.Text = ""
                    psword.Text = ""
                    CheckBox1.Checked = False
                Else
                    ' Remember-me is on but the name cookie is gone, so there is nothing to fill.
                    If IsNothing(textbox12cookie) = True Then
                        login.Text = ""
                        psword.Text = ""
                        CheckBox1.Checked = False
                    Else
                        ' Only the user name is restored; the password box is never filled from a
                        ' cookie.
                        login.Text = textbox12cookie.Value

                        psword.TextMode = TextBoxMode.Password

                        ' "Y" is what the login handler writes, and "T" is also accepted. Any
                        ' other value, for example "N", still restores the name but leaves the box
                        ' unchecked.
                        If pwremembercookie.Value = "Y" Or pwremembercookie.Value = "T" Then
                            CheckBox1.Checked = True
                        Else
                            CheckBox1.Checked = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    Private Sub button1_ServerClick(sender As Object, e As EventArgs) Handles button1.ServerClick

        Dim str As String
        str = ""

        Dim Mycnn As System.Data.SqlClient.SqlConnection
        ' The connection string comes from application state under SqlConnection1, the same key
        ' verifyadmin uses.
        Mycnn = New System.Data.SqlClient.SqlConnection(Application.Get("SqlConnection1"))

        Dim rdr As SqlDataReader
        Dim cmd As SqlCommand

        Dim cmd2 As SqlCommand


        Dim textbox22cookie As HttpCookie
        Dim textbox12cookie As HttpCookie

        Dim pwremembercookie As HttpCookie

        Dim Dcmd As SqlCommand

        Dim vrscmd As SqlCommand
        Dim vrsdata As SqlDataReader


        ' The connection is opened before the Try, so a failure to connect is not turned into the
        ' error-page redirect by the Catch below.
        Mycnn.Open()

        Try
            ' Parameterised lookup of the typed user name; only the first matching row is
            ' examined.
            cmd = New SqlCommand("SELECT * FROM Contacts WHERE username = @username", Mycnn)
            cmd.Parameters.AddWithValue("@username", login.Text)

            'create data reader
            rdr = cmd.ExecuteReader()

            ' Unknown user name. Any sessions row for this session id is deleted, so verifyadmin
            ' stops admitting this browser session after the failed login.
            If (rdr.Read() = False) Then

                str = "loginerror.htm"
                rdr.Close()

                Dcmd = New SqlCommand("DELETE FROM sessions WHERE sessionid = @sessionid", Mycnn)
                Dcmd.Parameters.AddWithValue("@sessionid", Session.SessionID)
                Dcmd.ExecuteNonQuery()


            ElseIf (psword.Text <> DBString(rdr, "Password")) Then
                ' A wrong password gets the same page and the same session-row deletion as an
                ' unknown name.
                str = "loginerror.htm"
                rdr.Close()

                Dcmd = New SqlCommand("DELETE FROM sessions WHERE sessionid = @sessionid", Mycnn)
                Dcmd.Parameters.AddWithValue("@sessionid", Session.SessionID)
                Dcmd.ExecuteNonQuery()


            ElseIf rdr.GetValue(35) = False Then

                ' Reached when the column at ordinal 35 of the matched Contacts row is False. The
                ' name and password matched, but the user goes to noaccess.htm and the session row
                ' is removed.
                str = "noaccess.htm"
                rdr.Close()
                Dcmd = New SqlCommand("DELETE FROM sessions WHERE sessionid = @sessionid", Mycnn)
                Dcmd.Parameters.AddWithValue("@sessionid", Session.SessionID)
                Dcmd.ExecuteNonQuery()

            Else
                'see if login == password
                If (psword.Text = (DBString(rdr, "Password")) And DBString(rdr, "AdminAccess") = True) Then
                    'redirect to menu
                    str = "Main.aspx"
                    ' The password matched and AdminAccess compared equal to True, so the
                    ' destination is Main.aspx. The reader is closed here because the same
                    ' connection runs the sessions commands below, and a connection cannot serve a
                    ' second reader while one is open.
                    rdr.Close()

                    'remember me
                    If CheckBox1.Checked = True Then

                        ' Remember-me: PWRemember "Y" and TextBox12 (the login name) both last 90
                        ' days, are HttpOnly, and are marked Secure only when this request came
                        ' over HTTPS.
                        pwremembercookie = New HttpCookie("PWRemember", "Y")
                        'Set the Expiration date.
                        pwremembercookie.Expires = Now.AddDays(90)
                        pwremembercookie.HttpOnly = True
                        pwremembercookie.Secure = Request.IsSecureConnection
                        Response.Cookies.Add(pwremembercookie)

                        ' the password is not kept: clear one that an earlier login left
                        textbox22cookie = New HttpCookie("TextBox22", "")
                        textbox12cookie = New HttpCookie("TextBox12", login.Text)

                        ' An expiry in the past makes the browser delete TextBox22.
                        textbox22cookie.Expires = Now.AddDays(-1)
                        textbox12cookie.Expires = Now.AddDays(90)

                        textbox22cookie.HttpOnly = True
                        textbox12cookie.HttpOnly = True
                        textbox22cookie.Secure = Request.IsSecureConnection
                        textbox12cookie.Secure = Request.IsSecureConnection

                        Response.Cookies.Add(textbox12cookie)
                        Response.Cookies.Add(textbox22cookie)

                    Else
                        ' With remember-me unchecked, PWRemember is sent with yesterday's expiry
                        ' so the browser drops it, and the next first load then takes the
                        ' empty-form branch. The TextBox12 cookie is left as it is.
                        pwremembercookie = New HttpCookie("PWRemember", "F")
                        'Set the Expiration date.
                        pwremembercookie.Expires = Date.Now.AddDays(-1)
                        pwremembercookie.HttpOnly = True
                        pwremembercookie.Secure = Request.IsSecureConnection
                        Response.Cookies.Add(pwremembercookie)
                    End If

                    ' see if we have a session in table
                    vrscmd = New SqlCommand("SELECT * FROM sessions WHERE sessionid = @sessionid", Mycnn)
                    vrscmd.Parameters.AddWithValue("@sessionid", Session.SessionID)
                    vrsdata = vrscmd.ExecuteReader()

                    If (vrsdata.Read() = False) Then
                        vrsdata.Close()
                        ' dont have a session so add one
                        cmd2 = New SqlCommand("INSERT INTO sessions (sessionid, login, access) VALUES (@sessionid, @login, 'ADMIN')", Mycnn)
                        cmd2.Parameters.AddWithValue("@sessionid", Session.SessionID)
                        cmd2.Parameters.AddWithValue("@login", login.Text)
                        ' The 'ADMIN' access value written here is exactly what verifyadmin checks
                        ' before it lets a page show.
                        cmd2.ExecuteNonQuery()
                    End If
                Else
                    ' The password matched but AdminAccess was not True, so the user is sent to
                    ' noaccess.htm and the sessions table is not touched.
                    str = "noaccess.htm"
                End If
            End If

        Catch ex As Exception
            ' Any database or conversion error during the checks sends the user to the error page
            ' one folder up.
            str = "../error.htm"
        End Try

        ' Passing False lets the request continue without aborting the thread, so the connection
        ' is still closed on the next line.
        Response.Redirect(str, False)
        Mycnn.Close()

    End Sub


    ''' <summary>
    ''' Reads a field by name for comparison. A string comes back trimmed (" admin " becomes
    ''' "admin"), and a DBNull value returns 0. A value with no Trim member, such as a Boolean, is
    ''' returned as it is through the late-bound fallback, and a missing column gives Nothing.
    ''' </summary>
    Function DBString(ByVal rdr As System.Data.SqlClient.SqlDataReader, ByVal fieldname As String)

        Try
            If IsDBNull(rdr(fieldname)) And rdr(fieldname).GetType().Name.ToUpper = "STRING" Then
                Return ""
            End If

            If IsDBNull(rdr(fieldname)) And rdr(fieldname).GetType().Name.ToUpper = "BOOLEAN" Then
                Return False
            End If

            If IsDBNull(rdr(fieldname)) Then
                Return 0
            End If

        Catch ex As Exception
            Return Nothing
        End Try

        Try
            Return rdr(fieldname).trim
        Catch ex As Exception
            Try
                Return rdr(fieldname)
            Catch ex2 As Exception
                Return Nothing
            End Try
        End Try

    End Function

End Class
