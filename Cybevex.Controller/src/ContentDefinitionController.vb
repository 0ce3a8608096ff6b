Imports Cybevex.Dal
Imports Cybevex.Model
Imports System.Data

Namespace Cybevex.Controller

    ''' <summary>
    ''' Static gateway for content definitions: each read method maps the reader columns
    ''' ContentDefinition_Guid, NameIdentity and Description onto ContentDefinition objects, and
    ''' writes go straight to DataService on DbUtils.Conn.
    ''' </summary>
    Public Class ContentDefinitionController

        ''' <summary>
        ''' Gets the content definition.
        ''' </summary>
        ''' <param name="businessUnitGuid">The business unit unique identifier.</param>
        ''' <param name="id">The id.</param>
        Public Shared Function GetContentDefinition(businessUnitGuid As Guid, id As Guid) As ContentDefinition
            Dim definition As ContentDefinition = Nothing

            ' Only the first row is read, so the function returns Nothing when the id matches no
            ' row, and any further rows are ignored.
            Using dr As IDataReader = DataService.Instance.GetContentDefinition(DbUtils.Conn, id)
                If dr.Read Then
                    definition = New ContentDefinition
                    definition.ContentDefinitionGuid = dr("ContentDefinition_Guid")
                    definition.Name = dr("NameIdentity")
                    definition.Description = dr("Description")
                End If
            End Using

            ' Content items are fetched after End Using has disposed the reader, and only for a
            ' non-empty guid; businessUnitGuid is used solely here, to scope those items.
            If definition IsNot Nothing AndAlso definition.ContentDefinitionGuid <> Guid.Empty Then
                definition.ContentItems = ContentItemController.GetContentItemsByDefinition(businessUnitGuid, definition.ContentDefinitionGuid)
            End If
            Return definition
        End Function

        ''' <summary>
        ''' Gets all content definitions.
        ''' </summary>
        Public Shared Function GetContentDefinitions() As ContentDefinitionCollection
            Dim definitions = New ContentDefinitionCollection
            Dim definition As ContentDefinition

            ' Passes False with empty name and description arguments; an empty result gives an
            ' empty collection, never Nothing.
            Using dr As IDataReader = DataService.Instance.GetContentDefinitions(DbUtils.Conn, False, "", "")
                While dr.Read
                    definition = New ContentDefinition()
                    definition.ContentDefinitionGuid = dr("ContentDefinition_Guid")
                    definition.Name = dr("NameIdentity")
                    definition.Description = dr("Description")
                    definitions.Add(definition)
                End While
            End Using

            Return definitions
        End Function

        ''' <summary>
        ''' Gets all content definitions.
        ''' </summary>
        Public Shared Function GetContentDefinitions(name As String, description As String) As ContentDefinitionCollection
            Dim definitions = New ContentDefinitionCollection
            Dim definition As ContentDefinition

            ' Same call as the parameterless overload, but the caller's name and description go
            ' through as filter arguments.
            Using dr As IDataReader = DataService.Instance.GetContentDefinitions(DbUtils.Conn, False, name, description)
                While dr.Read
                    definition = New ContentDefinition()
                    definition.ContentDefinitionGuid = dr("ContentDefinition_Guid")
                    definition.Name = dr("NameIdentity")
                    definition.Description = dr("Description")
                    definitions.Add(definition)
                End While
            End Using

            Return definitions
        End Function

        ''' <summary>
        ''' Gets all content definitions similar to name.
        ''' </summary>
        Public Shared Function GetContentDefinitions(name As String) As ContentDefinitionCollection
            Dim definitions = New ContentDefinitionCollection
            Dim definition As ContentDefinition

            ' The only overload that passes True as the second argument, with the name and an
            ' empty description.
            Using dr As IDataReader = DataService.Instance.GetContentDefinitions(DbUtils.Conn, True, name, "")
                While dr.Read
                    definition = New ContentDefinition()
                    definition.ContentDefinitionGuid = dr("ContentDefinition_Guid")
                    definition.Name = dr("NameIdentity")
                    definition.Description = dr("Description")
                    definitions.Add(definition)
                End While
            End Using

            Return definitions
        End Function

        ''' <summary>
        ''' Updates the specified content definition info.
        ''' </summary>
        ''' <param name="contentDefinitionInfo">The content definition info.</param>
        Public Shared Sub Update(contentDefinitionInfo As ContentDefinition)
            ' Description is passed before Name in this call, the reverse of how they appear on
            ' the model.
            DataService.Instance.UpdateContentDefinition(DbUtils.Conn, contentDefinitionInfo.ContentDefinitionGuid, contentDefinitionInfo.Description, contentDefinitionInfo.Name)
        End Sub

        ''' <summary>
        ''' Deletes the specified id.
        ''' </summary>
        ''' <param name="id">The id.</param>
        Public Shared Sub Delete(id As Guid)
            DataService.Instance.DeleteContentDefinition(DbUtils.Conn, id)
        End Sub

        ''' <summary>
        ''' Confirms the name of the unique.
        ''' </summary>
        ''' <param name="content">The content.</param>
        Public Shared Function ConfirmUniqueName(content As ContentDefinition) As Boolean
            ' Loads every definition and compares names case-insensitively via ToLower, skipping
            ' the entry with the same guid so a definition being saved does not clash with itself.
            ' Example: with "News" stored under guid A, checking "news" with guid B returns False,
            ' and with guid A returns True. An empty table returns True.
            Dim contentDefinitions As ContentDefinitionCollection = GetContentDefinitions()
            For Each def As ContentDefinition In contentDefinitions
                If def.ContentDefinitionGuid <> content.ContentDefinitionGuid AndAlso def.Name.ToLower = content.Name.ToLower Then
                    Return False
                End If
            Next
            Return True
        End Function

        Public Shared Sub UpdateContentDefinitionContentItems(businessUnitGuid As Guid, def As ContentDefinition, updatedItems As String())

            ' Removes all existing item links for this definition and business unit first, so the
            ' array replaces them entirely; if a later New Guid throws on a malformed string, this
            ' deletion has already happened.
            DataService.Instance.DeleteContentDefinitionItems(DbUtils.Conn, def.ContentDefinitionGuid, businessUnitGuid)
            Dim i As Integer
            ' The array index becomes each item's position, and skipped entries leave gaps: for
            ' {"", g1, empty-guid text, g2} only g1 is stored, at 1, and g2 at 3.
            For i = 0 To updatedItems.Length - 1
                If Not String.IsNullOrEmpty(updatedItems(i)) Then
                    If updatedItems(i).ToString() <> Guid.Empty.ToString Then
                        DataService.Instance.UpdateContentDefinitionItem(DbUtils.Conn, def.ContentDefinitionGuid, New Guid(updatedItems(i)), i)
                    End If
                End If
            Next

        End Sub

        Public Shared Function GetContentDefinitionsList(contentTypeId As Integer, name As String, description As String, categoryId As Integer, fullText As String) As ContentDefinitionCollection
            Dim definitions = New ContentDefinitionCollection

            ' Only name and description filtering is served: when contentTypeId is -1 or 0,
            ' categoryId is 0 and fullText is empty, results come from the name/description
            ' overload; any other combination, for example contentTypeId 3, yields an empty
            ' collection.
            If ((contentTypeId = "-1" Or contentTypeId = "0") And categoryId = 0 And fullText = "") Then
                definitions = GetContentDefinitions(name, description)
            Else
                definitions = New ContentDefinitionCollection()
            End If

            Return definitions
        End Function

    End Class

End Namespace
