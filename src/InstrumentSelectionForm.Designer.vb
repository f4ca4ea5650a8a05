Partial Class InstrumentSelectionForm
    Inherits Form

    Private ReadOnly _instrumentList As ListBox
    Private ReadOnly _connectButton As Button
    Private ReadOnly _refreshButton As Button
    Private ReadOnly _statusLabel As Label
End Class
