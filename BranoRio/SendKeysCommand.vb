''' <summary>
''' What OptionsWindow.RunSendKeysTask does with the selection that it copies.
''' </summary>
Public Enum eSendKeysCommand
    SKC_LookupText = 0
    SKC_TranslateText = 1
End Enum
