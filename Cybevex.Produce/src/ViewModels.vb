' Plain data holders: a login result, a folder list of published projects, a generated document
' with its bytes, success flag and messages, generation options, and provided data tied to a data
' service guid. None of them validate what is assigned.
Imports System.Collections.Generic
Imports Cybevex.Model
Imports Cybevex.QAWizard
''' <summary>
''' Represents the data for a login result
''' </summary>
Public Class LoginResult
  Public Property SessionID() As Guid
  Public Property UserId() As Integer
  Public Property UserGuid() As Guid
End Class

<Serializable>
Public Class PublishedProjectList
  ''' <summary>
  ''' Nested types are named PublishedProjectList.Project and PublishedProjectList.Folder, and they
  ''' expose public fields rather than properties.
  ''' </summary>
  Public Class Project
    Public TemplateGroupId As Integer
    Public Name As String
    Public TemplateGroupGuid As Guid
  End Class

  Public Class Folder
    Public Id As Guid
    Public Name As String
    ''' <summary>
    ''' Starts as an empty list, so a new folder can be filled without creating the list first.
    ''' </summary>
    Public Projects As New List(Of Project)
  End Class

  ''' <summary>
  ''' Also starts empty, so an unfilled result has no folders instead of Nothing.
  ''' </summary>
  Public Folders As New List(Of Folder)
End Class

''' <summary>
''' Represents a binary file
''' </summary>
<Serializable>
Public Class GeneratedDocument
  ''' <summary>
  ''' Backing fields for the properties below; each setter stores its value unchanged.
  ''' </summary>
  Private m_Filename As String
  Private m_BinaryFile As Byte()
  Private m_Success As Boolean
  Private m_Messages As Message()

  Public Property FileName() As String
    Get
      Return m_Filename
    End Get
    Set(ByVal value As String)
      m_Filename = value
    End Set
  End Property

  Public Property BinaryFile() As Byte()
    Get
      Return m_BinaryFile
    End Get
    Set(ByVal value As Byte())
      m_BinaryFile = value
    End Set
  End Property

  Public Property Success() As Boolean
    Get
      Return m_Success
    End Get
    Set(ByVal value As Boolean)
      m_Success = value
    End Set
  End Property

  Public Property Messages() As Message()
    Get
      Return m_Messages
    End Get
    Set(ByVal value As Message())
      m_Messages = value
    End Set
  End Property
End Class

<Serializable>
Public Class GenerationOptions
  Public Property ReturnDocuments() As Boolean
  Public Property RunProviders() As Boolean
  Public Property LogGeneration() As Boolean
  Public Property Version() As String
  ''' <summary>
  ''' Nullable, so an unset generation date stays Nothing and can be told apart from any real date.
  ''' </summary>
  Public Property GenerationDateUtc() As Nullable(Of Date)
End Class

<Serializable>
Public Class ProvidedData
  ''' <summary>
  ''' Holds the value of DataServiceGuid; the field name uses different casing from the property.
  ''' </summary>
  Private m_DataserviceGuid As Guid
  Private m_Data As String

  Public Property DataServiceGuid() As Guid
    Get
      Return m_DataserviceGuid
    End Get
    Set(ByVal value As Guid)
      m_DataserviceGuid = value
    End Set
  End Property

  Public Property Data() As String
    Get
      Return m_Data
    End Get
    Set(ByVal value As String)
      m_Data = value
    End Set
  End Property
End Class
