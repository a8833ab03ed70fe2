Imports System.Data.SqlClient
Imports System.Convert

Public Class HSLink

    Public link As String
    Public linktext As String
    Public page_title As String

    Function GenPage(Optional ByRef lnk As String = "") As String
        Dim req As Request = New Request
        Dim ss As String
        ss = RedirPage(req, Nothing)
        req = Nothing
        GenPage = ss
    End Function

    Function PagePut(ByVal Data As String) As String
        Try
            Dim req As Request = New Request
            req.AddPostData(Data)
            req.FlushRequest()
            PagePut = RedirPage(req, Nothing)
        Catch ex As Exception
            ' Failures yield an empty page.
            hsWritelogEx("draviNor", "PagePut", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The output depends only on link; req and res are never read, so posted data leaves the page
    ''' unchanged.
    ''' </summary>
    Function RedirPage(ByVal req As Object, ByVal res As Object) As String

        Try
            Dim sb As New System.Text.StringBuilder
            ' window.parent moves the enclosing window when this page sits in a frame. The link is
            ' a script string inside an HTML attribute, so it is encoded for both.
            sb.Append("<HTML><BODY onload=""window.parent.location.href='" & System.Net.WebUtility.HtmlEncode(System.Web.HttpUtility.JavaScriptStringEncode(link)) & "'"">")
            sb.Append("</BODY></HTML>")
            RedirPage = sb.ToString
            sb = Nothing
            Exit Function
        Catch ex As Exception
            hsWritelogEx("draviNor", "ReDirPage", ex.Message)
            Return ""
        End Try

    End Function

End Class
