Imports System.Data.SqlClient
Public Class Form1
   
    ''' <summary>
    ''' The login query in OK_Click runs on this connection, which is opened on the first login
    ''' attempt and left open afterwards.
    ''' </summary>
    Public sqlconn As New SqlConnection("Data Source=.;Initial Catalog=LANVAVIA_Rcc;Integrated Security=True;MultipleActiveResultSets=True")


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The same connection string is set on Class1.sqlconn, a different object from the field
        ' above.
        Class1.sqlconn.ConnectionString = "Data Source=.;Initial Catalog=LANVAVIA_Rcc;Integrated Security=True;MultipleActiveResultSets=True"
    End Sub

    Private Sub bottpass_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bottpass.TextChanged
        On Error Resume Next
        ' OK is clickable only while the password box holds at least one character.
        OK.Enabled = bottpass.TextLength > 0
    End Sub

    Private Sub ExitOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitOK.Click
        Application.Exit()
    End Sub

    Private Sub RdoLocalComputer_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RdoLocalComputer.CheckedChanged
        ' Choosing the local computer disables the server address fields; choosing the server
        ' computer enables them again.
        TxtServerIPAddess.Enabled = False
        TextBox2.Enabled = False
        TextBox3.Enabled = False
    End Sub

    Private Sub RdoServerComputer_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RdoServerComputer.CheckedChanged
        TxtServerIPAddess.Enabled = True
        TextBox2.Enabled = True
        TextBox3.Enabled = True
    End Sub

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click

        Try

            ' Username is checked before password, and focus moves to the first empty box.
            If bottUser.Text = "" Then
                MsgBox("إدخل اسم المستخدم", MsgBoxStyle.Exclamation, "حقل إجباري")
                bottUser.Focus()

            ElseIf bottpass.Text = "" Then
                MsgBox("لابد من إدخل كلمة السر", MsgBoxStyle.Exclamation, "حقل إجباري")
                bottpass.Focus()

            Else
                Dim cmd As New SqlCommand("select count(ID_Emp) from Employee where Username=@Username and password=@Password", sqlconn)
                cmd.Parameters.AddWithValue("@Username", bottUser.Text)
                ' NumberStyles.None accepts digits only: "1234" becomes 1234, while "12a" or " 12"
                ' throw and end up at the Catch.
                cmd.Parameters.AddWithValue("@Password", Double.Parse(bottpass.Text, Globalization.NumberStyles.None))
                If sqlconn.State = ConnectionState.Closed Then sqlconn.Open()

                ' A count of zero means no employee row matches both values.
                If cmd.ExecuteScalar <= 0 Then
                    MsgBox("عفوا لم نجد بياناتك في القاعدة.", MsgBoxStyle.Critical, "دخول")

                Else
                    ' The login form is hidden, not closed, when the menu form is shown.
                    fusername = bottUser.Text
                    Formmenu.Show()
                    Me.Hide()

                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

        End Try

    End Sub

End Class
