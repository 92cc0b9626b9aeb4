' Runs the program's Main as the program runs it, on the stand-in's simulated signal. Console and the
' signal setting are shared, so the tests stay in this one class, which xunit runs one at a time.
Public Class Module1Tests
    Private Shared Function Run(signal As String) As String
        Environment.SetEnvironmentVariable("AGILENT34410_SIGNAL", signal)
        Dim output As New IO.StringWriter
        Console.SetOut(output)
        Console.SetIn(New IO.StringReader(Environment.NewLine))
        Module1.Main()
        Return output.ToString()
    End Function

    Private Shared Function Reading(output As String, pattern As String) As Double
        Return Double.Parse(Text.RegularExpressions.Regex.Match(output, pattern).Groups(1).Value)
    End Function

    <Fact>
    Public Sub RunsEveryJobOnTheSignal()
        Dim output = Run("2.5, 0.25, 400")
        Dim peak = 0.25 * Math.Sqrt(2)
        Assert.Contains("  Driver Initialized", output)
        Assert.Contains("Model:       34411A", output)
        Assert.Equal(2.5, Reading(output, "10 PLC reading was: (\S+) V"), 3)
        Assert.Equal(2.5 + peak, Reading(output, "maxPeak = (\S+) V"), 3)
        Assert.Equal(2.5 - peak, Reading(output, "minPeak = (\S+) V"), 3)
        Assert.Equal(2 * peak, Reading(output, "pkTopk = (\S+) V"), 3)
        Assert.Equal(0.25, Reading(output, "returned: (\S+) VAC"), 3)
        Assert.Equal(400, Reading(output, "returned: (\S+) Hz"), 1)
        Assert.EndsWith("Done - Press Enter to Exit" & Environment.NewLine, output)
    End Sub

    <Fact>
    Public Sub PrintsTheDriverErrorAndStillCloses()
        Dim output = Run("oops")
        Assert.StartsWith("AGILENT34410_SIGNAL must be", output)
        Assert.DoesNotContain("Driver Initialized", output)
        Assert.DoesNotContain("returned", output)
        Assert.DoesNotContain("reading was", output)
        Assert.EndsWith("Done - Press Enter to Exit" & Environment.NewLine, output)
    End Sub
End Class
