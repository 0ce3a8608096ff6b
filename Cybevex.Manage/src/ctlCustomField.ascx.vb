' Shows one custom field of an address book entry and moves its value between the entry and the
' form. LoadQuestion picks which input is visible from the field's validation type (a text box by
' default, a date picker, or an image upload with preview) and stores the field id in a hidden
' field. FillFields and SaveFields read that id and use the visible input to decide how the value
' is read or written, so LoadQuestion must run first to set up that state. Uploaded images are
' stored as binary data under a Guid key kept as the field value, and a rejected upload leaves its
' message in SaveErrorMessage.
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.Common
Imports Cybevex.Library
Imports Cybevex.Extension.Datasource
Imports Talrarix.MvcControllers
Imports Microsoft.Security.Application

Public Class ctlCustomField
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Stays empty unless IsImageValid rejects a file during SaveFields, and nothing here clears it
    ''' afterwards.
    ''' </summary>
    Private m_errorMsg As String = ""

    Public Sub LoadQuestion(ByVal newField As CustomField)
        lblTitle.Text = Encoder.HtmlEncode(newField.Title)
        hidCustomFieldID.Value = CStr(newField.Id)

        If newField.ValidationType = ValidationType.DateType Then
            txtCustomValue.Visible = False
            dteCustomDate.Visible = True
        ElseIf newField.ValidationType = ValidationType.Image Then
            txtCustomValue.Visible = False
            spnImg.Visible = True

            ' The preview source gets the business unit appended here; FillFields later appends
            ' the stored image key to the same source.
            imgPreview.Src &= "&bu=" & UserSettings.BusinessUnit.ToString()
        End If
    End Sub

    Public Sub FillFields(selectedAddress As AddressBookItem)
        Dim customFieldID As Integer = CInt(hidCustomFieldID.Value)
        ' Only the first entry matching the field id is copied into the form.
        For Each cv As AddressCustomField In selectedAddress.CustomFields
            If customFieldID = cv.CustomFieldId Then
                If txtCustomValue.Visible Then
                    txtCustomValue.Text = cv.Value
                    Exit Sub
                ElseIf dteCustomDate.Visible Then
                    If Not String.IsNullOrEmpty(cv.Value) Then
                        Dim dateAnswer As Date
                        ' SaveFields writes dates as yyyy-MM-dd in the invariant culture, so that
                        ' form is tried first; other text falls back to the current culture, and
                        ' text that parses in neither leaves the date picker unset.
                        If Date.TryParse(cv.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateAnswer) Then
                            dteCustomDate.Value = dateAnswer
                        ElseIf Date.TryParse(cv.Value, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dateAnswer) Then
                            dteCustomDate.Value = dateAnswer
                        Else
                            Return
                        End If
                    End If
                Else
                    ' For an image field the stored value is the key of the image data, passed to
                    ' the preview as DataGuid.
                    imgPreview.Src &= "&DataGuid=" & cv.Value
                End If
                Exit Sub
            End If
        Next
    End Sub

    Public Sub SaveFields(selectedAddress As AddressBookItem)
        Dim customFieldId As Integer = CInt(hidCustomFieldID.Value)
        Dim foundAddress As Boolean = False
        ' Unlike FillFields, this loop does not stop at the first match, so every entry with this
        ' field id is updated.
        For Each cv As AddressCustomField In selectedAddress.CustomFields
            If customFieldId = cv.CustomFieldId Then
                If txtCustomValue.Visible Then
                    cv.Value = txtCustomValue.Text
                ElseIf dteCustomDate.Visible Then
                    ' Date.MinValue is read as no date chosen and saved as an empty string.
                    If dteCustomDate.Value = Date.MinValue Then
                        cv.Value = String.Empty
                    Else
                        cv.Value = dteCustomDate.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                    End If
                ElseIf filCustomImage.HasFile AndAlso IsImageValid(cv) Then
                    Dim data As New CybevexLibraryProvider()
                    ' An empty value or the empty Guid means no image is stored yet, so a new key
                    ' is made; otherwise the new file overwrites the data under the existing key.
                    If String.IsNullOrEmpty(cv.Value) OrElse cv.Value = "00000000-0000-0000-0000-000000000000" Then
                        Dim newValue = Guid.NewGuid()
                        data.UpdateDataBinary(ApplicationSettings.Conn, newValue.ToString(), filCustomImage.FileBytes, Functions.SafeGetExtension(filCustomImage.FileName))
                        cv.Value = newValue.ToString()
                    Else
                        data.UpdateDataBinary(ApplicationSettings.Conn, cv.Value, filCustomImage.FileBytes, Functions.SafeGetExtension(filCustomImage.FileName))
                    End If
                End If
                foundAddress = True
            End If
        Next

        If Not foundAddress Then
            Dim newValue As New AddressCustomField
            ' A new entry takes the negated field id as its own id, so field 7 gives -7, which
            ' keeps one distinct id per field on the address.
            newValue.AddressCustomFieldId = -customFieldId
            newValue.CustomFieldId = customFieldId
            newValue.AddressId = selectedAddress.AddressId
            If txtCustomValue.Visible Then
                newValue.Value = txtCustomValue.Text
            ElseIf dteCustomDate.Visible Then
                If dteCustomDate.Value = Date.MinValue Then
                    newValue.Value = String.Empty
                Else
                    newValue.Value = dteCustomDate.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                End If
            ElseIf filCustomImage.HasFile AndAlso IsImageValid(newValue) Then
                Dim data As New CybevexLibraryProvider()
                Dim imageGuid = Guid.NewGuid()
                data.UpdateDataBinary(ApplicationSettings.Conn, imageGuid.ToString(), filCustomImage.FileBytes, Functions.SafeGetExtension(filCustomImage.FileName))
                newValue.Value = imageGuid.ToString()
            Else
                ' An image field without a valid upload gets the empty Guid, which the
                ' existing-entry branch later treats as having no image yet.
                newValue.Value = Guid.Empty.ToString()
            End If
            selectedAddress.CustomFields.Add(newValue)
        End If
    End Sub

    Private Function IsImageValid(addressCustomField As AddressCustomField) As Boolean
        ' Only the file name's extension is checked; on failure the field title is looked up to
        ' build the error message.
        If Not Functions.HasImageExtension(filCustomImage.FileName) Then
            Dim customFieldName = CustomFieldController.GetCustomField(addressCustomField.CustomFieldId, UserSettings.BusinessUnit).Title
            m_errorMsg = String.Format(Resources.Strings.MsgInvalidCustomImage, customFieldName)
            Return False
        End If

        Return True
    End Function

    Public ReadOnly Property TextId() As String
        Get
            ' Returns the client id of whichever input LoadQuestion left visible, falling back to
            ' the file upload.
            If txtCustomValue.Visible Then Return txtCustomValue.ClientID
            If dteCustomDate.Visible Then Return dteCustomDate.TextboxClientId
            Return filCustomImage.ClientID
        End Get
    End Property

    Public ReadOnly Property RowId() As String
        Get
            Return trCustom.ClientID
        End Get
    End Property

    Public ReadOnly Property SaveErrorMessage() As String
        Get
            Return m_errorMsg
        End Get
    End Property
End Class
