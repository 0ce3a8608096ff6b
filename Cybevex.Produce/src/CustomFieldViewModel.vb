' Builds a display model for one custom field of an address question, copying the field's
' definition and finding its value on the question's selected address. Prefix joins the caller's
' id, "_C" and the field id, so idFor "Addr" with field 7 gives "Addr_C7". A date-typed value is
' parsed with the invariant culture and shown as a short date in the current culture.
Imports Cybevex.QAWizard
Imports Cybevex.Model

Public Class CustomFieldViewModel
    Public Property Title As String
    Public Property Value As String
    Public Property ValidationType As Integer
    Public Property Id As Integer
    Public Property Prefix As String
    Public Property BusinessUnitGuid As Guid
    Public Property IsEditable As Boolean

    Public Sub New(ByVal questionModel As AddressQuestion, ByVal cf As CustomField, ByVal businessUnitGuid As Guid, ByVal idFor As String)
        Title = cf.Title
        ValidationType = cf.ValidationType
        Id = cf.Id
        Prefix = idFor & "_C" & cf.Id.ToString
        Me.BusinessUnitGuid = businessUnitGuid

        ' IsEditable is read through the Question type rather than through AddressQuestion.
        Me.IsEditable = DirectCast(questionModel, Question).IsEditable

        ' The first address field whose CustomFieldId matches ends the constructor; if none
        ' matches, Value stays Nothing.
        For Each addrCf In questionModel.SelectedAddress.CustomFields
            If cf.Id = addrCf.CustomFieldId Then
                If ValidationType = Model.ValidationType.DateType Then
                    If String.IsNullOrEmpty(addrCf.Value) Then
                        Value = ""
                        Return
                    End If

                    Dim dateValue As Date
                    ' Date text that fails to parse falls through and is shown as stored.
                    If Date.TryParse(addrCf.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, dateValue) Then
                        Value = dateValue.ToShortDateString
                        Return
                    End If

                End If

                Value = addrCf.Value
                Return
            End If

        Next

    End Sub

End Class
