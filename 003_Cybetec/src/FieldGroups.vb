''' <summary>
''' Builds a fixed catalogue of shared FieldGroup and FieldSubGroup instances, each given a display
''' caption and a number. Each subgroup receives its parent group instance, and the Click subgroup
''' is in turn used as the parent of two FieldDescriptor entries, so the objects form a group,
''' subgroup, descriptor chain. Shared fields are initialized in declaration order when the class is
''' first touched, so every parent must be declared above the members that pass it in. Otherwise the
''' child would receive Nothing as its parent.
''' </summary>
Public Class FieldGroups
  ''' <summary>
  ''' General and its two subgroups use 0 and 1, while every later group numbers its subgroups in
  ''' steps such as 10 or 20 so new entries can be slotted between them.
  ''' </summary>
  Public Shared General As New FieldGroup("General", 0)
  Public Shared GeneralGeneral As New FieldSubGroup(General, "General", 0)
  Public Shared GeneralStarting As New FieldSubGroup(General, "Starting", 1)

  Public Shared Appearance As New FieldGroup("Appearance", 10)
  Public Shared AppearanceState As New FieldSubGroup(Appearance, "State", 10)
  Public Shared AppearanceOptions As New FieldSubGroup(Appearance, "Options", 20)
  Public Shared AppearanceImages As New FieldSubGroup(Appearance, "Images", 40)
  Public Shared AppearanceSize As New FieldSubGroup(Appearance, "Size", 41)
  ''' <summary>
  ''' The four Position subgroups take consecutive numbers 70 to 73, keeping the margin, padding and
  ''' moveable variants directly after the plain Position entry.
  ''' </summary>
  Public Shared AppearancePosition As New FieldSubGroup(Appearance, "Position", 70)
  Public Shared AppearancePositionMargin As New FieldSubGroup(Appearance, "Position - Outer Margin", 71)
  Public Shared AppearancePositionPadding As New FieldSubGroup(Appearance, "Position - Inner Padding", 72)
  Public Shared AppearancePositionMoveable As New FieldSubGroup(Appearance, "Position - Moveable", 73)
  Public Shared AppearanceAlignment As New FieldSubGroup(Appearance, "Alignment", 75)
  Public Shared AppearanceLayout As New FieldSubGroup(Appearance, "Layout", 80)
  Public Shared AppearanceVisibility As New FieldSubGroup(Appearance, "Visibility", 100)
  ''' <summary>
  ''' Theme (45) and the Style entries below are declared after Visibility (100), so declaration
  ''' order here does not follow numeric order.
  ''' </summary>
  Public Shared AppearanceTheme As New FieldSubGroup(Appearance, "Theme", 45)
  Public Shared AppearanceStyle As New FieldSubGroup(Appearance, "Style", 50)
  Public Shared AppearanceStylePane As New FieldSubGroup(Appearance, "Theme - Pane Override", 55)
  Public Shared AppearanceStyleBorder As New FieldSubGroup(Appearance, "Theme - Border Override", 56)
  Public Shared AppearanceStyleSurround As New FieldSubGroup(Appearance, "Theme - Surround Override", 57)
  Public Shared AppearanceStyleLayout As New FieldSubGroup(Appearance, "Theme - Layout Override", 60)
  Public Shared AppearanceStyleRowSurround As New FieldSubGroup(Appearance, "Theme - Row Override", 61)
  Public Shared AppearanceStyleSelectedRow As New FieldSubGroup(Appearance, "Theme - Row (Selected) Override", 62)
  Public Shared AppearanceStyleAlternateRow As New FieldSubGroup(Appearance, "Theme - Row (Alternate) Override", 63)
  ''' <summary>
  ''' Button and Menu overrides both use 54, and Layout and Tab overrides both use 60, so these
  ''' pairs cannot be told apart by number alone.
  ''' </summary>
  Public Shared AppearanceStyleButton As New FieldSubGroup(Appearance, "Theme - Button Override", 54)
  Public Shared AppearanceStyleTab As New FieldSubGroup(Appearance, "Theme - Tab Override", 60)
  Public Shared AppearanceStyleMenu As New FieldSubGroup(Appearance, "Theme - Menu Override", 54)

  Public Shared Edit As New FieldGroup("Edit", 20)
  Public Shared EditClipboard As New FieldSubGroup(Edit, "Clipboard", 100)

  Public Shared Menu As New FieldGroup("Menu", 30)
  Public Shared MenuAppearance As New FieldSubGroup(Menu, "Appearance", 10)
  Public Shared MenuArrangement As New FieldSubGroup(Menu, "Arrangement", 20)
  Public Shared MenuOptions As New FieldSubGroup(Menu, "Options", 30)
  Public Shared MenuNavigation As New FieldSubGroup(Menu, "Navigation", 40)

  ''' <summary>
  ''' View shares the number 30 with Menu above.
  ''' </summary>
  Public Shared View As New FieldGroup("View", 30)
  Public Shared ViewOptions As New FieldSubGroup(View, "Options", 10)
  Public Shared ViewHeader As New FieldSubGroup(View, "Header", 20)
  Public Shared ViewFooter As New FieldSubGroup(View, "Footer", 30)
  Public Shared ViewAppearance As New FieldSubGroup(View, "Appearance", 40)
  Public Shared ViewData As New FieldSubGroup(View, "Data", 50)

  Public Shared Tab As New FieldGroup("Tab", 35)
  Public Shared TabGeneral As New FieldSubGroup(Tab, "General", 0)
  Public Shared TabArrangement As New FieldSubGroup(Tab, "Arrangement", 20)

  Public Shared Page As New FieldGroup("Page", 37)
  Public Shared PageOptions As New FieldSubGroup(Page, "Options", 10)
  Public Shared PageIndexing As New FieldSubGroup(Page, "Indexing", 50)

  Public Shared MenuItem As New FieldGroup("Menu Item", 40)
  Public Shared MenuItemAppearance As New FieldSubGroup(MenuItem, "Appearance", 10)
  Public Shared MenuItemArrangement As New FieldSubGroup(MenuItem, "Arrangement", 20)
  Public Shared MenuItemNavigation As New FieldSubGroup(MenuItem, "Navigation", 40)

  Public Shared DataSource As New FieldGroup("Data Source", 50)
  Public Shared DataSourceSchema As New FieldSubGroup(DataSource, "Schema", 50)
  ''' <summary>
  ''' Source is numbered 0 although it is declared after Schema, and Schema and Select (next line)
  ''' both use 50.
  ''' </summary>
  Public Shared DataSourceSource As New FieldSubGroup(DataSource, "Source", 0)
  Public Shared DataSourceSelect As New FieldSubGroup(DataSource, "Query - Select", 50)
  Public Shared DataSourceKey As New FieldSubGroup(DataSource, "Key", 51)
  ''' <summary>
  ''' DataLink creates no new group; it refers to the same instance as DataSource. It must stay
  ''' below DataSource's declaration, or it would be set to Nothing during shared initialization.
  ''' </summary>
  Public Shared DataLink As FieldGroup = DataSource
  Public Shared DataSourceInsert As New FieldSubGroup(DataSource, "Query - Insert", 70)
  Public Shared DataSourceUpdate As New FieldSubGroup(DataSource, "Query - Update", 71)
  Public Shared DataSourceDelete As New FieldSubGroup(DataSource, "Query - Delete", 72)
  Public Shared DataSourceFilter As New FieldSubGroup(DataSource, "Filter", 80)
  Public Shared DataSourceOptions As New FieldSubGroup(DataSource, "Options", 90)
  Public Shared DataSourceCache As New FieldSubGroup(DataSource, "Caching", 150)
  Public Shared DataSourceStatus As New FieldSubGroup(DataSource, "Status", 160)

  ''' <summary>
  ''' The field is named List but its caption reads Data Frame, so the two names must be searched
  ''' separately.
  ''' </summary>
  Public Shared List As New FieldGroup("Data Frame", 57)
  Public Shared ListNavigation As New FieldSubGroup(List, "Navigation", 20)
  Public Shared ListOptions As New FieldSubGroup(List, "Options", 10)
  Public Shared ListData As New FieldSubGroup(List, "Data", 30)
  Public Shared ListViewTabs As New FieldSubGroup(List, "View Tabs", 0)

  Public Shared Data As New FieldGroup("Data", 60)
  Public Shared DataGeneral As New FieldSubGroup(Data, "General", 0)
  Public Shared DataValues As New FieldSubGroup(Data, "Values", 10)
  Public Shared DataValidate As New FieldSubGroup(Data, "Validate", 20)
  Public Shared DataFormat As New FieldSubGroup(Data, "Format", 30)
  Public Shared DataOptions As New FieldSubGroup(Data, "Options", 40)
  Public Shared DataWizard As New FieldSubGroup(Data, "File Selection Wizard", 105)
  Public Shared DataFieldOptions As New FieldSubGroup(Data, "Filename Field Options", 110)

  Public Shared Action As New FieldGroup("Actions", 180)
  Public Shared ActionClick As New FieldSubGroup(Action, "Click", 0)
  ''' <summary>
  ''' These two entries are FieldDescriptors, not subgroups, and take the ActionClick subgroup as
  ''' their parent, so ActionClick must stay declared above them.
  ''' </summary>
  Public Shared ActionClickConfirm As New FieldDescriptor(ActionClick, "Confirm", 130)
  Public Shared ActionClickConfirmText As New FieldDescriptor(ActionClick, "Confirm Text", 131)
  Public Shared ActionChange As New FieldSubGroup(Action, "Change", 10)
  ''' <summary>
  ''' Several Action subgroups share numbers, for example five use 10 and four use 70.
  ''' </summary>
  Public Shared ActionSelectionChange As New FieldSubGroup(Action, "Selected Item Change", 10)
  Public Shared ActionClickRow As New FieldSubGroup(Action, "Click Row", 10)
  Public Shared ActionClickSelectedRow As New FieldSubGroup(Action, "Click Selected Row", 11)
  Public Shared ActionClickEditRow As New FieldSubGroup(Action, "Click Edit Row", 12)
  Public Shared ActionSelect As New FieldSubGroup(Action, "Select", 10)
  Public Shared ActionEdit As New FieldSubGroup(Action, "Edit", 30)
  Public Shared ActionAdd As New FieldSubGroup(Action, "Add", 20)
  Public Shared ActionDelete As New FieldSubGroup(Action, "Delete (Before)", 40)
  Public Shared ActionPostDelete As New FieldSubGroup(Action, "Delete (After)", 41)
  Public Shared ActionSave As New FieldSubGroup(Action, "Save", 50)
  Public Shared ActionCancel As New FieldSubGroup(Action, "Cancel", 60)
  Public Shared ActionTabSelectionChange As New FieldSubGroup(Action, "Tab Change", 70)
  Public Shared ActionViewChange As New FieldSubGroup(Action, "View Change", 70)
  Public Shared ActionSignin As New FieldSubGroup(Action, "Signin", 70)
  Public Shared ActionTabSelected As New FieldSubGroup(Action, "Tab Selected", 70)
  Public Shared ActionWikiClick As New FieldSubGroup(Action, "Wiki Click", 80)
  Public Shared ActionSuccessful As New FieldSubGroup(Action, "Successful", 10)
  Public Shared ActionFailed As New FieldSubGroup(Action, "Failed", 20)
  Public Shared ActionEntering As New FieldSubGroup(Action, "Entering (Before)", 10)
  Public Shared ActionEntered As New FieldSubGroup(Action, "Entered (After)", 11)
  Public Shared ActionLeaving As New FieldSubGroup(Action, "Leaving", 12)

  ''' <summary>
  ''' Advanced is declared with no subgroups of its own.
  ''' </summary>
  Public Shared Advanced As New FieldGroup("Advanced", 190)

  Public Shared Security As New FieldGroup("Security", 200)
  Public Shared SecurityRoles As New FieldSubGroup(Security, "Roles", 10)
  Public Shared SecurityOwnership As New FieldSubGroup(Security, "Ownership", 20)

End Class
