Imports System.Web

Namespace Global.InformationSecurityDefense

    Public Class Defense_XSS

        ''' <summary>
        ''' Returns the text HTML-encoded, so it can be shown or used without running as markup.
        ''' </summary>
        Public Shared Function XSSHtmlEncodeV1(ByVal parText As String, ByVal parMode As Integer) As String
            Return HttpUtility.HtmlEncode(parText)
        End Function
    End Class
End Namespace
