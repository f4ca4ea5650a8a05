' Lets the user pick a VISA resource and open a session to it, then hands that session to a
' control window. This form owns the single service instance. It scans through the service on load
' and on Refresh, connects it on Connect, and passes it to the control form. While the control
' form is open, this form is hidden rather than closed. Closing the control form closes this form,
' and this form's closing disposes the service, so the service outlives every window that uses it.
Option Strict On
Option Explicit On

Public Class InstrumentSelectionForm

    ''' <summary>
    ''' Created with the form and disposed only when this form closes.
    ''' </summary>
    Private ReadOnly _visaService As New VisaInstrumentService()

    Public Sub New()
        Text = "Select SCPI Instrument"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(480, 360)
        Size = New Size(480, 360)

        Dim titleLabel As New Label() With {
            .Text = "Detected VISA Instruments",
            .Dock = DockStyle.Top,
            .Height = 48,
            .Font = New Font("Segoe UI", 14.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(16, 0, 0, 0)
        }

        _instrumentList = New ListBox() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Consolas", 10.0F),
            .IntegralHeight = False
        }

        _statusLabel = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 30,
            .Text = "Scanning instruments...",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(16, 0, 0, 0)
        }

        _refreshButton = New Button() With {
            .Text = "Refresh",
            .Width = 120,
            .Height = 34
        }

        _connectButton = New Button() With {
            .Text = "Connect",
            .Width = 120,
            .Height = 34,
            .Enabled = False
        }

        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 58,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(0, 12, 16, 0)
        }

        buttonPanel.Controls.Add(_connectButton)
        buttonPanel.Controls.Add(_refreshButton)

        Controls.Add(_instrumentList)
        Controls.Add(_statusLabel)
        Controls.Add(titleLabel)
        Controls.Add(buttonPanel)

        AddHandler Load, AddressOf InstrumentSelectionForm_Load
        AddHandler FormClosed, AddressOf InstrumentSelectionForm_FormClosed
        AddHandler _instrumentList.SelectedIndexChanged, AddressOf InstrumentList_SelectedIndexChanged
        AddHandler _connectButton.Click, AddressOf ConnectButton_Click
        AddHandler _refreshButton.Click, AddressOf RefreshButton_Click
    End Sub

    Private Sub InstrumentSelectionForm_Load(sender As Object, e As EventArgs)
        ScanInstruments()
    End Sub

    ''' <summary>
    ''' Clears the list and disables Connect before scanning, so a stale selection cannot be
    ''' connected while the list is rebuilt. A failed scan leaves the list empty and reports the
    ''' error instead of throwing.
    ''' </summary>
    Private Sub ScanInstruments()
        _instrumentList.Items.Clear()
        _connectButton.Enabled = False
        _statusLabel.Text = "Scanning instruments..."

        Try
            Dim resources As String() = _visaService.FindInstruments()

            For Each resourceName As String In resources
                _instrumentList.Items.Add(resourceName)
            Next

            If resources.Length = 0 Then
                _statusLabel.Text = "No instruments found. Check the cable, instrument interface, and VISA driver."
            Else
                _statusLabel.Text = resources.Length.ToString() & " instrument(s) found. Select one and click Connect."
            End If
        Catch ex As Exception
            _statusLabel.Text = "Scan failed: " & ex.Message
            MessageBox.Show(Me, ex.Message, "Instrument Scan Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Connect is enabled only while an item is selected, which is what lets ConnectButton_Click
    ''' read SelectedItem without a null check.
    ''' </summary>
    Private Sub InstrumentList_SelectedIndexChanged(sender As Object, e As EventArgs)
        _connectButton.Enabled = _instrumentList.SelectedItem IsNot Nothing
    End Sub

    Private Sub ConnectButton_Click(sender As Object, e As EventArgs)
        ' The button is enabled only with a selection, so SelectedItem holds one of the scanned
        ' resource strings.
        Dim resourceName As String = CStr(_instrumentList.SelectedItem)

        Try
            _connectButton.Enabled = False
            _statusLabel.Text = "Connecting to " & resourceName & "..."
            ' Connect closes any earlier session first. If opening throws, the Catch re-enables
            ' the button so the user can retry or pick another resource.
            _visaService.Connect(resourceName)

            Dim operationForm As New InstrumentControlForm(_visaService, resourceName)
            AddHandler operationForm.FormClosed, AddressOf OperationForm_FormClosed
            operationForm.Show()
            ' Hiding instead of closing keeps Application.Run going, since it was started with
            ' this form. It also keeps the service undisposed while the control form uses it.
            Hide()
        Catch ex As Exception
            _connectButton.Enabled = True
            _statusLabel.Text = "Connection failed: " & ex.Message
            MessageBox.Show(Me, ex.Message, "Connection Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As EventArgs)
        ScanInstruments()
    End Sub

    ''' <summary>
    ''' When the control form closes, closing this hidden form ends the application and triggers
    ''' disposal of the service.
    ''' </summary>
    Private Sub OperationForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        Close()
    End Sub

    Private Sub InstrumentSelectionForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        _visaService.Dispose()
    End Sub
End Class
