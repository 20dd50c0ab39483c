' Stores an item's settings in a Hashtable keyed by setting name, with ":" and the culture name
' appended for any non-invariant culture. FindSetting walks from a culture toward the invariant
' one, then asks the settings of the item this one inherits from. SetSetting keeps a local value
' only when it differs from what a lookup would otherwise find, and removes the local entry when
' it matches. Items and SerializableSettings expose the keys and the name/value pairs.
Option Explicit On
Option Strict Off

Public Class PortalItemSettingsSimple
    Inherits PortalItemSettings

    '- item
    Protected m_item As IPortalItem

    '- settings
    Public Settings As New Hashtable

    Public Sub New(ByVal item As IPortalItem)
        m_item = item
    End Sub

    '- empty list
    Public Overrides Sub Clear()
        Me.Settings.Clear()
    End Sub

    '- find setting Name of Type in item
    Public Overrides Function FindSetting(ByVal Name As String, ByRef Value As Object, Optional ByVal Inherited As Boolean = True, Optional ByVal desiredCulture As System.Globalization.CultureInfo = Nothing) As Boolean
        '- handle if culture is null
        Dim queryCulture As System.Globalization.CultureInfo
        ' Without a culture the lookup tries the current UI culture and each parent above it,
        ' stopping short of the invariant culture, then tries the invariant culture itself; for
        ' de-CH that is de-CH, de, then the bare name.
        If desiredCulture Is Nothing Then
            queryCulture = System.Globalization.CultureInfo.CurrentUICulture()
            Do While queryCulture.Name <> System.String.Empty
                If (FindSetting(Name, Value, Inherited, queryCulture)) Then
                    Return True
                End If
                queryCulture = queryCulture.Parent
            Loop
            Return Me.FindSetting(Name, Value, Inherited, queryCulture)
        End If
        '- look for localized setting
        Dim settingName As String
        ' The invariant culture maps to the bare name, so unlocalized values live under the plain
        ' key.
        If desiredCulture.Name = "" Then
            settingName = Name
        Else
            settingName = Name & ":" & desiredCulture.Name
        End If
        Dim v As Object
        v = Me.Settings(settingName)
        ' A Nothing entry counts as missing and falls through to the inherited lookup.
        If (Not v Is Nothing) Then
            Value = v
            Return True
        End If
        '- not found, look in inherited settings
        If (Inherited AndAlso Not Me.m_item.InheritsFrom Is Nothing AndAlso Me.m_item.InheritsFrom.ItemSettings.FindSetting(settingName, Value)) Then
            Return True
        End If
        Return False
    End Function

    '- update this list
    Public Overrides Function SetSetting(ByVal Name As String, ByVal Value As Object, Optional ByVal culture As System.Globalization.CultureInfo = Nothing) As Boolean
        Dim found As Boolean
        Dim v As Object = Nothing

        If culture Is Nothing Then
            culture = System.Globalization.CultureInfo.CurrentUICulture()
        End If
        Dim settingName As String
        settingName = Name
        If culture.Name <> "" Then
            settingName &= ":" & culture.Name
        End If
        '- look for present setting value
        found = False
        Dim matchValue As Boolean = False
        ' The inherited item is asked first. If there is none, or it has no value, this list's
        ' parent cultures are tried, starting one step above the given culture, so the entry being
        ' written is not compared with itself.
        If Not Me.m_item.InheritsFrom Is Nothing AndAlso Me.m_item.InheritsFrom.ItemSettings.FindSetting(Name, v, True, culture) Then
            found = True
            matchValue = (PortalHelper.SafeCompare(v, Value, False) = 0)
        Else
            Do While culture.Name <> ""
                culture = culture.Parent()
                If FindSetting(Name, v, True, culture) Then
                    found = True
                    matchValue = (PortalHelper.SafeCompare(v, Value, False) = 0)
                    Exit Do
                End If
            Loop
        End If

        '- save setting only if value <> parent value
        If found Then
            '- respect inheritance
            If Not matchValue Then
                ' With no inherited item, take an invariant Title of Hello and culture de. Setting
                ' Hallo stores Title:de, while setting Hello removes any Title:de so the invariant
                ' value shows through.
                Settings(settingName) = Value
            ElseIf Settings.Contains(settingName) Then
                Settings.Remove(settingName)
            End If
        ElseIf Value Is Nothing Then
            '- no need to save if already deleted in inherited settings
            If Settings.Contains(settingName) Then
                ' Nothing with no value found elsewhere removes the local entry instead of storing
                ' Nothing.
                Settings.Remove(settingName)
            End If
        Else
            '- (new) setting
            Settings(settingName) = Value
        End If
        Return True
    End Function

    '- remove setting Name from item
    Public Overrides Sub RemoveSetting(ByVal Name As String, Optional ByVal culture As System.Globalization.CultureInfo = Nothing)
        ' Only the entry for exactly this culture is removed; parent-culture and inherited values
        ' stay visible.
        If culture Is Nothing Then culture = System.Globalization.CultureInfo.CurrentUICulture()
        Dim settingName As String
        settingName = Name
        If culture.Name <> "" Then
            settingName &= ":" & culture.Name
        End If
        Settings.Remove(settingName)
    End Sub

    '- merge inherited and local list values
    Public Function MergedList(ByVal list1 As ICollection, ByVal list2 As ICollection) As ICollection
        ' Concatenates, sorts with the default comparer and drops adjacent duplicates, so b, a
        ' plus a, c becomes a, b, c; every element must be comparable with the others for the
        ' sort.
        Dim arr As New ArrayList()
        arr.AddRange(list1)
        arr.AddRange(list2)
        arr.Sort()
        Dim i As Integer
        i = 0
        While i < arr.Count - 1
            Do While i < arr.Count - 1 AndAlso Collections.Comparer.Default.Compare(arr(i), arr(i + 1)) = 0
                arr.RemoveAt(i + 1)
            Loop
            i += 1
        End While
        Return arr
    End Function

    '- get list of all settings
    Public Overrides ReadOnly Property Items(Optional ByVal inherited As Boolean = True) As ICollection
        Get
            ' Keys are merged with inherited keys only when inheritance is requested and an
            ' inherited item exists; otherwise the local table's live key collection is returned.
            If Not Me.m_item.InheritsFrom Is Nothing Then
                If inherited Then
                    Return MergedList(Me.Settings.Keys, Me.m_item.InheritsFrom.ItemSettings.Items())
                End If
            End If
            Return Me.Settings.Keys
        End Get
    End Property

    '- helper to serialize hashtable
    Public Class SerializableSetting
        ''' <summary>
        ''' The parameterless constructor and public fields let a pair be created empty and filled
        ''' field by field.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal name As String, ByVal value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
        Public Name As String
        Public Value As Object
    End Class

    Public Property SerializableSettings() As ArrayList
        Get
            ' Each DictionaryEntry is copied out as a pair, with its key converted to a string.
            Dim de As DictionaryEntry
            Dim list As ArrayList = New ArrayList()
            Dim i As IDictionaryEnumerator
            i = Me.Settings.GetEnumerator()
            While i.MoveNext()
                de = i.Current
                list.Add(New SerializableSetting(CStr(de.Key), de.Value))
            End While
            Return list
        End Get
        Set(ByVal list As ArrayList)
            ' Assigning a list adds or overwrites entries without clearing existing ones.
            Dim item As SerializableSetting
            For Each item In list
                Me.Settings(item.Name) = item.Value
            Next
        End Set
    End Property

End Class
