' Stand-in for the multimeter driver's interop assembly and for the instrument it drives, which
' can't be had here. It simulates the instrument: its input is the signal that the environment
' variable AGILENT34410_SIGNAL sets as "DC volts, AC volts rms, Hz" (unset means 0, 0, 0), and
' every reading is computed from that signal. No timing is simulated.
Public Enum Agilent34410ResolutionEnum
    Agilent34410ResolutionEnumDefault
End Enum

Public Enum Agilent34410AutoZeroEnum
    Agilent34410AutoZeroEnumOff
End Enum

Public Enum Agilent34410TriggerSourceEnum
    Agilent34410TriggerSourceEnumImmediate
End Enum

Public Enum Agilent34410SampleSourceEnum
    Agilent34410SampleSourceEnumTimer
End Enum

Public Enum Agilent34410DataFormatEnum
    Agilent34410DataFormatEnumReal64PACKED
End Enum

Public Enum Agilent34410MemoryTypeEnum
    Agilent34410MemoryTypeEnumActive
End Enum

Public Interface Agilent34410
    ReadOnly Property Identity As Identity
    ReadOnly Property Voltage As Voltage
    ReadOnly Property Trigger As Trigger
    ReadOnly Property DataFormat As DataFormatSettings
    ReadOnly Property Measurement As Measurement
    ReadOnly Property DriverOperation As DriverOperation
    ReadOnly Property System As SystemSettings
    ReadOnly Property Frequency As Frequency
    Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
    Sub Close()
End Interface

Public Class Agilent34410Class
    Implements Agilent34410
    Private ReadOnly input As New Signal
    Public ReadOnly Property Identity As New Identity Implements Agilent34410.Identity
    Public ReadOnly Property Trigger As New Trigger Implements Agilent34410.Trigger
    Public ReadOnly Property Voltage As New Voltage(input, Trigger) Implements Agilent34410.Voltage
    Public ReadOnly Property DataFormat As New DataFormatSettings Implements Agilent34410.DataFormat
    Public ReadOnly Property Measurement As New Measurement With {.input = input, .trigger = Trigger, .dc = Voltage.DCVoltage} Implements Agilent34410.Measurement
    Public ReadOnly Property DriverOperation As New DriverOperation Implements Agilent34410.DriverOperation
    Public ReadOnly Property System As New SystemSettings Implements Agilent34410.System
    Public ReadOnly Property Frequency As New Frequency With {.input = input} Implements Agilent34410.Frequency

    ' Reads Simulate and the DriverSetup model from the option string, and the signal to simulate.
    Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String) Implements Agilent34410.Initialize
        Dim options = Settings(OptionString, ","c)
        Dim setup = Settings(If(options.ContainsKey("DriverSetup"), options("DriverSetup"), ""), ";"c)
        DriverOperation.Simulate = options.ContainsKey("Simulate") AndAlso Boolean.Parse(options("Simulate"))
        If Not DriverOperation.Simulate Then
            Throw New InvalidOperationException("No instrument can be reached at " & ResourceName & ": this stand-in only simulates one.")
        End If
        Dim text = If(Environment.GetEnvironmentVariable("AGILENT34410_SIGNAL"), "0, 0, 0")
        Dim parts = text.Split(","c)
        Dim values(2) As Double
        If parts.Length <> 3 OrElse Not Enumerable.Range(0, 3).All(Function(i) Double.TryParse(parts(i),
                Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, values(i))) Then
            Throw New FormatException("AGILENT34410_SIGNAL must be ""DC volts, AC volts rms, Hz"", not """ & text & """.")
        End If
        input.Dc = values(0)
        input.Ac = values(1)
        input.Hz = values(2)
        Identity.InstrumentModel = If(setup.ContainsKey("Model"), setup("Model"), "34410A")
    End Sub

    ' Reads "name=value" settings, separated by separator.
    Private Shared Function Settings(text As String, separator As Char) As Dictionary(Of String, String)
        Return text.Split(separator).Select(Function(o) o.Split("="c, 2)).Where(Function(o) o.Length = 2).ToDictionary(
            Function(o) o(0).Trim(), Function(o) o(1).Trim(), StringComparer.OrdinalIgnoreCase)
    End Function

    Public Sub Close() Implements Agilent34410.Close
        Measurement.Memory.Clear()
    End Sub
End Class

' The simulated input, sampled finely enough for a signal of up to a few kHz.
Friend Class Signal
    Friend Const SampleSeconds As Double = 0.00001
    Friend Dc, Ac, Hz As Double

    Friend Function Samples(start As Double, seconds As Double) As Double()
        Return Enumerable.Range(0, Math.Max(1, CInt(seconds / SampleSeconds))).Select(
            Function(i) Dc + Ac * Math.Sqrt(2) * Math.Sin(2 * Math.PI * Hz * (start + i * SampleSeconds))).ToArray()
    End Function
End Class

Public Class Identity
    Public ReadOnly Property Revision As String = "1.0 (stand-in)"
    Public ReadOnly Property Vendor As String = "Example2VB stand-in"
    Public ReadOnly Property Description As String = "Stand-in for the driver, with a simulated instrument"
    Public Property InstrumentModel As String
    Public ReadOnly Property InstrumentFirmwareRevision As String = "none (simulated)"
End Class

Public Class Voltage
    Public ReadOnly Property DCVoltage As DCVoltage
    Public ReadOnly Property ACVoltage As ACVoltage

    Friend Sub New(input As Signal, trigger As Trigger)
        DCVoltage = New DCVoltage With {.trigger = trigger}
        ACVoltage = New ACVoltage With {.input = input}
    End Sub
End Class

Public Class DCVoltage
    Friend trigger As Trigger
    ' The integration time of a reading: 10 power-line cycles at 50 Hz until Aperture or NPLC is set.
    Friend Seconds As Double = 0.2
    Public Property AutoZero As Agilent34410AutoZeroEnum
    Public Property PeakState As Boolean
    Public Property MaxPeak As Double
    Public Property MinPeak As Double

    ' Selects DC volts with one trigger of one reading; range and resolution only matter to a real
    ' instrument.
    Public Sub Configure(Range As Double, Resolution As Agilent34410ResolutionEnum)
        trigger.TriggerCount = 1
        trigger.SampleCount = 1
    End Sub

    Public WriteOnly Property Aperture As Double
        Set(value As Double)
            Seconds = value
        End Set
    End Property

    Public WriteOnly Property NPLC As Double
        Set(value As Double)
            Seconds = value / 50
        End Set
    End Property

    Public ReadOnly Property PeakToPeak As Double
        Get
            Return MaxPeak - MinPeak
        End Get
    End Property
End Class

Public Class ACVoltage
    Friend input As Signal

    ' The RMS of the input less its mean over one second; a range of -1 means autorange.
    Public Function Measure(Range As Double, Resolution As Agilent34410ResolutionEnum) As Double
        Dim volts = input.Samples(0, 1)
        Dim mean = volts.Average()
        Return Math.Sqrt(volts.Average(Function(v) (v - mean) ^ 2))
    End Function
End Class

Public Class Frequency
    Friend input As Signal

    ' Counts the rising crossings of the input's mean over a one-second gate, and divides the cycles
    ' between the first and the last crossing by the time between them; a range of -1 means autorange.
    Public Function Measure(Range As Double, Resolution As Agilent34410ResolutionEnum) As Double
        Dim volts = input.Samples(0, 1)
        Dim mean = volts.Average()
        Dim rises = Enumerable.Range(1, volts.Length - 1).Where(Function(i) volts(i - 1) < mean AndAlso volts(i) >= mean).ToArray()
        If rises.Length < 2 Then Return 0
        Return (rises.Length - 1) / ((rises.Last() - rises.First()) * Signal.SampleSeconds)
    End Function
End Class

Public Class Trigger
    Public Property TriggerSource As Agilent34410TriggerSourceEnum
    Public Property TriggerCount As Integer = 1
    Public Property TriggerDelay As Double
    Public Property SampleCount As Integer = 1
    Public Property SampleInterval As Double
    Public Property SampleSource As Agilent34410SampleSourceEnum
End Class

Public Class DataFormatSettings
    Public Property DataFormat As Agilent34410DataFormatEnum
End Class

Public Class Measurement
    Friend input As Signal
    Friend trigger As Trigger
    Friend dc As DCVoltage
    Friend ReadOnly Memory As New List(Of Double)

    ' Takes SampleCount x TriggerCount readings, SampleInterval apart, each the mean of the input over
    ' the integration time, and with PeakState on records the input's highest and lowest value.
    Public Sub Initiate()
        Dim spans = Enumerable.Range(0, trigger.SampleCount * trigger.TriggerCount).Select(
            Function(i) input.Samples(i * trigger.SampleInterval, dc.Seconds)).ToArray()
        Memory.Clear()
        Memory.AddRange(spans.Select(Function(s) s.Average()))
        If dc.PeakState Then
            dc.MaxPeak = spans.Max(Function(s) s.Max())
            dc.MinPeak = spans.Min(Function(s) s.Min())
        End If
    End Sub

    Public Function Fetch() As Double()
        Return Memory.ToArray()
    End Function

    Public Function ReadingCount(memoryType As Agilent34410MemoryTypeEnum) As Integer
        Return Memory.Count
    End Function

    ' Removes the oldest count readings and returns them.
    Public Function RemoveReadings(count As Integer) As Double()
        Dim oldest = Memory.Take(count).ToArray()
        Memory.RemoveRange(0, oldest.Length)
        Return oldest
    End Function
End Class

Public Class DriverOperation
    Public Property Simulate As Boolean
End Class

Public Class SystemSettings
    Public Property TimeoutMilliseconds As Integer
End Class
