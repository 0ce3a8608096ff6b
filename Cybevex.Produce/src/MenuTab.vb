''' <summary>
''' Lists six menu tabs, which take the default values zero through five.
''' </summary>
Public Enum MenuTab
    Home
    Contact
    Profile
    AnswerFiles
    Documents
    FormActivity
End Enum
