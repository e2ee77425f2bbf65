' Stand-in for SharePoint's object model: list items, fields, field values, users, versions and
' files. SharePoint can't run here; this holds only the members that the parts call, working in
' memory. Item values are kept as text, as SharePoint stores them.
Imports Microsoft.SharePoint.Administration

Namespace Microsoft.SharePoint

    Public Class SPListItemCollection
        Inherits SPBaseCollection(Of SPListItem)

        Private ReadOnly _list As SPList

        Friend Sub New(ByVal list As SPList)
            _list = list
        End Sub

        ''' <summary>A new item of the list, saved by its first Update.</summary>
        Public Function Add() As SPListItem
            Return New SPListItem(_list)
        End Function
    End Class

    Public Class SPListItem
        ''' <summary>Values by internal field name.</summary>
        Friend ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal list As SPList)
            _ParentList = list
        End Sub

        ''' <summary>
        ''' Settable here and given by the first Update, unlike SharePoint, where ID is read-only
        ''' and assigned by the server.
        ''' </summary>
        Public Property ID As Integer
        Public ReadOnly Property ParentList As SPList
        Public ReadOnly Property Versions As New SPListItemVersionCollection()
        Public ReadOnly Property File As New SPFile()

        Public ReadOnly Property Fields As SPFieldCollection
            Get
                Return ParentList.Fields
            End Get
        End Property

        Public ReadOnly Property Web As SPWeb
            Get
                Return ParentList.ParentWeb
            End Get
        End Property

        Private ReadOnly Property ServerRelativeUrl As String
            Get
                Return String.Format("{0}/{1}_.000", ParentList.RootFolderUrl, ID)
            End Get
        End Property

        ''' <summary>The web-relative URL of the item.</summary>
        Public ReadOnly Property Url As String
            Get
                Return Web.RelativeUrlOf(ServerRelativeUrl)
            End Get
        End Property

        Public ReadOnly Property Xml As String
            Get
                Dim absoluteUrl As New Uri(Web.Site.HostUrl & ServerRelativeUrl)
                ' Carries only the ows_EncodedAbsUrl attribute, unlike SharePoint, whose row XML
                ' also holds an ows_ attribute for each field value.
                Return <z:row xmlns:z="#RowsetSchema" ows_EncodedAbsUrl=<%= absoluteUrl.AbsoluteUri %>/>.ToString()
            End Get
        End Property

        ''' <summary>By field display name or internal name.</summary>
        Default Public Property Item(ByVal fieldName As String) As Object
            Get
                Return ValueOf(Fields.GetField(fieldName))
            End Get
            Set(ByVal value As Object)
                SetValue(Fields.GetField(fieldName), value)
            End Set
        End Property

        Default Public Property Item(ByVal fieldId As Guid) As Object
            Get
                Return ValueOf(Fields.ById(fieldId))
            End Get
            Set(ByVal value As Object)
                SetValue(Fields.ById(fieldId), value)
            End Set
        End Property

        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return ValueOf(Fields(index))
            End Get
            Set(ByVal value As Object)
                SetValue(Fields(index), value)
            End Set
        End Property

        ''' <summary>
        ''' Always text or Nothing, whatever the field type, unlike SharePoint, which gives a
        ''' DateTime for date fields and a Double for number fields.
        ''' </summary>
        Private Function ValueOf(ByVal field As SPField) As String
            Dim value As String = Nothing
            Values.TryGetValue(field.InternalName, value)
            Return value
        End Function

        Private Sub SetValue(ByVal field As SPField, ByVal value As Object)
            Values(field.InternalName) = If(value Is Nothing, Nothing, value.ToString())
        End Sub

        ''' <summary>Saves the item; the first Update gives it the next ID and its Created time.</summary>
        Public Sub Update()
            ' Only the first call does anything. Later changes already show on the stored item
            ' without Update, and no versions are recorded. The new ID is the highest present plus
            ' one, so deleting the last item lets its ID be used again, unlike SharePoint, which
            ' never reuses an item ID.
            If ID = 0 Then
                ID = If(ParentList.Items.Entries.Count = 0, 0, ParentList.Items.Entries.Max(Function(i) i.ID)) + 1
                Values("Created") = Date.Now.ToString("s")
                ParentList.Items.Entries.Add(Me)
            End If
        End Sub
    End Class

    Public Enum SPFieldType
        Text
        Note
        Number
        DateTime
        Choice
        URL
        User
    End Enum

    Public NotInheritable Class SPBuiltInFieldId
        Public Shared ReadOnly Title As New Guid("fa564e0f-0c70-4ab9-b863-0177e6ddd247")
        Friend Shared ReadOnly Created As New Guid("8c06beca-0777-48f7-91c7-6da68bc07b69")
    End Class

    Public Class SPField
        Friend Sub New(ByVal id As Guid, ByVal title As String, ByVal internalName As String, ByVal type As SPFieldType)
            Me.Id = id
            _Title = title
            _InternalName = internalName
            _Type = type
        End Sub

        Friend ReadOnly Id As Guid
        Public ReadOnly Property Title As String
        Public ReadOnly Property InternalName As String
        Public ReadOnly Property Type As SPFieldType

        Public ReadOnly Property StaticName As String
            Get
                Return InternalName
            End Get
        End Property
    End Class

    Public Class SPFieldCollection
        Inherits SPBaseCollection(Of SPField)

        ''' <summary>By display name; throws when none has it.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal displayName As String) As SPField
            Get
                Return Found(Entries.Find(Function(f) String.Equals(f.Title, displayName, StringComparison.OrdinalIgnoreCase)), displayName)
            End Get
        End Property

        ''' <summary>By display, internal or static name; throws when none has it.</summary>
        Public Function GetField(ByVal strName As String) As SPField
            Return Found(FindByName(strName), strName)
        End Function

        Public Function GetFieldByInternalName(ByVal strName As String) As SPField
            Return Found(FindByInternalName(strName), strName)
        End Function

        ''' <summary>True when a field has that display or internal name.</summary>
        Public Function ContainsField(ByVal fieldName As String) As Boolean
            Return FindByName(fieldName) IsNot Nothing
        End Function

        Private Function FindByName(ByVal name As String) As SPField
            Return If(Entries.Find(Function(f) String.Equals(f.Title, name, StringComparison.OrdinalIgnoreCase)), FindByInternalName(name))
        End Function

        Friend Function FindByInternalName(ByVal name As String) As SPField
            Return Entries.Find(Function(f) String.Equals(f.InternalName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function ById(ByVal id As Guid) As SPField
            Return Found(Entries.Find(Function(f) f.Id = id), id.ToString())
        End Function

        Private Shared Function Found(ByVal field As SPField, ByVal name As String) As SPField
            If field Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range: no field " & name)
            Return field
        End Function
    End Class

    ''' <summary>A link: "url, description".</summary>
    Public Class SPFieldUrlValue
        Public Sub New()
        End Sub

        Public Sub New(ByVal fieldValue As String)
            If String.IsNullOrEmpty(fieldValue) Then Return
            Dim parts As String() = fieldValue.Split(New String() {", "}, 2, StringSplitOptions.None)
            Url = parts(0)
            If parts.Length > 1 Then Description = parts(1)
        End Sub

        Public Property Url As String
        Public Property Description As String

        Public Overrides Function ToString() As String
            Return Url & ", " & Description
        End Function
    End Class

    ''' <summary>
    ''' Has no members here, unlike SharePoint's class, which parses an "id;#value" text into
    ''' LookupId and LookupValue.
    ''' </summary>
    Public Class SPFieldLookupValue
    End Class

    ''' <summary>A user: "id;#name".</summary>
    Public Class SPFieldUserValue
        Private ReadOnly _value As String

        ''' <summary>
        ''' The web argument is ignored and there is no User property, while SharePoint's class
        ''' looks the user up through the web.
        ''' </summary>
        Public Sub New(ByVal web As SPWeb, ByVal id As Integer, ByVal name As String)
            _value = id & ";#" & name
        End Sub

        Public Overrides Function ToString() As String
            Return _value
        End Function
    End Class

    ''' <summary>Columns: ";#a;#b;#".</summary>
    Public Class SPFieldMultiColumnValue
        Private ReadOnly _columns As New List(Of String)

        Public Sub New(ByVal fieldValue As String)
            If fieldValue.Length > 4 Then _columns.AddRange(fieldValue.Substring(2, fieldValue.Length - 4).Split(New String() {";#"}, StringSplitOptions.None))
        End Sub

        ''' <summary>Throws past the last column.</summary>
        Default Public Property Item(ByVal index As Integer) As String
            Get
                Return _columns(index)
            End Get
            Set(ByVal value As String)
                _columns(index) = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return ";#" & String.Join(";#", _columns) & ";#"
        End Function
    End Class

    Public Class SPUser
        Friend Sub New(ByVal id As Integer, ByVal name As String, ByVal loginName As String)
            _ID = id
            _Name = name
            _LoginName = loginName
        End Sub

        Public ReadOnly Property ID As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property LoginName As String

        Public Overrides Function ToString() As String
            Return LoginName
        End Function
    End Class

    Public Class SPUserCollection
        Inherits SPBaseCollection(Of SPUser)
    End Class

    Public Enum SPFileLevel
        Published = 1
        Draft = 2
    End Enum

    Public Class SPListItemVersion
        Friend Sub New(ByVal label As String, ByVal level As SPFileLevel, ByVal isCurrent As Boolean)
            _VersionLabel = label
            _Level = level
            _IsCurrentVersion = isCurrent
        End Sub

        Public ReadOnly Property VersionLabel As String
        Public ReadOnly Property Level As SPFileLevel
        Public ReadOnly Property IsCurrentVersion As Boolean
    End Class

    ''' <summary>Newest first.</summary>
    Public Class SPListItemVersionCollection
        Inherits SPBaseCollection(Of SPListItemVersion)
    End Class

    Public Class SPFile
        Public ReadOnly Property Versions As New SPFileVersionCollection()
    End Class

    Public Class SPFileVersionCollection
        Inherits SPBaseCollection(Of SPFileVersion)

        Public Function GetVersionFromLabel(ByVal versionLabel As String) As SPFileVersion
            Return Entries.Find(Function(v) v.VersionLabel = versionLabel)
        End Function
    End Class

    Public Class SPFileVersion
        Friend ReadOnly VersionLabel As String

        Friend Sub New(ByVal label As String)
            VersionLabel = label
        End Sub

        Public ReadOnly Property File As New SPFile()
    End Class

End Namespace
