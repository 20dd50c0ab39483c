<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.ServerFileList" %>
<table class="ServerFileList" cellspacing="0" cellpadding="2" width="100%">
  <tr id="AreaRow" runat="server">
    <td>Area <asp:DropDownList ID="AreasDropDownList" runat="server" AutoPostBack="true" /></td>
  </tr>
  <tr id="PathRow" runat="server">
    <td><nobr>
      <asp:ImageButton ID="FolderUpButton" runat="server" ImageUrl="~/Icons/File/folderup.gif" ToolTip="Up one folder" />
      <asp:TextBox ID="PathTextBox" runat="server" />
      <asp:ImageButton ID="GoButton" runat="server" ImageUrl="~/Icons/File/go.gif" ToolTip="Open the folder" />
      <asp:ImageButton ID="NewFolderButton" runat="server" ImageUrl="~/Icons/File/newfolder.gif" ToolTip="New folder" />
    </nobr></td>
  </tr>
  <tr id="FileListRow" runat="server">
    <td>
      <div><nobr>
        <asp:ImageButton ID="DeleteButton" runat="server" ImageUrl="~/Icons/File/delete.gif" ToolTip="Delete" />
        <asp:ImageButton ID="CutButton" runat="server" ImageUrl="~/Icons/File/cut.gif" ToolTip="Cut" />
        <asp:ImageButton ID="CopyButton" runat="server" ImageUrl="~/Icons/File/copy.gif" ToolTip="Copy" />
        <asp:ImageButton ID="PasteButton" runat="server" ImageUrl="~/Icons/File/paste.gif" ToolTip="Paste" />
        <asp:Image ID="UploadImage" runat="server" ImageUrl="~/Icons/File/upload.gif" ImageAlign="AbsMiddle" />
        <asp:LinkButton ID="UploadButton" runat="server" Text="Upload" />
        <asp:ImageButton ID="RefreshButton" runat="server" ImageUrl="~/Icons/File/refresh.gif" ToolTip="Refresh" />
        <asp:ImageButton ID="SettingsButton" runat="server" ImageUrl="~/Icons/File/settings.gif" ToolTip="Settings" />
        <asp:ImageButton ID="SearchButton" runat="server" ImageUrl="~/Icons/File/search.gif" ToolTip="Search" />
      </nobr></div>
      <cybetec:PortalScrollableCtrl ID="Scroller" runat="server" ScrollY="true" Height="300px">
        <asp:DataGrid ID="FileDataGrid" runat="server" DataSource='<%# FileList %>' AutoGenerateColumns="false"
            ShowHeader="false" GridLines="None" Width="100%">
          <Columns>
            <asp:TemplateColumn ItemStyle-Width="20px">
              <ItemTemplate><asp:CheckBox ID="Select" runat="server" Visible='<%# CheckBoxesNeeded %>' /></ItemTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn ItemStyle-Width="20px">
              <ItemTemplate><asp:Image ID="Icon" runat="server" ImageUrl='<%# "~/Icons/" & Cybetec.PortalFile.IconPath(Container.DataItem) %>' /></ItemTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn>
              <ItemTemplate>
                <asp:LinkButton ID="Action" runat="server" CommandName='<%# FileCommand(Container.DataItem) %>' Text='<%# Container.DataItem.Name %>' />
                <asp:LinkButton ID="ActionDbl" runat="server" CommandName="SELECTDONE" />
              </ItemTemplate>
              <EditItemTemplate>
                <asp:Label ID="OldName" runat="server" Visible="false" Text='<%# Container.DataItem.Name %>' />
                <asp:TextBox ID="RenameText" runat="server" Text='<%# Container.DataItem.Name %>' />
                <asp:ImageButton ID="SaveButton" runat="server" CommandName="SAVE" ImageUrl="~/Icons/File/check.gif" ToolTip="Rename" />
                <asp:ImageButton ID="CancelButton" runat="server" CommandName="CANCEL" ImageUrl="~/Icons/File/error.gif" ToolTip="Cancel" />
              </EditItemTemplate>
            </asp:TemplateColumn>
          </Columns>
        </asp:DataGrid>
      </cybetec:PortalScrollableCtrl>
      <div>File <asp:TextBox ID="FilenameText" runat="server" /></div>
      <div><asp:Image ID="StatusIcon" runat="server" ImageAlign="AbsMiddle" /> <asp:Label ID="StatusText" runat="server" /></div>
    </td>
  </tr>
  <tr id="UploadRow" runat="server" visible="false">
    <td>
      <div><asp:Image ID="FolderImage" runat="server" ImageUrl="~/Icons/File/folder.gif" ImageAlign="AbsMiddle" />
        <asp:LinkButton ID="BackToFolderButton" runat="server" Text="Back to folder" /></div>
      <div><input id="UploadFile" runat="server" type="file" /> <asp:Button ID="BeginUploadButton" runat="server" Text="Upload" /></div>
      <div id="UploadErrorIndicator" runat="server" visible="false">
        <asp:Image ID="UploadErrorFlashingImage" runat="server" ImageUrl="~/Icons/File/error.gif" ImageAlign="AbsMiddle" />
        <span id="UploadMessage" runat="server"></span>
      </div>
    </td>
  </tr>
  <tr id="SetNameRow" runat="server" visible="false">
    <td>
      <div><asp:Image ID="Image1" runat="server" ImageUrl="~/Icons/File/folder.gif" ImageAlign="AbsMiddle" />
        <asp:LinkButton ID="Linkbutton1" runat="server" Text="Back to folder" /></div>
      <div><b><asp:Label ID="SetNameTitleLabel" runat="server" /></b></div>
      <div><asp:Label ID="SetNameInstructionsLabel" runat="server" /></div>
      <div><asp:TextBox ID="SetNameTextBox" runat="server" /> <asp:Button ID="SetNameButton" runat="server" /></div>
      <span id="Span1" runat="server">
        <asp:Image ID="SetNameErrorIndicator" runat="server" ImageUrl="~/Icons/File/error.gif" ImageAlign="AbsMiddle" Visible="false" />
        <span id="SetNameMessage" runat="server"></span>
      </span>
    </td>
  </tr>
  <tr id="GetFilenameRow" runat="server" visible="false">
    <td></td>
  </tr>
</table>
