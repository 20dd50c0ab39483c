''' <summary>
''' Walks a portal item tree, tallying each item under a report for its inherited type and pane
''' class, and letting any pane-specific checker inspect the item and its active children. The type
''' reports live in the site report's Hashtable, and the public CheckIntegrity sums their counters
''' into the site totals once the walk ends. Whether checkers repair problems or only record them
''' follows FixProblems, which is copied from the context onto each type report as it is created.
''' </summary>
Public Class PortalIntegrity

	''' <summary>
	''' Check an individual setting is at a correct name.  If it's moved, move it.  This is redundant and unnecessary if we use Versioning for setting names and type allows conversion for storage changes.
	''' </summary>
	''' <remarks>Versioning might solve all these</remarks>
	Public Shared Sub CheckIntegrityMoveSetting(ByVal item As IPortalItem, ByVal oldname As String, ByVal newname As String, ByVal report As PortalIntegrity.IntegrityReport)
		Dim value As Object = Nothing
		' A setting found under the old name counts as an upgrade even when nothing is fixed. When
		' fixing, the setting is removed, stored under the new name and the item saved, all under
		' the invariant culture.
		If item.ItemSettings.FindSetting(oldname, value, False, System.Globalization.CultureInfo.InvariantCulture) Then
			report.Upgrades += 1
			If report.FixProblems Then
				item.ItemSettings.RemoveSetting(oldname, System.Globalization.CultureInfo.InvariantCulture)
				item.ItemSettings.SetSetting(newname, value, System.Globalization.CultureInfo.InvariantCulture)
				item.Save()
			End If
		End If
	End Sub

	Public Class IntegrityReport
		Public FixProblems As Boolean = False
		Public Title As String = ""
		Public Control As String = ""
		Public Inheritance As String = ""
		''' <summary>
		''' Checked counts the items that had a checker; Count counts every item of the type.
		''' </summary>
		Public Checked As Integer = 0
		Public Count As Integer = 0

		Public Oddity As Integer = 0
		Public Warnings As Integer = 0
		Public Upgrades As Integer = 0
		Public Errors As Integer = 0
		Public Fixes As Integer = 0
	End Class
	Public Class SiteIntegrityReport
        Inherits IntegrityReport
        Public TypeReports As New Hashtable
    End Class

    Public Class IntegrityContext
        Public Report As New SiteIntegrityReport
        Public FixProblems As Boolean = False
    End Class

    Public Shared Function CheckIntegrity(ByVal context As IntegrityContext, ByVal item As IPortalItem) As Boolean
        Dim designhelper As Cybetec.PortalPane.IPaneIntegrityChecker = Cybetec.PortalPane.PaneIntegrityChecker.GetDesignHelper(item)
        Dim childitem As IPortalItem
        Dim cls As String = PortalItemHelper.ResolveItemPaneClass(item)

        Dim key As String = item.InheritsFromName & ":" & cls
        ' A missing key reads as Nothing, so the first item of each kind creates its report; an
        ' item inheriting "Form" with pane class "Grid" is filed under "Form:Grid".
        Dim report As IntegrityReport = context.Report.TypeReports(key)
        If report Is Nothing Then
            report = New IntegrityReport
            report.Control = cls
            report.Inheritance = item.InheritsFromName
            report.FixProblems = context.FixProblems
            If item.InheritsFrom IsNot Nothing Then
                report.Title = item.InheritsFrom.Title
            Else
                report.Title = cls
            End If
            context.Report.TypeReports(key) = report
        End If
        report.Count += 1
        If designhelper IsNot Nothing Then
            report.Checked += 1
            designhelper.CheckIntegrity(item, report)
            ' Active children are checked against their parent before the walk descends into them.
            For Each childitem In item.Children(Cybetec.PortalItemState.Active)
                designhelper.CheckChildIntegrity(item, childitem, report)
            Next
        End If
        ' Recursion covers every active child, whether or not this item had a checker.
        For Each childitem In item.Children(Cybetec.PortalItemState.Active)
            CheckIntegrity(context, childitem)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Checks integrity of entire portal site.  Returns a report.
    ''' </summary>
    ''' <param name="siteitem">Item of site to be checked</param>
    ''' <param name="fixProblems">True to fix problems, False simply to return a report</param>
    Public Shared Function CheckIntegrity(ByVal siteitem As IPortalItem, ByVal fixProblems As Boolean) As SiteIntegrityReport
        Dim context As New PortalIntegrity.IntegrityContext
        context.FixProblems = fixProblems
        ' With no site item, the report comes back with zero totals.
        If siteitem IsNot Nothing Then
            Call CheckIntegrity(context, siteitem)
            Dim entry As System.Collections.DictionaryEntry
            ' The site report's own counters receive only these sums, since the checkers write to
            ' the type reports.
            For Each item In context.Report.TypeReports
                entry = item
                Dim typeReport As IntegrityReport = entry.Value
                context.Report.Checked += typeReport.Checked
                context.Report.Count += typeReport.Count
                context.Report.Oddity += typeReport.Oddity
                context.Report.Warnings += typeReport.Warnings
                context.Report.Upgrades += typeReport.Upgrades
                context.Report.Errors += typeReport.Errors
                context.Report.Fixes += typeReport.Fixes
            Next
        End If

        Return context.Report
    End Function
End Class
