' Wraps a VISA resource manager and at most one open message-based session, turning each user
' action into a sequence of SCPI writes and reads. Public operations go through WriteCommand,
' QueryString or ReadRawBytes, and each of these first checks that a session exists. Calling them
' before Connect therefore throws InvalidOperationException. Results are returned as text for
' display. Waveform and screen captures are also written to fixed file names in the user's
' documents folder, replacing earlier files of the same name.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports Ivi.Visa.Interop

Public Class VisaInstrumentService
    Implements IDisposable

    Private ReadOnly _resourceManager As New ResourceManager()
    Private _instrument As IMessage
    Private _connectedResource As String
    ''' <summary>
    ''' Resolved once when the service is constructed, so the folder is created even if nothing is
    ''' ever saved.
    ''' </summary>
    Private ReadOnly _outputDirectory As String = GetDocumentsDirectory()

    Private Function GetDocumentsDirectory() As String
        Dim documentsDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)

        ' Falls back to a Documents folder under the user profile when the special folder path is
        ' empty. CreateDirectory does nothing if the folder already exists.
        If String.IsNullOrWhiteSpace(documentsDirectory) Then
            documentsDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Documents")
        End If

        Directory.CreateDirectory(documentsDirectory)

        Return documentsDirectory
    End Function

    Public Function FindInstruments() As String()
        ' The pattern ?* matches every resource the VISA manager can find. A Nothing result
        ' becomes an empty array, so callers can read Length directly.
        Dim resources As String() = _resourceManager.FindRsrc("?*")

        If resources Is Nothing Then
            Return New String() {}
        End If

        Return resources
    End Function

    Public Sub Connect(resourceName As String)
        ' Only one session is kept, so any previous session is closed before the new one opens.
        CloseCurrentSession()

        _instrument = DirectCast(_resourceManager.Open(resourceName, AccessMode.NO_LOCK), IMessage)
        _connectedResource = resourceName
        ' VISA timeouts are in milliseconds, so each read or write may wait up to 30 seconds.
        _instrument.Timeout = 30000
    End Sub

    Public Function QueryInstrumentIdentity() As String
        Return QueryString("*IDN?")
    End Function

    Public Function SaveChannel1WaveformCsv() As String
        Dim outputPath As String = Path.Combine(_outputDirectory, "wavefrom.csv")

        ' The transfer settings are sent before the curve query so that the reply comes back as
        ' ASCII data from channel 1.
        WriteCommand(":DATa INIT")
        WriteCommand(":DATa:TYPe SCREEN")
        WriteCommand(":DATa:SOUrce CH1")
        WriteCommand(":DATa:WIDth 2")
        WriteCommand(":DATa:ENCdg ASCii")

        Dim asciiData As String = QueryString(":CURVe?")
        ' Removes a :CURVE header if the reply carries one, leaving only the data text.
        Dim cleanData As String = asciiData.Replace(":CURVE", String.Empty).Trim()

        File.WriteAllText(outputPath, cleanData, Encoding.UTF8)

        Return "File saved successfully." & Environment.NewLine & Environment.NewLine & "Saved location:" & Environment.NewLine & outputPath
    End Function

    Public Function QueryChannel1PeriodMeasurement() As String
        WriteCommand(":MEASUrement:IMMed:SOURCE1 CH1")
        WriteCommand(":MEASUrement:IMMed:TYPe PERIod")

        Return QueryString(":MEASUrement:IMMed:VALue?")
    End Function

    Public Function SaveScreenImagePng() As String
        Dim outputPath As String = Path.Combine(_outputDirectory, "screen_image.png")

        ' The query is written and the reply is read separately as raw bytes, because the image is
        ' binary and goes through Read rather than ReadString.
        WriteCommand(":DISplay:DATA?")

        Dim rawData As Byte() = ReadRawBytes(8 * 1024 * 1024)
        Dim imageData As Byte() = StripDisplayDataHeader(rawData)

        File.WriteAllBytes(outputPath, imageData)

        Return "File saved successfully." & Environment.NewLine & Environment.NewLine & "Saved location:" & Environment.NewLine & outputPath
    End Function

    Private Sub WriteCommand(commandText As String)
        EnsureConnected()
        _instrument.WriteString(commandText)
    End Sub

    Private Function QueryString(commandText As String) As String
        EnsureConnected()
        _instrument.WriteString(commandText)
        ' Reads at most 1,048,576 characters, then trims surrounding whitespace from the reply.
        Return NormalizeResponse(_instrument.ReadString(1024 * 1024))
    End Function

    Private Function ReadRawBytes(maximumBytes As Integer) As Byte()
        EnsureConnected()
        Return _instrument.Read(maximumBytes)
    End Function

    ''' <summary>
    ''' Removes an optional :DISPLAY:DATA header and the whitespace after it. It then drops four
    ''' more bytes when more than four remain, and finally one trailing line feed. For a 100-byte
    ''' reply that starts with the header and one space, the start moves from 0 to 14, then to 18. A
    ''' final line-feed byte cuts the end to 99, leaving 81 image bytes.
    ''' </summary>
    Private Function StripDisplayDataHeader(rawData As Byte()) As Byte()
        Dim displayHeaderBytes As Byte() = Encoding.ASCII.GetBytes(":DISPLAY:DATA")
        Dim dataStartIndex As Integer = 0
        Dim dataEndIndex As Integer = rawData.Length

        If StartsWithBytes(rawData, displayHeaderBytes) Then
            dataStartIndex = displayHeaderBytes.Length

            ' Skips spaces, tabs, carriage returns and line feeds (bytes 32, 9, 13 and 10).
            While dataStartIndex < rawData.Length AndAlso (rawData(dataStartIndex) = 32 OrElse rawData(dataStartIndex) = 9 OrElse rawData(dataStartIndex) = 13 OrElse rawData(dataStartIndex) = 10)
                dataStartIndex += 1
            End While
        End If

        If dataEndIndex - dataStartIndex > 4 Then
            dataStartIndex += 4
        End If

        If dataEndIndex > dataStartIndex AndAlso rawData(dataEndIndex - 1) = 10 Then
            dataEndIndex -= 1
        End If

        Dim imageLength As Integer = Math.Max(0, dataEndIndex - dataStartIndex)

        ' An empty or fully stripped reply yields an empty array, and an empty file is then
        ' written.
        If imageLength = 0 Then
            Return New Byte() {}
        End If

        Dim imageData(imageLength - 1) As Byte
        Buffer.BlockCopy(rawData, dataStartIndex, imageData, 0, imageLength)

        Return imageData
    End Function

    ''' <summary>
    ''' Returns False when data is shorter than the prefix, which also keeps the loop inside the
    ''' bounds of data.
    ''' </summary>
    Private Function StartsWithBytes(data As Byte(), prefix As Byte()) As Boolean
        If data.Length < prefix.Length Then
            Return False
        End If

        For index As Integer = 0 To prefix.Length - 1
            If data(index) <> prefix(index) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Function NormalizeResponse(responseText As String) As String
        If responseText Is Nothing Then
            Return String.Empty
        End If

        Return responseText.Trim()
    End Function

    Private Sub EnsureConnected()
        If _instrument Is Nothing Then
            Throw New InvalidOperationException("No instrument is connected.")
        End If
    End Sub

    ''' <summary>
    ''' The Finally clears the fields even if Close throws, so the session counts as gone and a
    ''' repeat call does nothing. The exception still propagates.
    ''' </summary>
    Public Sub CloseCurrentSession()
        If _instrument IsNot Nothing Then
            Try
                _instrument.Close()
            Finally
                _instrument = Nothing
                _connectedResource = Nothing
            End Try
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseCurrentSession()
    End Sub
End Class
