' Starts the application with the instrument selection window as its main form.
Option Strict On
Option Explicit On

Module Module1

    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New InstrumentSelectionForm())
    End Sub

End Module
