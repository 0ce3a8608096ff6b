Namespace Global.Talrarix.Model.Apis
    ''' <summary>
    ''' A key field of a data object, as a client filters by it.
    ''' </summary>
    Public Class KeyField
        Public Property KeyFieldId As Integer
        Public Property Name As String
        Public Property DisplayName As String
        Public Property IsDisplay As Boolean
        Public Property IsRequiredInFilter As Boolean
    End Class

    ''' <summary>
    ''' A field of a data object shown to the user.
    ''' </summary>
    Public Class DisplayField
        Public Property Name As String
        Public Property DisplayName As String
    End Class
End Namespace
