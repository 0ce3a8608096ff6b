''' <summary>
''' Holds one caption and value, which Reports binds as a one-row report data source.
''' </summary>
Public Class Parameter
    Public Property Name As String

    Public Property Value As String

    Public Sub New(name As String, value As String)
        Me.Name = name
        Me.Value = value
    End Sub
End Class
