' Supplies one in-memory item that carries a calendar day's derived values for the calendar's day
' cells. The constructor declares the setting names and attaches the single item. SetData then
' overwrites that item's settings for each cell, so the repository must be given its date before
' the cell renders. BuildFromItem reports success without building anything, leaving the item as
' SetData set it.
Imports ShellTools

''' <summary>
''' A simple repository class that has a single item in its collection
''' </summary>
Public Class PortalItemRepSingleDate
    Inherits PortalItemRepositoryMemory

    Public Sub New()
        m_settingsList.AddRange(New String() {"Date", "Day", "Month", "Year", "DOW", "Weekend", "InMonth", "Count"})
        Dim itm As New PortalItemSimple(Me)
        itm.Value(1) = "Everyone"
        itm.Value(0) = "Everyone"
        Me.Collection.AttachChild(itm)
        m_itemList.Add(itm)
    End Sub

    Public Sub SetData( _
        ByVal value As Date, _
        ByVal count As Int32, _
        ByVal calendarDate As Date _
        )
        Dim itm As PortalItemSimple = MyBase.Item(0)
        itm.ItemSettings.SetSetting("Date", value, Nothing)
        itm.ItemSettings.SetSetting("Day", value.Day)
        itm.ItemSettings.SetSetting("Month", value.Month)
        itm.ItemSettings.SetSetting("Year", value.Year)
        itm.ItemSettings.SetSetting("DOW", CInt(value.DayOfWeek))
        itm.ItemSettings.SetSetting("Weekend", (value.DayOfWeek = DayOfWeek.Saturday OrElse value.DayOfWeek = DayOfWeek.Sunday))
        ' InMonth compares only month numbers with the viewed date, so days of the adjacent months
        ' that pad the grid get False.
        itm.ItemSettings.SetSetting("InMonth", (value.Month = calendarDate.Month))
        itm.ItemSettings.SetSetting("Count", count)
    End Sub

    Public Overrides Function BuildFromItem( _
            paneItem As IPortalItem, _
            context As PortalData.DataContext, _
            Optional options As IPortalItemRepository.BuildOptions = Nothing, _
            Optional errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing _
            ) As Boolean
        ' we don't want to build anything here, but it also
        ' turns off the infinite recursion on build attempts
        Return True
    End Function
End Class
