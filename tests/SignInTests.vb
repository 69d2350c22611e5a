Imports Xunit

Public Class SignInTests

    <Fact>
    Public Sub ImportPagesWithoutSessionGoToSignIn()
        ' Each import page opened without signing in ends on the sign-in page, because Url follows
        ' the final redirect.
        For Each page In {"FrmImportBudget.aspx", "FrmImportOutlay.aspx", "cpi_FrmImportPlan.aspx"}
            Dim user As New WebUser
            user.Open(page)
            Assert.Equal("/SignIn.aspx", user.Url.AbsolutePath)
            Assert.DoesNotContain("TBYear", user.Html)
        Next
    End Sub

    <Fact>
    Public Sub SignedInUserComesBackWithDefaultYear()
        Dim user As New WebUser
        user.SignIn("FrmImportBudget.aspx", 123)
        Assert.Equal("/FrmImportBudget.aspx", user.Url.AbsolutePath)
        ' The Default_Year posted at sign-in comes back as TBYear's value.
        Assert.Matches("<input[^>]*value=""123""[^>]*name=""TBYear""", user.Html)
    End Sub

    <Fact>
    Public Sub ExportVisaSearchFormShows()
        Dim user As New WebUser
        user.Open("cpi_FrmSearchExportVisa.aspx")
        Assert.Contains("name=""TBAcmWordNum""", user.Html)
        ' BtnOK must be a plain button, which Press never posts.
        Assert.Matches("<input[^>]*name=""BtnOK""[^>]*type=""button""", user.Html)
    End Sub
End Class
