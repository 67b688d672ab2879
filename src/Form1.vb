''' <summary>
''' Main window. ReportView1 reads the connection, the company and the user's name from its
''' default instance.
''' </summary>
Public Class Form1

    Public strconnection As String = ConfigurationManager.AppSettings("strconnection")
    Public IDCompany As String = ConfigurationManager.AppSettings("IDCompany")
    Public NameLogin As String = Environment.UserName

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ReportView1.Show()
    End Sub

End Class
