' Wraps any object as a leaf portal item whose settings are read from and written to that object
' directly. A DataRow exposes its columns, and any other object exposes its public instance fields
' and properties through reflection. ItemSettings builds a new PortalItemReflectionSettings on
' every access, which keeps only a reference back to the item and reads ContainedObject at each
' call, so replacing the contained object is seen by settings objects already handed out. The item
' has no children and no roles, and Clear and RemoveSetting do nothing.
Imports System.Globalization

Public Class PortalItemReflection
  Inherits PortalItemBase

  Public Sub New(ByVal rep As PortalItemRepositoryReflection, ByVal contained As Object)
    MyBase.New(rep)
    ContainedObject = contained
  End Sub

#Region "Properties"
  Protected Property ContainedObject() As Object
    Get
      Return m_containedObject
    End Get
    Set(ByVal value As Object)
      m_containedObject = value
    End Set
  End Property
  Private m_containedObject As Object = Nothing

  ''' <summary>
  ''' The result is an empty array whatever states are asked for, which matches HasChildren
  ''' returning False.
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
  ''' Every role index reads as an empty string, and assigned values are discarded.
  ''' </summary>
  Public Overrides Property ItemRoles(ByVal which As Integer) As String
    Get
      Return ""
    End Get
    Set(ByVal value As String)

    End Set
  End Property

  ''' <summary>
  ''' Fullfils the settings of this object
  ''' </summary>
  Public Overrides ReadOnly Property ItemSettings() As IPortalItemSettings
    Get
      ' The wrapper holds no data of its own, so a fresh instance per access always reflects the
      ' current contained object.
      Return New PortalItemReflectionSettings(Me)
    End Get
  End Property
#End Region

  Protected Class PortalItemReflectionSettings
    Inherits PortalItemSettings

    Public Sub New(ByVal item As PortalItemReflection)
      m_item = item
    End Sub

    ''' <summary>
    ''' Not supported
    ''' </summary>
    Public Overrides Sub Clear()
      ' Not supported
    End Sub

    ''' <summary>
    ''' Find a setting on the contained object
    ''' </summary>
    Public Overrides Function FindSetting(ByVal Name As String, ByRef Value As Object, Optional ByVal Inherited As Boolean = True, Optional ByVal culture As System.Globalization.CultureInfo = Nothing) As Boolean
      If m_item IsNot Nothing AndAlso m_item.ContainedObject IsNot Nothing Then
        ' Columns take precedence for a DataRow, so a name that is not a column returns False
        ' without falling back to the DataRow's own properties.
        If TypeOf m_item.ContainedObject Is Data.DataRow Then
          If DirectCast(m_item.ContainedObject, DataRow).Table.Columns.Contains(Name) Then
            ' A null cell comes back as DBNull.Value and still counts as found.
            Value = DirectCast(m_item.ContainedObject, DataRow)(Name)
            Return True
          End If
        Else
          ' The match is case-sensitive and includes inherited public members; only the first
          ' member returned is used.
          Dim members As Reflection.MemberInfo() = m_item.ContainedObject.GetType.GetMember(Name, Reflection.MemberTypes.Field Or Reflection.MemberTypes.Property, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
          If members IsNot Nothing AndAlso members.Length > 0 Then
            If TypeOf members(0) Is Reflection.PropertyInfo Then
              Value = DirectCast(members(0), Reflection.PropertyInfo).GetValue(m_item.ContainedObject, Nothing)
              Return True
            ElseIf TypeOf members(0) Is Reflection.FieldInfo Then
              Value = DirectCast(members(0), Reflection.FieldInfo).GetValue(m_item.ContainedObject)
              Return True
            End If
          End If
        End If
      End If
      ' This is reached when there is no item, no contained object, no matching column or no
      ' matching field or property.
      Return False
    End Function

    ''' <summary>
    ''' Returns all the settings on the current item.
    ''' </summary>
    Public Overrides ReadOnly Property Items(Optional ByVal Inherited As Boolean = True) As System.Collections.ICollection
      Get
        ' Nothing, not an empty list, is returned when there is no item or contained object, so
        ' callers must check for it.
        If m_item IsNot Nothing AndAlso m_item.ContainedObject IsNot Nothing Then
          Dim b As New ArrayList
          If TypeOf m_item.ContainedObject Is Data.DataRow Then
            For Each col As DataColumn In DirectCast(m_item.ContainedObject, DataRow).Table.Columns
              b.Add(col.ColumnName)
            Next
          Else
            ' The SupportedMembers filter drops indexed properties, so every listed name names a
            ' field or a property that takes no index arguments.
            Dim members As Reflection.MemberInfo() = m_item.ContainedObject.GetType.FindMembers(Reflection.MemberTypes.Field Or Reflection.MemberTypes.Property, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, AddressOf SupportedMembers, Nothing)
            For Each member As Reflection.MemberInfo In members
              b.Add(member.Name)
            Next
          End If
          Return b
        End If
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' The criteria argument is ignored. For example, a list type's indexed Item property is
    ''' rejected while its Count property passes, and all fields pass.
    ''' </summary>
    Public Function SupportedMembers(ByVal m As System.Reflection.MemberInfo, ByVal critera As Object) As Boolean
      If TypeOf m Is System.Reflection.PropertyInfo Then
        If DirectCast(m, System.Reflection.PropertyInfo).GetIndexParameters.Length > 0 Then
          Return False
        End If
      Else
      End If
      Return True
    End Function

    ''' <summary>
    ''' Not supported
    ''' </summary>
    Public Overrides Sub RemoveSetting(ByVal Name As String, Optional ByVal culture As CultureInfo = Nothing)
      ' Not supported
    End Sub

    ''' <summary>
    ''' Sets a setting on the current item
    ''' </summary>
    Public Overrides Function SetSetting(ByVal Name As String, ByVal Value As Object, Optional ByVal culture As System.Globalization.CultureInfo = Nothing) As Boolean
      If m_item IsNot Nothing AndAlso m_item.ContainedObject IsNot Nothing Then
        ' DeclaredOnly means members inherited from a base class cannot be set here even though
        ' FindSetting reads them, and a DataRow is not treated specially, so its column names are
        ' not settable by name.
        Dim members As Reflection.MemberInfo() = m_item.ContainedObject.GetType.GetMember(Name, Reflection.MemberTypes.Field Or Reflection.MemberTypes.Property, Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.GetField Or Reflection.BindingFlags.GetProperty)
        If members IsNot Nothing AndAlso members.Length > 0 Then
          If TypeOf members(0) Is Reflection.PropertyInfo Then
            ' A read-only property or a value of the wrong type makes SetValue throw, and the
            ' exception propagates instead of returning False.
            DirectCast(members(0), Reflection.PropertyInfo).SetValue(m_item.ContainedObject, Value, Nothing)
            Return True
          ElseIf TypeOf members(0) Is Reflection.FieldInfo Then
            DirectCast(members(0), Reflection.FieldInfo).SetValue(m_item.ContainedObject, Value)
            Return True
          End If
        End If
      End If
      Return False
    End Function

    ''' <summary>
    ''' This is set only by the constructor and may be Nothing, which every member checks before
    ''' use.
    ''' </summary>
    Private m_item As PortalItemReflection = Nothing
  End Class
End Class
