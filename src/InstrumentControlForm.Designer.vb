Partial Class InstrumentControlForm
    Inherits Form

    Private ReadOnly _outputTextBox As TextBox
End Class
