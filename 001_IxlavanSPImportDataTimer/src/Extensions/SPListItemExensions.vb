Imports System.Xml
Imports Microsoft.SharePoint

Namespace Extensions
Public Module SPListItemExensions
         ''' <summary>
         ''' Attempts to retrieve field value.
         ''' </summary>
         ''' <typeparam name="T"></typeparam>
         ''' <param name="item">The extended <see cref="SPListItem"/>.</param>
         ''' <param name="fieldName">Name of the field to query.</param>
         ''' <returns><see cref="Type"/> T.</returns>
         ''' <remarks></remarks>
         <System.Runtime.CompilerServices.Extension()> _
         Public Function TryGetValue(Of T)(ByVal item As SPListItem, ByVal fieldName As String) As T
             ' Any exception, such as a missing field or a failed conversion to T, yields Nothing,
             ' which becomes the default of T (0 or False for value types).
             Try
                 Dim temp = item(fieldName)

                 If temp IsNot Nothing Then
                     ' Guid and lookup values are returned as their string form, so T should be
                     ' String for such fields. Otherwise the conversion fails and Nothing is
                     ' returned.
                     If TypeOf (temp) Is Guid Then
                         Dim strTemp As Object = temp.ToString
                         Return strTemp
                     ElseIf TypeOf (temp) Is SPFieldLookupValue Then
                         Dim strTemp As Object = temp.ToString
                         Return strTemp
                     Else
                         Return temp
                     End If
                 Else
                     Return Nothing
                 End If
             Catch ex As Exception
                 Return Nothing
             End Try
         End Function

        ''' <summary>
        ''' Attempts to retrieve field value.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="item">The extended <see cref="SPListItem"/>.</param>
        ''' <param name="fieldId">Name of the field to query.</param>
        ''' <returns><see cref="Type"/> T.</returns>
        ''' <remarks></remarks>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function TryGetValue(Of T)(ByVal item As SPListItem, ByVal fieldId As Guid) As T
            Try
                Dim temp = item(fieldId)

                If temp IsNot Nothing Then
                    ' Unlike the name overload, this returns the raw value converted to T, with no
                    ' string conversion for Guid or lookup values.
                    Return temp
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Attempts to retrieve field value.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="item">The extended <see cref="SPListItem"/>.</param>
        ''' <param name="fieldIndex">Index of the field to query.</param>
        ''' <returns><see cref="Type"/> T.</returns>
        ''' <remarks></remarks>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function TryGetValue(Of T)(ByVal item As SPListItem, ByVal fieldIndex As Integer) As T
            Try
                Dim temp = item(fieldIndex)

                If temp IsNot Nothing Then
                    Return temp
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the <see cref="SPFile"/> for this <see cref="SPListItem"/>
        ''' </summary>
        ''' <param name="item">The extended <see cref="SPListItem"/>.</param>
        ''' <returns><see cref="SPFile"/></returns>
        ''' <remarks></remarks>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function GetMajorVersionFile(ByVal item As SPListItem) As SPFile
            If item.ParentList.EnableVersioning Then
                For i As Integer = 0 To item.Versions.Count - 1 Step 1
                    ' Accepts only whole-number labels, read with a dot as the decimal separator in
                    ' any culture: "3.0" passes because CInt gives 3, which equals 3.0, while "3.1" fails.
                    If (item.Versions(i).IsCurrentVersion OrElse item.Versions(i).Level = SPFileLevel.Published) AndAlso CInt(Val(item.Versions(i).VersionLabel)) = Val(item.Versions(i).VersionLabel) Then
                        ' At index 0 the item's own File is returned instead of a file version.
                        If i = 0 Then
                            Return item.File
                        Else
                            Return item.File.Versions.GetVersionFromLabel(item.Versions(i).VersionLabel).File
                        End If
                    End If
                Next i
            Else
                Return item.File()
            End If

            ' Reached when versioning is on and no version qualifies.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the absolute URL for this <see cref="SPListItem"/>
        ''' </summary>
        ''' <param name="item">The extended <see cref="SPListItem"/>.</param>
        ''' <returns><see cref="System.String"/></returns>
        ''' <remarks></remarks>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function FullUrl(ByVal item As SPListItem) As String
            Dim xdoc As New XmlDocument
            ' The "z" prefix must be bound to "#RowsetSchema" to match the namespace of the row
            ' element in item.Xml.
            xdoc.LoadXml(item.Xml)
            Dim nmsp As New XmlNamespaceManager(xdoc.NameTable)
            nmsp.AddNamespace("z", "#RowsetSchema")

            Return xdoc.SelectSingleNode("z:row", nmsp).Attributes("ows_EncodedAbsUrl").Value
        End Function
    End Module
End Namespace
