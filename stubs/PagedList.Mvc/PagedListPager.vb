' Stand-in for PagedList.Mvc: renders the page links of an IPagedList as a plain list.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web
Imports System.Web.Mvc

Namespace PagedList.Mvc
    Public Module HtmlHelperExtension
        ''' <summary>A ul of links: previous, each page (the current one marked active), next.</summary>
        <Extension>
        Public Function PagedListPager(html As HtmlHelper, list As IPagedList, generatePageUrl As Func(Of Integer, String)) As MvcHtmlString
            Dim sb As New StringBuilder("<ul class=""pagination"">")
            Dim item = Sub(page As Integer, text As String, current As Boolean)
                           sb.Append(If(current, "<li class=""active""><a>", "<li><a href=""" & HttpUtility.HtmlAttributeEncode(generatePageUrl(page)) & """>")).Append(text).Append("</a></li>")
                       End Sub
            If list.HasPreviousPage Then item(list.PageNumber - 1, "&laquo;", False)
            For p As Integer = 1 To list.PageCount
                item(p, p.ToString(), p = list.PageNumber)
            Next
            If list.HasNextPage Then item(list.PageNumber + 1, "&raquo;", False)
            Return MvcHtmlString.Create(sb.Append("</ul>").ToString())
        End Function
    End Module
End Namespace
