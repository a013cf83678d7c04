Imports System.Data.SqlClient

''' <summary>
''' User control that, on load, lets the hosting page proceed only when the sessions table holds a
''' row for the current session id whose access is ADMIN, as written by the login page. Otherwise it
''' redirects to noaccess.htm.
''' </summary>
Public Class verifyadmin
    Inherits System.Web.UI.UserControl
    Private mycustomercode As String
    Private myusername As String

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim rdr As SqlDataReader
        Dim cmd As SqlCommand
        Dim Mycnn As System.Data.SqlClient.SqlConnection

        Mycnn = New System.Data.SqlClient.SqlConnection(Application.Get("SqlConnection1"))

        Try
            If Not (Mycnn.State = ConnectionState.Open) Then
                Mycnn.Open()
            End If
        Catch ex As Exception
            ' Redirect without a second argument ends the response, so the session lookup below
            ' does not run for this request.
            Me.Page.Response.Redirect("error.htm")
        End Try

        cmd = New SqlCommand("SELECT * FROM sessions WHERE (sessionid = @sessionid)", Mycnn)
        cmd.Parameters.AddWithValue("@sessionid", Session.SessionID)

        rdr = cmd.ExecuteReader()

        ' There is no sessions row, either because this session never logged in or because a
        ' failed login deleted its row.
        If rdr.Read = False Then
            rdr.Close()
            Mycnn.Close()
            Me.Page.Response.Redirect("noaccess.htm")
        Else
            ' DBString turns a DBNull access value into "" and trims the value, so "ADMIN " passes
            ' and a null fails.
            If DBString(rdr, "access") <> "ADMIN" Then
                rdr.Close()
                Mycnn.Close()
                Me.Page.Response.Redirect("noaccess.htm")
            End If
        End If

        rdr.Close()
        Mycnn.Close()

    End Sub

    ReadOnly Property username() As String
        Get
            Return myusername
        End Get
    End Property

    ReadOnly Property customercode() As String
        Get
            Return mycustomercode
        End Get
    End Property


    ''' <summary>
    ''' Unlike the login page's version, this one turns a DBNull value into an empty string.
    ''' </summary>
    Function DBString(ByVal rdr As System.Data.SqlClient.SqlDataReader, ByVal fieldname As String)

        Try
            If IsDBNull(rdr(fieldname)) Then
                Return ""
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
