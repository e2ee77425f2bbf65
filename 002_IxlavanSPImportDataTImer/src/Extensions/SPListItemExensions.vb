Imports Microsoft.SharePoint
Imports System.Xml

Namespace Extensions
    Public Module SPListItemExensions
        ''' <summary>
        ''' Gets the value of an item with the specified field name.
        ''' </summary>
        ''' <typeparam name="T">The type of the value.</typeparam>
        ''' <param name="item">The list item.</param>
        ''' <param name="fieldName">Name of the field containing the value.</param>
        ''' <returns>The value of the field.</returns>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function TryGetValue(Of T)(ByVal item As SPListItem, ByVal fieldName As String) As T
            ' Any failure, such as a missing field or a failed cast, returns the default of T
            ' instead of throwing.
            Try
                Dim value = item(fieldName)
                If value IsNot Nothing Then
                    ' Guid and lookup values are turned into strings before the cast, so they can
                    ' only be read as String; any other T fails the cast and returns the default.
                    If TypeOf value Is System.Guid Then
                        Dim result As Object = value.ToString()
                        Return CType(result, T)
                    ElseIf TypeOf value Is SPFieldLookupValue Then
                        Dim result As Object = value.ToString()
                        Return CType(result, T)
                    End If
                    Return CType(value, T)
                End If
                ' The default of T is 0 for numbers, False for Boolean and Nothing for references,
                ' so an empty field and a failed read look the same.
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gets the value of an item with the specified field id.
        ''' </summary>
        ''' <typeparam name="T">The type of the value.</typeparam>
        ''' <param name="item">The list item.</param>
        ''' <param name="fieldId">The ID of the field containing the value.</param>
        ''' <returns>The value of the field.</returns>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function TryGetValue(Of T)(ByVal item As SPListItem, ByVal fieldId As Guid) As T
            Try
                ' Unlike the name overload, Guid and lookup values get no string conversion here.
                Dim value = item(fieldId)
                If value IsNot Nothing Then
                    Return CType(value, T)
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gets the value of an item with the specified field 
        ''' </summary>
        ''' <typeparam name="T">The type of the value.</typeparam>
        ''' <param name="item">The list item.</param>
        ''' <param name="fieldIndex">The index of the field containing the value.</param>
        ''' <returns>The value of the item at the specified index.</returns>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function TryGetValue(Of T)(ByVal item As SPListItem, ByVal fieldIndex As Integer) As T
            Try
                Dim value = item(fieldIndex)
                If value IsNot Nothing Then
                    Return CType(value, T)
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gets the latest major version of a document. If this is the first version of the document, it gets that version.
        ''' </summary>
        ''' <param name="item">The list item.</param>
        ''' <returns>The latest major version of the document, otherwise the most recent version of the document if _item is the first version of the document.</returns>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function GetMajorVersionFile(ByVal item As SPListItem) As SPFile
            If item.ParentList.EnableVersioning Then
                For i As Integer = 0 To item.Versions.Count - 1
                    ' Val reads the label with a dot as the decimal separator in any culture: "2.0"
                    ' gives 2 = 2 and is a major version, while "2.3" gives 2 ≠ 2.3 and is skipped,
                    ' unless it is the document's only version.
                    If (item.Versions.Item(i).IsCurrentVersion OrElse item.Versions.Item(i).Level = SPFileLevel.Published) AndAlso (CInt(Val(item.Versions.Item(i).VersionLabel)) = Val(item.Versions.Item(i).VersionLabel) OrElse item.Versions.Count = 1) Then
                        ' Index 0 is the current version, whose file is item.File itself; older
                        ' versions are fetched by their label.
                        If i = 0 Then
                            Return item.File
                        Else
                            Return item.File.Versions.GetVersionFromLabel(item.Versions.Item(i).VersionLabel).File
                        End If
                    End If
                Next

            Else
                Return item.File
            End If
            ' With versioning on, Nothing is returned when no version is both published or current
            ' and whole-numbered, and there is more than one version.
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the Absolute Member URL from the item XML.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function FullUrl(ByVal item As SPListItem) As String
            Dim itemDOM = New XmlDocument()
            ' With no resolver, the parser fetches no external DTDs or entities named in the item
            ' XML.
            itemDOM.XmlResolver = Nothing
            itemDOM.LoadXml(item.Xml)
            Dim nsmgr = New XmlNamespaceManager(itemDOM.NameTable)
            ' item.Xml is a rowset z:row element, so the "z" prefix must be bound to
            ' "#RowsetSchema" for the XPath to match.
            nsmgr.AddNamespace("z", "#RowsetSchema")
            ' The returned URL stays URL-encoded. A missing row or attribute throws instead of
            ' returning Nothing.
            Return itemDOM.SelectSingleNode("z:row", nsmgr).Attributes("ows_EncodedAbsUrl").Value
        End Function

    End Module
End Namespace
