' Plays the home-automation server's part for the KNX plug-in: one host action a line on
' standard input (param, device, start, stop, send, bus, hourly, wait, show).
Module Program

    ''' <summary>
    ''' The KNX plug-in driven by the actions below. Every action except bus works through this one
    ''' instance, so parameters and devices added earlier stay in place for later actions.
    ''' </summary>
    Private ReadOnly driver As New TB.KNX.TB.KNX.KNXManager
    ''' <summary>
    ''' Used only by the bus action, to turn a typed value into the raw payload for datapoint types
    ''' other than 1.001.
    ''' </summary>
    Private ReadOnly convert As New DPT_info.DPT_info.DPT_conversion
    ' Another device on the KNX bus
    Private ReadOnly bus As New KNX_gateway.KNX_connection

    Sub Main()
        SrvUtil.DebugLevel = 5
        ' Opens the second bus device before any action runs and prints whatever open returns, so
        ' a refused connection shows up on the first output line.
        Console.WriteLine(driver.PluginName & " " & driver.PluginVersion.ToString & ", bus device: " & bus.open("", "KNXHost", "KNXHost", False))
        Dim line = Console.ReadLine()
        ' ReadLine gives Nothing at the end of input, which ends the loop and closes the bus
        ' device.
        While line IsNot Nothing
            ' Dropping empty entries skips blank lines and treats runs of spaces as one separator.
            ' An action with too few words raises an index exception here, and because nothing
            ' catches it the program ends.
            Dim word = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If word.Length > 0 Then Run(word)
            line = Console.ReadLine()
        End While
        bus.close()
    End Sub

    Private Sub Run(word As String())
        Select Case word(0)
            Case "param"
                ' Only the first word after the name is stored, so a parameter value cannot
                ' contain spaces.
                driver.Parameters(word(1)) = word(2)
            Case "device"
                ' Follows the same order the host uses: create the device for the module, fill in
                ' name, address and options, add it to Devices, then call DeviceAdded.
                Dim d = driver.CreateDeviceForModule(New KnownModule(word(1)))
                d.Name = word(2)
                d.Address = word(3)
                d.Options = If(word.Length > 4, word(4), "")
                driver.Devices.Add(d)
                driver.DeviceAdded(d)
            Case "start"
                ' SetParams runs before Startup so that values given with param are read in before
                ' the connection opens.
                driver.SetParams()
                driver.Startup()
                Console.WriteLine("State: " & driver.State.ToString)
            Case "stop"
                driver.Shutdown()
                Console.WriteLine("State: " & driver.State.ToString)
            Case "send"
                ' Everything after the device name is joined back with single spaces, so "send dim
                ' ON 45" sends "ON 45" to the device named dim.
                Dim command = String.Join(" ", word.Skip(2))
                Console.WriteLine("command [" & driver.MaskedLogCommand(command) & "] to " & word(1))
                ' Find returns the first device with that name, with a repeat count of 1.
                Console.WriteLine("SendCommand: " & driver.SendCommand(driver.Devices.Find(Function(d) d.Name = word(1)), command, 1))
            Case "bus"
                Dim value = String.Join(" ", word.Skip(3))
                ' Takes an address, a datapoint type and a value. For 1.001 the value text goes
                ' out unchanged with the bits flag True. Any other type is converted first, so
                ' "bus 15/7/1 5.001 45" writes the 5.001 encoding of 45.
                Console.WriteLine("bus: " & bus.write(word(1), If(word(2) = "1.001", value, convert.toDPT(word(2), value)), word(2) = "1.001"))
            Case "hourly"
                driver.HourlyEvent()
            Case "wait"
                ' Val accepts fractions, so "wait 0.5" sleeps 500 ms, and a word that is not a
                ' number sleeps 0 ms.
                Threading.Thread.Sleep(CInt(Val(word(1)) * 1000))
            Case "show"
                Console.WriteLine("port [" & driver.Port & "] ports [" & driver.PortsList & "] addresses [" & driver.DevicesAddressList & "] xml [" & driver.AdditionalXml & "]")
                For Each d In driver.Devices
                    Console.Write(d.Name & " " & d.Module & " level " & d.Level)
                    ' Thermostat fields are printed only for devices of module KNX_THERMO that
                    ' also implement IThermostat. Other devices show only name, module and level.
                    Dim t = TryCast(d, IThermostat)
                    If d.Module = "KNX_THERMO" AndAlso t IsNot Nothing Then
                        Console.Write(String.Format(" temp {0} heat {1} cool {2} {3} fan {4} scale {5}", t.CurrentTemp, t.HeatSpTemp, t.CoolSpTemp, t.HvacMode, t.FanMode, t.TempScale))
                    End If
                    Console.WriteLine()
                Next
            Case Else
                ' An unknown action is reported and reading goes on with the next line.
                Console.WriteLine("unknown action: " & word(0))
        End Select
    End Sub

End Module
