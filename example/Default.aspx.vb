Imports System.Web.UI.WebControls

''' <summary>
''' The example's page, which does what the application's pages do with the library.
''' </summary>
Public Class DefaultPage
    Inherits CommonFiles.MailComponent

    Protected FinancialYear, Account, Month, Country As DropDownList
    Protected Amount, FromBox, ToBox, SubjectBox, BodyBox As TextBox
    Protected Words, InvoiceNo, MailResult As Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        ' The application's sign-in names the company's database.
        Session("DORROVIA.OACS.DBNAME") = "Acme"
        If Not IsPostBack Then
            Populate_FinancialYear(FinancialYear)
            FinancialYear.SelectedIndex = FinancialYear.Items.Count - 1
            Populate_Month(Month)
            Populate_Country(Country)
            FinancialYear_Changed(sender, e)
        End If
    End Sub

    Protected Sub FinancialYear_Changed(ByVal sender As Object, ByVal e As EventArgs)
        Account.Items.Clear()
        Populate_Account(Account, CInt(FinancialYear.SelectedValue))
        InvoiceNo.Text = Return_InvoiceNo(CInt(FinancialYear.SelectedValue), "view")
    End Sub

    Protected Sub ShowWords_Click(ByVal sender As Object, ByVal e As EventArgs)
        If IsNumeric(Amount.Text) Then Words.Text = Return_Words(Amount.Text) Else Words.Text = "Type an amount."
    End Sub

    Protected Sub NewInvoice_Click(ByVal sender As Object, ByVal e As EventArgs)
        InvoiceNo.Text = Return_InvoiceNo(CInt(FinancialYear.SelectedValue), "create")
    End Sub

    Protected Sub Send_Click(ByVal sender As Object, ByVal e As EventArgs)
        MailFrom = FromBox.Text
        MailTo = ToBox.Text
        MailSubject = SubjectBox.Text
        MailBody = BodyBox.Text
        SendMail()
        MailResult.Text = "MailSuccess: " & MailSuccess & ". MailError: " & MailError
    End Sub
End Class
