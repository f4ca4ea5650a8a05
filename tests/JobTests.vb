Option Strict On
Option Explicit On

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the jobs through the forms as Module1 starts them, on a temporary instrument list. Mono
''' takes the Documents folder from HOME as the process starts, so the test command sets HOME.
''' </summary>
Public Class JobTests
    Implements IDisposable

    Private Const FirstInstrument As String = "USB0::0x0000::0x0001::SIM001::INSTR"
    Private Const SecondInstrument As String = "USB0::0x0000::0x0002::SIM002::INSTR"

    ''' <summary>
    ''' Each test gets a fresh instance, so each run writes its instrument list into its own
    ''' randomly named temporary folder, which Dispose deletes with everything in it.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly _listPath As String = Path.Combine(_folder, "instruments.txt")

    Public Sub New()
        ' The instrument list holds two entries at 1000 Hz and 2500 Hz. The operation tests
        ' connect to the 2500 Hz one, so its period is 1/2500 = 0.0004 s, which the simulated
        ' instrument answers as 4.000E-04.
        File.WriteAllLines(_listPath, {FirstInstrument & " 1000", SecondInstrument & " 2500"})
        ' The variable is process-wide, so tests sharing it must not overlap; the assembly
        ' attribute turns off parallel runs for that reason.
        Environment.SetEnvironmentVariable("VISA_STUB_INSTRUMENTS", _listPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The forms are copied to an array first because disposing a form removes it from
        ' OpenForms while the loop runs. Clearing them lets the next test's Single() find only its
        ' own control form.
        For Each openForm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            openForm.Dispose()
        Next

        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' Reads a private instance field by name through reflection. A misspelt name makes GetField
    ''' return Nothing, so the call fails before the cast.
    ''' </summary>
    Private Shared Function GetField(Of T)(owner As Object, fieldName As String) As T
        Return DirectCast(owner.GetType().GetField(fieldName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    Private Shared Function FindButton(parent As Control, buttonText As String) As Button
        ' Searches depth-first: the parent's own buttons come before the results of searching each
        ' child. It returns Nothing when no button anywhere has that exact text.
        Return parent.Controls.OfType(Of Button)().Concat(parent.Controls.Cast(Of Control)().Select(Function(child) FindButton(child, buttonText))).FirstOrDefault(Function(button) button IsNot Nothing AndAlso button.Text = buttonText)
    End Function

    Private Shared Function ShowSelectionForm() As InstrumentSelectionForm
        Dim selectionForm As New InstrumentSelectionForm()
        selectionForm.Show()
        Return selectionForm
    End Function

    Private Shared Function ConnectSecondInstrument(selectionForm As InstrumentSelectionForm) As InstrumentControlForm
        ' Index 1 selects the second listed instrument; the scan test checks that this is
        ' SecondInstrument.
        GetField(Of ListBox)(selectionForm, "_instrumentList").SelectedIndex = 1
        GetField(Of Button)(selectionForm, "_connectButton").PerformClick()
        ' Single fails unless exactly one control form is open, which depends on Dispose closing
        ' earlier tests' forms.
        Return Application.OpenForms.OfType(Of InstrumentControlForm)().Single()
    End Function

    Private Shared Function RunOperation(buttonText As String) As String
        Dim controlForm As InstrumentControlForm = ConnectSecondInstrument(ShowSelectionForm())
        FindButton(controlForm, buttonText).PerformClick()
        Return GetField(Of TextBox)(controlForm, "_outputTextBox").Text
    End Function

    Private Shared Function SavedLocation(message As String) As String
        ' The saved file's path is taken to be the last line of the output text.
        Return message.Split({Environment.NewLine}, StringSplitOptions.None).Last()
    End Function

    <Fact>
    Public Sub Scan_ListsTheInstrumentsFoundOrSaysNoneWereFound()
        Dim selectionForm As InstrumentSelectionForm = ShowSelectionForm()

        Assert.Equal({FirstInstrument, SecondInstrument}, GetField(Of ListBox)(selectionForm, "_instrumentList").Items.Cast(Of String)())
        Assert.Equal("2 instrument(s) found. Select one and click Connect.", GetField(Of Label)(selectionForm, "_statusLabel").Text)

        ' The list is re-read on every scan, so emptying the file leaves the next form with no
        ' instruments found.
        File.WriteAllText(_listPath, String.Empty)
        Dim emptyForm As InstrumentSelectionForm = ShowSelectionForm()

        Assert.Equal(0, GetField(Of ListBox)(emptyForm, "_instrumentList").Items.Count)
        Assert.Equal("No instruments found. Check the cable, instrument interface, and VISA driver.", GetField(Of Label)(emptyForm, "_statusLabel").Text)
        Assert.False(GetField(Of Button)(emptyForm, "_connectButton").Enabled)
    End Sub

    <Fact>
    Public Sub Refresh_ResetsTheSelectionAndListsANewInstrument()
        Dim selectionForm As InstrumentSelectionForm = ShowSelectionForm()
        Dim instrumentList As ListBox = GetField(Of ListBox)(selectionForm, "_instrumentList")
        instrumentList.SelectedIndex = 0
        ' The new entry comes after the two from the constructor, so it should be listed third.
        File.AppendAllText(_listPath, "ASRL1::INSTR 500" & Environment.NewLine)

        GetField(Of Button)(selectionForm, "_refreshButton").PerformClick()

        Assert.Equal(3, instrumentList.Items.Count)
        Assert.Equal("ASRL1::INSTR", instrumentList.Items(2))
        ' Refreshing clears the selection made above, so Connect must be disabled again.
        Assert.False(GetField(Of Button)(selectionForm, "_connectButton").Enabled)
    End Sub

    <Fact>
    Public Sub Connect_OpensTheControlFormForTheSelectedInstrumentAndHidesTheSelection()
        Dim selectionForm As InstrumentSelectionForm = ShowSelectionForm()
        Dim connectButton As Button = GetField(Of Button)(selectionForm, "_connectButton")
        Assert.False(connectButton.Enabled)

        Dim controlForm As InstrumentControlForm = ConnectSecondInstrument(selectionForm)

        Assert.Equal("SCPI Demo - " & SecondInstrument, controlForm.Text)
        Assert.True(controlForm.Visible)
        Assert.False(selectionForm.Visible)
    End Sub

    <Fact>
    Public Sub QueryIdn_ShowsTheIdentityOfTheConnectedInstrument()
        Assert.Equal("SIMULATED,OSCILLOSCOPE," & SecondInstrument & ",1.0", RunOperation("Query *IDN?"))
    End Sub

    <Fact>
    Public Sub SaveWaveform_WritesTheSamplesWithoutTheCurveHeader()
        Dim waveformPath As String = SavedLocation(RunOperation("Save CH1 Waveform CSV"))

        Assert.Equal(Path.Combine(Environment.GetEnvironmentVariable("HOME"), "wavefrom.csv"), waveformPath)
        Dim samples As Integer() = File.ReadAllText(waveformPath).Split(","c).Select(AddressOf Integer.Parse).ToArray()
        Assert.Equal(1000, samples.Length)
        ' With 2500 Hz over 0.005 s and 1000 samples, each sample advances the sine by 4.5
        ' degrees. Index 20 lands exactly on 90 degrees, so the largest sample is 32767.
        Assert.InRange(samples.Max(), 32000, 32767)
    End Sub

    <Fact>
    Public Sub ReadPeriod_ShowsOneOverTheInstrumentsFrequency()
        Assert.Equal(1 / 2500, Double.Parse(RunOperation("Read CH1 Period"), Globalization.CultureInfo.InvariantCulture))
    End Sub

    <Fact>
    Public Sub SaveScreen_WritesThePngWithoutItsFraming()
        Dim imagePath As String = SavedLocation(RunOperation("Save Screen PNG"))
        Dim imageData As Byte() = File.ReadAllBytes(imagePath)

        Assert.Equal(Path.Combine(Environment.GetEnvironmentVariable("HOME"), "screen_image.png"), imagePath)
        ' The simulated answer wraps the image in a ":DISPLAY:DATA " prefix, a four-byte length
        ' and a trailing line feed. Any of that left in the file would change the first or last
        ' bytes checked here.
        Assert.Equal(New Byte() {137, 80, 78, 71, 13, 10, 26, 10}, imageData.Take(8))
        Assert.Equal(New Byte() {174, 66, 96, 130}, imageData.Skip(imageData.Length - 4))

        ' Loading the file and reading its 320-pixel width shows the saved bytes still form a
        ' whole image.
        Using image As Image = Image.FromFile(imagePath)
            Assert.Equal(320, image.Width)
        End Using
    End Sub

    <Fact>
    Public Sub Close_EndsTheSessionAndClosesTheSelectionForm()
        Dim selectionForm As InstrumentSelectionForm = ShowSelectionForm()
        ' The service is taken from the selection form before connecting, so it can still be
        ' checked after both forms are gone.
        Dim visaService As VisaInstrumentService = GetField(Of VisaInstrumentService)(selectionForm, "_visaService")

        ConnectSecondInstrument(selectionForm).Close()

        Assert.True(selectionForm.IsDisposed)
        Assert.Throws(Of InvalidOperationException)(Function() visaService.QueryInstrumentIdentity())
    End Sub

    <Fact>
    Public Sub Service_FailsWhenTheInstrumentIsGoneOrNoSessionIsOpen()
        Using visaService As New VisaInstrumentService()
            Assert.Equal("No instrument is connected.", Assert.Throws(Of InvalidOperationException)(Function() visaService.QueryChannel1PeriodMeasurement()).Message)

            visaService.Connect(FirstInstrument)
            ' Dropping FirstInstrument from the list acts like pulling its cable. The session's
            ' next write or read re-reads the list and fails, and so does a new Open of that
            ' resource.
            File.WriteAllLines(_listPath, {SecondInstrument & " 2500"})

            ' ThrowsAny accepts whatever exception type the service passes on for the lost
            ' connection.
            Assert.ThrowsAny(Of Exception)(Function() visaService.SaveScreenImagePng())
            Assert.ThrowsAny(Of Exception)(Sub() visaService.Connect(FirstInstrument))
        End Using
    End Sub
End Class
