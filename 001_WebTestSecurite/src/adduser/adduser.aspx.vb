Public Class adduser
    Inherits System.Web.UI.Page

    ' Adds the user that login.aspx did not find to Users.xml, then signs them in as login.aspx does.
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim UserEmail As String = Request.QueryString("UserEmail")
        Dim UserPassword As String = Session("UserPassword")
        Dim myDataSet As New DataSet()
        myDataSet.ReadXml(Server.MapPath("../Users.xml"))
        myDataSet.Tables(0).Rows.Add(UserEmail, UserPassword)
        myDataSet.WriteXml(Server.MapPath("../Users.xml"))
        Session("hashpwd") = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(UserPassword, "SHA1")
        System.Web.Security.FormsAuthentication.RedirectFromLoginPage(UserEmail, True)
    End Sub
End Class
