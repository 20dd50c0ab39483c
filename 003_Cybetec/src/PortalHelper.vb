' Shared helpers for the portal's web pages: browser detection, tolerant conversion of loosely
' typed values with a caller default, value comparison, SQL literal quoting, XML round-tripping of
' values, URL and path mapping, and string escaping. Control-tree helpers walk up Parent chains to
' find the enclosing site or item control, and down Controls collections to clear pane contexts
' before controls are dropped. The nested Cache class builds per-item cache keys from item
' settings and stores objects in the ASP.NET cache. The nested CachedTempFile class keeps byte
' content in temp files whose lifetime follows a cache entry. SafeMax and SafeMin depend on
' SafeCompare, and SerializeToXMLElement writes the type attributes that DeserializeFromXmlElement
' reads back.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web

#Region "PortalHelper"

''' <summary>
''' Holds only Shared members plus nested helper types, so callers use it without creating an
''' instance.
''' </summary>
Public Class PortalHelper

#Region "Public Shared Properties"

    ''' <summary>
    ''' True for Internet Explorer reported with a major version above 5, or with major version 5
    ''' and a MinorVersion of at least 5.0. The browser Type must have at least two characters,
    ''' because Substring(0, 2) throws otherwise. The non-short-circuit And evaluates every part.
    ''' </summary>
    Public Shared ReadOnly Property IsIE55OrLater(ByVal request As System.Web.HttpRequest)
        Get
            IsIE55OrLater = (request.Browser.Type.ToUpper().Substring(0, 2) = "IE") And _
                            ((request.Browser.MajorVersion > 5) Or _
                             ((request.Browser.MajorVersion = 5) And (request.Browser.MinorVersion >= 5.0#)))
        End Get
    End Property

    ''' <summary>
    ''' Same test as IsIE55OrLater, but capped at major version 6, so major version 7 or higher
    ''' gives False. BrowserSupport.TransparentPNG uses the pair to tell 5.5–6 apart from later
    ''' versions.
    ''' </summary>
    Public Shared ReadOnly Property IsIE55Or6(ByVal request As System.Web.HttpRequest)
        Get
            IsIE55Or6 = (request.Browser.Type.ToUpper().Substring(0, 2) = "IE") And _
                        (((request.Browser.MajorVersion > 5) And (request.Browser.MajorVersion <= 6)) Or _
                         ((request.Browser.MajorVersion = 5) And (request.Browser.MinorVersion >= 5.0#)))
        End Get
    End Property

    Public Shared ReadOnly Property IsRobot(ByVal request As System.Web.HttpRequest)
        Get
            IsRobot = request.Browser.Crawler
        End Get
    End Property

#End Region

#Region "Public Shared Methods"

    Public Shared Function AssemblyVersionString(Optional ByVal assembly As System.Reflection.Assembly = Nothing) As String
        If assembly Is Nothing Then assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim vers As System.Version = assembly.GetName().Version
        Return String.Format("{0}.{1}.{2}.{3}", vers.Major, vers.Minor, vers.Build, vers.Revision)
    End Function

    ''' <summary>
    ''' destlist must already be sorted by comparer, because Array.BinarySearch is used to test
    ''' membership; an item counts as present when the comparer returns zero. Items are checked only
    ''' against destlist, so duplicates inside addedlist are all added. Example: [1, 3, 5] merged
    ''' with [3, 4] gives [1, 3, 4, 5]. When nothing is new, the same destlist instance is returned;
    ''' otherwise a new array of itemtype is returned.
    ''' </summary>
    Public Shared Function MergeSortedList(ByVal destlist As Array, ByVal itemtype As Type, ByVal addedlist As System.Collections.IList, ByVal comparer As System.Collections.IComparer) As Array
        Dim addedItems As New ArrayList
        For Each item As Object In addedlist
            If Array.BinarySearch(destlist, item, comparer) < 0 Then addedItems.Add(item)
        Next
        If addedItems.Count > 0 Then
            ' itemtype must accept every element of both lists, or Array.Copy and CopyTo throw.
            Dim sortedList As Array = Array.CreateInstance(itemtype, destlist.Length + addedItems.Count)
            Array.Copy(destlist, sortedList, destlist.Length)
            addedItems.CopyTo(sortedList, destlist.Length)
            ' Re-sorting the combined array restores the order that BinarySearch needs on the next
            ' merge.
            Array.Sort(sortedList, comparer)
            Return sortedList
        End If
        Return destlist
    End Function

    ''' <summary>
    ''' Counts the control itself plus every descendant, so a control with no children gives 1.
    ''' </summary>
    Public Shared Function CountControls(ByVal ctrl As System.Web.UI.Control) As Integer
        Dim count As Integer = 1
        ' The loop variable reuses the parameter; the Controls collection is read once before the
        ' loop starts, so the recursion still covers the original control's children.
        For Each ctrl In ctrl.Controls
            count += CountControls(ctrl)
        Next
        Return count
    End Function

    '' Utility method to find the portal site control on the current page
    Public Shared Function Site(ByVal ctrl As System.Web.UI.Control) As IPortalSite
        ' The search starts at ctrl itself and follows Parent links, so the nearest enclosing
        ' IPortalSite wins. The page is checked only when no ancestor matches, and Nothing comes
        ' back when neither does.
        Dim ctrlParent As System.Web.UI.Control = ctrl
        While ctrlParent IsNot Nothing
            If TypeOf ctrlParent Is IPortalSite Then
                Return CType(ctrlParent, IPortalSite)
            End If
            ctrlParent = ctrlParent.Parent
        End While
        If TypeOf ctrl.Page Is IPortalSite Then
            Return CType(ctrl.Page, IPortalSite)
        End If
        Return Nothing
    End Function

    '' Return context for a portal site, or nothing if no site or site doesn't implement IPortalItemControl
    Public Shared Function SiteContext(ByVal ctrl As System.Web.UI.Control) As PortalData.DataContext
        ' Walks up from ctrl itself. A match must implement both IPortalSite and
        ' IPortalItemControl, and its PaneContext is returned.
        Dim ctrlParent As System.Web.UI.Control = ctrl
        While ctrlParent IsNot Nothing
            If TypeOf ctrlParent Is IPortalSite AndAlso TypeOf ctrlParent Is IPortalItemControl Then
                Return CType(ctrlParent, IPortalItemControl).PaneContext
            End If
            ctrlParent = ctrlParent.Parent
        End While
        ' When the page is the site, ctrl's own pane context is used instead, provided ctrl is an
        ' item control.
        If TypeOf ctrl.Page Is IPortalSite AndAlso TypeOf ctrl Is IPortalItemControl Then
            Return CType(ctrl, IPortalItemControl).PaneContext
        End If
        Return Nothing
    End Function

    '' Return pane context for a control
    Public Shared Function PaneContext(ByVal ctrl As System.Web.UI.Control) As PortalData.DataContext
        ' Returns the PaneContext of the nearest item control, ctrl included. A control nested in
        ' several item controls therefore gets the innermost one's context.
        Dim ctrlParent As System.Web.UI.Control = ctrl
        While ctrlParent IsNot Nothing
            If TypeOf ctrlParent Is IPortalItemControl Then
                Return CType(ctrlParent, IPortalItemControl).PaneContext
            End If
            ctrlParent = ctrlParent.Parent
        End While
        If TypeOf ctrl.Page Is IPortalSite AndAlso TypeOf ctrl Is IPortalItemControl Then
            Return CType(ctrl, IPortalItemControl).PaneContext
        End If
        Return Nothing
    End Function

    '' Return a value as an integer, return default if it can't be converted
    Public Shared Function SafeCInt(ByVal val As Object, Optional ByVal defval As Integer = 0) As Integer
        ' Example: "12" gives 12, while "abc" and Nothing give defval. "1e10" passes IsNumeric but
        ' overflows CInt, and the Catch turns that into defval. CInt rounds halves to even, so 2.5
        ' gives 2.
        Try
            If val Is Nothing Then Return defval
            If IsNumeric(val) Then Return CInt(val)
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function
    ''' <summary>
    ''' Object overload: defval comes back unchanged, so a caller can pass Nothing to tell a failed
    ''' conversion apart from a real 0.
    ''' </summary>
    Public Shared Function SafeCInt(ByVal val As Object, ByVal defval As Object) As Object
        Try
            If val Is Nothing Then Return defval
            If IsNumeric(val) Then Return CInt(val)
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return a value as a long, return default if it can't be converted
    Public Shared Function SafeCLong(ByVal val As Object, ByVal defval As Object) As Object
        ' Same pattern as SafeCInt with a 64-bit result; values beyond Long's range fall to the
        ' Catch and return defval.
        Try
            If val Is Nothing Then Return defval
            If IsNumeric(val) Then Return CLng(val)
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return a value as a double, return default if it can't be converted
    Public Shared Function SafeCDouble(ByVal val As Object, Optional ByVal defval As Double = 0) As Double
        ' SafeCompare uses this to bring numbers of different types to Double. IsNumeric rejects
        ' non-numeric text before CDbl can throw.
        Try
            If val Is Nothing Then Return defval
            If IsNumeric(val) Then Return CDbl(val)
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return a value as a single, return default if it can't be converted
    Public Shared Function SafeCSingle(ByVal val As Object, ByVal defval As Object) As Object
        ' Single keeps only about seven significant digits, so large or precise values come back
        ' rounded.
        Try
            If val Is Nothing Then Return defval
            If IsNumeric(val) Then Return CSng(val)
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return a value as a decimal, return default if it can't be converted
    Public Shared Function SafeCDecimal(ByVal val As Object, ByVal defval As Object) As Object
        ' Decimal keeps exact base-ten digits; values outside Decimal's range reach the Catch and
        ' return defval.
        Try
            If val Is Nothing Then Return defval
            If IsNumeric(val) Then Return CDec(val)
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return a value as a double, return default if it can't be converted
    Public Shared Function SafeCDouble(ByVal val As Object, ByVal defval As Object) As Object
        ' Object-typed twin of the Double overload. defval is returned without conversion, so any
        ' object, including Nothing, can signal failure.
        Try
            If val Is Nothing Then Return defval
            If IsNumeric(val) Then Return CDbl(val)
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return the higher of the two numbers
    Public Shared Function SafeMax(ByVal val1 As Object, ByVal val2 As Object) As Object
        ' Ties (val1_sts = 0) return val1, and so does a comparison that fails inside SafeCompare,
        ' since it then yields 1. SafeCompare's rules apply, so Nothing ranks below a number.
        ' Example: SafeMax(3, 2.5) compares both as Double and returns 3.
        Dim val1_sts As Integer = SafeCompare(val1, val2)
        Return IIf(val1_sts < 0, val2, val1)
    End Function

    '' Return the lower of the two numbers
    Public Shared Function SafeMin(ByVal val1 As Object, ByVal val2 As Object) As Object
        ' Mirror of SafeMax: val2 is returned only when val1 compares greater, which includes the
        ' value 1 that SafeCompare gives for values it cannot compare.
        Dim val1_sts As Integer = SafeCompare(val1, val2)
        Return IIf(val1_sts > 0, val2, val1)
    End Function

    '' Return a value as a boolean, return default if it can't be converted
    Public Shared Function SafeCBool(ByVal val As Object, Optional ByVal defval As Object = False) As Object
        ' Order matters. Booleans pass through first. Numbers, including numeric strings such as
        ' "0" or "2", then map to nonzero-is-True. Last, "true"/"yes" and "false"/"no" are matched
        ' ignoring case. Anything else, such as "on" or an empty string, returns defval.
        Try
            If val Is Nothing Then Return defval
            If TypeOf val Is Boolean Then Return val
            If IsNumeric(val) Then Return CInt(val) <> 0
            If TypeOf val Is String Then
                If String.Compare(CStr(val), "true", True) = 0 OrElse String.Compare(CStr(val), "yes", True) = 0 Then
                    Return True
                End If
            End If
            If TypeOf val Is String Then
                If String.Compare(CStr(val), "false", True) = 0 OrElse String.Compare(CStr(val), "no", True) = 0 Then
                    Return False
                End If
            End If
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return a value as a date, return default if it can't be converted
    Public Shared Function SafeCDate(ByVal val As Object, Optional ByVal defval As Object = Nothing) As Object
        ' Dates pass through unchanged. Other values go through CStr, so a type that CStr cannot
        ' convert throws and returns defval. An empty string skips IsDate and returns defval.
        ' IsDate and CDate parse using the current culture.
        Try
            If val Is Nothing Then Return defval
            If TypeOf val Is Date Then Return val
            If CStr(val) <> "" Then
                If IsDate(val) Then Return CDate(val)
            End If
            Return defval
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return a value as a string, return default if it can't be converted
    Public Shared Function SafeCStr(ByVal val As Object, Optional ByVal defval As String = "", Optional ByVal format As String = Nothing) As String
        ' Nothing and DBNull give defval. With a format, the value is placed in a "{0:format}"
        ' composite string, so format holds only the part after the colon, such as "N2" or
        ' "yyyy-MM-dd". Without a format, dates use the fixed "yyyy-MM-dd HH:mm:ss" pattern and
        ' other values use ToString(). A format that String.Format rejects, such as one with an
        ' unbalanced brace, returns defval.
        Try
            If val Is Nothing OrElse TypeOf val Is System.DBNull Then Return defval
            If TypeOf val Is String Then
                If format IsNot Nothing Then
                    ' String does not implement IFormattable, so the format text after the colon
                    ' leaves a string value as it is.
                    Return String.Format("{0:" + format + "}", val)
                Else
                    Return CStr(val)
                End If
            End If
            If TypeOf val Is Date Or TypeOf val Is DateTime Then
                If format IsNot Nothing Then
                    Return String.Format("{0:" + format + "}", val)
                Else
                    Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", val)
                End If
            End If
            If format IsNot Nothing Then
                Return String.Format("{0:" + format + "}", val)
            Else
                Return val.ToString()
            End If
        Catch
            Return defval
        End Try
    End Function

    '' Attempt to safely convert this value to a string, if all else fails, just display the type name
    Public Shared Function DumpToString(ByVal val As Object) As String
        ' Produces trace text. Examples: Nothing gives "(Null)", "abc" gives "\"abc\" (String)",
        ' and 5 gives "5 (Int32)". A value whose formatting throws inside SafeCStr shows as
        ' "[Non-Printable]" followed by its type name.
        Try
            If val Is Nothing Then Return "(Null)"
            If TypeOf val Is System.DBNull Then Return "(DBNull)"
            If TypeOf val Is String Then Return """" & val & """ (String)"
            Return PortalHelper.SafeCStr(val, "[Non-Printable]", Nothing) & " (" & val.GetType().Name & ")"
        Catch ex As Exception
            Return "(Error)"
        End Try
    End Function

    '' Return a value as a string, return default if it can't be converted
    Public Shared Function SafeCStr(ByVal val As Object, ByVal defval As Object) As Object
        ' Unlike the String overload, this applies no format and converts non-strings with CStr.
        ' An object that CStr cannot convert therefore returns defval instead of its ToString()
        ' text.
        Try
            If val Is Nothing OrElse TypeOf val Is System.DBNull Then Return defval
            If TypeOf val Is String Then Return val
            Return CStr(val)
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Return a value as a web unit, return default if it can't be converted
    Public Shared Function SafeCWebUnit(ByVal val As Object, ByVal defval As Object) As Object
        Try
            ' Nothing or an empty string returns defval. Strings go through Unit.Parse, for
            ' example "50%" or "10px". Numbers become pixel units after rounding to Integer, so
            ' 12.6 gives 13 pixels. Other types, and strings that Unit.Parse rejects, return
            ' defval.
            If val Is Nothing OrElse (TypeOf val Is String AndAlso val = "") Then Return defval
            If TypeOf val Is String Then Return System.Web.UI.WebControls.Unit.Parse(CStr(val))
            If IsNumeric(val) Then Return System.Web.UI.WebControls.Unit.Pixel(CInt(SafeCDouble(val, 0)))
        Catch ex As Exception
            Return defval
        End Try
        Return defval
    End Function

    '' Convert a bitflags value to a string with the enumerated values in it
    Public Shared Function SafeCEnumBitflagsToString(ByVal v As Integer, ByVal enumtype As System.Type) As String
        ' GetNames and GetValues list the members in the same order, sorted by value, so index i
        ' pairs each name with its value.
        Dim verbs() As String = System.Enum.GetNames(enumtype)
        Dim verbvals As Array = System.Enum.GetValues(enumtype)
        ' s starts as Nothing. VB treats it as empty in the <> test and in the concatenation, and
        ' it is returned as Nothing when no member matches.
        Dim s As String = Nothing
        For i As Integer = verbvals.GetLowerBound(0) To verbvals.GetUpperBound(0)
            ' A member matches when all its bits are set in v, so a member equal to 0 always
            ' matches. Example: with Read=1, Write=2, ReadWrite=3, v=3 gives
            ' "Read,Write,ReadWrite" and v=2 gives "Write".
            If (v And CInt(verbvals(i))) = CInt(verbvals(i)) Then
                If s <> "" Then s += ","
                s += verbs(i)
            End If
        Next
        Return s
    End Function

    '' Convert a string into a bitflags value
    Public Shared Function SafeCStringToEnumBitflags(ByVal s As String, ByVal enumtype As System.Type) As Integer
        ' Inverse of SafeCEnumBitflagsToString. Tokens are split on commas, trimmed, matched to
        ' member names ignoring case, and their values ORed together. Unknown tokens are skipped,
        ' so "read, Bogus" gives Read's value and an empty string gives 0. A Nothing s throws on
        ' Split.
        Dim verbs() As String = System.Enum.GetNames(enumtype)
        Dim verbvals As Array = System.Enum.GetValues(enumtype)
        Dim ss() As String = s.Split(","c)
        Dim bitflags As Integer = 0
        For i As Integer = verbvals.GetLowerBound(0) To verbvals.GetUpperBound(0)
            ' The loop reassigns the parameter s; ss has already been split, so the original text
            ' is not needed again.
            For Each s In ss
                If String.Compare(s.Trim(), verbs(i), True) = 0 Then bitflags = bitflags Or CInt(verbvals(i))
            Next
        Next
        Return bitflags
    End Function

    '' Create a safely quoted identifier name
    Public Shared Function SafeSQLIdentifier(ByVal val As Object) As String
        '' [x].[y].[z]
        Dim s As String = CStr(val)
        ' Each dot-separated part that does not start with "[" is wrapped in brackets with every
        ' "]" doubled, so dbo.My]Table becomes [dbo].[My]]Table]. Parts that already start with
        ' "[" are copied unchanged. An empty part, as in "a..b", makes qualf(0) throw to the
        ' caller.
        Dim ss() As String = s.Split("."c)
        Dim res As String = Nothing
        For Each qualf As String In ss
            If res <> "" Then res &= "."
            If qualf(0) = "["c Then
                res &= qualf
            Else
                res &= "[" & qualf.Replace("]", "]]") & "]"
            End If
        Next
        Return res
    End Function

    '' Create a safe operand for the given type
    Public Shared Function SafeSQLOperand(ByVal val As Object) As String
        Try
            ' Builds SQL literal text. Nothing and DBNull become null, Booleans become 1 or 0, and
            ' enums use their Integer value. Non-string numbers use invariant formatting, so 1.5
            ' is "1.5" in any culture. Everything else, including numeric strings such as "42",
            ' becomes a quoted string with embedded quotes doubled: it's gives 'it''s'. Any
            ' exception yields "null".
            If val Is Nothing OrElse TypeOf val Is System.DBNull Then Return "null"
            If TypeOf val Is Boolean Then Return IIf(CBool(val), "1", "0")
            ' The pattern puts a literal T between date and time and keeps milliseconds.
            ' InvariantCulture keeps the text the same under any thread culture.
            If TypeOf val Is Date Or TypeOf val Is DateTime Then Return "'" & CDate(val).ToString("yyyy-MM-dd'T'HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
            If TypeOf val Is [Enum] Then Return (CInt(val)).ToString()
            If IsNumeric(val) AndAlso Not TypeOf val Is String Then Return Convert.ToString(val, CultureInfo.InvariantCulture)
            Return "'" & val.ToString().Replace("'", "''") & "'"
        Catch ex As Exception
            Return "null"
        End Try
    End Function

    '' Convert val to a color
    Public Shared Function SafeColor(ByVal val As Object, ByVal defval As Drawing.Color) As Drawing.Color
        ' Accepts "#RRGGBB" or "xRRGGBB" with alpha 255, or the nine-character "#AARRGGBB". Each
        ' channel is two hex digits read with Uri.FromHex, the first digit times 16 plus the
        ' second. Example: "#FF8000" gives A=255, R=255, G=128, B=0. A shorter hex string such as
        ' "#FFF" indexes past its end, throws, and returns defval.
        Try
            If val Is Nothing Then Return defval
            If TypeOf val Is String Then
                If val = "" Then Return defval
                If Left(val, 1) = "#" Or Left(val, 1) = "x" Then
                    If val.Length = 9 Then
                        Return Drawing.Color.FromArgb((System.Uri.FromHex(val(1)) * 16 + System.Uri.FromHex(val(2))), System.Uri.FromHex(val(3)) * 16 + System.Uri.FromHex(val(4)), System.Uri.FromHex(val(5)) * 16 + System.Uri.FromHex(val(6)), System.Uri.FromHex(val(7)) * 16 + System.Uri.FromHex(val(8)))
                    End If
                    Return Drawing.Color.FromArgb(255, System.Uri.FromHex(val(1)) * 16 + System.Uri.FromHex(val(2)), System.Uri.FromHex(val(3)) * 16 + System.Uri.FromHex(val(4)), System.Uri.FromHex(val(5)) * 16 + System.Uri.FromHex(val(6)))
                End If
                ' Other strings are treated as color names. FromName does not throw for an unknown
                ' name; it returns a color with zero ARGB, so defval is not used for those.
                Return Drawing.Color.FromName(val)
            End If
            ' Non-string values reach FromName through late binding. A value that cannot convert
            ' to String throws and returns defval.
            Return Drawing.Color.FromName(val)
        Catch ex As Exception
            Return defval
        End Try
    End Function

    '' Compare two items, correctly handling a nothing and an empty string for SQL, and only throwing if the type
    '' is not recognized.
    Public Shared Function SafeCompare(ByVal a As Object, ByVal b As Object, Optional ByVal caseinsensitive As Boolean = False) As Integer
        ' Rules in order. Selectables and IValue wrappers are unwrapped first. Nothing equals
        ' DBNull and "", and otherwise sorts below anything. Non-string numbers compare
        ' numerically, and two strings compare as text. Other values of the same type use their <
        ' and > operators, and mixed types compare by string form. Examples: 3 vs 2.5 gives 1,
        ' "10" vs "9" is negative because both are text, and Nothing vs 0 gives -1.
        Try
            ''If it is a selectable, use the default selection for the purposes of comparison
            If TypeOf a Is IPortalSelectable Then a = CType(a, IPortalSelectable)(Nothing)
            If TypeOf b Is IPortalSelectable Then b = CType(b, IPortalSelectable)(Nothing)

            ''If it is a value, use the underlying type for the purposes of comparison
            If TypeOf a Is Cybetec.ExpressionEvaluator.IValue Then a = CType(a, Cybetec.ExpressionEvaluator.IValue).Value
            If TypeOf b Is Cybetec.ExpressionEvaluator.IValue Then b = CType(b, Cybetec.ExpressionEvaluator.IValue).Value

            ''Get primitive types
            Dim aIsString As Boolean = TypeOf a Is String
            Dim bIsString As Boolean = TypeOf b Is String
            ' Reference equality covers two Nothings and the same object. Two DBNull values are
            ' also caught here, because DBNull.Value is a single instance.
            If a Is b Then Return 0
            If a Is Nothing Then
                If TypeOf b Is DBNull Then Return 0
                If bIsString Then
                    If b = String.Empty Then Return 0
                End If
                Return -1
            End If
            If b Is Nothing Then
                If TypeOf a Is DBNull Then Return 0
                If aIsString Then
                    If a = String.Empty Then Return 0
                End If
                Return 1
            End If

            ' Numeric strings are excluded, so "10" against 9 falls through to the string
            ' comparison below. Numbers of different types are widened to Double first, so Integer
            ' 3 and Decimal 3.0 compare equal.
            If IsNumeric(a) AndAlso IsNumeric(b) AndAlso Not aIsString AndAlso Not bIsString Then
                If Not a.GetType().Equals(b.GetType()) Then
                    a = SafeCDouble(a)
                    b = SafeCDouble(b)
                End If
                If a < b Then Return -1
                If a > b Then Return 1
                Return 0
            End If
            If aIsString AndAlso bIsString Then
                Return String.Compare(CStr(a), CStr(b), caseinsensitive)
            End If
            ' Same-type non-numeric values, such as two Dates, use late-bound < and >. A type
            ' without those operators throws, and the Catch returns 1.
            If a.GetType() Is b.GetType() Then
                If a < b Then Return -1
                If a > b Then Return 1
                Return 0
            End If
            ' Here a string meets a non-string, and the other side's ToString() is used. For
            ' example, "5" against Integer 5 compares "5" with "5" and gives 0.
            If TypeOf a Is String Then
                Return String.Compare(CStr(a), b.ToString(), caseinsensitive)
            End If
            If TypeOf b Is String Then
                Return String.Compare(a.ToString(), CStr(b), caseinsensitive)
            End If
            Return String.Compare(a.ToString(), b.ToString(), caseinsensitive)
        Catch
            Return 1 '' Consider garbage different
        End Try
    End Function

    '' Convert an item ID to a string
    Private Shared Function ItemIDToString(ByVal id As Integer) As String
        ' Negative IDs get an "m" prefix instead of a minus sign, so -5 becomes "m5" and the text
        ' contains no "-".
        If id >= 0 Then Return CStr(id)
        Return "m" & (0 - id)
    End Function

    '' Create a pane ID for the current item
    Public Shared Function PaneID(ByVal prefix As String, ByVal item As IPortalItem, Optional ByVal dataItem As IPortalItem = Nothing) As String
        ' Example: prefix "p", item ID 12 and data item ID -3 give "p12_m3"; without a data item
        ' the result is "p12".
        If Not dataItem Is Nothing Then
            Return prefix & ItemIDToString(item.ItemID) & "_" & ItemIDToString(dataItem.ItemID)
        End If
        Return prefix & ItemIDToString(item.ItemID)
    End Function

    '' Create a pane ID for the current item
    Public Shared Function PaneID(ByVal prefix As String, ByVal item As IPortalItem, ByVal index As Integer) As String
        ' The index is encoded like an item ID, so index 4 for item 12 with prefix "p" gives
        ' "p12_4".
        Return prefix & ItemIDToString(item.ItemID) & "_" & ItemIDToString(index)
    End Function

    '' Create a pane ID for the current item
    Public Shared Function PaneID(ByVal prefix As String, ByVal item As IPortalItem, ByVal extra As String) As String
        ' extra is appended verbatim after the underscore.
        Return prefix & ItemIDToString(item.ItemID) & "_" & extra
    End Function

    '' Convert a typed item value into the value to be stored in the database
    Public Shared Function TypedValueToString(ByVal RawValue As Object, ByVal Culture As CultureInfo) As String
        ' RawValue must not be Nothing, because GetType is called on it. The type's TypeConverter
        ' formats the value in the given culture, so Double 1.5 under a comma-decimal culture
        ' becomes "1,5". Types without a string converter use ToString().
        Dim SourceType As Type = RawValue.GetType()
        Dim Result As String = Nothing

        Dim SourceConverter As TypeConverter = TypeDescriptor.GetConverter(SourceType)
        If Not SourceConverter Is Nothing AndAlso SourceConverter.CanConvertTo(GetType(String)) Then
            Result = SourceConverter.ConvertToString(Nothing, Culture, RawValue)
        Else
            Result = RawValue.ToString()
        End If
        Return Result
    End Function

    '' Convert a string to a typed value
    Public Shared Function ConvertToTypedValue(ByVal Source As Object, ByVal TargetType As Type, Optional ByVal Culture As CultureInfo = Nothing) As Object
        ' Checks in order: Nothing returns Nothing, a String target uses ToString(), and a value
        ' already of the target type is returned as is. A string source then goes to SafeCBool for
        ' Boolean, Enum.Parse for enums, a static Parse method, and finally Convert.ChangeType.
        ' Example: "42" to Integer calls Int32.Parse("42", InvariantCulture) and returns 42.
        If Source Is Nothing Then Return Nothing
        If Culture Is Nothing Then Culture = CultureInfo.InvariantCulture
        If TargetType Is GetType(String) Then Return Source.ToString()
        Dim Result As Object = Nothing
        Dim SourceType As Type = Source.GetType()
        If SourceType Is TargetType Then Return Source
        If SourceType Is GetType(String) Then
            If TargetType Is GetType(Boolean) Then
                ' Boolean targets also accept "yes"/"no" and numbers; any other text becomes False
                ' instead of raising an error.
                Result = SafeCBool(Source, False)
            Else
                If TargetType.IsEnum Then
                    ' Enum.Parse here matches names case-sensitively and also accepts numeric text
                    ' or comma-separated names.
                    Return [Enum].Parse(TargetType, CStr(Source))
                End If
                ' This finds a static Parse(String, IFormatProvider) or Parse(String), such as
                ' Integer.Parse. Invoking it through reflection wraps any parse error in
                ' TargetInvocationException.
                Dim parsemethod As System.Reflection.MethodInfo = TargetType.GetMethod("Parse", New Type() {GetType(String), GetType(IFormatProvider)})
                If Not parsemethod Is Nothing Then
                    Return parsemethod.Invoke(Nothing, New Object() {Source, Culture})
                End If
                parsemethod = TargetType.GetMethod("Parse", New Type() {GetType(String)})
                If Not parsemethod Is Nothing Then
                    Return parsemethod.Invoke(Nothing, New Object() {Source})
                End If
                Return Convert.ChangeType(Source, TargetType, Culture)
            End If
        Else
            ' Non-string sources are converted without the Culture argument, so this path uses the
            ' current culture. Types that do not implement IConvertible throw.
            Return Convert.ChangeType(Source, TargetType)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Writes value into xmlnode and records its TypeCode name in a "type" attribute, which
    ''' DeserializeFromXmlElement reads to rebuild the value. Strings return before the attribute is
    ''' set, so they come back as plain InnerText. Primitives use ToString() in the current culture,
    ''' dates are stored in UTC with the "u" pattern, and other objects are XML-serialized with
    ''' their full type name in "internal-type". Nothing has TypeCode Empty and writes only the
    ''' attribute.
    ''' </summary>
    Public Shared Sub SerializeToXMLElement(ByVal value As Object, ByVal xmlnode As System.Xml.XmlElement, Optional ByVal throwError As Boolean = False)
        Try
            If TypeOf value Is String Then xmlnode.InnerText = CStr(value) : Exit Sub
            Dim tc As System.TypeCode = Convert.GetTypeCode(value)
            Select Case tc
                Case System.TypeCode.Boolean, System.TypeCode.Char, _
                     System.TypeCode.SByte, System.TypeCode.Byte, _
                     System.TypeCode.Int16, System.TypeCode.UInt16, _
                     System.TypeCode.Int32, System.TypeCode.UInt32, _
                     System.TypeCode.Int64, System.TypeCode.UInt64, _
                     System.TypeCode.Single, System.TypeCode.Double, _
                     System.TypeCode.Decimal
                    xmlnode.InnerText = value.ToString()
                Case System.TypeCode.DateTime
                    xmlnode.InnerText = CDate(value).ToUniversalTime().ToString("u")
                Case System.TypeCode.DBNull : ''Do nothing!
                Case System.TypeCode.Empty : ''Do nothing
                Case System.TypeCode.Object
                    ' XmlSerializer needs a public type with a parameterless constructor.
                    ' Otherwise it throws, and the Catch below decides what happens.
                    Dim xml As New System.Xml.Serialization.XmlSerializer(value.GetType())
                    Dim writer As New System.IO.StringWriter()
                    xml.Serialize(writer, value)
                    xmlnode.InnerXml = writer.ToString()
                    writer.Close()
                    writer.Dispose()
                    xmlnode.SetAttribute("internal-type", value.GetType().FullName)
                Case System.TypeCode.String : xmlnode.InnerText = CStr(value)
            End Select
            xmlnode.SetAttribute("type", tc.ToString())
        Catch ex As Exception
            ' With throwError False, a failure writes CStr(value) as text and no "type" attribute.
            ' The reader then returns that text as a string.
            If throwError Then Throw ex
            xmlnode.InnerText = CStr(value)
        End Try
    End Sub

    ''' <summary>
    ''' Without a "type" attribute, or after a swallowed error, the element's InnerText string is
    ''' returned. The TypeCode name is parsed back with Enum.Parse. Object values need the
    ''' "internal-type" attribute, whose text is passed to Type.GetType as written.
    ''' </summary>
    Public Shared Function DeserializeFromXmlElement(ByVal xmlnode As System.Xml.XmlElement, Optional ByVal throwError As Boolean = False) As Object
        Try
            Dim sttype As String = xmlnode.GetAttribute("type")
            If sttype <> "" Then
                Dim tc As System.TypeCode = CInt([Enum].Parse(GetType(System.TypeCode), sttype))
                Select Case tc
                    Case System.TypeCode.Object
                        Dim xml As New System.Xml.Serialization.XmlSerializer([Type].GetType(xmlnode.GetAttribute("internal-type")))
                        Dim reader As New System.IO.StringReader(xmlnode.InnerXml)
                        Dim res As Object = xml.Deserialize(reader)
                        reader.Close()
                        Return res
                    Case System.TypeCode.DateTime
                        Return Date.Parse(xmlnode.InnerText)
                    Case System.TypeCode.DBNull
                        Return DBNull.Value
                    Case System.TypeCode.Empty
                        Return Nothing
                    Case System.TypeCode.String
                        Return xmlnode.InnerText
                    Case Else
                        ' Remaining primitives are read from text with Convert.ChangeType in the
                        ' current culture, matching the ToString() used when writing. Writing and
                        ' reading under different cultures can change how decimal numbers are
                        ' read.
                        Return Convert.ChangeType(xmlnode.InnerText, tc)
                End Select
            End If
        Catch ex As Exception
            If throwError Then Throw ex
        End Try
        Return xmlnode.InnerText
    End Function

    ''' <summary>
    ''' Together with DisposeOfPaneAndControls this covers the whole subtree: each child has its
    ''' PaneContext cleared, and then its own children are visited. The parent itself is left
    ''' untouched.
    ''' </summary>
    Public Shared Sub DisconnectControlsFromItemsRecursive(ByVal parentctrl As System.Web.UI.Control)
        Dim ctrl As System.Web.UI.Control
        For Each ctrl In parentctrl.Controls
            DisposeOfPaneAndControls(ctrl)
        Next
    End Sub

    ''' <summary>
    ''' Clears the pane contexts of every descendant before removing the children, so no removed
    ''' control keeps its data context. Errors are only traced as a warning with the parent's ID,
    ''' and the children may then still be attached.
    ''' </summary>
    Public Shared Sub DisposeOfControls(ByVal parentctrl As System.Web.UI.Control)
        Try
            DisconnectControlsFromItemsRecursive(parentctrl)
            parentctrl.Controls.Clear()
        Catch ex As Exception
            PortalTrace.Current.Trace(PortalTrace.TraceTypeWarning, "Error disposing of controls.", parentctrl.ID, Nothing, Nothing)
        End Try
    End Sub

    Public Shared Sub DisposeOfPaneAndControls(ByVal ctrl As System.Web.UI.Control)
        ' Item controls are tested before PortalPane, so a control that is both only has its
        ' IPortalItemControl context cleared.
        If TypeOf ctrl Is IPortalItemControl Then
            CType(ctrl, IPortalItemControl).PaneContext = Nothing
        ElseIf TypeOf ctrl Is PortalPane Then
            CType(ctrl, PortalPane).PaneContext = Nothing
        End If
        DisconnectControlsFromItemsRecursive(ctrl)
    End Sub

    Public Shared Function PathMap(ByVal filename As String, ByVal relativeToPath As String)
        ' After slashes become backslashes in both, filename must start with relativeToPath,
        ' compared ignoring case.
        ' Example: "C:\site\img\a.png" relative to "C:\site\" gives "img/a.png".
        filename = filename.Replace("/"c, "\"c)
        relativeToPath = relativeToPath.Replace("/"c, "\"c)
        If (filename.Length < relativeToPath.Length) OrElse _
            (String.Compare(filename.Substring(0, relativeToPath.Length), relativeToPath, True) <> 0) Then
            Throw New Exception("Invalid local path: " & filename)
        End If
        Return filename.Substring(relativeToPath.Length).Replace("\"c, "/"c)
    End Function

    Public Shared Function PathMap(ByVal filename As String, ByVal relativeToPage As System.Web.UI.Page)
        ' MapPath("./") gives the physical folder of the page's own path, so the result is
        ' relative to that folder.
        Dim relativeToPath As String = relativeToPage.MapPath("./")
        Return PathMap(filename, relativeToPath)
    End Function

    Public Shared Function ResolveUrl(ByVal url As String) As String
        ' Only a leading "~/" is replaced. For example, "~/img/a.png" becomes the adjusted
        ' application path followed by "img/a.png". Other URLs, including relative ones, are
        ' returned unchanged.
        If url.StartsWith("~/") Then
            Return PortalSiteBase.AdjustedApplicationPath(False) & url.Substring(2)
        End If
        Return url
    End Function

    Public Shared Function GetRelativeUrl(ByVal url As String, ByVal relToUrl As String, ByRef relpath As String, ByRef format As IPortalSite.Format) As Boolean
        ' Both URLs go through ResolveUrl and are resolved against an application base built from
        ' the current request's URL, so an HttpContext must exist. When url lies under relToUrl,
        ' relpath receives the relative URI, format receives the value of the first "format="
        ' query parameter, and True is returned. Otherwise False is returned and the ByRef
        ' arguments are unchanged.
        Dim appbaseuri As New System.Uri(System.Web.HttpContext.Current.Request.Url, PortalSiteBase.AdjustedApplicationPath(True))
        Dim reltobaseuri As New System.Uri(appbaseuri, ResolveUrl(relToUrl))
        Dim pathuri As New System.Uri(appbaseuri, ResolveUrl(url))
        If reltobaseuri.IsBaseOf(pathuri) Then
            Dim relurl As System.Uri = reltobaseuri.MakeRelativeUri(pathuri)
            relpath = relurl.ToString()
            If pathuri.Query <> "" Then
                Dim vars As String() = pathuri.Query.TrimStart("?"c).Split("&"c)
                For Each varval As String In vars
                    ' Only the parameter name is matched ignoring case. Enum.Parse on the value is
                    ' case-sensitive, and an unknown value leaves format unchanged. The first
                    ' "format=" pair ends the scan even when its value fails to parse.
                    If varval.ToLowerInvariant.StartsWith("format=") Then
                        Try
                            format = System.Enum.Parse(GetType(IPortalSite.Format), varval.Substring(7))
                        Catch ex As Exception
                            ''ignore
                        End Try
                        Exit For
                    End If
                Next
            End If
            Return True
        End If
        Return False
    End Function

    Public Shared Sub WriteToLog(ByVal msg As String, ByVal entrytype As System.Diagnostics.EventLogEntryType)
        ' Logging never throws: any failure, including lacking the rights to create the event
        ' source, is ignored. The "Cybetec" source is registered in the Application log the first
        ' time it is missing.
        Try
            Dim MyLog As New System.Diagnostics.EventLog("Application")
            If Not System.Diagnostics.EventLog.SourceExists("Cybetec") Then
                System.Diagnostics.EventLog.CreateEventSource("Cybetec", "Application")
            End If
            MyLog.Source = "Cybetec"
            System.Diagnostics.EventLog.WriteEntry("Cybetec", msg, entrytype)
        Catch ex As Exception
            ''Ignore.
        End Try
    End Sub

#Region "Wrapper Functions"

    ''' <summary>
    ''' Each wrapper in this region creates a new EvalFunctions instance and delegates to it, so the
    ''' wrappers share no state.
    ''' </summary>
    Public Shared Function ConvertFromCamelCase(ByVal str As String) As String
        Dim eval As New Cybetec.ExpressionEvaluator.EvalFunctions
        Return eval.UnCamelCase(str)
    End Function

    Public Shared Function ConvertToCamelCase(ByVal str As String) As String
        Dim eval As New Cybetec.ExpressionEvaluator.EvalFunctions
        Return eval.CamelCase(str)
    End Function

    Public Shared Function MD5(ByVal [value] As String) As Byte()
        Dim eval As New Cybetec.ExpressionEvaluator.EvalFunctions
        Return eval.MD5([value])
    End Function

    ''' <summary>
    ''' Encodes the bytes from MD5 with Base64Encode, giving a short text form of the hash.
    ''' </summary>
    Public Shared Function MD5String(ByVal [value] As String) As String
        Dim eval As New Cybetec.ExpressionEvaluator.EvalFunctions
        Return eval.Base64Encode(MD5([value]))
    End Function

    Public Shared Function Base64Encode(ByVal [value] As Byte()) As String
        Dim eval As New Cybetec.ExpressionEvaluator.EvalFunctions
        Return eval.Base64Encode([value])
    End Function

#End Region

    ''' <summary>
    ''' Cuts text into pieces of len characters joined by separator, with no separator after the
    ''' last piece. Example: "abcdefg", 3, "|" gives "abc|def|g", and "abcdef" gives "abc|def". len
    ''' must be positive; empty text gives "".
    ''' </summary>
    Public Shared Function BreakAtWidth(ByVal text As String, ByVal len As Integer, ByVal separator As String) As String
        Dim sb As New Text.StringBuilder
        For i As Integer = 0 To text.Length - 1 Step len
            If (i + len >= text.Length) Then
                sb.Append(text.Substring(i))
            Else
                sb.Append(text.Substring(i, len))
                sb.Append(separator)
            End If
        Next
        Return sb.ToString
    End Function

#Region "Escape"

    ''' <summary>
    ''' Maps a string to letters, digits, "_" and "-" only. Letters, digits and "_" stay, and each
    ''' other printable ASCII character becomes "-" plus one letter. Control characters and code 127
    ''' are dropped. Characters outside ASCII are first replaced by ASCIIEncoding's substitute
    ''' character and then escaped like it.
    ''' </summary>
    Public Shared Function EscapePrintable(ByVal str As String) As String
        Dim ascencoding As System.Text.ASCIIEncoding = System.Text.ASCIIEncoding.ASCII
        Dim bytes() As Byte = ascencoding.GetBytes(str)
        ' Each input byte produces at most two output bytes, so the array is always large enough.
        Dim result(bytes.Length * 2) As Byte '' Every character can be at most 2 characters long unless both digits, then it's 1.
        Dim d As Integer = 0
        For Each c As Byte In bytes
            If ((c >= 48) And (c <= 57)) Or _
                ((c >= 65) And (c <= 90)) Or _
                ((c >= 97) And (c <= 122)) Or _
                (c = Asc("_")) Then
                result(d) = c
                d += 1
            ElseIf ((c >= 32) And (c <= 47)) Then
                ' Codes 32–47 map to "-A" through "-P": a space becomes "-A" and "." (46) becomes
                ' "-O". A "-" in the input (45) becomes "-N", so every "-" in the output starts an
                ' escape pair and distinct inputs give distinct outputs.
                result(d) = CByte(Asc("-"c))
                result(d + 1) = CByte(Asc("A"c) + c - 32)
                d += 2
            ElseIf ((c >= 58) And (c <= 64)) Then
                ' Codes 58–64 map to "-Q" through "-W", so ":" becomes "-Q".
                result(d) = CByte(Asc("-"c))
                result(d + 1) = CByte(Asc("Q"c) + c - 58)
                d += 2
            ElseIf ((c >= 91) And (c <= 94)) Or _
                (c = 96) Then
                ' Codes 91–94 map to "-a" through "-d", and the backtick (96) maps to "-f". "-e"
                ' is never produced, because 95 ("_") is kept as is.
                result(d) = CByte(Asc("-"c))
                result(d + 1) = CByte(Asc("a"c) + c - 91)
                d += 2
            ElseIf ((c >= 123) And (c <= 126)) Then
                ' Codes 123–126 map to "-g" through "-j", so "~" becomes "-j".
                result(d) = CByte(Asc("-"c))
                result(d + 1) = CByte(Asc("g"c) + c - 123)
                d += 2
            End If
        Next
        EscapePrintable = ascencoding.GetString(result, 0, d)
    End Function

    ''' <summary>
    ''' This is for text placed inside single quotes in script. Only the backslash, quote, CR
    ''' and LF are changed.
    ''' </summary>
    Public Shared Function EscapeJSLiteral(ByVal text As String) As String
        ' Example: it's becomes it\'s, and a CR LF pair becomes \r\n. Double quotes and all other
        ' characters pass through unchanged.
        Dim sb As New StringBuilder
        For Each c As Char In text
            Select Case c
                Case "\"c : sb.Append("\\")
                Case "'"c : sb.Append("\'")
                Case vbCr : sb.Append("\r")
                Case vbLf : sb.Append("\n")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString
    End Function

#End Region

    Public Class BrowserSupport
        Public Enum TransparentPNGTypes
            None
            Full
            Filter
        End Enum

        ''' <summary>
        ''' Reads the current request rather than the context argument. IE 5.5 and 6 get Filter when
        ''' ActiveX controls are enabled and None otherwise. Later IE versions get Full, a browser
        ''' Type starting with "MOZILLA" gets Full, and anything else gets None.
        ''' </summary>
        Public Shared Function TransparentPNG(ByVal context As PortalData.DataContext) As TransparentPNGTypes
            If PortalHelper.IsIE55OrLater(System.Web.HttpContext.Current.Request) Then
                If PortalHelper.IsIE55Or6(System.Web.HttpContext.Current.Request) Then
                    If System.Web.HttpContext.Current.Request.Browser.ActiveXControls Then
                        Return TransparentPNGTypes.Filter
                    Else
                        Return TransparentPNGTypes.None
                    End If
                Else
                    Return TransparentPNGTypes.Full
                End If
            ElseIf (System.Web.HttpContext.Current.Request.Browser.Type.Length >= 7) AndAlso (System.Web.HttpContext.Current.Request.Browser.Type.ToUpper.Substring(0, 7) = "MOZILLA") Then
                Return TransparentPNGTypes.Full
            End If
            Return TransparentPNGTypes.None
        End Function
    End Class

#End Region

#Region "Caching"

    ''' <summary>
    ''' Reads the item's "Cache_", "CacheDuration_", "CacheUser_", "CacheSite_", "CacheCulture_",
    ''' "CacheSession_" and "CacheExpression_" settings, each suffixed with the cache name. It
    ''' builds a key from them and stores or reads objects in the ASP.NET application cache while
    ''' locking that cache. AddAdminFields exposes the same setting names as editable fields.
    ''' </summary>
    Class Cache
        Public Const Tracing As Boolean = False
        Private m_cacheFieldSubGroup As FieldSubGroup
        Private m_cacheName As String
        ''' <summary>
        ''' True when always cacheable or when the item's "Cache_&lt;name&gt;" setting is on.
        ''' CacheObject and CacheFilename do nothing while it is False.
        ''' </summary>
        Public Cacheable As Boolean = False
        Public AlwaysCacheable As Boolean = False
        Private m_cacheDuration As Integer
        Private m_cachePriority As System.Web.Caching.CacheItemPriority = System.Web.Caching.CacheItemPriority.Normal
        Private m_cacheID As String
        ''' <summary>
        ''' Supplies the item settings plus the site, culture, data item and expression values that
        ''' go into keys.
        ''' </summary>
        Private Context As PortalData.DataContext
        Private ScopeUser As Boolean
        Private ScopeSite As Boolean
        Private ScopeCulture As Boolean
        Private ScopeSession As Boolean
        Private m_trace As PortalTrace = Nothing

        Property FieldSubGroup() As FieldSubGroup
            Get
                Return m_cacheFieldSubGroup
            End Get
            Set(ByVal value As FieldSubGroup)
                m_cacheFieldSubGroup = value
            End Set
        End Property

        Property Name() As String
            Get
                Return m_cacheName
            End Get
            Set(ByVal value As String)
                m_cacheName = value
            End Set
        End Property

        Property Duration() As Integer
            Get
                Return m_cacheDuration
            End Get
            Set(ByVal value As Integer)
                m_cacheDuration = value
            End Set
        End Property

        Property Priority() As System.Web.Caching.CacheItemPriority
            Get
                Return m_cachePriority
            End Get
            Set(ByVal value As System.Web.Caching.CacheItemPriority)
                m_cachePriority = value
            End Set
        End Property

        ReadOnly Property KeepForTimeSpan() As TimeSpan
            Get
                ' A Duration of 0 turns sliding expiration off; with NoAbsoluteExpiration the
                ' entry then stays until it is evicted or its dependency changes. Otherwise a
                ' Duration of 20 gives a 20-minute sliding window.
                If m_cacheDuration = 0 Then Return System.Web.Caching.Cache.NoSlidingExpiration
                Return TimeSpan.FromMinutes(m_cacheDuration)
            End Get
        End Property

        ''' <summary>
        ''' The key is built on the first read and stored in m_cacheID; later reads return that
        ''' stored key whatever objType and objName they pass. Format: "CID:&lt;type
        ''' name&gt;:&lt;objName&gt;", then optional ":s=" site, ":c=" culture, ":u=" user name,
        ''' ":n=" session ID, ":d=" data item ID and ":e=" evaluated expression. Example: type
        ''' DataSet, name "menu" and per-user scope give "CID:DataSet:menu:u=" plus the identity
        ''' name.
        ''' </summary>
        Default ReadOnly Property CacheID(ByVal objType As Type, ByVal objName As String) As String
            Get
                If m_cacheID = "" Then
                    Dim expr As Object
                    Dim idBuilder As New System.Text.StringBuilder
                    idBuilder.Append("CID:")
                    idBuilder.Append(objType.Name)
                    idBuilder.Append(":")
                    idBuilder.Append(objName)
                    If ScopeSite Then
                        idBuilder.Append(":s=")
                        idBuilder.Append(Context.Site.SiteInfo.QualifiedName(Nothing))
                    End If
                    If ScopeCulture Then
                        idBuilder.Append(":c=")
                        idBuilder.Append(CStr(Context.SessionContext.Selectors("Culture").Value(Nothing)))
                    End If
                    If ScopeUser Then
                        idBuilder.Append(":u=")
                        idBuilder.Append(System.Web.HttpContext.Current.User.Identity.Name)
                    End If
                    If ScopeSession Then
                        idBuilder.Append(":n=")
                        ' HttpContext.Current.Session is read directly, so per-session scope needs
                        ' session state for the request.
                        idBuilder.Append(System.Web.HttpContext.Current.Session.SessionID)
                    End If
                    If Not Context.DataItem Is Nothing Then
                        idBuilder.Append(":d=")
                        idBuilder.Append(Context.DataItem.ItemID)
                    End If
                    ' The per-value expression is evaluated as portal script against the context,
                    ' so the key changes with whatever that script returns.
                    expr = Context.Item.Value("CacheExpression_" & m_cacheName)
                    If expr <> "" Then
                        idBuilder.Append(":e=")
                        idBuilder.Append(PortalScript.PortalScriptedValue.EvalToString(CStr(expr), Context, Nothing, Nothing, Nothing))
                    End If
                    m_cacheID = idBuilder.ToString()
                End If
                Return m_cacheID
            End Get
        End Property

        ''' <summary>
        ''' Scope flags and Duration are read only when caching is enabled; otherwise the flags stay
        ''' False and Duration stays 0. When caching is on but the duration setting is absent,
        ''' Duration defaults to 20 minutes.
        ''' </summary>
        Sub New(ByVal dataContext As PortalData.DataContext, ByVal cacheName As String, ByVal cacheFieldSubGroup As FieldSubGroup, ByVal alwaysCache As Boolean)
            m_cacheName = cacheName
            m_cacheFieldSubGroup = cacheFieldSubGroup
            Context = dataContext
            AlwaysCacheable = alwaysCache
            If alwaysCache Then
                Cacheable = True
            Else
                Cacheable = (dataContext.Item.ItemSettings.GetBooleanSetting("Cache_" & cacheName, False) <> 0)
            End If
            If Cacheable Then
                Duration = dataContext.Item.ItemSettings.GetIntSetting("CacheDuration_" & cacheName, 20)
                ScopeUser = (dataContext.Item.ItemSettings.GetBooleanSetting("CacheUser_" & cacheName, False) <> 0)
                ScopeSite = (dataContext.Item.ItemSettings.GetBooleanSetting("CacheSite_" & cacheName, False) <> 0)
                ScopeCulture = (dataContext.Item.ItemSettings.GetBooleanSetting("CacheCulture_" & cacheName, False) <> 0)
                ScopeSession = (dataContext.Item.ItemSettings.GetBooleanSetting("CacheSession_" & cacheName, False) <> 0)
            End If
        End Sub

        ''' <summary>
        ''' "Perform Caching" is offered only when caching is optional. The duration and scope
        ''' fields appear only once caching is already on. fieldlist must be an ArrayList, because
        ''' it is cast to one for the scriptable "Per Value" choice.
        ''' </summary>
        Public Sub AddAdminFields(ByVal fieldlist As System.Collections.IList)
            If Not AlwaysCacheable Then
                fieldlist.Add(New PortalFieldBoolean(Context.Item, "Cache_" & m_cacheName, New FieldDescriptor(m_cacheFieldSubGroup, "Perform Caching", 0), False, True, Nothing))
            End If
            If Cacheable Then
                fieldlist.Add(New PortalFieldInteger(Context.Item, "CacheDuration_" & m_cacheName, New FieldDescriptor(m_cacheFieldSubGroup, "Duration (Minutes)", 10), 8, False, False))
                fieldlist.Add(New PortalFieldBoolean(Context.Item, "CacheUser_" & m_cacheName, New FieldDescriptor(m_cacheFieldSubGroup, "Per User", 30), False, False, Nothing))
                fieldlist.Add(New PortalFieldBoolean(Context.Item, "CacheSite_" & m_cacheName, New FieldDescriptor(m_cacheFieldSubGroup, "Per Site", 10), False, False, Nothing))
                fieldlist.Add(New PortalFieldBoolean(Context.Item, "CacheCulture_" & m_cacheName, New FieldDescriptor(m_cacheFieldSubGroup, "Per Culture", 20), False, False, Nothing))
                fieldlist.Add(New PortalFieldBoolean(Context.Item, "CacheSession_" & m_cacheName, New FieldDescriptor(m_cacheFieldSubGroup, "Per Session", 40), False, False, Nothing))
                PortalData.DataCollection.CreateScriptableChoice(CType(fieldlist, ArrayList), Context.Item, "CacheExpression_" & m_cacheName, New FieldDescriptor(m_cacheFieldSubGroup, "Per Value", 40), Context, False, Nothing, False)
            End If
        End Sub

        Public Sub CacheObject(ByVal objName As String, ByVal t As Type, ByVal obj As Object, Optional ByVal client As System.Net.WebClient = Nothing, Optional ByVal dependancies As System.Collections.ICollection = Nothing)
            CacheObject(CacheID(t, objName), obj, client, dependancies)
        End Sub

        ''' <summary>
        ''' The entry gets a sliding expiration of Duration minutes, unless client holds a parseable
        ''' Expires header. Then it expires absolutely after the gap between that response's Expires
        ''' and Date headers, measured from now, so the remote clock's offset does not matter.
        ''' Example: Expires five minutes after Date caches for five minutes. Cache.Add keeps an
        ''' existing entry under the same key instead of replacing it.
        ''' </summary>
        Public Sub CacheObject(ByVal cacheKey As String, ByVal obj As Object, Optional ByVal client As System.Net.WebClient = Nothing, Optional ByVal dependancies As System.Collections.ICollection = Nothing)
            If Not Cacheable Then Exit Sub
            SyncLock System.Web.HttpContext.Current.Cache
                Dim expires As System.DateTime = System.Web.Caching.Cache.NoAbsoluteExpiration
                Dim sliding As TimeSpan = KeepForTimeSpan
                If Not client Is Nothing Then
                    Dim resstsexpires As String = client.ResponseHeaders("Expires")
                    If Not resstsexpires Is Nothing Then
                        Dim resexpires As Date
                        If Date.TryParse(resstsexpires, resexpires) Then
                            ' The Date header is converted with CDate; if it is missing or
                            ' unparseable, the exception leaves the method.
                            expires = Date.Now.Add(resexpires.Subtract(CDate(client.ResponseHeaders("Date"))))
                            sliding = System.Web.Caching.Cache.NoSlidingExpiration
                        End If
                    End If
                End If
                Dim dependency As System.Web.Caching.CacheDependency = Nothing
                ' dependancies holds file paths. An empty collection adds no dependency.
                If Not dependancies Is Nothing AndAlso dependancies.Count > 0 Then
                    Dim files(dependancies.Count - 1) As String
                    dependancies.CopyTo(files, 0)
                    dependency = New System.Web.Caching.CacheDependency(files)
                End If
                ' A caller-set RemovedCallback is registered directly, so CacheRemoved, its trace
                ' and the Removed event run only when no callback is set.
                Dim callback As System.Web.Caching.CacheItemRemovedCallback = RemovedCallback
                If callback Is Nothing Then
                    callback = AddressOf CacheRemoved
                End If
                System.Web.HttpContext.Current.Cache.Add(cacheKey, obj, dependency, expires, sliding, Priority, callback)
            End SyncLock
        End Sub

        Public Property RemovedCallback() As System.Web.Caching.CacheItemRemovedCallback
            Get
                Return m_removedCallback
            End Get
            Set(ByVal Value As System.Web.Caching.CacheItemRemovedCallback)
                m_removedCallback = Value
            End Set
        End Property
        Private m_removedCallback As System.Web.Caching.CacheItemRemovedCallback

        Public Event Removed(ByVal sender As Object, ByVal args As CacheItemRemovedEventArgs)
        ''' <summary>
        ''' Traces when m_trace is set, forwards to RemovedCallback if present, then raises Removed
        ''' with the value and reason.
        ''' </summary>
        Private Sub CacheRemoved(ByVal key As String, ByVal value As Object, ByVal reason As System.Web.Caching.CacheItemRemovedReason)
            If m_trace IsNot Nothing Then
                m_trace.Trace(PortalTrace.TraceTypeCache, "CacheRemoved", key, PortalHelper.DumpToString(value), Nothing)
            End If
            If Not RemovedCallback Is Nothing Then
                RemovedCallback.Invoke(key, value, reason)
            End If
            RaiseEvent Removed(Me, New CacheItemRemovedEventArgs(value, reason))
        End Sub

        ''' <summary>
        ''' Carries the removed value and the removal reason from ASP.NET to Removed handlers.
        ''' </summary>
        Class CacheItemRemovedEventArgs
            Inherits EventArgs

            Sub New(ByVal removedValue As Object, ByVal reason As System.Web.Caching.CacheItemRemovedReason)
                Value = removedValue
                RemovedReason = reason
            End Sub

            Property RemovedReason() As System.Web.Caching.CacheItemRemovedReason
                Get
                    Return m_reason
                End Get
                Set(ByVal value As System.Web.Caching.CacheItemRemovedReason)
                    m_reason = value
                End Set
            End Property
            Private m_reason As System.Web.Caching.CacheItemRemovedReason

            Property Value() As Object
                Get
                    Return m_value
                End Get
                Set(ByVal newValue As Object)
                    m_value = newValue
                End Set
            End Property
            Private m_value As Object

        End Class
        ''' <summary>
        ''' The lookup is traced either way. On a miss, obj is left unchanged and False is returned.
        ''' </summary>
        Public Function CheckObjectCache(ByVal objName As String, ByVal t As Type, ByRef obj As Object) As Boolean
            SyncLock System.Web.HttpContext.Current.Cache
                Dim myCacheID As String = CacheID(t, objName)
                Dim cachedObj As Object = System.Web.HttpContext.Current.Cache(myCacheID)
                PortalTrace.Current.Trace(PortalTrace.TraceTypeCache, "CacheCheck", myCacheID, PortalHelper.DumpToString(cachedObj), Nothing)
                If Not cachedObj Is Nothing Then
                    obj = cachedObj
                    Return True
                End If
            End SyncLock
            Return False
        End Function

        ''' <summary>
        ''' Shared form for callers that already hold a key, such as one built earlier by CacheID.
        ''' </summary>
        Public Shared Function CheckObjectCache(ByVal id As String, ByRef obj As Object) As Boolean
            SyncLock System.Web.HttpContext.Current.Cache
                Dim cachedObj As Object = System.Web.HttpContext.Current.Cache(id)
                PortalTrace.Current.Trace(PortalTrace.TraceTypeCache, "CacheCheck", id, PortalHelper.DumpToString(cachedObj), Nothing)
                If Not cachedObj Is Nothing Then
                    obj = cachedObj
                    Return True
                End If
            End SyncLock
            Return False
        End Function

        Public Sub ClearCache(ByVal objName As String, ByVal t As Type)
            SyncLock System.Web.HttpContext.Current.Cache
                PortalTrace.Current.Trace(PortalTrace.TraceTypeCache, "CacheClear", CacheID(t, objName), Nothing, Nothing)
                System.Web.HttpContext.Current.Cache.Remove(CacheID(t, objName))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Stores obj with a dependency on filename, so the entry is dropped when the file changes.
        ''' Priority and RemovedCallback are not used here: priority is always Normal and no removal
        ''' callback is registered.
        ''' </summary>
        Public Sub CacheFilename(ByVal filename As String, ByVal t As Type, ByVal obj As Object)
            If Not Cacheable Then Exit Sub
            SyncLock System.Web.HttpContext.Current.Cache
                Dim expires As DateTime = System.Web.Caching.Cache.NoAbsoluteExpiration
                Dim sliding As TimeSpan = KeepForTimeSpan
                PortalTrace.Current.Trace(PortalTrace.TraceTypeCache, "CacheObjectFilename", CacheID(t, filename), PortalHelper.DumpToString(obj), Nothing)
                System.Web.HttpContext.Current.Cache.Add(CacheID(t, filename), obj, New System.Web.Caching.CacheDependency(filename), expires, sliding, System.Web.Caching.CacheItemPriority.Normal, Nothing)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns False on a miss without touching obj. Leaving the SyncLock by either Return
        ''' releases the lock.
        ''' </summary>
        Public Function CheckFilenameCache(ByVal filename As String, ByVal t As Type, ByRef obj As Object) As Boolean
            SyncLock System.Web.HttpContext.Current.Cache
                Dim cachedObj As Object = System.Web.HttpContext.Current.Cache(CacheID(t, filename))
                PortalTrace.Current.Trace(PortalTrace.TraceTypeCache, "CacheCheckFilename", CacheID(t, filename), PortalHelper.DumpToString(cachedObj), Nothing)
                If Not cachedObj Is Nothing Then
                    obj = cachedObj
                    Return True
                End If
                Return False
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Keeps byte content in a temp file whose lifetime is tied to an entry in the ASP.NET cache.
    ''' Each file gets the ID "&lt;cacheID&gt;_&lt;n&gt;" from a per-cacheID counter kept in
    ''' application state. When the cache entry expires or is evicted, the file is deleted and the
    ''' caller's RemoveCallback runs; Remove() deletes the file directly. Instances are found again
    ''' with Lookup using UniqueCacheID.
    ''' </summary>
    Class CachedTempFile
        Private Class FileList
            Public m_nextID As Integer = 0
            ReadOnly Property NextID() As Integer
                Get
                    ' Locking the instance makes the read-and-increment atomic, so concurrent
                    ' requests never receive the same number.
                    SyncLock Me
                        Dim id As Integer = m_nextID
                        m_nextID += 1
                        Return id
                    End SyncLock
                End Get
            End Property
        End Class

        Private Shared ReadOnly Property GlobalFileList(ByVal cacheID As String) As FileList
            Get
                ' The type lock makes check-and-create atomic, so only one FileList is stored per
                ' cacheID and ClearGarbage runs once for it per application lifetime. Files left
                ' under the same cacheID by an earlier run are deleted before numbering restarts
                ' at 0, so new names cannot collide with them.
                SyncLock GetType(CachedTempFile)
                    '' Get Value
                    Dim varName As String = "CachedTempFile.GlobalFileList." & cacheID
                    Dim result As FileList = CType(HttpContext.Current.Application(varName), FileList)
                    If result Is Nothing Then
                        ClearGarbage(cacheID)
                        result = New FileList
                        HttpContext.Current.Application(varName) = result
                    End If
                    Return result
                End SyncLock
            End Get
        End Property

        Private Shared Function GetTempDirectory() As String
            Dim tempPath As String = System.IO.Path.GetTempPath()
            ' Files live in Cybetec\TempCache under the system temp folder, in a folder named
            ' after the adjusted application path with "/" replaced by "$". Different applications
            ' on one machine therefore use different folders.
            Return tempPath & "Cybetec\TempCache\" & PortalSiteBase.AdjustedApplicationPath(False).Replace("/"c, "$"c)
        End Function

        Private Shared Sub ClearGarbage(ByVal cacheID As String)
            ''We may have started gone and come back, so find all our previous garbage (if any) and get rid of it.
            Dim TempDirectory As String = GetTempDirectory()
            System.IO.Directory.CreateDirectory(TempDirectory)
            ' The pattern matches the "<cacheID>_<n>.tmp" names built by GetUniqueFilename.
            Dim searchpattern As String = cacheID & "_*.tmp"
            Dim files() As String = System.IO.Directory.GetFiles(TempDirectory, searchpattern)
            For Each garbageFile As String In files
                System.IO.File.Delete(garbageFile)
            Next
        End Sub

        Private Shared Function CreateUniqueFileID(ByVal cacheID As String) As Integer
            Return GlobalFileList(cacheID).NextID
        End Function

        Private Shared Function GetUniqueFilename(ByVal id As String) As String
            Dim TempDirectory As String = GetTempDirectory()
            Return TempDirectory & "\" & id & ".tmp"
        End Function

        Private Function GetUniqueFilename() As String
            Return GetUniqueFilename(UniqueCacheID)
        End Function

        Protected m_filename As String
        Protected m_uniqueFileID As Integer
        Protected m_uniqueCacheID As String
        Private m_callback As RemoveCallback
        ''' <summary>
        ''' Removals from Remove() and SetDuration arrive with reason Removed and are ignored here,
        ''' since those paths handle the file themselves. Expiry, eviction or a dependency change
        ''' deletes the file and notifies m_callback.
        ''' </summary>
        Public Sub OnRemoveCallback(ByVal key As String, ByVal value As Object, ByVal reason As System.Web.Caching.CacheItemRemovedReason)
            If reason <> System.Web.Caching.CacheItemRemovedReason.Removed Then
                System.IO.File.Delete(Filename)
                Filename = Nothing
                If Not m_callback Is Nothing Then
                    m_callback(Me, reason)
                End If
            End If
        End Sub

        Private Sub New(ByVal cacheID As String)
            ''Create a new temporary file for this item.
            UniqueFileID = CreateUniqueFileID(cacheID)
            ' Example: cacheID "img" with its counter at 3 gives UniqueCacheID "img_3" and a file
            ' named img_3.tmp in the temp folder.
            UniqueCacheID = cacheID & "_" & UniqueFileID.ToString()
            Filename = GetUniqueFilename()
        End Sub

        Private Sub New(ByVal cacheID As String, ByVal duration As TimeSpan, ByVal callback As RemoveCallback)
            Me.New(cacheID)

            ''Create a tie to our cache when it's removed, also delete the file then
            ''Don't use absolute expiration, rather rely on sliding experation.
            ''just use sliding expiration
            Cache = HttpContext.Current.Cache
            ' NotRemovable keeps the entry from being evicted under memory pressure. The file
            ' therefore lives until the sliding duration passes with no access to the entry.
            Cache.Add(UniqueCacheID, Me, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, duration, System.Web.Caching.CacheItemPriority.NotRemovable, AddressOf OnRemoveCallback)

            m_callback = callback
        End Sub

        ''' <summary>
        ''' Copies stream from its current position to the end in 16384-byte chunks. The temp file
        ''' is closed even if reading fails, and the input stream is left open.
        ''' </summary>
        Sub New(ByVal baseCacheID As String, ByVal duration As TimeSpan, ByVal stream As System.IO.Stream, ByVal callback As RemoveCallback)
            Me.New(baseCacheID, duration, callback)

            '' Dump the property bags.
            Dim tmpFile As New System.IO.FileStream(Filename, System.IO.FileMode.Create) ''Recreates file with permissions of dirctory (?)
            Dim buffer() As Byte = New Byte(16384) {}
            Try
                Dim count As Integer = stream.Read(buffer, 0, 16384)
                While count > 0
                    tmpFile.Write(buffer, 0, count)
                    count = stream.Read(buffer, 0, 16384)
                End While
            Finally
                tmpFile.Close()
            End Try
        End Sub

        Sub New(ByVal baseCacheID As String, ByVal duration As TimeSpan, ByVal bytes() As Byte, ByVal callback As RemoveCallback)
            ' The cache entry is registered by the chained constructor before the bytes are
            ' written.
            Me.New(baseCacheID, duration, callback)

            ''Dump the property bags.
            System.IO.File.WriteAllBytes(Filename, bytes)
        End Sub

        ''' <summary>
        ''' Registers no cache entry, so Cache stays Nothing and only Remove() deletes the file.
        ''' </summary>
        Sub New(ByVal baseCacheID As String, ByVal bytes() As Byte)
            Me.New(baseCacheID)

            ''Dump the property bags.
            System.IO.File.WriteAllBytes(Filename, bytes)
        End Sub

        Public Function GetBytes() As Byte()
            ' Throws once the file is gone, including after removal has set Filename to Nothing.
            GetBytes = System.IO.File.ReadAllBytes(Filename)
        End Function

        Public Function GetSize() As Long
            ' Returns 0 when the file is missing or Filename is Nothing.
            Try
                Dim fi As New System.IO.FileInfo(Filename)
                Return fi.Length
            Catch
                Return 0
            End Try
        End Function

        Public Property Filename() As String
            Get
                Return m_filename
            End Get
            Set(ByVal value As String)
                m_filename = value
            End Set
        End Property

        Public Property UniqueFileID() As Integer
            Get
                Return m_uniqueFileID
            End Get
            Set(ByVal value As Integer)
                m_uniqueFileID = value
            End Set
        End Property

        Public Property UniqueCacheID() As String
            Get
                Return m_uniqueCacheID
            End Get
            Set(ByVal value As String)
                m_uniqueCacheID = value
            End Set
        End Property

        Public Property Cache() As System.Web.Caching.Cache
            Get
                Return m_cache
            End Get
            Set(ByVal value As System.Web.Caching.Cache)
                m_cache = value
            End Set
        End Property
        Private m_cache As System.Web.Caching.Cache

        ''' <summary>
        ''' Removing the cache entry first fires OnRemoveCallback with reason Removed, which skips
        ''' deletion; the file is then deleted here. Clearing Filename makes later calls skip the
        ''' delete.
        ''' </summary>
        Public Sub Remove()
            ''Inhibit firing removal callbacks.
            If Not Cache Is Nothing Then
                SyncLock Cache
                    If UniqueCacheID <> "" Then HttpContext.Current.Cache.Remove(UniqueCacheID)
                End SyncLock
            End If
            If Filename <> "" Then System.IO.File.Delete(Filename)
            Filename = Nothing
        End Sub

        ''' <summary>
        ''' Re-registers the entry with a new sliding duration. The re-added entry uses Normal
        ''' priority, so unlike the original it can be evicted under memory pressure.
        ''' </summary>
        Public Sub SetDuration(ByVal duration As TimeSpan)
            SyncLock HttpContext.Current.Cache
                HttpContext.Current.Cache.Remove(UniqueCacheID)
                HttpContext.Current.Cache.Add(UniqueCacheID, Me, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, duration, System.Web.Caching.CacheItemPriority.Normal, AddressOf OnRemoveCallback)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns Nothing when no entry has that key. An entry of another type makes CType throw.
        ''' </summary>
        Public Shared Function Lookup(ByVal lookupID As String) As CachedTempFile
            SyncLock HttpContext.Current.Cache
                Dim tempfile As CachedTempFile = CType(HttpContext.Current.Cache(lookupID), CachedTempFile)
                Return tempfile
            End SyncLock
        End Function

        ''' <summary>
        ''' Signature of the callback passed to the constructors; it receives the instance and the
        ''' cache's removal reason.
        ''' </summary>
        Public Delegate Sub RemoveCallback(ByVal sender As Object, ByVal reason As System.Web.Caching.CacheItemRemovedReason)
    End Class

#End Region

End Class

#End Region
