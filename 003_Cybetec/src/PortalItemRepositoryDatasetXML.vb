' Exposes an XML document, read from a URL or a site file, as a DataSet-backed repository for a
' portal item. LoadDataSet resolves the source, checks the portal cache and fills a DataSet
' through LoadFromReader, which can narrow the document with an XPath before reading it. The
' result is kept in the DataSet property. BuildDataCollection picks one table from it, creating
' that table when create-if-missing allows. SaveDataCollection writes the DataSet back with an
' HTTP PUT or to the file. Cached DataSets are shared between callers, so code that reads or
' changes one locks on it.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Public Class PortalItemRepositoryDatasetXML
  Inherits PortalItemRepositoryDataset

  Public Shared DataSourceSourceXMLURL As New FieldDescriptor(FieldGroups.DataSourceSource, "XML URL", 10)
  Public Shared DataSourceSourceXMLFilename As New FieldDescriptor(FieldGroups.DataSourceSource, "XML Filename", 10)
  Public Shared DataSourceSourceXMLXPath As New FieldDescriptor(FieldGroups.DataSourceSource, "XPath Filter", 10)

  ''' <summary>
  ''' Builds the admin form. The table choice is filled by loading the data set, and any load error
  ''' is swallowed, so the form still appears with an empty table list.
  ''' </summary>
  Public Overrides Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
    Dim fieldlist As New ArrayList()

    PortalData.DataCollection.CreateScriptableChoice(fieldlist, item, "XMLURL", DataSourceSourceXMLURL, context, True, Nothing, False)

    Dim fileXmlPath As New PortalFieldFilename(item, "XMLPATH", DataSourceSourceXMLFilename, context, 0, False, True)
    fileXmlPath.Options = PortalFieldFilename.DisplayOptions.InputOnLeft Or PortalFieldFilename.DisplayOptions.Scriptable Or PortalFieldFilename.DisplayOptions.Scripted Or PortalFieldFilename.DisplayOptions.Selectors Or PortalFieldFilename.DisplayOptions.TargetName Or PortalFieldFilename.DisplayOptions.URL
    fieldlist.Add(fileXmlPath)
    PortalData.DataCollection.CreateScriptableChoice(fieldlist, item, "XMLXPATH", DataSourceSourceXMLXPath, context, True, Nothing, False)

    fieldlist.Add(New PortalField(item, "Filter", PortalData.DataSourceSourceFilter, -1, False, False))
    fieldlist.Add(New PortalField(item, "Sort", PortalData.DataSourceOptionsSort, -1, False, False))

    Dim selectTable As New PortalFieldChoice(item, "Table", PortalData.DataSourceSelectTable, False, True)
    selectTable.Width = 40

    Try
      Dim ds As DataSet = Me.LoadDataSet(item, context, New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.AllItems))
      For Each dt As DataTable In ds.Tables
        selectTable.AddItem(dt.TableName, dt.TableName, False)
      Next
    Catch
    End Try
    fieldlist.Add(selectTable)
    fieldlist.Add(New PortalFieldBoolean(item, "XMLCreateIfMissing", PortalData.DataSourceOptionsChangeSchemaIfRequired, False, False, Nothing))

    Dim scache As New PortalHelper.Cache(context, "DataSet", FieldGroups.DataSourceCache, False)
    scache.AddAdminFields(fieldlist)

    PortalData.DataCollection.DataLinkTest.AdminFieldList(fieldlist, item, context)

    Return fieldlist
  End Function

  Protected Sub LoadFromReader(ByVal ds As DataSet, ByVal r As System.Xml.XmlTextReader, ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext)
    Dim xpath As String = paneItem.Value("XMLXPATH")
    ' Clearing the resolver stops external DTDs and entities from being fetched while reading.
    r.XmlResolver = Nothing
    If xpath = "" Then
      Try
        ds.ReadXml(r)
      Catch ex As Exception
        OnError(New PortalItemErrorEventArgs("Notice_ReadError", paneItem, ex))
      End Try
    Else
      Try
        Dim doc As New System.Xml.XmlDocument()
        Dim sb As New StringBuilder()
        Dim vr As New System.Xml.XmlValidatingReader(r)
        vr.XmlResolver = Nothing
        vr.EntityHandling = EntityHandling.ExpandEntities
        vr.ValidationType = ValidationType.None
        Dim node As XmlNode = doc.ReadNode(vr)
        Do While Not node Is Nothing
          doc.AppendChild(node)
          node = doc.ReadNode(vr)
        Loop
        vr.Close()

        Dim nm As New XmlNamespaceManager(doc.NameTable)
        Dim pc As New XmlParserContext(Nothing, nm, Nothing, XmlSpace.None)

        For Each ntmp As XmlNode In doc.ChildNodes
          Select Case ntmp.NodeType
            Case XmlNodeType.Element
              ' Only the element name is written, so attributes and namespace declarations of the
              ' original root are not carried into the rebuilt document.
              sb.Append("<" & ntmp.Name & ">")
              ' The XPath is evaluated against the whole document, not relative to ntmp.
              For Each node2 As XmlNode In doc.SelectNodes(xpath)
                sb.Append(node2.OuterXml)
              Next
              sb.Append("</" & ntmp.Name & ">")
          End Select
        Next

        Dim r2 As New XmlTextReader(sb.ToString(), XmlNodeType.Document, pc)
        ds.ReadXml(r2)
        r2.Close()
      Catch ex As Exception
        OnError(New PortalItemErrorEventArgs("Notice_FilterError", paneItem, ex))
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Returns the configured XML path, or the empty string when none is set. A resource URL is first
  ''' evaluated as a scripted value and then mapped to a local path. OnSelectorChanged is passed as
  ''' the callback only when refreshOnChange is set. Every non-empty result then goes through
  ''' ResolveFilename with the create-if-missing flag.
  ''' </summary>
  Protected ReadOnly Property [Filename](ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal refreshOnChange As Boolean) As String
    Get
      Dim fileValue As Object = paneItem.Value("XMLPATH", "")
      If fileValue <> "" Then
        If PortalFile.ResourceUrl.IsResourceUrl(fileValue) Then
          If refreshOnChange Then
            fileValue = PortalScript.PortalScriptedValue.EvalToString(fileValue, context, AddressOf OnSelectorChanged, Nothing, Nothing)
          Else
            fileValue = PortalScript.PortalScriptedValue.EvalToString(fileValue, context, Nothing, Nothing, Nothing)
          End If
          Dim rudlFile As New PortalFile.ResourceUrl(context.Site.SiteInfo, CStr(fileValue), Nothing)
          fileValue = rudlFile.LocalPath(context)
        End If
        fileValue = PortalFile.ResolveFilename(fileValue, Me.CreateIfMissing(paneItem))
      End If
      Return fileValue
    End Get
  End Property

  Protected ReadOnly Property CreateIfMissing(ByVal paneitem As IPortalItem) As Boolean
    Get
      ' The setting is read as a number, and any non-zero value counts as enabled; the default is
      ' off.
      Return paneitem.ItemSettings.GetBooleanSetting("XMLCreateIfMissing", False) <> 0
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing when paneItem is Nothing, when neither a URL nor a file is configured, when a
  ''' file is missing and may not be created, or when loading throws, which is reported through
  ''' OnError. Otherwise the loaded or cached DataSet is also stored in Me.DataSet for
  ''' SaveDataCollection.
  ''' </summary>
  Protected Function LoadDataSet(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal options As IPortalItemRepository.BuildOptions, Optional ByVal refreshOnChange As Boolean = False) As DataSet
    If paneItem Is Nothing Then
      Return Nothing
    End If

    Dim xmlfilename As String
    Dim ds As DataSet

    Dim XMLURL As String = paneItem.Value("XMLURL", "")
    xmlfilename = Filename(paneItem, context, refreshOnChange)

    ' Kept on the instance because BuildDataCollection reads it after loading to decide whether a
    ' missing table is created.
    CreateColsIfMissing = CreateIfMissing(paneItem)

    If XMLURL <> "" Or xmlfilename <> "" Then
      Try
        ' we have als data source a XML file or a XML Webservice
        ds = Nothing

        Dim docache As Boolean
        Dim cache As New PortalHelper.Cache(context, "DataSet", FieldGroups.DataSourceCache, False)
        ' The ResetCache flag skips both the cache lookup and the storing of the result, which
        ' forces a fresh load. A Nothing options object keeps caching on.
        If (Not options Is Nothing) AndAlso (options.Flags And RepositoryBuildFlags.ResetCache) <> 0 Then
          docache = False
        Else
          docache = True
        End If

        If XMLURL <> "" Then
          If refreshOnChange Then
            ' The URL may contain script; the evaluated text is used both as the request address
            ' and as the cache key.
            XMLURL = PortalScript.PortalScriptedValue.EvalToString(XMLURL, context, AddressOf OnSelectorChanged, Nothing, Nothing)
          Else
            XMLURL = PortalScript.PortalScriptedValue.EvalToString(XMLURL, context, Nothing, Nothing, Nothing)
          End If

          Dim cached As Boolean = False
          If docache Then
            cached = cache.CheckObjectCache(XMLURL, GetType(DataSet), ds)
          End If

          If Not cached Then
            Dim webClient As New System.Net.WebClient()
            Try
              Dim r As XmlTextReader = New XmlTextReader(webClient.OpenRead(XMLURL))
              Try
                ds = New DataSet()
                LoadFromReader(ds, r, paneItem, context)
              Finally
                r.Close()
              End Try
            Catch wex As System.Net.WebException
              ' Only an HTTP 404 with create-if-missing set turns into an empty DataSet named
              ' Root. Every other web failure is rethrown to the outer handler and reported there.
              If CreateColsIfMissing AndAlso TypeOf wex.Response Is System.Net.HttpWebResponse AndAlso CType(wex.Response, System.Net.HttpWebResponse).StatusCode = System.Net.HttpStatusCode.NotFound Then
                ds = New DataSet("Root")
              Else
                Throw wex
              End If
            End Try

            If docache Then
              ' The web client is handed to the cache together with the DataSet.
              cache.CacheObject(XMLURL, ds.GetType(), ds, webClient, Nothing)
            End If
          End If
        Else
          Dim loaded As Boolean = False
          If docache Then
            ' The type lock makes sure only one thread creates and registers the DataSet for a
            ' file. The DataSet is filled before it is cached, so no other thread sees it empty.
            ' BuildDataCollection and SaveDataCollection take a lock on it.
            SyncLock GetType(PortalItemRepositoryDatasetXML)
              If Not cache.CheckFilenameCache(xmlfilename, GetType(DataSet), ds) Then
                ds = New DataSet()
                If Not File.Exists(xmlfilename) Then
                  ' A missing file without create-if-missing returns before anything is cached, so
                  ' the next call checks the file again. If it may be created, the empty DataSet is
                  ' cached.
                  If Not CreateColsIfMissing Then
                    Return Nothing
                  End If
                Else
                  Dim fs As New FileStream(xmlfilename, FileMode.Open, FileAccess.Read)
                  Dim rtmp As New XmlTextReader(fs)
                  LoadFromReader(ds, rtmp, paneItem, context)
                  rtmp.Close()
                  fs.Close()
                End If
                cache.CacheFilename(xmlfilename, ds.GetType(), ds)
              End If
            End SyncLock
          Else
            ' Without caching, a fresh DataSet is filled below. loaded is True only on this path,
            ' because the cached path fills its DataSet inside the type lock.
            ds = New DataSet()
            loaded = True
          End If

          If loaded Then
            SyncLock (ds)
              ' Here a missing file yields an empty DataSet rather than Nothing, unlike the cached
              ' path.
              If File.Exists(xmlfilename) Then
                Dim fs As New FileStream(xmlfilename, FileMode.Open, FileAccess.Read)
                Dim rtmp As New XmlTextReader(fs)
                LoadFromReader(ds, rtmp, paneItem, context)
                rtmp.Close()
                fs.Close()
              End If
            End SyncLock
          End If
        End If

        ' Ensures that this path never returns Nothing, falling back to an empty DataSet named
        ' Root.
        If ds Is Nothing Then
          ds = New DataSet("Root")
        End If

        Me.DataSet = ds
        Return ds

      Catch ex As Exception
        OnError(New PortalItemErrorEventArgs("Notice_ReadError", paneItem, ex))
      End Try
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Returns Nothing if loading fails. A DataSet with no tables gives an empty array, because the
  ''' upper bound Tables.Count - 1 is then -1.
  ''' </summary>
  Protected Function XMLTableList(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext) As String()
    Dim names As String() = Nothing
    Dim xmlds As DataSet = Me.LoadDataSet(paneItem, context, New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.AllItems))
    If Not xmlds Is Nothing Then
      names = New String(xmlds.Tables.Count - 1) {}
      Dim i As Integer = 0
      For Each table As DataTable In xmlds.Tables
        names(i) = table.TableName
        i += 1
      Next
    End If
    Return names
  End Function
  ''' <summary>
  ''' Loads with refreshOnChange set, so scripted sources register OnSelectorChanged. Picks the
  ''' table named in the settings, or the first table when no name is set. If there is no match and
  ''' create-if-missing is on, a new table with that name, or named Item, is added to the shared
  ''' DataSet under its lock. Returns False when nothing could be loaded or no table is available.
  ''' filter is left unchanged.
  ''' </summary>
  Protected Overrides Function BuildDataCollection(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal options As IPortalItemRepository.BuildOptions, ByRef filter As String) As Boolean
    Dim ds As DataSet = Me.LoadDataSet(paneItem, context, options, True)

    Dim tablename As String = paneItem.Value("Table", "")
    If ds Is Nothing Then
      Return False
    Else
      SyncLock ds
        If tablename <> "" Then
          Table = ds.Tables(tablename)
        Else
          If ds.Tables.Count > 0 Then
            Table = ds.Tables(0)
          Else
            Table = Nothing
          End If
        End If

        If Table Is Nothing Then
          If CreateColsIfMissing Then
            If tablename <> "" Then
              Table = New DataTable(tablename)
            Else
              Table = New DataTable("Item")
            End If
            ds.Tables.Add(Table)
          Else
            Return False
          End If
        End If
      End SyncLock

      Collection.ItemParent = paneItem
      Return True
    End If
  End Function

  ''' <summary>
  ''' Writes Me.DataSet, the set last loaded, back to its source. Saving is skipped when an XPath
  ''' filter is set, because the DataSet then holds only the selected nodes. Returns True even when
  ''' no DataSet has been loaded. Returns False when there is no source, when a filter is set, or
  ''' when the write fails.
  ''' </summary>
  Protected Overrides Function SaveDataCollection(ByVal paneItem As IPortalItem, ByVal savedItem As IPortalItem, ByVal context As PortalData.DataContext) As Boolean
    Try
      Dim xmlurl As String = paneItem.Value("XMLURL", "")
      Dim xmlfilename As String = Filename(paneItem, context, False)
      Dim xmlxpath As String = paneItem.Value("XMLXPATH", "")

      If (xmlurl <> "" Or xmlfilename <> "") AndAlso xmlxpath = "" Then
        Try
          Dim ds As DataSet = Me.DataSet
          If Not ds Is Nothing Then
            SyncLock ds
              If xmlurl <> "" Then
                ' The whole DataSet is serialized with GetXml and sent as a UTF-8 PUT body.
                ' Fetching the response completes the request and turns HTTP error statuses into
                ' exceptions.
                Dim req As WebRequest = WebRequest.Create(xmlurl)
                req.Method = "PUT"
                Dim xml As String = ds.GetXml()
                Dim data As Byte() = Encoding.UTF8.GetBytes(xml)
                req.ContentType = "text/xml; charset=utf-8"
                req.ContentLength = data.Length
                Dim strm As Stream = req.GetRequestStream()
                Try
                  strm.Write(data, 0, data.Length)
                Finally
                  strm.Close()
                End Try
                Dim resp As WebResponse = req.GetResponse()
                resp.Close()
              Else
                ' The folder for a new file is created only when create-if-missing is enabled.
                ' Otherwise a missing folder makes WriteXml throw, and the error is reported
                ' through OnError.
                If (Me.CreateIfMissing(paneItem)) Then
                  Directory.CreateDirectory(Path.GetDirectoryName(xmlfilename))
                End If

                ds.WriteXml(xmlfilename)
              End If
            End SyncLock
          End If

          Return True
        Catch ex As Exception
          OnError(New PortalItemErrorEventArgs("Notice_WriteError", paneItem, ex))
        End Try
      End If

    Catch ex As Exception
      OnError(New PortalItemErrorEventArgs("Notice_WriteError", paneItem, ex))
    End Try

    Return False
  End Function
End Class
