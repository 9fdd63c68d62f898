Imports System.Data
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Web.Security

''' <summary>
''' Checks a typed user name and password against Users.xml, then signs the user in with forms
''' authentication or sends an unknown name to a registration page. The click runs TestXML, which
''' needs the page validators to pass, loads the file's first table and selects rows whose User
''' column equals TextBox1. On a matching password it stores an SHA1 hash in Session("hashpwd") for
''' the welcome page and redirects; with no matching row it forwards the query string and the name
''' to adduser/adduser.aspx, keeping the password in Session("UserPassword").
''' </summary>
Public Class login
    Inherits System.Web.UI.Page

#Region " Code généré par le Concepteur Web Form "

    'Cet appel est requis par le Concepteur Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : cet appel de méthode est requis par le Concepteur Web Form
        'Ne le modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents TextBox2 As System.Web.UI.WebControls.TextBox

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Placer ici le code utilisateur pour initialiser la page
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        TestXML()
    End Sub

    Private Sub TestXML()
        Dim aresults As DataRow()

        If Not Page.IsValid Then
            Label1.Text = "Certains champs à saisie obligatoire ne sont pas renseignés"
            Return
        End If

        ' Doubling quotes keeps the name a literal inside the Select filter: ab'c becomes
        ' User='ab''c'.
        Dim strSelect As String = "User='" + TextBox1.Text.Replace("'", "''") + "'"

        Dim myDataSet As New DataSet()

        Dim myFileStream As New FileStream(Server.MapPath("Users.xml"), FileMode.Open, FileAccess.Read)

        Dim myStreamReader As New StreamReader(myFileStream)

        myDataSet.ReadXml(myStreamReader)
        myFileStream.Close()

        ' Only the first table is searched; its User and Password columns come from the XML
        ' element names.
        Dim table As DataTable = myDataSet.Tables(0)

        aresults = table.Select(strSelect)
        ' Select returns an empty array when nothing matches, and "And" evaluates both sides.
        If Not IsNothing(aresults) And aresults.Length > 0 Then
            Dim r As DataRow = aresults(0)
            Dim ObjectPW As String = Convert.ToString(r("Password"))
            ' The comparison is case-sensitive, and only the first matching row is checked.
            If String.Compare(ObjectPW, TextBox2.Text) <> 0 Then
                Label1.Text = "Utilisateur inconnu."
                Return
            End If
            Session("hashpwd") = FormsAuthentication.HashPasswordForStoringInConfigFile(TextBox2.Text, "SHA1")
            ' True makes the authentication cookie persistent before redirecting to the return or
            ' default page.
            FormsAuthentication.RedirectFromLoginPage(TextBox1.Text, True)
        Else
            Dim sb As New StringBuilder
            sb.Append("adduser/adduser.aspx?")
            ' The incoming query string, such as ReturnUrl, is passed on so registration can keep
            ' it.
            sb.Append(Request.ServerVariables("QUERY_STRING"))
            sb.Append("&UserEmail=")
            sb.Append(Server.UrlEncode(TextBox1.Text))
            Session("UserPassword") = TextBox2.Text
            Response.Redirect(sb.ToString)
        End If
    End Sub

End Class
