Option Strict On
Imports Agilent.Agilent34410.Interop
Imports System.Collections

Module Module1

    Sub Main()
        Dim driver As Agilent34410 = New Agilent34410Class
        Dim readingsCount As Integer
        Dim fetchArr() As Double
        Dim frequency, Vpkpk, Vmax, vmin, VacRms As Double
        Dim readings As ArrayList
        ' Simulate=true lets the driver run without an instrument, and it also makes the streaming
        ' block below be skipped.
        Dim initString As String = "Cache=true, InterchangeCheck=false, QueryInstrStatus=false, " & _
                                    "RangeCheck=true, RecordCoercions=false, Simulate=true, " & _
                                    "DriverSetup= Model=34411A"

        Try
            'Initialize the driver.  See driver help topic "Initializing the IVI-COM Driver" for additional information
            driver.Initialize("TCPIP0::instrument.example::inst0::INSTR", False, False, initString)
            Console.WriteLine("  Driver Initialized")
            Console.WriteLine("Revision:    " & driver.Identity.Revision)
            Console.WriteLine("Vendor:      " & driver.Identity.Vendor)
            Console.WriteLine("Description: " & driver.Identity.Description)
            Console.WriteLine("Model:       " & driver.Identity.InstrumentModel)
            Console.WriteLine("FirmwareRev: " & driver.Identity.InstrumentFirmwareRevision)
            Console.WriteLine()
            'Configure the DMM to Read 1000 samples at 10000 samples per second
            'First configure the measurement function
            driver.Voltage.DCVoltage.Configure(10.0, Agilent34410ResolutionEnum.Agilent34410ResolutionEnumDefault)
            'Second Configure the advanced measurement properties to affect the type of measurements
            driver.Voltage.DCVoltage.AutoZero = Agilent34410AutoZeroEnum.Agilent34410AutoZeroEnumOff
            ' The aperture equals the 0.0001 s sample interval.
            driver.Voltage.DCVoltage.Aperture = 0.0001
            'Third configure the trigger system
            driver.Trigger.TriggerSource = Agilent34410TriggerSourceEnum.Agilent34410TriggerSourceEnumImmediate
            driver.Trigger.TriggerCount = 1 'A single trigger starts the sampling
            driver.Trigger.TriggerDelay = 0.0 'Select the timer event to have 0 delay between samples
            driver.Trigger.SampleCount = 1000 'This property sets the total number of measurements that can be stored in memory (1000 samples)
            ' At 0.0001 s per sample, all 1000 samples take about 0.1 s after the single immediate
            ' trigger.
            driver.Trigger.SampleInterval = 0.0001 '1/10000 sec corresponds to sampling at 10000 samples per second
            driver.Trigger.SampleSource = Agilent34410SampleSourceEnum.Agilent34410SampleSourceEnumTimer 'The meter will sample readings on a constant timer
            'Because we want to read many values at once, the meter should be configured to store data as 
            'ARRAY data instead of ASCII data
            driver.DataFormat.DataFormat = Agilent34410DataFormatEnum.Agilent34410DataFormatEnumReal64PACKED 'Store data as real numbers instead of ASCII to boost performance
            'With the configuration finished, call the meter to take 1000 readings
            driver.Measurement.Initiate()
            'Call the Fetch() function to retrieve the data
            'We could have just called Fetch() now and waited for the 1000 readings to be taken 
            'but we can't transfer data to the PC while readings are being taken.
            'This means there would be a delay between initiating and beginning to retrieve data from the meter.
            'This is no good for a real application.
            'Therefore, we will check the memory until results are stored.  Each time results are stored in the meter memory,
            'we will begin to transfer the data to the PC.  This way, the application is continuously transferring data.
            'First, check if results are available in the memory
            readingsCount = 0
            ' ArrayList stores boxed Doubles, so Item returns Object, and WriteLine formats that
            ' Object.
            readings = New ArrayList
            ' This block runs only against real hardware. When simulating, readings stays empty
            ' and nothing indexes into it.
            If driver.DriverOperation.Simulate = False Then
                'Just sit in a loop here and read some data as it becomes available
                'If we are simulating, skip the following lines.

                Dim j As Integer
                ' Ten batches of 100 make up exactly the SampleCount of 1000. A further pass would
                ' poll forever, because no more samples are taken after that.
                For j = 0 To 9
                    Do While readingsCount < 100   'Loop until 100 readings have been taken at which point the instrument FIFO will have the values stored and
                        'we will be able to transfer them.
                        readingsCount = driver.Measurement.ReadingCount(Agilent34410MemoryTypeEnum.Agilent34410MemoryTypeEnumActive)
                    Loop
                    ' Fetch the data
                    Dim numbers As Double() = driver.Measurement.RemoveReadings(100) 'We remove the data from memory so that we can read in the next few samples when they become available.
                    'And continue looping until these results are filled.
                    readings.AddRange(numbers)
                    ' Resetting the count makes the next pass wait for a fresh 100 readings.
                    ' Without it the inner loop would be skipped and RemoveReadings would run
                    ' before the data exists.
                    readingsCount = 0
                Next j
                Console.WriteLine("Read out: {0} readings", readings.Count)
                Console.WriteLine("First reading of 1000 taken was: {0} V", readings.Item(0))
                ' Index 999 depends on the ten batches adding up to exactly 1000 readings.
                Console.WriteLine("Last reading of 1000 taken was: {0} V", readings.Item(999))
            End If


            driver.Voltage.DCVoltage.Configure(10.0, Agilent34410ResolutionEnum.Agilent34410ResolutionEnumDefault)
            'Configure the Advanced Measurement Properties next.
            driver.Voltage.DCVoltage.NPLC = 10.0 ' 10 power line cycles
            ' This is set before Initiate so that the peak values read after Fetch come from this
            ' measurement.
            driver.Voltage.DCVoltage.PeakState = True ' We will collect all the samples to measure the Peak to Peak
            'This fetch will take 10 power lines which are roughly 1/6 second
            driver.Measurement.Initiate()
            'This may take 200 ms. Increase the timeout to 2 seconds.
            driver.System.TimeoutMilliseconds = 2000
            fetchArr = driver.Measurement.Fetch()
            Console.WriteLine("10 PLC reading was: {0} V", fetchArr(0))
            ' The peak values are read only after Fetch has returned the finished measurement.
            Vmax = driver.Voltage.DCVoltage.MaxPeak
            vmin = driver.Voltage.DCVoltage.MinPeak
            Vpkpk = driver.Voltage.DCVoltage.PeakToPeak
            Console.WriteLine("maxPeak = {0} V; minPeak = {1} V; pkTopk = {2} V", Vmax, vmin, Vpkpk)
            VacRms = driver.Voltage.ACVoltage.Measure(-1.0, Agilent34410ResolutionEnum.Agilent34410ResolutionEnumDefault)
            Console.WriteLine("An AC Volts measurement returned: {0} VAC", VacRms)
            frequency = driver.Frequency.Measure(-1.0, Agilent34410ResolutionEnum.Agilent34410ResolutionEnumDefault)
            Console.WriteLine("Frequency measurement returned: {0} Hz", frequency)
        Catch ex As Exception
            ' Only the message is shown, and execution falls through to Close.
            Console.WriteLine(ex.Message)
        End Try

        driver.Close()
        Console.WriteLine("Done - Press Enter to Exit")
        Console.ReadLine()
    End Sub

End Module
