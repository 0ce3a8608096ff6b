Imports System.Net.Http
Imports System.Web.Http
Imports System.Runtime.Serialization

Public Class SpellCheckController
    Inherits ApiController

    ''' <summary>
    ''' Open to callers that are not signed in.
    ''' </summary>
    <AllowAnonymous>
    Function [Post](<FromBody()> spellCall As SpellCheckRequest) As SpellCheckResponse
        Dim response As New SpellCheckResponse
        Dim spellCheck As New SpellCheckHelper

        ' Only Text is passed on; the helper's dictionary is returned as-is.
        response.Words = spellCheck.CheckWords(spellCall.Text)

        Return response
    End Function
End Class

''' <summary>
''' DataContract maps the lowercase JSON keys lang, method and text onto these properties.
''' </summary>
<DataContract()>
Public Class SpellCheckRequest
    <DataMember(Name:="lang")> Public Property Lang As String
    <DataMember(Name:="method")> Public Property Method As String
    <DataMember(Name:="text")> Public Property Text As String
End Class

<DataContract()>
Public Class SpellCheckResponse
    ''' <summary>
    ''' Serialized under the key "words".
    ''' </summary>
    <DataMember(Name:="words")> Public Words As Dictionary(Of String, String())
End Class
