Imports Cybetec.PortalData
Imports System.Web.UI

Public Class PortalNotice
  Public Sub New(ByVal name As String, ByVal ParamArray params As NameValue())
    Me.Name = name
    Me.Params = params
  End Sub
  Public Sub New(ByVal name As String, ByVal params As NameValue(), ByVal ex As Exception)
    Me.Name = name
    Me.Params = params
    ' The exception becomes the sole evidence item, which lets Format fall back to its message
    ' when Name is empty and lets RenderHTML list it.
    Evidence = New Object() {ex}
  End Sub
  ''' <summary>
  ''' Notices are equal when names match and parameters match pairwise in order. A null Params array
  ''' never equals a non-null one, even an empty one. Evidence must be null on both sides, or both
  ''' present with equal GetHashCode values on the arrays.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    Dim r As PortalNotice = TryCast(obj, PortalNotice)
    If r Is Nothing Then Return False
    If Name = r.Name Then
      If Params Is Nothing AndAlso r.Params Is Nothing Then
        ' They're equal
      ElseIf Params Is Nothing OrElse r.Params Is Nothing OrElse Not SameParams(Params, r.Params) Then
        Return False
      End If
      If Evidence Is Nothing AndAlso r.Evidence Is Nothing Then
        Return True
      End If
      If Not Evidence Is Nothing AndAlso Not r.Evidence Is Nothing AndAlso Evidence.GetHashCode() = r.Evidence.GetHashCode() Then
        Return True
      End If
    End If
    Return False
  End Function


  ''' <summary>
  ''' Order matters: the same pairs in a different order compare unequal. Values are compared with
  ''' Object.Equals, so two null values match.
  ''' </summary>
  Private Shared Function SameParams(ByVal a As NameValue(), ByVal b As NameValue()) As Boolean
    If a.Length <> b.Length Then Return False
    For i As Integer = 0 To a.Length - 1
      If a(i).Name <> b(i).Name OrElse Not Object.Equals(a(i).Value, b(i).Value) Then Return False
    Next
    Return True
  End Function


  Public Property Name() As String
    Get
      Return m_name
    End Get
    Set(ByVal value As String)
      m_name = value
    End Set
  End Property
  Private m_name As String


  Public Property Params() As NameValue()
    Get
      Return m_params
    End Get
    Set(ByVal value As NameValue())
      m_params = value
    End Set
  End Property
  Private m_params As NameValue()


  Public Property Evidence() As Object()
    Get
      Return m_evidence
    End Get
    Set(ByVal value As Object())
      m_evidence = value
    End Set
  End Property
  Private m_evidence As Object()


  ''' <summary>
  ''' Walks from the item up through ItemParent looking for a setting keyed Name plus suffix, so the
  ''' nearest item's setting overrides its ancestors'. It returns False once the chain runs out.
  ''' </summary>
  Private Function FindComponent(ByVal suffix As String, ByRef component As Object, ByVal item As IPortalItem) As Boolean
    While Not item Is Nothing
      If item.ItemSettings.FindSetting(Name & suffix, component, True, Nothing) Then
        Return True
      End If
      item = item.ItemParent
    End While
    Return False
  End Function


  ''' <summary>
  ''' This is the lookup callback for scripted messages. The first parameter with a matching name
  ''' wins. When nothing matches, value and found are left as the caller passed them, so the caller
  ''' must initialise both.
  ''' </summary>
  Public Sub FindParam(ByVal name As String, ByRef value As Object, ByRef found As Boolean)
    If Not Params Is Nothing Then
      For Each nv As NameValue In Params
        If nv.Name = name Then
          value = nv.Value
          found = True
          Exit For
        End If
      Next
    End If
  End Sub


  Public Function Format(ByVal item As IPortalItem) As String
    Return Format(New DataContext(Nothing, item, Nothing, Nothing))
  End Function


  Public Function Format(ByVal context As DataContext) As String
    ' Name doubles as the lookup key and the default text. If a setting named exactly Name is
    ' found it replaces msg, and the result is then evaluated as a script whose parameters resolve
    ' through FindParam.
    Dim msg As String = Name
    If msg <> "" Then
      FindComponent(Nothing, msg, context.Item)
      Return Cybetec.PortalScript.PortalScriptedValue.EvalToString(msg, context, Nothing, Nothing, AddressOf FindParam)
    Else
      ' With no name, the only text available is the message of a leading exception, as set by the
      ' three-argument constructor; otherwise the result is empty.
      If Not m_evidence Is Nothing AndAlso m_evidence.Length > 0 AndAlso TypeOf m_evidence(0) Is Exception Then
        Return CType(m_evidence(0), Exception).Message
      End If
    End If
    Return ""
  End Function

  Private Sub WriteEvidence(ByVal writer As HtmlTextWriter, ByVal msg As String)
    writer.RenderBeginTag(HtmlTextWriterTag.Li)
    writer.WriteEncodedText(msg)
    writer.RenderEndTag()
  End Sub

  ''' <summary>
  ''' Output is a dl with class notice. The dt holds an optional icon and the message; the dd holds
  ''' optional Content markup and a list of evidence messages.
  ''' </summary>
  Public Sub RenderHTML(ByVal writer As HtmlTextWriter, ByVal context As DataContext)
    Dim icon As String = Nothing, content As String = Nothing
    Dim msg As String = Format(context)
    FindComponent("Content", content, context.Item)
    writer.AddAttribute(HtmlTextWriterAttribute.Class, "notice")
    writer.RenderBeginTag(HtmlTextWriterTag.Dl)
    writer.RenderBeginTag(HtmlTextWriterTag.Dt)
    If FindComponent("Icon", icon, context.Item) Then
      Dim url As New PortalFile.ResourceUrl(context.Site.SiteInfo, icon, Nothing)
      writer.AddAttribute(HtmlTextWriterAttribute.Src, url.ExternalUrl(context, IPortalSite.Format.Normal, False))
      writer.RenderBeginTag(HtmlTextWriterTag.Img)
      writer.RenderEndTag()
    End If
    ' Scripted text from a named notice is written unencoded as markup, while a bare exception
    ' message is HTML-encoded.
    If Name <> "" Then
      writer.Write(msg)
    Else
      writer.WriteEncodedText(msg)
    End If
    writer.RenderEndTag()
    ' In Visual Basic a Nothing string compares equal to "", so a missing Content setting counts
    ' as empty. The dd is skipped entirely when there is neither content nor evidence.
    If content <> "" OrElse (Not Evidence Is Nothing AndAlso Evidence.Length > 0) Then
      writer.RenderBeginTag(HtmlTextWriterTag.Dd)
      If content <> "" Then
        writer.Write(content)
      End If
      If Not Evidence Is Nothing AndAlso Evidence.Length > 0 Then
        writer.RenderBeginTag(HtmlTextWriterTag.Ul)
        For Each e As Object In Evidence
          ' The database exception checks must come before the general Exception branch, since
          ' both types derive from Exception. Each provider error gets its own list item, and
          ' inner exceptions are not walked for them.
          If TypeOf e Is Data.OleDb.OleDbException Then
            For Each be As Data.OleDb.OleDbError In CType(e, Data.OleDb.OleDbException).Errors
              WriteEvidence(writer, be.Message)
            Next
          ElseIf TypeOf e Is Data.SqlClient.SqlException Then
            For Each be As Data.SqlClient.SqlError In CType(e, Data.SqlClient.SqlException).Errors
              WriteEvidence(writer, be.Message)
            Next
          ElseIf TypeOf e Is Exception Then
            Dim ex As Exception = CType(e, Exception)
            While Not ex Is Nothing
              WriteEvidence(writer, ex.Message)
              ex = ex.InnerException
            End While
          End If
        Next
        writer.RenderEndTag()
      End If
      writer.RenderEndTag()
    End If
    writer.RenderEndTag() ' DL
  End Sub
End Class

Public Class PortalNoticeControl
  Inherits System.Web.UI.Control

  Public Sub New(ByVal notice As PortalNotice, ByVal context As DataContext)
    Me.Notice = notice
    Me.PaneContext = context
  End Sub

  Public Property PaneContext() As DataContext
    Get
      Return m_context
    End Get
    Set(ByVal Value As DataContext)
      m_context = Value
    End Set
  End Property
  Private m_context As DataContext

  Public Property Notice() As PortalNotice
    Get
      Return m_notice
    End Get
    Set(ByVal Value As PortalNotice)
      m_notice = Value
    End Set
  End Property
  Private m_notice As PortalNotice

  ''' <summary>
  ''' Rendering is delegated to the notice with the stored context, and a control without a notice
  ''' emits nothing.
  ''' </summary>
  Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
    If Not Notice Is Nothing Then
      Notice.RenderHTML(writer, PaneContext)
    End If
  End Sub
End Class
