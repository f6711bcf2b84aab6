Imports DPT_info.DPT_info
Imports EmbeddedAutomation.mHome.Api
Imports EmbeddedAutomation.mServer.Api
Imports KNX_gateway
Imports TB.KNX.TB.KNX

' Drives the KNX plug-in as the host does. Demo mode: only 15/7/1 carries telegrams, which a second
' device on the bus sees and sends.
Public Class KNXManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Collects all console output from the driver and the host API so that the tests can search it
    ''' for log lines.
    ''' </summary>
    Private ReadOnly log As New IO.StringWriter
    ''' <summary>
    ''' Kept so that Dispose can restore the real console after each test.
    ''' </summary>
    Private ReadOnly standardOutput As IO.TextWriter = Console.Out
    Private ReadOnly driver As New KNXManager
    Private ReadOnly convert As New DPT_conversion
    ''' <summary>
    ''' The tests' own connection on the bus. The driver's telegrams reach Seen through its
    ''' KNX_event, and its write calls play a second device sending on the bus.
    ''' </summary>
    Private WithEvents bus As New KNX_connection
    ''' <summary>
    ''' Each entry is "address data" in arrival order. Seen and Telegram both take the lock because
    ''' telegrams can still be arriving while a test polls the list.
    ''' </summary>
    Private ReadOnly telegrams As New List(Of String)

    Public Sub New()
        ' The synchronized wrapper keeps writes from several threads from interleaving inside the
        ' one StringWriter.
        Console.SetOut(IO.TextWriter.Synchronized(log))
        SrvUtil.DebugLevel = 2
        ' Opened before the driver starts, so this connection already holds one of the gateway's
        ' tunnels. StartupFailsWhenTheGatewayRefuses counts on that.
        bus.open("", "Tests", "Tests", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs even when a test never started the driver. Closing the bus afterwards frees this
        ' instance's tunnel before the next test opens its own.
        driver.Shutdown()
        bus.close()
        Console.SetOut(standardOutput)
    End Sub

    Private Sub Seen(address As String, data As Object) Handles bus.KNX_event
        SyncLock telegrams
            telegrams.Add(address & " " & data)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing past the end rather than throwing, so a test can poll for a telegram that
    ''' has not arrived yet.
    ''' </summary>
    Private Function Telegram(index As Integer) As String
        SyncLock telegrams
            Return If(index < telegrams.Count, telegrams(index), Nothing)
        End SyncLock
    End Function

    ''' <summary>
    ''' Copies the host's order: create, fill in, add to Devices, then DeviceAdded, which reads the
    ''' device's status when the driver is running.
    ''' </summary>
    Private Function Add(moduleName As String, name As String, address As String, Optional options As String = "") As AbstractDevice
        Dim d = driver.CreateDeviceForModule(New KnownModule(moduleName))
        d.Name = name
        d.Address = address
        d.Options = options
        driver.Devices.Add(d)
        driver.DeviceAdded(d)
        Return d
    End Function

    Private Sub Start()
        driver.SetParams()
        driver.Startup()
    End Sub

    ''' <summary>
    ''' The command text doubles as the assertion message, so a failure names the command that
    ''' SendCommand refused.
    ''' </summary>
    Private Sub Send(d As AbstractDevice, ParamArray commands As String())
        For Each line In commands
            Assert.True(driver.SendCommand(d, line, 1), line)
        Next
    End Sub

    ''' <summary>
    ''' DPT 9.001 raw bytes for a Celsius temperature, as a bus device would send it.
    ''' </summary>
    Private Function Temperature(celsius As Double) As String
        Return convert.toDPT("9.001", celsius)
    End Function

    <Fact>
    Public Sub IdentityAndResponseTimeoutRange()
        Assert.Equal("KNX_A", driver.PluginName)
        Assert.Equal(New Version(1, 0, 0), driver.PluginVersion)
        ' 50000 is accepted without an error and 50001 logs one, so 50000 is the largest valid
        ' response timeout.
        driver.Parameters("ResponseTimeout") = "50000"
        driver.SetParams()
        Assert.DoesNotContain("ERROR", log.ToString)
        driver.Parameters("ResponseTimeout") = "50001"
        driver.SetParams()
        Assert.Contains("ERROR KNX_A: invalid response timeout parameter", log.ToString)
    End Sub

    <Fact>
    Public Sub StartupReadsEveryDeviceAndShutdownCloses()
        Dim lamp = Add("KNX_BINSW", "lamp", "15/7/1")
        ' The value is put on the bus before Start, so the level of 100 proves that Startup reads
        ' the status of existing devices.
        bus.write("15/7/1", "1", True)
        Start()
        Assert.Equal(EAdapterState.Connected, driver.State)
        Assert.Equal(100, lamp.Level)
        Assert.Contains("DEBUG KNX connection: Connection Opened OK", log.ToString)
        Assert.Contains("DEBUG KNX connection: Bus traffic limited to address '15/7/1'", log.ToString)
        driver.Shutdown()
        Assert.Equal(EAdapterState.Disconnected, driver.State)
        Assert.Contains("DEBUG KNX connection: Connection Closed", log.ToString)
    End Sub

    <Fact>
    Public Sub DeviceAddedReadsItsStatus()
        Start()
        ' 45 % goes on the bus first, and the dimmer added afterwards takes it as its level during
        ' DeviceAdded.
        bus.write("15/7/1", convert.toDPT("5.001", 45), False)
        Assert.Equal(45, Add("KNX_MLSW", "dim", "15/7/1").Level)
    End Sub

    <Fact>
    Public Sub SwitchOnAndOff()
        Start()
        Dim lamp = Add("KNX_BINSW", "lamp", "15/7/1")
        Send(lamp, "ON")
        Assert.Equal(100, lamp.Level)
        Send(lamp, "OFF")
        Assert.Equal(0, lamp.Level)
        Assert.Equal({"15/7/1 1", "15/7/1 0"}, telegrams)
        Assert.Contains("KNX telegram to bus: [15/7/1, 1] for device [lamp]", log.ToString)
    End Sub

    <Fact>
    Public Sub DimmerLevels()
        Start()
        Dim dimmer = Add("KNX_MLSW", "dim", "15/7/1")
        Send(dimmer, "ON 45", "BRIGHT", "DIM", "DIM", "OFF", "ON")
        ' Steps are 10 % and a level is scaled to a byte as level * 255 / 100, rounded. ON 45
        ' gives 114.75, sent as 115. BRIGHT gives 55 and 140. The two DIMs give 45 and 115, then
        ' 35 and 89.25, sent as 89. OFF gives 0, and ON gives 255 and level 100.
        Assert.Equal({"15/7/1 115", "15/7/1 140", "15/7/1 115", "15/7/1 89", "15/7/1 0", "15/7/1 255"}, telegrams)
        Assert.Equal(100, dimmer.Level)
    End Sub

    <Fact>
    Public Sub ShadeCommands()
        Start()
        Dim blind = Add("KNX_SHADES1", "blind", "15/7/1", "15/7/1")
        Dim shade = Add("KNX_SHADES3", "shade", "15/7/1", "15/7/2")
        Send(blind, "ALLUP", "ALLDOWN", "SHADESTOP")
        Send(shade, "ALLDOWN", "SHADEUP", "ALLUP", "SHADEDOWN")
        ' KNX_SHADES1 sends 0 for ALLUP, 1 for ALLDOWN and 0 for SHADESTOP. KNX_SHADES3 sends
        ' positions: ALLDOWN 255, SHADEUP to 90 % is 230, ALLUP 0, and SHADEDOWN to 10 % is 25.5,
        ' sent as 26.
        Assert.Equal({"15/7/1 0", "15/7/1 1", "15/7/1 0", "15/7/1 255", "15/7/1 230", "15/7/1 0", "15/7/1 26"}, telegrams)
        Assert.Equal(10, shade.Level)
    End Sub

    <Fact>
    Public Sub ShadeStepStopsAfterItsPeriodAndEachRepeatAddsAPeriod()
        Start()
        Dim blind = Add("KNX_SHADES2", "blind", "15/7/1", "1|15/7/1")
        Send(blind, "STEPDOWNBIT")
        Threading.Thread.Sleep(1500)
        ' The step telegram 1 is followed within 1.5 s by the stop telegram 0.
        Assert.Equal({"15/7/1 1", "15/7/1 0"}, telegrams)
        Dim clock = Stopwatch.StartNew
        Send(blind, "STEPUPBIT")
        Threading.Thread.Sleep(500)
        Send(blind, "STEPUPBIT")
        Threading.Thread.Sleep(500)
        Send(blind, "STEPUPBIT")
        While Telegram(3) Is Nothing AndAlso clock.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(10)
        End While
        ' Repeated STEPUPBITs send no further step telegram. Only one step and one stop follow,
        ' and the stop comes about 3 s after the first of three commands sent 500 ms apart.
        Assert.Equal({"15/7/1 1", "15/7/1 0", "15/7/1 0", "15/7/1 0"}, telegrams)
        Assert.InRange(clock.ElapsedMilliseconds, 2800, 3400)
    End Sub

    <Fact>
    Public Sub SceneRecallAndSave()
        Start()
        Dim scene = Add("KNX_SCENE", "scene", "15/7/1", "5")
        Send(scene, "SETSCENE", "SAVESCENE")
        ' Options 5 give scene value 4 for recall, and 132 (128 + 4, the top bit set) for save.
        Assert.Equal({"15/7/1 4", "15/7/1 132"}, telegrams)
    End Sub

    <Fact>
    Public Sub AudioCommands()
        Start()
        Dim audio = Add("KNX_AUDIO1", "audio", "15/7/1", "15/7/1|15/7/1")
        audio.Level = 50
        Send(audio, "PLAY", "STOP", "BRIGHT", "DIM", "DIM", "PREV", "NEXT")
        ' From level 50, BRIGHT gives 60, sent as 153. The two DIMs give 50, sent as 127.5 rounded
        ' to 128, then 40, sent as 102. PREV sends 0 and NEXT sends 1.
        Assert.Equal({"15/7/1 1", "15/7/1 0", "15/7/1 153", "15/7/1 128", "15/7/1 102", "15/7/1 0", "15/7/1 1"}, telegrams)
        Assert.Equal(40, audio.Level)
        ' A device without the play address in its options refuses PLAY.
        Assert.False(driver.SendCommand(Add("KNX_AUDIO1", "no play address", "15/7/1"), "PLAY", 1))
    End Sub

    <Fact>
    Public Sub TimeSentOnCommandAndEveryHour()
        Start()
        Dim clock = Add("KNX_TIME", "clock", "15/7/1", "15/7/1")
        Send(clock, "SEND")
        driver.HourlyEvent()
        Dim today = Now
        ' DayOfWeek counts Sunday as 0, and here it is mapped to 7 so that Monday to Sunday run
        ' from 1 to 7.
        Dim weekday = If(today.DayOfWeek = DayOfWeek.Sunday, 7, today.DayOfWeek)
        Assert.Equal(4, telegrams.Count)
        For Each i In {0, 2}
            ' Both SEND and HourlyEvent send a date telegram ("day month year-2000") followed by a
            ' time telegram whose first byte carries the weekday in its top 3 bits.
            Assert.Equal(String.Format("15/7/1 {0} {1} {2}", today.Day, today.Month, today.Year - 2000), telegrams(i))
            Assert.Equal(weekday, CInt(telegrams(i + 1).Split(" "c)(1)) >> 5)
        Next
    End Sub

    <Fact>
    Public Sub ThermostatSetpointModesAndOutputs()
        Start()
        Dim thermo As IThermostat = Add("KNX_THERMO", "thermo", "15/7/1", "|15/7/3|15/7/4|15/7/1|15/7/5|15/7/6")
        bus.write("15/7/1", Temperature(19), False)
        ' 19 °C is 19 * 9 / 5 + 32 = 66.2 °F, since thermostat temperatures are held in
        ' Fahrenheit.
        Assert.Equal(66.2, thermo.CurrentTemp, 1)
        Send(thermo, "SET 70 -999 Heat_Only Always_On")
        Assert.Equal(70.0, thermo.HeatSpTemp)
        Assert.Equal(EHvacMode.Heat_Only, thermo.HvacMode)
        Assert.Equal(EFanMode.Always_On, thermo.FanMode)
        ' 70 °F is about 21.11 °C, or 2111 hundredths. That exceeds the 2047 mantissa limit, so it
        ' is halved to 1056 with exponent 1, giving 0x0C20, which is "12 32". The address outside
        ' demo mode is refused and only logged.
        Assert.Contains("telegram [15/7/3, 12 32] not sent", log.ToString)
        Assert.Contains("telegram [15/7/6, 1] not sent", log.ToString)
        ' The entry at 15/7/1 receives 255 while 19 °C is below the 70 °F heat setpoint, and 0
        ' once 22 °C (71.6 °F) is above it.
        Assert.Equal("15/7/1 255", Telegram(0))
        bus.write("15/7/1", Temperature(22), False)
        Assert.Equal("15/7/1 0", Telegram(1))
    End Sub

    <Fact>
    Public Sub BusTelegramUpdatesEveryListeningDeviceAndSendsAreMirrored()
        Start()
        Dim devices = {Add("KNX_BINSW", "lamp", "15/7/9", "15/7/1"), Add("KNX_MLSW", "dim", "15/7/9", "15/7/1"),
                       Add("KNX_SHADES3", "shade", "15/7/9", "15/7/1"), Add("KNX_AUDIO1", "audio", "15/7/9", "15/7/1|15/7/9")}
        Dim thermo As IThermostat = Add("KNX_THERMO", "thermo", "15/7/1", "|15/7/3|15/7/4|15/7/5|15/7/6|15/7/7")
        bus.write("15/7/1", convert.toDPT("5.001", 50), False)
        ' 50 % goes out as the one byte 128. The dimmer, shade and audio take level 50, and the
        ' switch reads 0.
        Assert.Equal({0, 50, 50, 50}, devices.Select(Function(d) d.Level))
        bus.write("15/7/1", Temperature(21), False)
        Assert.Equal(69.8, thermo.CurrentTemp, 1)
        Dim sender = Add("KNX_BINSW", "sender", "15/7/1")
        Send(sender, "ON")
        ' The driver's own send to 15/7/1 also updates its other devices listening there, because
        ' the bus does not hand a telegram back to its sender.
        Assert.Equal(100, devices(0).Level)
    End Sub

    <Fact>
    Public Sub ConnectionStatusIsLogged()
        For i = 1 To 40
            Start()
            driver.Shutdown()
        Next
        Assert.Single(Text.RegularExpressions.Regex.Matches(log.ToString, "KNX connection: Connection OK"))
        ' Over 40 start and stop cycles, "Connection OK" is logged once in all, while "Connection
        ' lost" is logged at every shutdown.
        Assert.Equal(40, Text.RegularExpressions.Regex.Matches(log.ToString, "KNX connection: Connection lost").Count)
    End Sub

    <Fact>
    Public Sub StepsClampAtZeroAndHundred()
        Start()
        Dim dimmer = Add("KNX_MLSW", "dim", "15/7/1")
        Dim shade = Add("KNX_SHADES3", "shade", "15/7/1")
        dimmer.Level = 95
        shade.Level = 5
        Send(dimmer, "BRIGHT")
        Send(shade, "SHADEUP")
        ' 95 + 10 is held at 100 and 5 - 10 at 0, for the dimmer and the shade alike.
        Assert.Equal({100, 0}, {dimmer.Level, shade.Level})
        dimmer.Level = 5
        shade.Level = 95
        Send(dimmer, "DIM")
        Send(shade, "SHADEDOWN")
        Assert.Equal({0, 100}, {dimmer.Level, shade.Level})
    End Sub

    <Fact>
    Public Sub AddressMatchesWholeEntriesOnly()
        Start()
        Dim near = Add("KNX_BINSW", "near", "15/7/9", "15/7/10")
        Dim exact = Add("KNX_BINSW", "exact", "15/7/9", "15/7/1")
        bus.write("15/7/1", "1", True)
        ' The entry 15/7/10 does not match telegrams for 15/7/1, because options are compared
        ' whole and not by prefix.
        Assert.Equal({0, 100}, {near.Level, exact.Level})
    End Sub

    <Fact>
    Public Sub UnknownStatusGivesLevelMinusOne()
        Start()
        Dim lamp = Add("KNX_BINSW", "lamp", "15/7/9", "15/7/1")
        Send(Add("KNX_MLSW", "dim", "15/7/1"), "ON 45")
        ' The switch listening on 15/7/1 receives the dimmer's byte 115 and reports level -1.
        Assert.Equal(-1, lamp.Level)
    End Sub

    <Fact>
    Public Sub TemperaturesConvertedOnlyForCelsiusDevices()
        Start()
        Dim thermo As IThermostat = Add("KNX_THERMO", "thermo", "15/7/1", "|15/7/1|15/7/4|15/7/5|15/7/6|15/7/7")
        Send(thermo, "SET 70 -999 Off unknown")
        thermo.TempScale = ETemperatureScale.Fahrenheit
        Send(thermo, "SET 70 -999 Off unknown")
        bus.write("15/7/1", Temperature(19), False)
        ' The Celsius device gets 70 °F as "12 32". The Fahrenheit device gets 7000 hundredths,
        ' halved twice to 1750 with exponent 2, which is 0x16D6 or "22 214". Its current
        ' temperature of 19 is stored unconverted.
        Assert.Equal({"15/7/1 12 32", "15/7/1 22 214"}, telegrams)
        Assert.Equal(19.0, thermo.CurrentTemp)
    End Sub

    <Fact>
    Public Sub DemoModeRefusesOtherAddresses()
        Start()
        ' SendCommand still returns True here; the demo refusal only appears in the log.
        Send(Add("KNX_BINSW", "lamp", "15/7/2"), "ON")
        Assert.Empty(telegrams)
        Assert.Contains("|x|Demo mode: bus traffic limited to address '15/7/1' for 5 minutes; telegram [15/7/2, 1] not sent", log.ToString)
    End Sub

    <Fact>
    Public Sub StartupFailsWhenTheGatewayRefuses()
        ' Together with the tests' bus connection, these three take all the tunnels, so the
        ' driver's open is refused.
        Dim others = Enumerable.Range(1, 3).Select(Function(i) New KNX_connection).ToArray
        For Each other In others
            other.open("", "Tests", "Tests", False)
        Next
        Start()
        ' Closed before the assertions, so the tunnels are freed even when an assertion fails.
        For Each other In others
            other.close()
        Next
        Assert.Equal(EAdapterState.Failure, driver.State)
        Assert.Contains("KNX connection: |x|No more connections", log.ToString)
    End Sub

End Class
