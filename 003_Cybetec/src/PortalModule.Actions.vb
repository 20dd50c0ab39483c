' Defines a named, configurable action whose whole configuration lives in the owning portal item's
' settings, under keys that start with the action's name. GetAdminFieldList builds the editor
' fields. It reads the action type already stored on the item, so the type-specific fields only
' appear once a type has been saved. PerformAction reads the same keys to set selectors, run the
' chosen operation, and then navigate to a success or failure page or refresh the pane.
' PreventAsyncLink runs PerformAction in check-only mode to learn whether the action needs a full
' page request instead of an asynchronous postback. ActionExists evaluates the same settings to
' decide whether anything is configured at all.
Imports System.Net.Mail
Imports System.Web

Imports Cybetec.PortalData

''' <summary>
''' An instance holds only a name prefix and a field sub group, never action state. The same
''' instance can therefore drive any item whose settings carry keys such as Name + "ActionType".
''' </summary>
Public Class PortalAction


    ''' <summary>
    ''' Attribute with an optional Title text, which is Nothing unless it is assigned.
    ''' </summary>
    Public Class Invokable
        Inherits Attribute

        Public Property Title() As String
            Get
                Return m_title
            End Get
            Set(value As String)
                m_title = value
            End Set
        End Property
        Dim m_title As String = Nothing
    End Class

    ''' <summary>
    ''' Choices for the mail attachment MIME type. The empty value means no attachment:
    ''' GetAdminFieldList then hides the name, content and filename fields, and CreateAttachment
    ''' returns Nothing. Any other stored value is evaluated and passed through as the attachment's
    ''' media type.
    ''' </summary>
    Private Shared AttachmentTypes As Object() = _
           New Object() {New NameValue("(No Attachment)", ""), _
                         New NameValue("(HTML) - text/html", "text/html"), _
                         New NameValue("(Plain Text) - text/plain", "text/plain"), _
                         New NameValue("(Auto Detect)", "auto")}

    ''' <summary>
    ''' Every editor field of this action goes through this helper, so each one joins the action's
    ''' sub group and carries the action name as a prefix. That keeps two actions on the same item
    ''' apart. The indexes used in this file group the fields: 0–1 selector, 5 type, 50–59
    ''' type-specific, 100 refresh, 110–111 success navigation, 120–121 failure navigation.
    ''' </summary>
    Private Function FieldDescriptor(ByVal label As String, ByVal fieldindex As Integer) As FieldDescriptor
        Dim descriptor As New FieldDescriptor(m_actionFieldSubGroup, label, fieldindex)

        descriptor.FieldNamePrefix = m_actionName
        Return descriptor
    End Function
    ''' <summary>
    ''' The name is the key prefix for every setting this action reads or writes. Renaming it points
    ''' the action at a different set of keys and does not carry the old values over.
    ''' </summary>
    Public Property Name As String
        Get
            Return m_actionName
        End Get
        Set(value As String)
            m_actionName = value
        End Set
    End Property
    Private m_actionFieldSubGroup As FieldSubGroup
    Private m_actionName As String

    ''' <summary>
    ''' Both values are kept as given. The name becomes the settings prefix, and the sub group is
    ''' attached to every field descriptor this action creates.
    ''' </summary>
    Public Sub New(ByVal ActionName As String, ByVal ActionSubGroup As FieldSubGroup)
        m_actionName = ActionName
        m_actionFieldSubGroup = ActionSubGroup
    End Sub
    ''' <summary>
    ''' Default indexed property, so action(context) reads or writes the item's Name + "ActionType"
    ''' setting. This is the same key that GetAdminFieldList, ActionExists and PerformAction switch
    ''' on.
    ''' </summary>
    Default Public Property [ActionType](ByVal context As DataContext) As String
        Get
            Return context.Item.Value(m_actionName + "ActionType")
        End Get
        Set(ByVal value As String)
            context.Item.Value(m_actionName + "ActionType") = value
        End Set
    End Property

    ''' <summary>
    ''' Moves settings from fromItem to toItem under the same key names; toAction's name is not
    ''' applied to them. Only keys that start with fromAction.Name + "Action" move. For a name
    ''' "Click", "ClickActionType" and "ClickActionUrl" move, while "ClickSelector",
    ''' "ClickRefreshData" and "ClickCmdProvider" stay on fromItem.
    ''' </summary>
    Public Shared Sub MoveAction(ByVal fromItem As IPortalItem, ByVal fromAction As PortalAction, ByVal toItem As IPortalItem, ByVal toAction As PortalAction)
        ' The keys are copied into a new ArrayList first because RemoveSetting changes the source
        ' collection while the loop runs. Enumerating the live collection would fail.
        For Each setting As String In New ArrayList(fromItem.ItemSettings.Settings())
            If (setting.StartsWith(fromAction.Name + "Action")) Then
                Dim value As Object = Nothing
                ' A key whose value cannot be found is left alone on both items. It is neither
                ' written to toItem nor removed from fromItem.
                If (fromItem.ItemSettings.FindSetting(setting, value)) Then
                    toItem.ItemSettings.SetSetting(setting, value)
                    fromItem.ItemSettings.RemoveSetting(setting)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Nothing is added unless the item is adminable. Fields are appended in a fixed order:
    ''' selector, selector value, action type, the fields for the stored type, then the shared
    ''' refresh, success and failure groups. Three flags set in the Select Case decide which shared
    ''' groups follow.
    ''' </summary>
    Public Overridable Sub GetAdminFieldList(ByVal fieldlist As IList, ByVal context As DataContext, Optional ByVal collection As DataCollection = Nothing)
        If (context.Item.IsAdminable) Then
            fieldlist.add(New PortalFieldSelectorChoice(context.Item, m_actionName + "Selector", FieldDescriptor("Selector", 0), context, False))
            ' The selector value is a scriptable choice. Besides the stock items, it offers an
            ' extra entry at position 1 whose stored value is a fixed token.
            DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "SelectorValue", FieldDescriptor("Selector Value", 1), context, False, DataCollection.StockItems_Notset).addItem(1, "(New Item ID)", "{wf_additem_}")
            ' The stored value of this choice is what the Select Case below and PerformAction
            ' switch on. The empty "(Not Set)" value makes PerformAction do nothing.
            Dim actiontype As New PortalFieldChoice(context.Item, m_actionName + "ActionType", FieldDescriptor("Action", 5), False, True)
            ' Every action offers the same types: one list, which PortalValues_js.aspx?id=ActionType sends.
            actiontype.SharedValuesKey = "ActionType"

            actiontype.addItem("(Not Set)", "")
            actiontype.addItem("Link To Url / Download", "linktourl")
            ' Entries whose values begin with "_" are section headings inside the list, not action
            ' types that any Select Case in this class handles.
            actiontype.addItem("  ------ General --------", "_0")
            actiontype.addItem("Login", "login")
            actiontype.addItem("Logout", "logout")
            actiontype.addItem("Close Browser", "closebrowser")
            actiontype.addItem("Go to Site/Page", "goto")
            actiontype.addItem("Send Email", "mail")
            actiontype.addItem("Run Script", "script")
            actiontype.addItem("Set Value", "set")
            actiontype.addItem("Invoke", "invoke")
            actiontype.addItem("Data Command", "sqlcmd")
            actiontype.addItem("Export MIME", "export-mime")

            ' Form, view and calendar commands are offered only on command panes. PerformAction's
            ' Case Else passes these names to ICommandPane.OnCommand and does nothing on other
            ' panes. "Sort" also requires an IDataPane.
            If (TypeOf context.Pane Is ICommandPane) Then
                actiontype.addItem("-------- Forms --------", "_1")
                actiontype.addItem("Save", "save")
                actiontype.addItem("Edit", "edit")
                actiontype.addItem("Delete", "delete")
                actiontype.addItem("Cancel", "cancel")
                actiontype.addItem("Select", "select")
                If TypeOf context.Pane Is IDataPane Then
                    actiontype.addItem("Sort", "sort")
                End If
                actiontype.addItem("Add", "add")
                actiontype.addItem("-------- Views ---------", "_2")
                actiontype.addItem("Next Item", "next")
                actiontype.addItem("Previous Item", "prev")
                actiontype.addItem("Next Page", "nextpage")
                actiontype.addItem("Previous Page", "prevpage")
                actiontype.addItem("First Page", "firstpage")
                actiontype.addItem("Last Page", "lastpage")
                actiontype.addItem("------ Calendars --------", "_3")
                actiontype.addItem("Next Month", "nextmonth")
                actiontype.addItem("Previous Month", "prevmonth")
                actiontype.addItem("Next Year", "nextyear")
                actiontype.addItem("Previous Year", "prevyear")
                actiontype.addItem("Today", "today")
            End If

            fieldlist.add(actiontype)

            ' linkfields adds the success site/page fields, loginfields adds the failure site/page
            ' fields, and scriptfields adds the Refresh Data switch. PerformAction reads exactly
            ' these keys when it navigates or refreshes.
            Dim linkfields As Boolean = False
            Dim loginfields As Boolean = False
            Dim scriptfields As Boolean = False
            Dim actionname As String = context.Item.Value(m_actionName + "ActionType")

            ' The type is matched in lower case, as in PerformAction. For example, "mail" sets all
            ' three flags, "logout" sets only linkfields, "" sets none, and an unlisted command
            ' such as "next" gets linkfields and scriptfields.
            Select Case actionname.ToLower()
                Case "linktourl", "goto"
                    ' Both types share the presentation fields. "linktourl" adds its own URL field
                    ' and does not set linkfields, while "goto" takes its destination from the
                    ' ActionSite/ActionPage fields that linkfields adds.
                    Dim islink As Boolean = (actionname.ToLower() = "linktourl")

                    If (islink) Then
                        DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionUrl", FieldDescriptor("Action Url or Template", 50), context, False)
                    Else
                        linkfields = True
                    End If
                    Dim pres As New PortalFieldChoice(context.Item, m_actionName + "ActionPresentation", FieldDescriptor("Presentation", 51), False, True)
                    pres.addItem("Show in Browser (inline)", "")
                    pres.addItem("Show in Popup", "popup")
                    pres.addItem("Show in Target", "target")
                    If (islink) Then
                        ' Downloading is offered only for URL links, matching the "download"
                        ' branch that only PerformAction's linktourl case handles.
                        pres.addItem("Download to file", "download")
                    End If
                    fieldlist.add(pres)

                    ' Extra fields depend on the stored presentation, which is compared exactly
                    ' and not lower-cased. "Show in Browser" stores "" and adds nothing here.
                    Select Case context.Item.Value(m_actionName + "ActionPresentation")
                        Case "popup"
                            fieldlist.add(New PortalFieldInteger(context.Item, m_actionName + "ActionPopupWidth", FieldDescriptor("Popup Width", 52), 8, False, False))
                            fieldlist.add(New PortalFieldInteger(context.Item, m_actionName + "ActionPopupHeight", FieldDescriptor("Popup Height", 53), 8, False, False))
                            fieldlist.add(New PortalFieldBoolean(context.Item, m_actionName + "ActionPopupTitle", FieldDescriptor("Popup Title", 54), False, False, Nothing))
                            fieldlist.add(New PortalFieldBoolean(context.Item, m_actionName + "ActionPopupResizable", FieldDescriptor("Popup Resizable", 55), False, False, True))
                            fieldlist.add(New PortalFieldBoolean(context.Item, m_actionName + "ActionPopupScrollable", FieldDescriptor("Popup Scrollable", 56), False, False, True))
                            ' Width and height are integer fields. PerformAction falls back to 500
                            ' for each when they are unset, and to True for resizable and
                            ' scrollable, which matches these fields' defaults.
                            fieldlist.add(New PortalField(context.Item, m_actionName + "ActionPopupOptions", FieldDescriptor("Popup Options", 57), 40, False, False))

                            Dim targetfield As PortalFieldChoice
                            ' Popups offer "(new window)" as the first target choice, stored as
                            ' "_blank".
                            targetfield = DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionTarget", FieldDescriptor("Target Frame", 57), context, False)
                            targetfield.addItem(0, "(new window)", "_blank")

                            ' "Page Contents Only" is offered only for goto. PerformAction's goto
                            ' branch then builds the page URL with the PageOnly format instead of
                            ' Normal.
                            If (Not islink) Then
                                fieldlist.add(New PortalFieldBoolean(context.Item, m_actionName + "ActionPageOnly", FieldDescriptor("Page Contents Only", 58), False, False, True))
                            End If

                        Case "target"
                            Dim targetfield As PortalFieldChoice
                            ' For a target presentation, "(current frame)" stores an empty target
                            ' and "(new window)" stores "_blank".
                            targetfield = DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionTarget", FieldDescriptor("Target Frame", 59), context, False)
                            targetfield.addItem(0, "(current frame)", "")
                            targetfield.addItem(1, "(new window)", "_blank")

                        ' A download needs no fields beyond the URL.
                        Case "download"

                    End Select

                ' Closing the browser takes no settings and gets no navigation or refresh fields.
                Case "closebrowser"

                ' Username, password and save-login are all scriptable and are evaluated only when
                ' the action runs. A login shows both success and failure navigation because
                ' PerformAction sets one or the other from the login result.
                Case "login"
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionUsername", FieldDescriptor("Username", 50), context, False)
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionPassword", FieldDescriptor("Password", 51), context, False)
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionSaveLogin", FieldDescriptor("Save Login (in cookie)", 52), context, False)
                    linkfields = True
                    loginfields = True

                Case "logout"
                    linkfields = True

                Case "script"
                    ' The script is stored as raw text in a 60-wide, five-row field. PerformAction
                    ' hands it to the script cache unevaluated.
                    Dim scriptfield As New PortalField(context.Item, m_actionName + "ActionScript", FieldDescriptor("Action Script", 50), 60, False, False)

                    scriptfield.Rows = 5
                    fieldlist.add(scriptfield)
                    linkfields = True
                    loginfields = True
                    scriptfields = True

                Case "set"
                    ' The target field is stored as a plain name, and PerformAction uses it
                    ' without evaluation. Only "Action Set To" is treated as a scriptable value.
                    DataCollection.CreateFieldSettingChoice(fieldlist, context.Item, m_actionName + "ActionSetField", FieldDescriptor("Action Set Field", 50), context, False, False, True, False, True, True)
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionSetTo", FieldDescriptor("Action Set To", 51), context, False)
                    linkfields = True
                    loginfields = True
                    scriptfields = True
                Case "mail"
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionMailTo", FieldDescriptor("Mail To", 50), context, False)
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionMailFrom", FieldDescriptor("Mail From", 51), context, False)
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionMailSubject", FieldDescriptor("Mail Subject", 52), context, False)
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionMailBody", FieldDescriptor("Mail Body", 53), context, False)

                    ' The attachment type comes from AttachmentTypes. While it is empty, the name,
                    ' content and filename fields are not shown.
                    Dim t1 As PortalFieldChoice = DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionMailAttachment1Type", FieldDescriptor("Mail Attachment Mime Type", 54), context, True, AttachmentTypes)
                    If (Not context.Item.Value(m_actionName + "ActionMailAttachment1Type") = "") Then
                        DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionMailAttachment1Name", FieldDescriptor("Mail Attachment Name", 55), context, False)
                        DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionMailAttachment1Content", FieldDescriptor("Mail Attachment Content", 56), context, False)

                        ' A filename takes precedence over content in CreateAttachment. When both
                        ' are set, the file is attached and the content is ignored.
                        Dim t1upload As New Cybetec.PortalFieldFilename(context.Item, m_actionName + "ActionMailAttachment1Filename", FieldDescriptor("Mail Attachment Filename", 57), context, 0, False, False)
                        fieldlist.add(t1upload)
                    End If

                    linkfields = True
                    loginfields = True
                    scriptfields = True

                Case "invoke"
                    ' The reflection repository adds the method selection fields under Name +
                    ' "ActionInvoke". PerformAction later calls Invoke with that same key.
                    Dim reflection As New PortalItemRepositoryReflection()

                    reflection.AddMethodFieldList(fieldlist, context, m_actionFieldSubGroup, m_actionName + "ActionInvoke", 50)
                    linkfields = True
                    loginfields = True
                    scriptfields = True

                Case "sqlcmd"
                    ' The provider choice is always added. The provider's own command fields
                    ' follow only if one can be built from the stored choice. Any exception while
                    ' building it is swallowed, so the editor still opens with just the provider
                    ' choice.
                    fieldlist.add(DataCollection.GetDataProvidersChoice(context.Item, context, m_actionName + "CmdProvider", FieldDescriptor("Provider", 50), True))
                    Try
                        Dim provider As IPortalItemRepositoryCMDProvider = DataCollection.BuildCMDProviderFromItem(context.Item, context, m_actionName + "CmdProvider")
                        If (Not provider Is Nothing) Then
                            provider.AddCMDFields(fieldlist, context.Item, context, m_actionName + "Cmd", m_actionFieldSubGroup, 51)
                        End If
                    Catch ex As Exception
                    End Try
                    linkfields = True
                    loginfields = True
                    scriptfields = True

                Case "export-mime"
                    ' Export sets no flags. PerformAction ends the HTTP response after writing the
                    ' content, so no navigation or refresh would ever run afterwards.
                    Dim contenttypefield As PortalFieldChoice = DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionExportContentType", FieldDescriptor("Content Type", 50), context, False, _
                                                                                                New Object() {New NameValue("Text (text/plain)", "text/plain"), _
                                                                                                New NameValue("HTML (text/html)", "text/html"), _
                                                                                                New NameValue("iCAL (text/calendar)", "text/calendar"), _
                                                                                                New NameValue("Binary Data (application/octet-stream)", "application/octet-stream")})

                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionExportContent", FieldDescriptor("Content", 51), context, False)
                    DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionExportFilename", FieldDescriptor("Content", 52), context, False)

                Case ""

                ' Save can report success or failure through the pane's command event, so it gets
                ' all three groups.
                Case "save"
                    linkfields = True
                    loginfields = True
                    scriptfields = True

                ' The remaining pane commands (edit, delete, next, sort and so on) get success
                ' navigation and the refresh switch.
                Case Else
                    linkfields = True
                    scriptfields = True

            End Select

            If (scriptfields) Then
                ' The Refresh Data switch defaults to True, the same default PerformAction uses
                ' when the setting is missing.
                fieldlist.Add(New PortalFieldBoolean(context.Item, m_actionName + "RefreshData", FieldDescriptor("Refresh Data", 100), False, False, True))
            End If

            If (linkfields) Then
                ' Get all the sites, add to see the links.
                Dim actionsitefield As PortalFieldChoice = DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionSite", FieldDescriptor("Action Site", 110), context, False)
                ' Numbering starts at 2 because positions 0 and 1 hold "(Current Site)" and the
                ' separator. Three listed sites would get positions 2, 3 and 4.
                Dim n As Integer = 2

                ' Sites are listed only when the current site has site info. Internal sites and
                ' the site named "Domain" are skipped, and each entry stores the qualified name
                ' that PerformAction evaluates as ActionSite.
                If (Not context.Site Is Nothing) AndAlso (Not context.Site.SiteInfo Is Nothing) Then
                    actionsitefield.addItem(0, "(Current Site)", "")
                    actionsitefield.addItem(1, "---- Sites -------------------", "_00")
                    For Each chksite As PortalSites.SiteInfo In context.Site.SiteInfo.Domain.Sites
                        If (Not chksite.Internal) AndAlso (Not chksite.Name = "Domain") Then
                            actionsitefield.addItem(n, chksite.QualifiedName, chksite.QualifiedName)
                            n = n + 1
                        End If
                    Next
                End If

                Dim actionpagefield As PortalFieldChoice = DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionPage", FieldDescriptor("Action Page", 111), context, False)
                Dim i As Integer = 2

                ' Pages are listed only when the item has a parent with a repository. The entries
                ' come from the current site's pages and store the item name that ChangePage later
                ' receives.
                If (Not context.Item Is Nothing) AndAlso (Not context.Item.ItemParent Is Nothing) AndAlso (Not context.Item.ItemParent.Repository Is Nothing) Then
                    actionpagefield.addItem(0, "(Not Set)", "")
                    actionpagefield.addItem(1, "---- Pages -------------------", "_00")

                    For Each chkitem As IPortalItem In context.Site.Pages
                        actionpagefield.addItem(i, chkitem.ItemName, chkitem.ItemName)
                        i = i + 1
                    Next
                End If

            End If

            ' The failure fields mirror the success ones with separate keys (ActionSiteFailure,
            ' ActionPageFailure). PerformAction uses them when the failure flag is set.
            If (loginfields) Then
                Dim failuresitefield As PortalFieldChoice = DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionSiteFailure", FieldDescriptor("Failure Site", 120), context, False)
                Dim n As Integer = 2

                If (Not context.Site Is Nothing) AndAlso (Not context.Site.SiteInfo Is Nothing) Then
                    failuresitefield.addItem(0, "(Current Site)", "")
                    failuresitefield.addItem(1, "---- Sites -------------------", "_00")

                    For Each chksite As PortalSites.SiteInfo In context.Site.SiteInfo.Domain.Sites
                        If (Not chksite.Internal) AndAlso (Not chksite.Name = "Domain") Then
                            failuresitefield.addItem(n, chksite.QualifiedName, chksite.QualifiedName)
                            n = n + 1
                        End If
                    Next
                End If

                Dim failurepagefield As PortalFieldChoice = DataCollection.CreateScriptableChoice(fieldlist, context.Item, m_actionName + "ActionPageFailure", FieldDescriptor("Failure Page", 121), context, False)
                Dim i As Integer = 2

                ' As for success pages, this is guarded by the item's parent repository and filled
                ' from the current site's pages, with numbering from 2.
                If (Not context.Item Is Nothing) AndAlso (Not context.Item.ItemParent Is Nothing) AndAlso (Not context.Item.ItemParent.Repository Is Nothing) Then
                    ' Add the pages from the site
                    failurepagefield.addItem(0, "(Not Set)", "")
                    failurepagefield.addItem(1, "---- Pages -------------------", "_00")

                    For Each chkitem As IPortalItem In context.Site.Pages
                        failurepagefield.addItem(i, chkitem.ItemName, chkitem.ItemName)
                        i = i + 1
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each configured value is evaluated as a script before it is tested. For mail, "to" and
    ''' "from" must both be non-empty, plus a subject or a body: to="a@x", from="b@x", subject=""
    ''' and body="Hi" gives True. "goto" needs a site or a page, and "linktourl" needs a non-empty
    ''' evaluated URL.
    ''' </summary>
    Public Overridable Function ActionExists(ByVal context As DataContext) As Boolean
        Dim action As String = context.Item.Value(m_actionName + "ActionType")
        Dim selector As String = context.Item.Value(m_actionName + "Selector")

        Select Case action.ToLower()
            Case "linktourl"
                Dim url As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionUrl"), context, Nothing)

                If (url = "") Then
                    Return False
                Else
                    Return True
                End If
            Case "goto"
                Dim site As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionSite"), context, Nothing)
                Dim page As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionPage"), context, Nothing)

                If (site = "") AndAlso (page = "") Then
                    Return False
                End If
                Return True
            Case "mail"
                Dim mailto As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionMailTo"), context, Nothing)
                Dim mailfrom As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionMailFrom"), context, Nothing)
                Dim mailsubject As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionMailSubject"), context, Nothing)
                Dim mailbody As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionMailBody"), context, Nothing)

                If (mailto = "") OrElse (mailfrom = "") OrElse ((mailsubject = "") AndAlso (mailbody = "")) Then
                    Return False
                End If
                Return True
            Case Else
                ' Every other type, including the empty one, counts as existing when either the
                ' type or the selector is set. A selector alone is enough because PerformAction
                ' still assigns selector values when the type is empty.
                Return ((Not action = "") Or (Not selector = ""))
        End Select
    End Function

    ''' <summary>
    ''' Dry run of PerformAction with checkOnly set, so no operation runs, no selector is assigned
    ''' and no trace is started. preventasync starts False and PerformAction only ever sets it to
    ''' True. Download, inline link, login, logout, export or a success/failure site other than the
    ''' current one all return True.
    ''' </summary>
    Public Overridable Function PreventAsyncLink(ByVal context As DataContext) As Boolean
        Dim preventasync As Boolean = False

        Me.PerformAction(context, Nothing, True, preventasync)
        Return preventasync
    End Function

    ''' <summary>
    ''' The prefix is the action name plus "ActionMailAttachment1", so the method reads the keys
    ''' ending in Type, Content, Filename and Name. It returns Nothing when the type is empty or
    ''' when the content is missing or of an unsupported kind; the last two cases are also reported
    ''' to the site.
    ''' </summary>
    Private Function CreateAttachment(ByVal context As DataContext, ByVal prefix As String) As System.Net.Mail.Attachment
        Dim attachment As System.Net.Mail.Attachment = Nothing
        ' The type is evaluated first because an empty type means no attachment, and then nothing
        ' else is evaluated.
        Dim mtype As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(prefix + "Type"), context, Nothing)

        If (Not mtype = "") Then
            Dim mcontent As Object = PortalScript.PortalScriptedValue.Eval(context.Item.Value(prefix + "Content"), context, Nothing)
            Dim mfilename As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(prefix + "Filename"), context, Nothing)
            Dim mname As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(prefix + "Name"), context, Nothing)

            ' TypeOf is False for Nothing, so this also turns away a null filename before the
            ' empty-string comparison.
            If (TypeOf mfilename Is String) AndAlso (Not mfilename = "") Then
                ' Attachment(filename, type) opens a file on disk, so a portal resource URL is
                ' first mapped to its local path.
                If (PortalFile.ResourceUrl.IsResourceUrl(mfilename)) Then
                    Dim resourceurl As New PortalFile.ResourceUrl(context.Site.SiteInfo, mfilename)
                    mfilename = resourceurl.LocalPath(context)
                End If
                attachment = New System.Net.Mail.Attachment(mfilename, mtype)
                If (Not mname = "") Then
                    attachment.Name = mname
                End If
            ElseIf (mcontent Is Nothing) Then
                ' No attachment is created here. The mail in PerformAction is still sent, just
                ' without it.
                context.Site.ReportFailure("Missing attachment content for Mail action")
            ElseIf (TypeOf mcontent Is String) Then
                ' String content is converted to bytes with the platform's default encoding and
                ' wrapped in a memory stream, with the evaluated name as the attachment's file
                ' name.
                Dim mstream As New System.IO.MemoryStream(System.Text.Encoding.Default.GetBytes(DirectCast(mcontent, String)))
                attachment = New System.Net.Mail.Attachment(mstream, mname, mtype)
            ElseIf (TypeOf mcontent Is Array) AndAlso (mcontent.GetType().GetElementType() Is GetType(Byte)) Then
                Dim mstream As New System.IO.MemoryStream(DirectCast(mcontent, Byte()))
                attachment = New System.Net.Mail.Attachment(mstream, mname, mtype)
            Else
                context.Site.ReportFailure("Invalid attachment content type for Mail action")
            End If

            ' Forces the attachment disposition, whichever of the three sources built the
            ' attachment.
            If (Not attachment Is Nothing) Then attachment.ContentDisposition.dispositiontype = "attachment"
        End If
        Return attachment
    End Function

    ''' <summary>
    ''' Runs in fixed stages: assign selectors, run the type-specific branch, navigate to the
    ''' success target, navigate to the failure target, then refresh the pane if nothing navigated.
    ''' With checkOnly set, no branch executes its operation. Several branches instead set both
    ''' success and failure so that both navigation targets are checked for a site change.
    ''' </summary>
    Public Overridable Sub PerformAction(ByVal context As DataContext, Optional ByVal collection As DataCollection = Nothing, Optional ByVal checkOnly As Boolean = False, Optional ByRef preventAsync As Boolean = False)
        If (context Is Nothing) OrElse (context.Item Is Nothing) Then
            Return
        End If

        ' The raw stored type goes into the trace and the command event. Only the Select Case uses
        ' its lower-case form.
        Dim actionname As String = context.Item.Value(m_actionName + "ActionType")
        Dim taction As PortalTrace.TraceItem = Nothing

        If (Not checkOnly) Then
            ' A trace item is opened only for real runs and is closed in the Finally block,
            ' whatever path the method takes.
            taction = PortalTrace.Current.TraceBegin(PortalTrace.TraceTypeAction, "Action: " + m_actionName, context.item.ItemName, actionname)
            Dim selector As String = context.Item.Value(m_actionName + "Selector")

            ' Selector names and values are paired by position. For selector "Category,Product"
            ' with value "5", Category gets the evaluated "5", and Product gets an empty value
            ' that falls back to the current data item's ID. With a single selector the value is
            ' not split, so it may itself contain commas.
            If (Not selector = "") Then
                Dim selectors() As String = selector.Split(",")
                Dim selectorvalue As String = context.Item.Value(m_actionName + "SelectorValue")
                Dim selectorvalues() As String

                If (selectors.Length > 1) Then
                    selectorvalues = selectorvalue.Split(",")
                Else
                    Dim script() As String = {selectorvalue}
                    selectorvalues = script
                End If
                Dim index As Integer = 0

                For Each n As String In selectors
                    ' Starts empty so that positions with no matching value use the ID fallbacks
                    ' below.
                    Dim value As Object = [String].Empty

                    If (selectorvalues.Length > index) Then
                        value = selectorvalues(index)
                    End If

                    With context.SessionContext.Selectors(n)
                        If (value <> "") Then
                            ' Non-empty values are evaluated as scripts before they are stored.
                            value = PortalScript.PortalScriptedValue.Eval(value, context, Nothing)
                            .Value(Nothing) = value
                        ElseIf (Not context.DataItem Is Nothing) Then
                            .Value(Nothing) = context.DataItem.ItemID
                        ElseIf (Not context.Item Is Nothing) Then
                            .Value(Nothing) = context.Item.ItemID
                        Else
                            .Value(Nothing) = Nothing
                        End If
                    End With

                    index = index + 1
                Next
            End If
        End If

        Dim success As Boolean = False
        Dim failure As Boolean = False
        Dim refreshdata As Boolean = False

        Try
            Select Case actionname.ToLower()
                ' An empty evaluated URL does nothing, and success stays False, so no navigation
                ' follows either. Resource URLs are converted to external URLs in the Download or
                ' Content format that matches the presentation.
                Case "linktourl"
                    Dim url As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionUrl"), context, Nothing)

                    If Not (url = "") Then
                        Dim target As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionTarget"), context, Nothing)

                        ' Compared exactly. "target" and "" both go to Case Else and open with the
                        ' Content format. "popup" is the only presentation that leaves
                        ' preventAsync untouched.
                        Select Case context.Item.Value(m_actionName + "ActionPresentation")
                            Case "download"
                                preventAsync = True
                                If (Not checkOnly) Then
                                    If (PortalFile.ResourceUrl.IsResourceUrl(url)) Then
                                        Dim resurl As New PortalFile.ResourceUrl(context.Site.SiteInfo, url)
                                        url = resurl.ExternalUrl(context, IPortalSite.Format.Download)
                                    End If
                                    context.Site.LaunchBrowser(url, target, IPortalSite.Format.Download)
                                End If
                            Case "popup"
                                If (Not checkOnly) Then
                                    If (PortalFile.ResourceUrl.IsResourceUrl(url)) Then
                                        Dim resurl As New PortalFile.ResourceUrl(context.Site.SiteInfo, url)
                                        url = resurl.ExternalUrl(context, IPortalSite.Format.Content)
                                    End If
                                    ' Width and height default to 500, the title flag to False,
                                    ' and resizable and scrollable to True. The raw options text
                                    ' is passed on unevaluated.
                                    context.Site.LaunchPopup(url, target, context.Item.ItemSettings.GetIntSetting(m_actionName + "ActionPopupWidth", 500), context.Item.ItemSettings.GetIntSetting(m_actionName + "ActionPopupHeight", 500), context.Item.ItemSettings.GetBooleanSetting(m_actionName + "ActionPopupTitle", False), context.Item.ItemSettings.GetBooleanSetting(m_actionName + "ActionPopupResizable", True), context.Item.ItemSettings.GetBooleanSetting(m_actionName + "ActionPopupScrollable", True), context.Item.Value(m_actionName + "ActionPopupOptions"))
                                End If
                            Case Else
                                preventAsync = True
                                If (Not checkOnly) Then
                                    If (PortalFile.ResourceUrl.IsResourceUrl(url)) Then
                                        Dim resurl As New PortalFile.ResourceUrl(context.Site.SiteInfo, url)
                                        url = resurl.ExternalUrl(context, IPortalSite.Format.Content)
                                    End If
                                    context.Site.LaunchBrowser(url, target, IPortalSite.Format.Content)
                                End If
                        End Select
                    End If

                ' In check-only mode, success and failure are both set so that the final checks
                ' inspect both the success site and the failure site.
                Case "login"
                    preventAsync = True

                    If (Not checkOnly) Then
                        Dim username As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionUsername"), context, Nothing)
                        Dim password As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionPassword"), context, Nothing)
                        ' The save-login value is evaluated and converted with a False fallback,
                        ' so anything that cannot be read as a Boolean means "don't save".
                        Dim savelogin As Boolean = PortalHelper.SafeCBool(PortalScript.PortalScriptedValue.Eval(context.Item.Value(m_actionName + "ActionSaveLogin"), context, Nothing), False)

                        ' The login result chooses which navigation runs below: success to
                        ' ActionSite/ActionPage, failure to ActionSiteFailure/ActionPageFailure.
                        If (PortalUser.Login(context, username, password, savelogin)) Then
                            success = True
                        Else
                            failure = True
                        End If
                    Else
                        success = True
                        failure = True
                    End If

                ' Logout navigates by itself with a hard reload and leaves success False, so the
                ' shared success navigation does not run again. An empty site means the current
                ' site, and an empty page means the current Page selector's value.
                Case "logout"
                    preventAsync = True

                    If (Not checkOnly) Then
                        PortalUser.Logout(context)
                        Dim site As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionSite"), context, Nothing)
                        Dim page As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionPage"), context, Nothing)

                        If (site = "") Then
                            site = context.Site.Name
                        End If
                        If (page = "") Then
                            page = context.SessionContext.Selectors("Page").Value(Nothing)
                        End If
                        context.Site.ChangePage(page, site, PortalNavigateOptions.HardReload)
                    End If

                Case "closebrowser"
                    If (Not checkOnly) Then
                        ' Closing the window is possible only when the site is a Web Forms
                        ' page that can register a client script; the ScriptManager also puts it
                        ' into an asynchronous postback's answer.
                        If TypeOf context.Site Is System.Web.UI.Page Then
                            System.Web.UI.ScriptManager.RegisterClientScriptBlock(DirectCast(context.Site, System.Web.UI.Page), GetType(PortalAction), "close_script", "<script type=""text/javascript"">window.close();</script>", False)
                        End If
                    End If

                ' Popup and target presentations open the page themselves and leave success False.
                ' Any other presentation just sets success, so the shared success navigation below
                ' moves to ActionSite/ActionPage. That also happens in check-only mode, so a
                ' cross-site goto sets preventAsync.
                Case "goto"
                    Dim presentation As String = context.Item.Value(m_actionName + "ActionPresentation")

                    Select Case presentation
                        Case "popup", "target"
                            If (Not checkOnly) Then
                                Dim site As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionSite"), context, Nothing)
                                Dim page As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionPage"), context, Nothing)
                                ' An empty site means the current site's qualified name, so only a
                                ' page needs to be configured.
                                If (site = "") Then
                                    site = context.Site.SiteInfo.QualifiedName
                                End If
                                ' Opens the URL only when the site is a PortalSiteBase. Other
                                ' sites do nothing on this path.
                                If (TypeOf context.Site Is PortalSiteBase) Then

                                    ' Build url, and launch

                                    Dim target As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionTarget"), context, Nothing)
                                    ' The "Page Contents Only" switch selects the PageOnly format.
                                    ' Otherwise the full Normal page is built.
                                    Dim url As String = context.Site.BuildUrlToSitePage(context, site, page, IIf(context.Item.ItemSettings.GetBooleanSetting(m_actionName + "ActionPageOnly", False), IPortalSite.Format.PageOnly, IPortalSite.Format.Normal))
                                    Select Case presentation
                                        Case "popup"
                                            context.Site.LaunchPopup(url, target, context.Item.ItemSettings.GetIntSetting(m_actionName + "ActionPopupWidth", 500), context.Item.ItemSettings.GetIntSetting(m_actionName + "ActionPopupHeight", 500), context.Item.ItemSettings.GetBooleanSetting(m_actionName + "ActionPopupTitle", False), context.Item.ItemSettings.GetBooleanSetting(m_actionName + "ActionPopupResizable", True), context.Item.ItemSettings.GetBooleanSetting(m_actionName + "ActionPopupScrollable", True), context.Item.Value(m_actionName + "ActionPopupOptions"))
                                        Case "target"
                                            context.Site.LaunchBrowser(url, target, IPortalSite.Format.Normal)

                                    End Select
                                End If
                            End If
                        Case Else
                            success = True
                    End Select

                ' The field name is used as stored, and only the new value is evaluated. A failing
                ' SetValue is reported and routed to failure navigation, not to the outer handler.
                Case "set"

                    If (Not checkOnly) Then
                        Dim value As String = context.Item.Value(m_actionName + "ActionSetField")
                        Dim set_to As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionSetTo"), context, Nothing)

                        Try
                            context.SetValue(value, set_to, True)
                            refreshdata = True
                            success = True
                        Catch ex As Exception
                            context.Site.ReportFailure(String.Format("An error occured while setting the value '{0}'.", value), ex)
                            failure = True
                        End Try
                    Else
                        success = True
                        failure = True
                    End If

                ' The script runs through the script cache with a fresh result object that is not
                ' read afterwards. Neither success nor failure is set, so this type never
                ' navigates and only requests a refresh.
                Case "script"

                    If (Not checkOnly) Then
                        Dim script As String = context.Item.Value(m_actionName + "ActionScript")
                        Dim sresult As New PortalScript.ScriptResult()

                        PortalScript.PortalScriptCache.Eval(Nothing, script, context, sresult)
                        refreshdata = True
                    End If

                ' Only "to" and a subject-or-body are checked here. An empty "from" makes the
                ' MailMessage constructor throw, which the Catch below reports as a failure.
                Case "mail"

                    If (Not checkOnly) Then
                        Dim mailto As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionMailTo"), context, Nothing)
                        Dim mailfrom As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionMailFrom"), context, Nothing)
                        Dim mailsubject As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionMailSubject"), context, Nothing)
                        Dim mailbody As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionMailBody"), context, Nothing)

                        Try
                            If (mailto = "") Then
                                context.Site.ReportFailure("An error occured while sending an email. Missing 'to' address.")
                                failure = True
                                ' Exit Try leaves the Try block immediately, so the send is
                                ' skipped and only the failure flag remains.
                                Exit Try
                            ElseIf (mailsubject = "") AndAlso (mailbody = "") Then
                                context.Site.ReportFailure("An error occured while sending an email. Missing subject and body.")
                                failure = True
                                Exit Try
                            End If

                            ' The parameterless SmtpClient takes its server settings from the
                            ' application configuration. Disposing the message also releases the
                            ' attachment's stream or file.
                            Using smtp As New System.Net.Mail.SmtpClient()
                                Using mailmessage As New System.Net.Mail.MailMessage(mailfrom, mailto, mailsubject, mailbody)
                                    Dim attachment As System.Net.Mail.Attachment = Me.CreateAttachment(context, m_actionName + "ActionMailAttachment1")

                                    If Not attachment Is Nothing Then
                                        mailmessage.Attachments.Add(attachment)
                                    End If
                                    smtp.Send(mailmessage)
                                    success = True
                                    refreshdata = True
                                End Using
                            End Using
                        Catch ex As Exception
                            context.Site.ReportFailure(String.Format("An error occured while sending an email to '{0}'.", mailto), ex)
                            failure = True
                        End Try
                    Else
                        success = True
                        failure = True
                    End If

                ' The reflection repository invokes the method stored under Name + "ActionInvoke",
                ' and its return value is not used. On an exception, an error trace holding the
                ' message and stack trace is recorded, and the failure is reported with this
                ' action's name.
                Case "invoke"

                    If (Not checkOnly) Then
                        Dim child_traces As ArrayList = Nothing
                        If (PortalTrace.Current.Tracing) Then
                            child_traces = New ArrayList()
                        End If

                        Try
                            Dim repository As New PortalItemRepositoryReflection()
                            Dim result As Object = repository.Invoke(context, m_actionName + "ActionInvoke")

                            refreshdata = True
                            success = True
                        Catch ex As Exception
                            Dim invokemethod As String = context.Item.Value(m_actionName + "ActionInvoke")

                            ' The exception trace is written while this error trace item is open,
                            ' so it is recorded under "Invoke Failure".
                            With PortalTrace.Current.TraceBegin(PortalTrace.TraceTypeError, "Invoke Failure", invokemethod, invokemethod)
                                PortalTrace.Current.Trace(PortalTrace.TraceTypeError, "Invoke Exception", String.Format("An error occured while invoking method '{0}'.", Name), ex.Message, New NameValue("Trace", ex.StackTrace))
                                .TraceEnd()
                            End With
                            context.Site.ReportFailure(String.Format("An error occured while invoking method '{0}'.", Name), ex)
                            failure = True
                        End Try
                    Else
                        success = True
                        failure = True
                    End If

                ' The provider is rebuilt from the stored choice and runs the command settings
                ' prefixed with Name + "Cmd". When no provider is built, the branch still sets
                ' success and refresh.
                Case "sqlcmd"

                    If (Not checkOnly) Then
                        Try
                            Dim provider As IPortalItemRepositoryCMDProvider = DataCollection.BuildCMDProviderFromItem(context.Item, context, m_actionName + "CmdProvider")

                            If (Not provider Is Nothing) Then
                                provider.ExecuteCMD(context.Item, context, m_actionName + "Cmd")
                            End If
                            refreshdata = True
                            success = True
                        Catch ex As Exception
                            context.Site.ReportFailure("An error occured while executing a database command.", ex)
                            failure = True
                        Finally
                        End Try
                    Else
                        success = True
                        failure = True
                    End If

                ' Export writes straight to the HTTP response. It clears any buffered output, sets
                ' the evaluated content type, and sets a Content-Disposition attachment header for
                ' the evaluated filename. A string is written as UTF-8 and a byte array as-is, and
                ' then Response.End stops the request by raising ThreadAbortException.
                Case "export-mime"
                    preventAsync = True

                    If (Not checkOnly) Then
                        Dim exportcontenttype As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionExportContentType"), context, Nothing)
                        Dim exportcontent As Object = PortalScript.PortalScriptedValue.Eval(context.Item.Value(m_actionName + "ActionExportContent"), context, Nothing)
                        Dim exportfilename As Object = PortalScript.PortalScriptedValue.Eval(context.Item.Value(m_actionName + "ActionExportFilename"), context, Nothing)

                        ' Null content writes nothing. Content that is neither a string nor a byte
                        ' array gets its headers set but no body, and the request continues.
                        If (Not exportcontent Is Nothing) Then
                            HttpContext.Current.Response.Clear()
                            HttpContext.Current.Response.ContentType = exportcontenttype
                            HttpContext.Current.Response.AddHeader("Content-Disposition", PortalFile.ContentDisposition(exportfilename, PortalFile.DispositionType.attachment))
                            If (TypeOf exportcontent Is String) Then
                                Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(exportcontent)

                                HttpContext.Current.Response.OutputStream.Write(buffer, 0, buffer.Length)
                                HttpContext.Current.Response.Flush()
                                HttpContext.Current.Response.End()
                            ElseIf (exportcontent.GetType() Is GetType(Byte())) Then
                                Dim bytes As Byte() = DirectCast(exportcontent, Byte())

                                HttpContext.Current.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                HttpContext.Current.Response.Flush()
                                HttpContext.Current.Response.End()
                            End If
                        End If
                    End If

                ' With no type set, nothing runs. Selectors were still assigned above, and no
                ' navigation follows.
                Case ""

                ' Any other type is sent to the pane's command handler with Success preset to
                ' True, and the handler can clear it. The outcome then drives refresh, success and
                ' failure. In check-only mode only success is set, so only the success site is
                ' inspected. Panes that don't handle commands do nothing.
                Case Else
                    If (TypeOf context.Pane Is ICommandPane) Then
                        If (Not checkOnly) Then
                            Dim args As New ICommandPane.CommandEventArgs(actionname, context)

                            args.Success = True
                            DirectCast(context.Pane, ICommandPane).OnCommand(args)
                            refreshdata = args.Success
                            success = args.Success
                            failure = Not args.Success
                        Else
                            success = True
                        End If
                    End If

            End Select

            ' Records whether ChangePage navigated, because the pane refresh at the end is skipped
            ' after a navigation.
            Dim action_page_changed As Boolean = False
            ' Scripted site and page are evaluated even in check-only mode. There, async is
            ' prevented only for a different site: with the current site "main", ActionSite "main"
            ' keeps async, while "shop" sets preventAsync.
            If (success) Then
                Dim actionsite As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionSite"), context, Nothing)
                Dim actionpage As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionPage"), context, Nothing)

                If (Not checkOnly) Then
                    action_page_changed = context.Site.ChangePage(actionpage, actionsite, PortalNavigateOptions.Normal)
                Else
                    If (Not actionsite = "") AndAlso (Not context.GetQualifiedSiteName(actionsite) = context.Site.SiteInfo.QualifiedName) Then
                        preventAsync = True
                    End If
                End If
            End If

            ' Runs after success navigation and uses the failure keys. In check-only mode,
            ' branches that set both flags have both targets tested here.
            If (failure) Then
                Dim failuresite As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionSiteFailure"), context, Nothing)
                Dim failurepage As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value(m_actionName + "ActionPageFailure"), context, Nothing)

                If (Not checkOnly) Then
                    action_page_changed = context.Site.ChangePage(failurepage, failuresite, PortalNavigateOptions.Normal)
                Else
                    If (Not failuresite = "") AndAlso (Not context.GetQualifiedSiteName(failuresite) = context.Site.SiteInfo.QualifiedName) Then
                        preventAsync = True
                    End If
                End If
            End If

            ' The refresh is sent as a "refresh" command to a command pane. It happens only in a
            ' real run that did not navigate, where the branch asked for it and Name +
            ' "RefreshData" is on (default True).
            If (Not checkOnly) AndAlso (Not action_page_changed) Then
                If (refreshdata) AndAlso (context.Item.ItemSettings.GetBooleanSetting(m_actionName + "RefreshData", True)) Then
                    If (TypeOf context.Pane Is ICommandPane) Then
                        CType(context.Pane, ICommandPane).OnCommand(New ICommandPane.CommandEventArgs("refresh", context))
                    End If
                End If
            End If
        Catch ex As System.Threading.ThreadAbortException
            ' ThreadAbortException comes from ending the response, as export does. It is rethrown
            ' instead of being reported as a failed action.
            Throw ex
        Catch ex As Exception
            ' Every other exception from any stage is reported to the site with this action's name
            ' and is not passed to the caller.
            context.Site.ReportFailure("Failed to complete the '" + Me.Name + "' action.", ex, True)
        Finally
            ' taction is Nothing in check-only mode and when the method returned before tracing
            ' began.
            If Not taction Is Nothing Then
                taction.TraceEnd()
            End If
        End Try
    End Sub

End Class
