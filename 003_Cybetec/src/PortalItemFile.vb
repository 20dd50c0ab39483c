Imports Cybetec.Web.Packet


''' <summary>
''' Represents one file or directory on disk as a portal item; reads come live from the FileInfo in
''' m_itemSettings, while edits made through SetSetting stay pending until Save applies them to the
''' file system.
''' </summary>
Public Class PortalItemFile
  Inherits Cybetec.PortalItemBase
  
  
  ''' <summary>
  ''' Holds the target FileInfo plus every pending change; Save reads these fields, applies them,
  ''' then resets them, so the settings object and this item must stay paired.
  ''' </summary>
  Protected Friend m_itemSettings As New PortalItemSettingsFile
  
  Public Sub New(ByVal repository As IPortalItemRepository)
    MyBase.New(repository)
    ' Runs after the base constructor, so whatever id it assigned is replaced; every file item
    ' ends up with the same fixed value.
    m_itemID = -4
  End Sub
  
  Public Overrides ReadOnly Property ItemSettings() As IPortalItemSettings
    Get
      Return m_itemSettings
    End Get
  End Property         
  
  Public Overrides Property ItemName() As String
    Get
      Return m_itemSettings.Info.Name
    End Get
    Set(ByVal value As String)
      ' Unlike SetSetting, this renames on disk immediately, keeping the current directory: with
      ' Info at C:\a\x.txt and value "y.txt" the file moves to C:\a\y.txt. Info must not be
      ' Nothing here.
      m_itemSettings.Info.MoveTo(System.IO.Path.Combine(m_itemSettings.Info.DirectoryName, value))
    End Set
  End Property 
  
  ''' <summary>
  ''' Always reads as empty, and assignments are discarded.
  ''' </summary>
  Public Overrides Property ItemPaneClass() As String
    Get
      Return ""
    End Get
    Set
    End Set
  End Property    
  
  ''' <summary>
  ''' Reads as empty for every index, and assignments are discarded.
  ''' </summary>
  Public Overrides Property ItemRoles(ByVal which As Integer) As String
    Get
      Return ""
    End Get
    Set
    End Set
  End Property  
  
  ''' <summary>
  ''' Returns an empty array whatever itemstates is, so even a directory is exposed as a leaf.
  ''' </summary>
  Public Overrides ReadOnly Property Children(Optional ByVal itemstates As PortalItemState = PortalItemState.Active) As System.Collections.IList
    Get
      Return New IPortalItem() {}
    End Get
  End Property
  
  Public Overrides ReadOnly Property HasChildren() As Boolean
    Get
      Return False
    End Get
  End Property
  
  ''' <summary>
  ''' Maps file metadata to named settings. FindSetting answers from pending values or from the
  ''' disk, while SetSetting only records values in the m_changed fields for Save to apply.
  ''' </summary>
  Public Class PortalItemSettingsFile
    Inherits PortalItemSettings
    
    
    ''' <summary>
    ''' Nothing means the file or directory does not exist yet; Save then creates it and assigns a
    ''' new FileInfo.
    ''' </summary>
    Public Info As System.IO.FileInfo
    
    ''' <summary>
    ''' Used only by the URL settings, together with Context, so both must be set before any URL
    ''' setting is requested.
    ''' </summary>
    Public Area As PortalFile.Area
    
    Public Context As PortalData.DataContext
    
    ''' <summary>
    ''' Indicates whether the settings of this item were updated.
    ''' </summary>       
    Protected Friend m_changed As Boolean = False
    
    ''' <summary>
    ''' Will be set to something when the file has been renamed.
    ''' </summary>       
    Protected Friend m_changedShortName As String = Nothing
    
    ''' <summary>
    ''' Will be set to something when the file has been renamed.
    ''' </summary>       
    Protected Friend m_changedExtension As String = Nothing
    
    ''' <summary>
    ''' Will be set to something when the file has been renamed.
    ''' </summary>       
    Protected Friend m_changedFullName As String = Nothing
    
    ''' <summary>
    ''' Will be set to something when the file has been renamed.
    ''' </summary>       
    Protected Friend m_changedDirectoryName As String = Nothing

    ''' <summary>
    ''' Will be set to something when the file has been renamed.
    ''' </summary>       
    Protected Friend m_changedName As String = Nothing

    ''' <summary>
    ''' Will be set to something when the file's content has been updated.
    ''' </summary>       
    Protected Friend m_changedContentText As String = Nothing
    
    ''' <summary>
    ''' Will be set to something when the file's content has been updated.
    ''' </summary>       
    Protected Friend m_changedContent() As Byte = Nothing
    
    ''' <summary>
    ''' When the file has been flagged as readonly.
    ''' </summary>       
    Protected Friend m_changedAttrReadonly As Object = Nothing
    
    ''' <summary>
    ''' When the file has been flagged as directory.
    ''' </summary>       
    Protected Friend m_changedAttrDir As Object = Nothing
    
    ''' <summary>
    ''' These are the names reported by Items. FindSetting also answers "Expansion", which is not in
    ''' this list.
    ''' </summary>
    Public Shared AttrList() As String = _
      {"Name",  _
       "Attr_Dir",  _
       "Attr_Archive",  _
       "Attr_Hidden",  _
       "Attr_Temp",  _
       "Attr_Readonly",  _
       "Attr_Encrypted",  _
       "Attr_System",  _
       "Attr_Compressed",  _
       "Created",  _
       "Changed",  _
       "Accessed",  _
       "Extension",  _
       "ShortName",  _
       "Length",  _
       "FullName",  _
       "DirectoryName",  _
       "ResourceUrl",  _
       "Url",  _
       "ContentText",  _
       "Content",  _
       "Indentation",  _
       "IconUrl",  _
       "IconResourceUrl",  _
       "ThumbnailUrl",  _
       "DownloadUrl"}
    
    Public Sub New()
      MyBase.New()
    End Sub
    
    ''' <summary>
    ''' Does nothing, so pending changes survive a Clear call.
    ''' </summary>
    Public Overrides Sub Clear()
    End Sub
    
    ''' <summary>
    ''' Returns True only for a recognised name. Inherited and culture are ignored, and Value is
    ''' left untouched whenever False is returned.
    ''' </summary>
    Public Overrides Function FindSetting( _
                         ByVal Name As String, _
                         ByRef Value As Object, _
                         Optional ByVal Inherited As Boolean = True, _
                         Optional ByVal culture As System.Globalization.CultureInfo = Nothing _
                         ) As Boolean
      ' Pending content wins over the disk, so readers see unsaved edits; this works even when
      ' Info is Nothing, before the file exists.
      If Name = "ContentText" AndAlso Not m_changedContentText Is Nothing Then
        Value = m_changedContentText
        Return True
      End If
      If Name = "Content" AndAlso Not m_changedContent Is Nothing Then
        Value = m_changedContent
        Return True
      End If
      If Info Is Nothing Then Return False
      
      ' Starts as found; only an unknown name or a missing Icons area clears it.
      Dim rev As Boolean = True
      Select Case Name
        
        Case "Attr_Dir"
          ' Each Attr_ setting tests a single FileAttributes bit and yields a Boolean.
          Value = ((Info.Attributes And System.IO.FileAttributes.Directory) <> 0)
        
        Case "Attr_Archive"
          Value = ((Info.Attributes And System.IO.FileAttributes.Archive) <> 0)
        
        Case "Attr_Hidden"
          Value = ((Info.Attributes And System.IO.FileAttributes.Hidden) <> 0)
        
        Case "Attr_Temp"
          Value = ((Info.Attributes And System.IO.FileAttributes.Temporary) <> 0)
        
        Case "Attr_Readonly"
          Value = ((Info.Attributes And System.IO.FileAttributes.ReadOnly) <> 0)
        
        Case "Attr_Encrypted"
          Value = ((Info.Attributes And System.IO.FileAttributes.Encrypted) <> 0)
        
        Case "Attr_System"
          Value = ((Info.Attributes And System.IO.FileAttributes.System) <> 0)
        
        Case "Attr_Compressed"
          Value = ((Info.Attributes And System.IO.FileAttributes.Compressed) <> 0)
        
        Case "Created"
          Value = Info.CreationTime
        
        Case "Changed"
          Value = Info.LastWriteTime
        
        Case "Accessed"
          Value = Info.LastAccessTime
        
        Case "Extension"
          Value = Info.Extension

        Case "Length"
          ' Directories report 0L rather than Info.Length, and the Long literal keeps the value's
          ' type consistent with files.
          If ((Info.Attributes And System.IO.FileAttributes.Directory) = 0) Then Value = Info.Length Else Value = 0L
        
        Case "Name"
          Value = Info.Name
           
        Case "ShortName"
          ' Strips the extension from the name: "report.tar.gz" has length 13 and Extension ".gz"
          ' has length 3, giving Substring(0, 10) = "report.tar".
          Value = Info.Name.Substring(0, Info.Name.Length - Info.Extension.Length)

        Case "FullName"
          Value = Info.FullName
          
        Case "DirectoryName"
          Value = Info.DirectoryName
          
        Case "Url"
          ' Url and DownloadUrl differ only in the format passed to the area.
          Value = Area.BuildUrl(Context.Site.SiteInfo, Info, Context, IPortalSite.Format.Content, False)
          
        Case "DownloadUrl"
          Value = Area.BuildUrl(Context.Site.SiteInfo, Info, Context, IPortalSite.Format.Download, False)

        Case "ResourceUrl"
          Value = Area.BuildResourceUrl(Context.Site.SiteInfo, Info, Context)
          
        Case "ContentText"
          ' Reads the whole file as text; Close sits in Finally so the reader is released even if
          ' reading throws.
          With Info.OpenText()
            Try
              Value = .ReadToEnd()
            Finally
              .Close()
            End Try
          End With
          
        Case "Content"
          With Info.OpenRead()
            Try
              Dim contentStream = New System.IO.MemoryStream
              ' Copies in 4096-byte chunks until Read returns 0, so files of any length are read
              ' fully into memory.
              While .CanRead
                Dim databuffer(4096) As Byte
                Dim bytesRead As Integer = .Read(databuffer, 0, 4096)
                If bytesRead <= 0 Then Exit While
                contentStream.Write( _
                  databuffer, _
                  0, _
                  bytesRead _
                )
              End While
              Value = contentStream.ToArray()
            Finally
              .Close()
            End Try
          End With
          
        Case "Indentation"
          Value = ""
          ' Adds one pair of "&nbsp;" per backslash-separated segment of the directory path:
          ' "C:\web\docs" splits into 3 parts and gives six "&nbsp;".
          For Each item In Info.DirectoryName.Split("\"c) 
            Value &= "&nbsp;&nbsp;"
          Next
        
        Case "Expansion"
          ' A fixed placeholder string, returned for any file.
          Value = "<!-- expansion here -->"
          
        Case "IconUrl"
          ' Resolves an application-relative path under ~/Icons/ through the current pane.
          Value = Context.Pane.ResolveUrl("~/Icons/" & PortalFile.IconPath(Info))
          
        Case "ThumbnailUrl"
          Value = Context.Site.BuildUrlToResource( _
                    Context, _
                    Area.BuildResourceUrl(Context.Site.SiteInfo, Info, Context), _
                    IPortalSite.Format.Thumbnail _
                  )
          
        Case "IconResourceUrl"
          ' When no Icons area is found, the setting counts as not found instead of failing.
          Dim areaIcons As PortalFile.Area = Context.Site.SiteInfo.AvailableAreas("Icons")
          If Not areaIcons Is Nothing Then
            Value = areaIcons.BuildResourceUrl(Context.Site.SiteInfo, PortalFile.IconPath(Info))
          Else
            rev = False
          End If
          
        Case Else
          rev = False
          
      End Select
      Return rev
    End Function
    
    ''' <summary>
    ''' Nothing here touches the disk; values are only recorded and m_changed is raised for Save.
    ''' Names with an empty Case are accepted and return True, but they are ignored.
    ''' </summary>
    Public Overrides Function SetSetting( _
                         ByVal Name As String, _
                         ByVal Value As Object, _
                         Optional ByVal culture As System.Globalization.CultureInfo = Nothing _
                         ) As Boolean
      
      Select Case Name
        
        ' Attr_Dir is accepted but not stored, so m_changedAttrDir is never set by this method.
        Case "Attr_Dir"
        
        Case "Attr_Archive"
          
        Case "Attr_Hidden"
          
        Case "Attr_Temp"
          
        Case "Attr_Readonly"
          ' Any nonzero value marks the file read-only (True compares as -1). The result is kept
          ' boxed so that Nothing can still mean "unchanged".
          m_changedAttrReadonly = (Value <> 0)
          m_changed = True
        
        Case "Attr_Encrypted"
          
        Case "Attr_System"
          
        Case "Attr_Compressed"
          
        Case "Created"
          
        Case "Changed"
          
        Case "Accessed"
          
        Case "Extension"
          ' The rename parts set here and below are combined in Save; there FullName beats the
          ' others, and ShortName beats the name part of Name.
          m_changedExtension = CType(Value, String)
          m_changed = True
          
        Case "Length"
          
        Case "ShortName"
          m_changedShortName = CType(Value, String)
          m_changed = True
          
        Case "Name"
          m_changedName = CType(Value, String)
          m_changed = True

        Case "FullName"
          m_changedFullName = CType(Value, String)
          m_changed = True

        Case "DirectoryName"
          m_changedDirectoryName = CType(Value, String)
          m_changed = True
          
        Case "ContentText"
          m_changedContentText = CType(Value, String)
          m_changed = True
        
        Case "Content"
          m_changedContent = CType(Value, Byte())
          m_changed = True
        
        Case Else
          Return False
        
      End Select
      Return True
    End Function
    
    ''' <summary>
    ''' Does nothing; a pending change cannot be withdrawn through this method.
    ''' </summary>
    Public Overrides Sub RemoveSetting( _
                         ByVal Name As String, _
                         Optional ByVal culture As System.Globalization.CultureInfo = Nothing _
                         )
    End Sub
    
    ''' <summary>
    ''' Always returns the fixed AttrList, whatever Inherited is.
    ''' </summary>
    Public Overrides ReadOnly Property Items( _
                                     Optional ByVal Inherited As Boolean = True _
                                     ) As System.Collections.ICollection
      Get
        Return AttrList
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Applies pending changes only when m_changed is set, and calls the base Save in every case.
  ''' </summary>
  Public Overrides Sub Save()
    If m_itemSettings.m_changed Then
      ' With no FileInfo, the target path has to be built from the pending names before anything
      ' can be created.
      If m_itemSettings.Info Is Nothing Then
        ' dir or file didn't exist, build the name from the dirname and name, then create
        Dim newNameOrig As String = Nothing
        ' A pending FullName is used as it stands, and every other rename part is ignored.
        If Not m_itemSettings.m_changedFullName Is Nothing Then 
          newNameOrig = m_itemSettings.m_changedFullName
        Else
          ' Default parts come from the repository's LocalPath directory and PathFilter name; the
          ' cast throws if the repository is of another type.
          Dim repo = CType(Repository, PortalItemRepositoryFile)
          Dim newDir As String = System.IO.Path.GetDirectoryName(repo.LocalPath)
          Dim newName As String = System.IO.Path.GetFileNameWithoutExtension(repo.PathFilter)
          Dim newExtension As String = System.IO.Path.GetExtension(repo.PathFilter)
          
          ' Rename if indicated...
          If Not m_itemSettings.m_changedExtension Is Nothing Then newExtension = m_itemSettings.m_changedExtension
          ' The order sets precedence: Extension ".md", Name "a.txt" and ShortName "b" give "a"
          ' and ".txt", then "b", producing "b.txt".
          If Not m_itemSettings.m_changedName Is Nothing Then
            newName = System.IO.Path.GetFileNameWithoutExtension(m_itemSettings.m_changedName)
            newExtension = System.IO.Path.GetExtension(m_itemSettings.m_changedName)
          End If
          If Not m_itemSettings.m_changedShortName Is Nothing Then
            newName = m_itemSettings.m_changedShortName
          End If
          If Not m_itemSettings.m_changedDirectoryName Is Nothing Then
            newDir = m_itemSettings.m_changedDirectoryName
          End If
          
          ' recombine
          newNameOrig = newDir & System.IO.Path.DirectorySeparatorChar & newName & newExtension
        End If
        ' An empty or missing path skips creation, yet the pending state below is still cleared.
        If Not newNameOrig Is Nothing AndAlso newNameOrig <> "" Then
          m_itemSettings.Info = New System.IO.FileInfo(newNameOrig)
          ' A file is created unless m_changedAttrDir is True; since SetSetting never stores
          ' Attr_Dir, a directory comes only from code that assigns the field directly.
          If m_itemSettings.m_changedAttrDir Is Nothing OrElse Not m_itemSettings.m_changedAttrDir Then
            ' creating file
            If Not m_itemSettings.m_changedContentText Is Nothing Then
              ' ContentText takes priority over Content when both are set, and is written as
              ' UTF-8. OpenWrite does not truncate, so SetLength trims bytes left over from a
              ' longer existing file.
              With m_itemSettings.Info.OpenWrite()
                Try
                  Dim rawdata() As Byte
                  rawdata = System.Text.Encoding.UTF8.GetBytes(m_itemSettings.m_changedContentText)                    
                  .Write(rawdata, 0, rawdata.Length) 
                  .SetLength(rawdata.Length)
                Finally
                  .Close()
                End Try
              End With
            ElseIf Not m_itemSettings.m_changedContent Is Nothing Then
              With m_itemSettings.Info.OpenWrite()
                Try
                  .Write(m_itemSettings.m_changedContent, 0, m_itemSettings.m_changedContent.Length)
                  .SetLength(m_itemSettings.m_changedContent.Length)
                Finally
                  .Close()
                End Try
              End With
            ElseIf Not m_itemSettings.Info.Exists Then
              ' With no content given and no file on disk, an empty file is created.
              With m_itemSettings.Info.OpenWrite() 
                Try 
                  .Write(New Byte() {}, 0, 0)
                Finally 
                  .Close()
                End Try 
              End With
            Else
              ' Throwing here skips the reset at the end, so the pending changes remain for a
              ' later Save.
              Throw New Exception("File already exists.")
            End If
          Else
            ' creating directory
            System.IO.Directory.CreateDirectory(newNameOrig)
          End If
        End If
      Else
        ' file already existed... changes are fine
        ' If changing name then change that first            
        If Not m_itemSettings.m_changedFullName Is Nothing Then 
          ' For an existing item the rename happens first, so the content writes below go to the
          ' new path.
          m_itemSettings.Info.MoveTo(m_itemSettings.m_changedFullName)
        ElseIf _
          Not m_itemSettings.m_changedExtension Is Nothing OrElse _
          Not m_itemSettings.m_changedDirectoryName Is Nothing OrElse _
          Not m_itemSettings.m_changedName Is Nothing OrElse _
          Not m_itemSettings.m_changedShortName Is Nothing Then
          
          ' Starts from the current path parts and overlays pending ones with the same precedence
          ' used for creation.
          Dim newDir As String = m_itemSettings.Info.DirectoryName
          Dim newName As String = System.IO.Path.GetFileNameWithoutExtension(m_itemSettings.Info.Name)
          Dim newExtension As String = m_itemSettings.Info.Extension

          ' Rename if indicated...
          If Not m_itemSettings.m_changedExtension Is Nothing Then newExtension = m_itemSettings.m_changedExtension
          If Not m_itemSettings.m_changedName Is Nothing Then
            newName = System.IO.Path.GetFileNameWithoutExtension(m_itemSettings.m_changedName)
            newExtension = System.IO.Path.GetExtension(m_itemSettings.m_changedName)
          End If
          If Not m_itemSettings.m_changedShortName Is Nothing Then
            newName = m_itemSettings.m_changedShortName
          End If
          If Not m_itemSettings.m_changedDirectoryName Is Nothing Then
            newDir = m_itemSettings.m_changedDirectoryName
          End If
          
          m_itemSettings.Info.MoveTo(newDir & System.IO.Path.DirectorySeparatorChar & newName & newExtension)
        End If
        
        ' Update content...
        If Not m_itemSettings.m_changedContentText Is Nothing Then
          ' Unlike creation, both content kinds are written if both are pending; Content is
          ' written last, so its bytes become the final content.
          With m_itemSettings.Info.OpenWrite()
            Try
              Dim rawdata() As Byte
              rawdata = System.Text.Encoding.UTF8.GetBytes(m_itemSettings.m_changedContentText)                    
              .Write(rawdata, 0, rawdata.Length) 
              .SetLength(rawdata.Length)
            Finally
              .Close()
            End Try
          End With
        End If
        If Not m_itemSettings.m_changedContent Is Nothing Then
          With m_itemSettings.Info.OpenWrite()
            Try
              .Write(m_itemSettings.m_changedContent, 0, m_itemSettings.m_changedContent.Length)
              .SetLength(m_itemSettings.m_changedContent.Length)
            Finally
              .Close()
            End Try
          End With
        End If
      End If
      ' Applied in both branches, after any move, using Info's path.
      If Not m_itemSettings.m_changedAttrReadonly Is Nothing Then
        System.IO.File.SetAttributes( _
          m_itemSettings.Info.FullName, _
          IIf( _
            m_itemSettings.m_changedAttrReadonly, _
            m_itemSettings.Info.Attributes Or System.IO.FileAttributes.ReadOnly, _
            m_itemSettings.Info.Attributes And (System.IO.FileAttributes.ReadOnly Xor &HFFFFFFFF) _
            ) _
        )
      End If
      ' Resetting every pending field stops a later Save from repeating the same rename or write;
      ' this is not reached if an earlier step throws.
      m_itemSettings.m_changed = False
      m_itemSettings.m_changedShortName = Nothing
      m_itemSettings.m_changedExtension = Nothing
      m_itemSettings.m_changedFullName = Nothing
      m_itemSettings.m_changedDirectoryName = Nothing
      m_itemSettings.m_changedName = Nothing
      m_itemSettings.m_changedContentText = Nothing
      m_itemSettings.m_changedContent = Nothing
      m_itemSettings.m_changedAttrReadonly = Nothing
      m_itemSettings.m_changedAttrDir = Nothing
    End If  
    ' Runs whether or not there were file changes.
    MyBase.Save()  
  End Sub
        
End Class
