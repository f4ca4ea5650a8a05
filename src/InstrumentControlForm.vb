' Shows a window for an instrument session that is already open. Four buttons each run one service
' operation. The text the operation returns, or its error message, replaces what is in a read-only
' output box. The form uses the service object its creator passed in, so every button acts on
' whatever session that service holds at the time. All operations run synchronously on the UI
' thread, and closing the form closes the service's current session.
Option Strict On
Option Explicit On

Public Class InstrumentControlForm

    Private ReadOnly _visaService As VisaInstrumentService
    Private ReadOnly _resourceName As String

    ''' <summary>
    ''' Expects a service that is already connected. The resource name is used only for display in
    ''' the title and the header label.
    ''' </summary>
    Public Sub New(visaService As VisaInstrumentService, resourceName As String)
        _visaService = visaService
        _resourceName = resourceName

        Text = "SCPI Demo - " & resourceName
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(540, 360)
        Size = New Size(540, 360)

        Dim resourceLabel As New Label() With {
            .Text = "Connected: " & resourceName,
            .Dock = DockStyle.Top,
            .Height = 46,
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(16, 0, 16, 0)
        }

        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 96,
            .Padding = New Padding(16, 14, 16, 8),
            .WrapContents = True
        }

        buttonPanel.Controls.Add(CreateFeatureButton("Query *IDN?", AddressOf QueryIdnButton_Click))
        buttonPanel.Controls.Add(CreateFeatureButton("Save CH1 Waveform CSV", AddressOf SaveWaveformButton_Click))
        buttonPanel.Controls.Add(CreateFeatureButton("Read CH1 Period", AddressOf ReadMeasurementButton_Click))
        buttonPanel.Controls.Add(CreateFeatureButton("Save Screen PNG", AddressOf SaveScreenButton_Click))

        _outputTextBox = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Both,
            .ReadOnly = True,
            .Font = New Font("Consolas", 10.0F),
            .WordWrap = False
        }

        Dim outputLabel As New Label() With {
            .Text = "Output",
            .Dock = DockStyle.Top,
            .Height = 28,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(16, 0, 0, 0)
        }

        ' Docked controls are laid out in reverse order of addition. The header label added last
        ' takes the top edge, and the button panel and output label stack below it. The Fill text
        ' box, added first, gets whatever space is left.
        Controls.Add(_outputTextBox)
        Controls.Add(outputLabel)
        Controls.Add(buttonPanel)
        Controls.Add(resourceLabel)

        AddHandler FormClosed, AddressOf InstrumentControlForm_FormClosed
    End Sub

    ''' <summary>
    ''' Builds a fixed-size button wired to the given handler. The right and bottom margins keep
    ''' buttons apart when the flow panel wraps them into rows.
    ''' </summary>
    Private Function CreateFeatureButton(buttonText As String, clickHandler As EventHandler) As Button
        Dim featureButton As New Button() With {
            .Text = buttonText,
            .Width = 230,
            .Height = 35,
            .Margin = New Padding(0, 0, 12, 12)
        }

        AddHandler featureButton.Click, clickHandler

        Return featureButton
    End Function

    Private Sub QueryIdnButton_Click(sender As Object, e As EventArgs)
        RunTextOperation(Function() _visaService.QueryInstrumentIdentity())
    End Sub

    Private Sub SaveWaveformButton_Click(sender As Object, e As EventArgs)
        RunTextOperation(Function() _visaService.SaveChannel1WaveformCsv())
    End Sub

    Private Sub ReadMeasurementButton_Click(sender As Object, e As EventArgs)
        RunTextOperation(Function() _visaService.QueryChannel1PeriodMeasurement())
    End Sub

    Private Sub SaveScreenButton_Click(sender As Object, e As EventArgs)
        RunTextOperation(Function() _visaService.SaveScreenImagePng())
    End Sub

    ''' <summary>
    ''' Runs one operation and shows its string result. Any exception is caught here and shown both
    ''' in the output box and in a dialog, so a failed command never reaches the caller. The Finally
    ''' clears the wait cursor on both paths.
    ''' </summary>
    Private Sub RunTextOperation(operation As Func(Of String))
        Try
            UseWaitCursor = True
            _outputTextBox.Text = operation.Invoke()
        Catch ex As Exception
            _outputTextBox.Text = "Operation failed: " & ex.Message
            MessageBox.Show(Me, ex.Message, "SCPI Operation Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' After this call the service holds no instrument, so a later CloseCurrentSession or Dispose
    ''' on the same service does nothing more.
    ''' </summary>
    Private Sub InstrumentControlForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        _visaService.CloseCurrentSession()
    End Sub
End Class
