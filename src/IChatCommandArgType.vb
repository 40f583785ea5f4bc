''' <summary>
''' Contract for a handler that gets a text box key-down event and answers with a Boolean.
''' </summary>
Public Interface IChatCommandArgType
    Function TextBoxKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean
End Interface
