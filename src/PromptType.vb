Public Enum PromptType
    ''' <summary>
    ''' Later members are numbered implicitly from 0, so inserting one shifts every value after
    ''' it.
    ''' </summary>
    TextBox = 0
    Password
    Lookup
    DatePicker
    DropDown
    CheckBox
    AccountLookup
    Period
    Dimensions
    EntityGroups
End Enum
