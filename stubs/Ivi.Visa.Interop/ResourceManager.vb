' Stand-in for the VISA COM library (Ivi.Visa.Interop) and the instruments behind it. The present
' instruments are the lines of the text file that VISA_STUB_INSTRUMENTS names: a resource name, a
' space and the frequency in Hz of the signal on CH1.
Option Strict On
Option Explicit On

Public Enum AccessMode
    NO_LOCK = 0
End Enum

Public Interface IMessage
    Property Timeout As Integer
    Sub WriteString(data As String)
    Function ReadString(count As Integer) As String
    Function Read(count As Integer) As Byte()
    Sub Close()
End Interface

Public Class ResourceManager

    ''' <summary>
    ''' In the expression "?" matches any one character and "*" any number of the one before it;
    ''' case is ignored. Returns Nothing when no present resource matches.
    ''' </summary>
    Public Function FindRsrc(expression As String) As String()
        Dim pattern As String = "^" & Regex.Escape(expression).Replace("\?", ".").Replace("\*", "*") & "$"
        Dim found As String() = ReadInstruments().Keys.Where(Function(name) Regex.IsMatch(name, pattern, RegexOptions.IgnoreCase)).ToArray()

        Return If(found.Length = 0, Nothing, found)
    End Function

    Public Function Open(resourceName As String, mode As AccessMode) As IMessage
        If Not ReadInstruments().ContainsKey(resourceName) Then
            Throw New IOException("Resource " & resourceName & " is not present.")
        End If

        Return New SimulatedOscilloscope(resourceName)
    End Function

    ''' <summary>
    ''' The list is read again on every call, so removing a line is like pulling that instrument's
    ''' cable. No variable or no file means no instruments.
    ''' </summary>
    Friend Shared Function ReadInstruments() As Dictionary(Of String, Double)
        Dim instruments As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        Dim listPath As String = Environment.GetEnvironmentVariable("VISA_STUB_INSTRUMENTS")

        If Not String.IsNullOrEmpty(listPath) AndAlso File.Exists(listPath) Then
            For Each line As String In File.ReadAllLines(listPath)
                Dim fields As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

                If fields.Length = 2 Then
                    instruments(fields(0)) = Double.Parse(fields(1), CultureInfo.InvariantCulture)
                End If
            Next
        End If

        Return instruments
    End Function
End Class
