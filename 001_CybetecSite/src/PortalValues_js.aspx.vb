' Serves a cached option list as a JavaScript file. It looks up the cache entry "ListData_" plus
' the id query value and writes each ListItem as a {text, value} object into a variable named
' _data_<id>. The same object is also attached to document. When the id is empty or nothing is
' cached, the page renders normally.
Option Strict On

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalValues_js
    Inherits System.Web.UI.Page

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' Required by the Web Form Designer.
        '
        InitializeComponent()
    End Sub

    '<---- Manually Added Code ---->
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim id As String = Request.Params("id")
        If id <> "" Then
            Dim dataCache As PortalFieldChoicePane.CachedData = DirectCast(HttpContext.Current.Cache("ListData_" & id), PortalFieldChoicePane.CachedData)
            If Not dataCache Is Nothing Then
                Dim lic As ListItemCollection = DirectCast(dataCache.Data, ListItemCollection)
                Response.Clear()
                ' Private cacheability with a last-modified time of now lets the browser cache the
                ' list while shared caches do not.
                Response.Cache.SetCacheability(HttpCacheability.Private)
                Response.Cache.SetLastModified(DateTime.Now)
                Response.ContentType = "text/javascript"
                ResponseWriteln("// automatically generated data values")
                ResponseWriteln("var _data_" + id + "={options:[")
                Dim prefix As String = "        "
                Dim li As ListItem
                For Each li In lic
                    ' Backslashes are doubled before quotes are escaped, so the added backslashes
                    ' are not doubled again. Example: It's becomes 'It\'s'. CR and LF are removed
                    ' so each string stays on one line.
                    ResponseWriteln(prefix + "{text:'" + li.Text.Replace("\", "\\").Replace("'", "\'").Replace(Chr(13), "").Replace(Chr(10), "") + "',value:'" + li.Value.Replace("\", "\\").Replace("'", "\'").Replace(Chr(13), "").Replace(Chr(10), "") + "'}")
                    ' The first entry is indented with spaces and every later one starts with a
                    ' comma, so the array has no trailing comma.
                    prefix = "       ,"
                Next
                ResponseWriteln("    ]};")
                ResponseWriteln("document._data_" + id + " = _data_" + id + ";")
                ' Ends the response so the page's normal markup is not appended after the script.
                Response.End()
            End If
        End If
    End Sub

    Protected Sub ResponseWriteln(ByVal [text] As String)
        Response.Write([text])
        Response.Write(vbCrLf)
    End Sub

End Class
