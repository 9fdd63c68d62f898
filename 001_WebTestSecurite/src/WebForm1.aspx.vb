Imports System.Security.Principal
Imports System.Web.Security
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Shows the signed-in user's name, authentication state and the SHA1 password hash that the login
''' page left in session, lets the user sign out, and on demand lists the authors table. Page_Load
''' rebuilds the label on every request from Page.User and Session("hashpwd"), so that session value
''' must be set by the login step. Button2 reads the appSettings key "cnx_string", fills a DataSet,
''' binds it to the grid, then shows the connection string with its Password key removed.
''' </summary>
Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Trace.Warn writes only to the trace output, which is visible when tracing is enabled.
        Trace.Warn("LogIn " & Page.User.Identity.Name)

        Label1.Text = "Welcome : " & Page.User.Identity.Name
        ' Label text is emitted as HTML, so each "<p>" starts a new paragraph.
        Label1.Text &= "<p>Authentifié : " & Page.User.Identity.IsAuthenticated.ToString
        Label1.Text += "<p>Password (SHA1) : " + Session("hashpwd")
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Trace.Warn("logout " & Page.User.Identity.Name)
        ' SignOut removes the forms authentication cookie; Page.User for the current request is
        ' not changed.
        System.Web.Security.FormsAuthentication.SignOut()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim myDataSet As New DataSet
        Dim Cnx_String As String
        Cnx_String = ConfigurationSettings.AppSettings("cnx_string")
        Dim strSQL As String = "select * from authors"
        Dim DaClient As New SqlDataAdapter(strSQL, Cnx_String)
        ' Fill opens and closes the connection itself, so no SqlConnection is created here.
        DaClient.Fill(myDataSet, "Authors")
        DaClient.Dispose()
        DataGrid1.DataSource = myDataSet.Tables("Authors")
        DataGrid1.DataBind()
        Dim Cnx_Shown As New SqlConnectionStringBuilder(Cnx_String)
        ' The builder treats "Pwd" and "Password" as the same key, so either spelling is removed
        ' before display.
        Cnx_Shown.Remove("Password")
        Label2.Text = Cnx_Shown.ConnectionString
    End Sub
End Class
