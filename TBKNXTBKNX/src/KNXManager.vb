Imports System.Runtime.InteropServices
Imports EmbeddedAutomation.mServer.Api
Imports EmbeddedAutomation.mHome.Api

<Guid("800998c4-5803-4f4a-92ca-a3c85585e29d")> _
Public Class KNXManager
  Inherits AbstractAdapterDriver

#Region " private fields "
  Private Shared _version As New Version(1, 0, 0)
  Private Const _driverName As String = "KNX_A"
  Private Const DEF_RESP_TIMEOUT As Integer = 1500
  Private Const MAX_RESP_TIMEOUT As Integer = 50000
  Private _iTimeout As Integer ' response timeout interval in msec

  Private prodFam As String = "mControl"
  Private prodID As String = "mctl21"

  Public WithEvents knx_con As New KNX_gateway.KNX_connection
  Public knx_convert As New DPT_info.DPT_info.DPT_conversion

  ''' <summary>
  ''' Address that receives the stop "0" when the shade step timer elapses.
  ''' </summary>
  Private saveAddr As String
  Private WithEvents tid As New Timers.Timer
  ''' <summary>
  ''' Direction of the running shade step: 0 up, 1 down.
  ''' </summary>
  Private shadeDir As Integer
  ''' <summary>
  ''' Measures time since the running shade step started or was last extended, used to extend the timer.
  ''' </summary>
  Private sw As New Stopwatch

  ''' <summary>
  ''' Number of one-minute thermostat timer ticks between re-evaluations.
  ''' </summary>
  Private thermoMin As Integer = 15
  Private thermoInt As Integer = 0
  ''' <summary>
  ''' Set once the shared thermostat timer exists so later thermostats do not create another.
  ''' </summary>
  Private thermoTidOn As Boolean = False

  Private WithEvents thermoTid As Timers.Timer

  ''' <summary>
  ''' Counts "Connection Opened OK" reports between log entries.
  ''' </summary>
  Private conRepetitions As Integer = 0

#End Region

#Region " standard properties "

  ''' <summary>
  ''' Get gets a name that identifies the plug-in and should be unique.
  ''' </summary>
  ''' <value>
  ''' implement to return the string literal '_driverName'.
  ''' </value>
  ''' <remarks>
  ''' Note that this property should be unique; consider using the name of your module prefixed by
  ''' your company name.
  ''' </remarks>
  Public Overrides ReadOnly Property PluginName() As String
    Get
      Return _driverName
    End Get
  End Property

  ''' <summary>
  ''' Get gets the version of the plugin.
  ''' </summary>
  ''' <value>implement to return the version of your code.</value>
  Public Overrides ReadOnly Property PluginVersion() As System.Version
    Get
      Return _version
    End Get
  End Property
#End Region

#Region " initialization "

  ''' <summary>
  ''' InternalSetParams is called to store driver parameters. 
  ''' </summary>
  ''' <remarks>
  ''' Driver parameters are stored in the <see cref="Parameters" /> 
  ''' property collection. 
  ''' The collection contents is simply a set of keys-value pairs. 
  ''' When mServer calls InternalSetParams your task is to 
  ''' store the relevant key-values as private fields of your adapter 
  ''' class.
  ''' </remarks>
  Protected Overrides Sub InternalSetParams()
    ' fetch response timeout parameter
    _iTimeout = Me.GetParamInt("ResponseTimeout", DEF_RESP_TIMEOUT)
    ' Accepted range is 0 to MAX_RESP_TIMEOUT ms; a value outside it is reported in the log.
    If _iTimeout < 0 OrElse _iTimeout > MAX_RESP_TIMEOUT Then SrvUtil.LogError(String.Format("{0}: invalid response timeout parameter; reset to default.", Me.PluginName))
  End Sub
#End Region

#Region " start/stop the driver or the mServer "

  ''' <summary>
  ''' InternalStartup is called during mServer initialization.
  ''' </summary>
  ''' <remarks>
  ''' The plugin should change the state to EAdapterState.Connecting and open the 
  ''' connection to the device.
  ''' When open the plugin should change its state.
  ''' Note that the controller will wait until the plugin state 
  ''' is Connected, so doing any delay initializations here is equivalent to 
  ''' increasing the startup time for the plugin.
  ''' No status updates should be sent back to the server as part of this 
  ''' initialization.
  ''' </remarks>
  Protected Overrides Sub InternalStartup()
    Dim retmsg As String

    Me.State = EAdapterState.Connecting

    Try
      retmsg = openKNX()
    Catch ex As Exception
      retmsg = ex.Message
    End Try

    ' openKNX signals failure with a "|x|" prefix; an exception message is treated the same way
    ' and leaves the adapter in Failure.
    If retmsg.StartsWith("|x|") Then
      SrvUtil.LogDebug("KNX connection: " & retmsg)
      Me.State = EAdapterState.Failure
      Return
    Else
      SrvUtil.LogDebug("KNX connection: " & retmsg)
    End If

    Dim retstring As String = "-"

    ' Update devices status
    Dim devices As IEnumerator = SrvUtil.GetDevicesEnumerator(Me)
    While devices.MoveNext
      Dim d As AbstractDevice = devices.Current
      Try
        Select Case d.Module
          Case "KNX_BINSW"
            retstring = statusSwitch(d, knx_con.read(d.Address), d.Address, True)
          Case "KNX_MLSW"
            retstring = statusDimmer(d, knx_con.read(d.Address), d.Address, True)
          Case "KNX_THERMO"
            If thermoTidOn = False Then
              ' Only one minute timer is created for all thermostats. Assigning a new instance to
              ' the WithEvents field attaches tid_Thermo through its Handles clause.
              thermoTid = New System.Timers.Timer()
              thermoTid.Enabled = True
              thermoTid.Interval = 60000 '1 min
              thermoTid.Start()
              thermoTidOn = True
            End If
            retstring = statusThermostat(d, knx_con.read(d.Address), d.Address, True)
          Case "KNX_SHADES1"
            retstring = ""
          Case "KNX_SHADES2"
            retstring = ""
          Case "KNX_SHADES3"
            retstring = statusShades(d, knx_con.read(d.Address), d.Address, True)
          Case "KNX_SCENE"
            retstring = ""
          Case "KNX_AUDIO1"
            retstring = statusAudio(d, knx_con.read(d.Address), d.Address, True)
          Case "KNX_AUDIO2"
            retstring = ""
          Case "KNX_TIME"
            retstring = ""
          Case Else
            retstring = ""
        End Select
      Catch ex As Exception
        If SrvUtil.DebugLevel >= 2 Then
          SrvUtil.LogDebug("KNX status: no data read for device [" & d.Name & ", " & d.Address & "]")
        End If
      End Try

      If SrvUtil.DebugLevel >= 2 And retstring = "-" Then
        SrvUtil.LogDebug("KNX status: no data read for device [" & d.Name & ", " & d.Address & "]")
      End If
    End While

    If knx_con.getDemo = True Then
      SrvUtil.LogDebug("KNX connection: Bus traffic limited to address '15/7/1'")
    End If

    ' Leaves the shade step timer idle so the first step command starts a fresh step.
    tid.Enabled = False

    '
    ' When done, or if startup fails, remember to set the 
    ' State property to one of the following:
    '  EAdapterState.CommandStation: adapter is connected
    '  EAdapterState.Connected: command station not required and was not found.
    '  EAdapterState.Failure: initialization failed.
    ' For a complete set of supported states, see the help file.
    '
    Me.State = EAdapterState.Connected
  End Sub

  ''' <summary>
  ''' InternalShutdown is called when the adapter is stopped 
  ''' </summary>
  ''' <remarks>
  ''' The plugin should change the State to EAdapterState.Disconnecting and close the 
  ''' connection to the device.
  ''' When the connection to the device is closed, the state
  ''' of the plugin should be changed.
  ''' </remarks>
  Protected Overrides Sub InternalShutdown()
    Me.State = EAdapterState.Disconnecting

    ' Stops the shade step and thermostat timers so nothing is sent after the close; a new step
    ' starts the shade timer again and InternalStartup creates a new thermostat timer.
    tid.Stop()
    sw.Reset()
    RemoveHandler tid.Elapsed, AddressOf tid_Shades
    If thermoTidOn Then thermoTid.Stop()
    thermoTidOn = False

    Try
      Dim retmsg As String = knx_con.close()
      SrvUtil.LogDebug("KNX connection: " & retmsg)
    Catch ex As Exception
      SrvUtil.LogDebug("KNX connection: " & ex.Message)
    End Try

    Me.State = EAdapterState.Disconnected
  End Sub
#End Region

#Region " device control "

  ''' <summary>
  ''' CreateDeviceForModule instantiates a device object for the specific module type.
  ''' </summary>
  ''' <param name="devModule">IKnownModule interface to the module device</param>
  ''' <returns>IAbstractDevice interface to the device object</returns>
  ''' <remarks>
  ''' CreateDeviceForModule is called for each device defined by one of the known 
  ''' modules to be actually installed in the system; that is, a device is "known Module" 
  ''' (see <see cref="GetKnownModules" />) and it is added to the catalogue.
  ''' </remarks>
  Public Overrides Function CreateDeviceForModule(ByVal devModule As IKnownModule) As AbstractDevice
    Return MyBase.CreateDeviceForModule(devModule)
    ' the above code creates a generic Device object and is suitable 
    ' if your plugin doesn't require specialized Device classes.
  End Function

  ''' <summary>
  ''' A device was added to the database
  ''' </summary>
  ''' <param name="devrec">a reference to the device structure.</param>
  ''' <remarks>
  ''' Most devices require a defined startup sequence to initialize 
  ''' values in some case and synch the physical and mserver level, 
  ''' in all other cases we need to initialize information maintained 
  ''' at driver level.
  ''' </remarks>
  Public Overrides Sub DeviceAdded(ByVal devrec As AbstractDevice)
    ' Read errors are ignored so MyBase.DeviceAdded is always reached.
    Try
      Select Case devrec.Module
        Case "KNX_BINSW"
          statusSwitch(devrec, knx_con.read(devrec.Address), devrec.Address, True)
        Case "KNX_MLSW"
          statusDimmer(devrec, knx_con.read(devrec.Address), devrec.Address, True)
        Case "KNX_THERMO"
          statusThermostat(devrec, knx_con.read(devrec.Address), devrec.Address, True)
        Case "KNX_SHADES1"
        Case "KNX_SHADES2"
        Case "KNX_SHADES3"
          statusShades(devrec, knx_con.read(devrec.Address), devrec.Address, True)
        Case "KNX_SCENE"
        Case "KNX_AUDIO1"
          statusAudio(devrec, knx_con.read(devrec.Address), devrec.Address, True)
        Case "KNX_AUDIO2"
        Case "KNX_TIME"
        Case Else
      End Select
    Catch ex As Exception
    End Try

    ' if you need to trigger subsequent operations, place the code below at the END of your DeviceAdded override
    MyBase.DeviceAdded(devrec)
  End Sub

  ''' <summary>
  ''' A device is being removed from the database
  ''' </summary>
  ''' <param name="devrec">Reference to the device object being removed.</param>
  ''' <remarks>
  ''' You need to override this method if your plugin maintains
  ''' any information specific to the device being removed.
  ''' </remarks>
  Public Overrides Sub DeviceRemoved(ByVal devrec As AbstractDevice)
  End Sub

  ''' <summary>
  ''' Initializes a device value at the plugin and device level.   
  ''' </summary>
  ''' <param name="devrec">Reference to the device object being initialized.</param>
  ''' <remarks>
  ''' This is called when you change the initial value of the device; you 
  ''' need to override this method if your module supports the device initialization.
  ''' </remarks>
  Public Overrides Sub InitDevice(ByVal devrec As AbstractDevice)
  End Sub

  ''' <summary>
  ''' Synch device values between driver and mServer.   
  ''' </summary>
  ''' <param name="devrec">Reference to the device object being queried.</param>
  ''' <remarks>
  ''' Reads the current device level at the device and driver level and
  ''' updates the device record.  This should make sure that the 
  ''' returned device level (or state, in case of digital devices) reflects 
  ''' the ACTUAL state of the device object.
  ''' 
  ''' If you cannot query your device for its status because doing so is not part 
  ''' of its interface, then return to the mServer level the values that 
  ''' indicate the unknown condition; you may want to do the same if the 
  ''' device is not currently connected.  You should return 'unknown' 
  ''' by setting the level to -1, and return or 'unknown' or 'on' or 'off' for 
  ''' the state, if the value HAS to be represented by one of thos options.
  ''' </remarks>
  Public Overrides Sub QueryDevice(ByVal devrec As AbstractDevice)
  End Sub

  ''' <summary>
  ''' Sends a command to a device.
  ''' </summary>
  ''' <param name="devrec">Reference to the device object that must receive the command.</param>
  ''' <param name="command">a string that contains both a level value (optional) and a command (mandatory). Allowed commands depend on the device module.</param>
  ''' <param name="repeatCount">the number of repetitions is forwarded from the runCommand method call.</param>
  ''' <returns>true if successful, false if not.</returns>
  ''' <remarks>
  ''' If you receive a SET command make sure to apply the proper 
  ''' clamping before sending the command.  At the end of processing, 
  ''' set the new value in the device record.
  ''' </remarks>
  Public Overrides Function SendCommand(ByVal devrec As AbstractDevice, ByVal command As String, ByVal repeatCount As Integer) As Boolean
    ' Commands are routed by module. Exceptions from a handler are caught and logged here, not passed to
    ' the server, which is then told False.
    Try
      Select Case devrec.Module
        Case "KNX_BINSW"
          cmdSwitch(devrec, command)
        Case "KNX_MLSW"
          cmdDimmer(devrec, command)
        Case "KNX_THERMO"
          cmdThermostat(devrec, command)
        Case "KNX_SHADES1"
          cmdShades(devrec, command)
        Case "KNX_SHADES2"
          cmdShades(devrec, command)
        Case "KNX_SHADES3"
          cmdShades(devrec, command)
        Case "KNX_SCENE"
          cmdScene(devrec, command)
        Case "KNX_AUDIO1"
          cmdAudio(devrec, command)
        Case "KNX_AUDIO2"
          cmdAudio(devrec, command)
        Case "KNX_TIME"
          cmdTime(devrec, command)
      End Select
      Return True
    Catch ex As Exception
      SrvUtil.LogDebug("KNX command: " & ex.Message & " for device [" & devrec.Name & "]")
    End Try
  End Function

  ''' <summary>
  ''' Handles hourly events
  ''' </summary>
  ''' <remarks>
  ''' If you want to perform hourly maintenance, override 
  ''' this procedure; if you don't, you can safely remove
  ''' the MustOverride procedure override.
  ''' </remarks>
  Public Overrides Sub HourlyEvent()
    ' Sends date and time to the bus once an hour for every KNX_TIME device.
    Dim devices As IEnumerator = SrvUtil.GetDevicesEnumerator(Me)
    While devices.MoveNext
      If devices.Current.Module = "KNX_TIME" Then
        cmdTime(devices.Current, "SEND")
      End If
    End While
  End Sub

  ''' <summary>
  ''' Handles midnight events
  ''' </summary>
  ''' <remarks>
  ''' If you want to perform midnight maintenance, override 
  ''' this procedure; if your driver doesn't require midnight maintenance
  ''' simply remove the MustOverride procedure override.
  ''' </remarks>
  Public Overrides Sub MidnightEvent()
  End Sub
#End Region

#Region " properties "

  ''' <summary>
  ''' The port assigned to this driver has possibly changed
  ''' </summary>
  ''' <returns>the current port number</returns>
  ''' <remarks>
  ''' This property represents the IP port assigned to the device at runtme.
  ''' The standard implementation simply returns the value of the "Port" parameter.
  ''' If you implement your driver over a RS-compliant serial port, you must override
  ''' both Get and Set properties to return and set the serial port of your device.
  ''' </remarks>
  Public Overrides Property Port() As String
    Get
      Return MyBase.Port
    End Get
    Set(ByVal Value As String)
      MyBase.Port = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns a comma-separated list of all the ports assigned to this driver
  ''' </summary>
  ''' <returns>a comma-separated list of serial port names</returns>
  ''' <remarks>
  ''' This property is automatically implemented for IP-based devices.
  ''' If you implement your driver over a RS-compliant serial port, you must override
  ''' this property and return a comma-separated list of strings, where each string specifies
  ''' the name and characteristics of the serial port.
  ''' </remarks>
  Public Overrides ReadOnly Property PortsList() As String
    Get
      Return MyBase.PortsList
    End Get
  End Property

  ''' <summary>
  ''' Returns a comma-separated list of address strings defined in this driver
  ''' </summary>
  ''' <returns>a comma-separated list of address strings.</returns>
  ''' <remarks>
  ''' Implement this property to simply return a list of all the device
  ''' addresses the driver is currently controllling (comma-separated.)
  ''' REMARK: insert no spaces before or after the comma separator!
  ''' </remarks>
  Public Overrides ReadOnly Property DevicesAddressList() As String
    Get
      Return MyBase.DevicesAddressList
    End Get
  End Property

#End Region

#Region " overrides for other server-side functions "

  ''' <summary>
  ''' Dumps additional XML data for the driver instance.
  ''' </summary>
  ''' <returns>a string containing additional XML or nothing.</returns>
  ''' <remarks>
  ''' This method should be overridden only if needed. 
  ''' </remarks>
  Public Overrides Function AdditionalXml() As String
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns a masked representation of a command
  ''' </summary>
  ''' <param name="command">a raw command</param>
  ''' <returns>a masked command</returns>
  ''' <remarks>
  ''' Masking removes private information from a command before 
  ''' it is written to the Eventlog.
  ''' </remarks>
  Public Overrides Function MaskedLogCommand(ByVal command As String) As String
    Return command
  End Function
#End Region

#Region "KNX - mServer"

  Private Sub cmdSwitch(ByVal devrec As AbstractDevice, ByVal command As String)
    Dim retstring As String = "-"
    Dim address = devrec.Address

    Select Case command
      Case "ON"
        retstring = "1"
        devrec.Level = 100
      Case "OFF"
        retstring = "0"
        devrec.Level = 0
    End Select

    sendToKNX(devrec.Name, address, retstring, True)
    UpdateAtSend(devrec, address, retstring)
  End Sub

  Private Sub cmdDimmer(ByVal devrec As AbstractDevice, ByVal command As String)
    Dim retstring As String = "-"
    Dim address = devrec.Address

    Select Case command
      Case "ON"
        retstring = "100"
        devrec.Level = 100
      Case "OFF"
        retstring = "0"
        devrec.Level = 0
      Case "DIM"
        Dim t As Integer
        ' DIM and BRIGHT move the level by 10 and clamp it to 0..100, e.g. 95 + 10 gives 100.
        t = devrec.Level - 10
        If t < 0 Then
          t = 0
        ElseIf t > 100 Then
          t = 100
        End If
        retstring = t
        devrec.Level = retstring
      Case "BRIGHT"
        Dim t As Integer
        t = devrec.Level + 10
        If t < 0 Then
          t = 0
        ElseIf t > 100 Then
          t = 100
        End If
        retstring = t
        devrec.Level = retstring
      Case Else
        ' A level command is "ON" followed by a separator and the level, e.g. "ON 45" gives "45".
        If command.StartsWith("ON") Then
          retstring = command.Substring(3)
        End If
        devrec.Level = retstring
    End Select

    sendToKNX(devrec.Name, address, knx_convert.toDPT("5.001", retstring), False)
    UpdateAtSend(devrec, address, retstring)
  End Sub

  Private Sub cmdShades(ByVal devrec As AbstractDevice, ByVal command As String)
    Dim retstring As String = "-"
    Dim address = devrec.Address

    Select Case command
      Case "ALLUP"
        ' SHADES3 takes a percentage position, 0 fully up and 100 fully down; the other shade
        ' modules take one bit, 0 up and 1 down.
        If devrec.Module = "KNX_SHADES3" Then
          retstring = "0"
          sendToKNX(devrec.Name, address, knx_convert.toDPT("5.001", retstring), False)
          devrec.Level = retstring
        Else
          retstring = "0"
          sendToKNX(devrec.Name, address, retstring, True)
        End If
      Case "ALLDOWN"
        If devrec.Module = "KNX_SHADES3" Then
          retstring = "100"
          sendToKNX(devrec.Name, address, knx_convert.toDPT("5.001", retstring), False)
          devrec.Level = retstring
        Else
          retstring = "1"
          sendToKNX(devrec.Name, address, retstring, True)
        End If
      Case "SHADESTOP"
        retstring = "0"
        ' Stop goes to Options item 0, and this address is also the one passed to UpdateAtSend
        ' below.
        address = devrec.Options.Split("|")(0)
        sendToKNX(devrec.Name, address, retstring, True)
      Case "SHADEUP"
        Dim t As Integer
        ' SHADEUP lowers the position by 10 and SHADEDOWN raises it, both clamped to 0..100.
        t = devrec.Level - 10
        If t < 0 Then
          t = 0
        ElseIf t > 100 Then
          t = 100
        End If
        retstring = t
        sendToKNX(devrec.Name, address, knx_convert.toDPT("5.001", retstring), False)
        devrec.Level = retstring
      Case "SHADEDOWN"
        Dim t As Integer
        t = devrec.Level + 10
        If t < 0 Then
          t = 0
        ElseIf t > 100 Then
          t = 100
        End If
        retstring = t
        sendToKNX(devrec.Name, address, knx_convert.toDPT("5.001", retstring), False)
        devrec.Level = retstring

      Case "STEPUPBIT"
        retstring = "0"
        ' Options is "period in seconds|stop address"; the stop address gets "0" when the period
        ' ends.
        Dim addressVal As Object = devrec.Options.Split("|")
        Try
          ' Only one shade step can run at a time, shared by all shade devices. A command in the
          ' other direction while the timer runs is still sent, but the running timer is left as
          ' it is.
          If Not tid.Enabled Then
            shadeDir = 0
            saveAddr = addressVal(1)
            ' The handler is attached only while the timer is idle and detached again in
            ' tid_Shades or InternalShutdown, so at most one copy is attached at a time.
            AddHandler tid.Elapsed, AddressOf tid_Shades
            tid.Interval = Val(addressVal(0)) * 1000
            tid.Enabled = True
            tid.Start()
            sw.Start()
          Else
            If shadeDir = 0 Then
              retstring = "-"
              tid.Stop()
              ' Extends a running step in the same direction: new interval is the remaining time
              ' plus one more period, e.g. interval 5000 ms, 2000 ms elapsed, period 5 s gives
              ' 3000 + 5000 = 8000 ms. Setting retstring to "-" keeps the start bit from being
              ' sent again.
              tid.Interval = (tid.Interval - sw.ElapsedMilliseconds) + Val(addressVal(0)) * 1000
              sw.Restart()
              tid.Start()
            End If
          End If
        Catch ex As Exception
        End Try
        sendToKNX(devrec.Name, address, retstring, True)
      Case "STEPDOWNBIT"
        retstring = "1"
        Dim addressVal = devrec.Options.Split("|")
        Try
          If Not tid.Enabled Then
            shadeDir = 1
            saveAddr = addressVal(1)
            AddHandler tid.Elapsed, AddressOf tid_Shades
            tid.Interval = Val(addressVal(0)) * 1000
            tid.Enabled = True
            tid.Start()
            sw.Start()
          Else
            If shadeDir = 1 Then
              retstring = "-"
              tid.Stop()
              tid.Interval = (tid.Interval - sw.ElapsedMilliseconds) + Val(addressVal(0)) * 1000
              sw.Restart()
              tid.Start()
            End If
          End If
        Catch ex As Exception
        End Try
        sendToKNX(devrec.Name, address, retstring, True)
    End Select

    UpdateAtSend(devrec, address, retstring)
  End Sub

  Private Sub cmdScene(ByVal devrec As AbstractDevice, ByVal command As String)
    Dim retstring As String = "-"
    Dim address = devrec.Address

    Select Case command
      Case "SETSCENE"
        ' Options holds a one-based scene number and the bus value is zero-based, e.g. "5" is sent
        ' as 4.
        retstring = Val(devrec.Options) - 1
      Case "SAVESCENE"
        ' Saving uses the same zero-based scene number plus 128, e.g. Options "5" recalls with 4
        ' and saves with 132.
        retstring = Val(devrec.Options) + 127
    End Select

    sendToKNX(devrec.Name, address, retstring, False)
    UpdateAtSend(devrec, address, retstring)
  End Sub

  Private Sub cmdAudio(ByVal devrec As AbstractDevice, ByVal command As String)
    Dim retstring As String = "-"
    Dim address = devrec.Address

    Select Case command

      Case "PLAY"
        ' AUDIO1 sends play and stop on Options item 1; volume goes to Address.
        If devrec.Module = "KNX_AUDIO1" Then
          address = devrec.Options.Split("|")(1)
        End If
        retstring = "1"
        sendToKNX(devrec.Name, address, retstring, True)
      Case "STOP"
        If devrec.Module = "KNX_AUDIO1" Then
          address = devrec.Options.Split("|")(1)
        End If
        retstring = "0"
        sendToKNX(devrec.Name, address, retstring, True)
      Case "DIM"
        Dim t As Integer
        t = devrec.Level - 10
        If t < 0 Then
          t = 0
        ElseIf t > 100 Then
          t = 100
        End If
        retstring = t
        sendToKNX(devrec.Name, address, knx_convert.toDPT("5.001", retstring), False)
        devrec.Level = retstring
      Case "BRIGHT"
        Dim t As Integer
        t = devrec.Level + 10
        If t < 0 Then
          t = 0
        ElseIf t > 100 Then
          t = 100
        End If
        retstring = t
        sendToKNX(devrec.Name, address, knx_convert.toDPT("5.001", retstring), False)
        devrec.Level = retstring
      Case "PREV"
        retstring = "0"
        ' Previous and next share Options item 0, as bit 0 and bit 1.
        address = devrec.Options.Split("|")(0)
        sendToKNX(devrec.Name, address, "0", True)
      Case "NEXT"
        retstring = "1"
        address = devrec.Options.Split("|")(0)
        sendToKNX(devrec.Name, address, "1", True)
    End Select

    UpdateAtSend(devrec, address, retstring)
  End Sub

  Private Sub cmdTime(ByVal devrec As AbstractDevice, ByVal command As String)
    Select Case command
      Case "SEND"
        Dim sendTime As Date = Now
        ' Date goes to Address as DPT 11.001 and time to Options item 0 as DPT 10.001, from text
        ' such as "Monday, 9.5:7".
        sendToKNX(devrec.Name, devrec.Address, knx_convert.toDPT("11.001", sendTime.Date), False)
        sendToKNX(devrec.Name, devrec.Options.Split("|")(0), knx_convert.toDPT("10.001", sendTime.DayOfWeek.ToString & ", " & sendTime.Hour & "." & sendTime.Minute & ":" & sendTime.Second), False)
    End Select
  End Sub

  ''' <summary>
  ''' Options is pipe-separated: item 1 heat setpoint address, item 2 cool setpoint address, items 3
  ''' and 4 heating and cooling outputs, item 5 fan. Address itself carries the current temperature.
  ''' </summary>
  Private Sub cmdThermostat(ByVal devrec As AbstractDevice, ByVal command As String)
    Dim retstring As String = "-"
    Dim mcon As EmbeddedAutomation.mServer.Api.IThermostat = devrec
    Dim items As Array = devrec.Options.Split("|")

    If command.StartsWith("SET") Then
      Dim setting As IThermostatSettings = SrvUtil.GetThermostatSettings(command)
      ' -999 in the settings means this setpoint was not changed, so nothing is sent for it.
      If setting.HeatSp <> -999 Then 'skip no changes
        ' With the Celsius scale the setting is converted to centigrade before it goes on the bus;
        ' otherwise it is sent as given. The device record keeps the unconverted setting.
        If mcon.TempScale = ETemperatureScale.Celsius Then
          retstring = SrvUtil.ConvertToCentigrade(setting.HeatSp)
          sendToKNX(devrec.Name, items(1), knx_convert.toDPT("9.001", retstring), False)
        Else
          retstring = setting.HeatSp
          sendToKNX(devrec.Name, items(1), knx_convert.toDPT("9.001", retstring), False)
        End If
        mcon.HeatSpTemp = setting.HeatSp
        UpdateAtSend(devrec, items(1), retstring)
      End If
      If setting.CoolSp <> -999 Then 'skip no changes
        If mcon.TempScale = ETemperatureScale.Celsius Then
          retstring = SrvUtil.ConvertToCentigrade(setting.CoolSp)
          sendToKNX(devrec.Name, items(2), knx_convert.toDPT("9.001", retstring), False)
        Else
          retstring = setting.CoolSp
          sendToKNX(devrec.Name, items(2), knx_convert.toDPT("9.001", retstring), False)
        End If
        mcon.CoolSpTemp = setting.CoolSp
        UpdateAtSend(devrec, items(2), retstring)
      End If

      Select Case setting.HvacMode
        Case EHvacMode.Heat_Cool_Auto
          mcon.HvacMode = EHvacMode.Heat_Cool_Auto
        Case EHvacMode.Heat_Only
          mcon.HvacMode = EHvacMode.Heat_Only
        Case EHvacMode.Cool_Only
          mcon.HvacMode = EHvacMode.Cool_Only
        Case EHvacMode.Off
          mcon.HvacMode = EHvacMode.Off
      End Select

      Select Case setting.FanMode
        Case EFanMode.Always_OFF
          sendToKNX(devrec.Name, items(5), "0", True)
          mcon.FanMode = EFanMode.Always_OFF
          UpdateAtSend(devrec, items(5), "0")
        Case EFanMode.Always_On
          sendToKNX(devrec.Name, items(5), "1", True)
          mcon.FanMode = EFanMode.Always_On
          UpdateAtSend(devrec, items(5), "1")
      End Select

      ' Outputs are recomputed at once so a new setpoint or mode takes effect without waiting for
      ' the next timer tick.
      evaluateThermostat(devrec)
    End If
  End Sub

  Private Sub evaluateThermostat(ByVal devrec As AbstractDevice)
    Dim retstring As String = "-"
    Dim mcon As EmbeddedAutomation.mServer.Api.IThermostat = devrec
    Dim items As Array = devrec.Options.Split("|")

    ' Simple on/off control of the heating output (Options item 3): 100 % while the current
    ' temperature is below the heat setpoint, else 0 %, e.g. 68 against 70 gives 100.
    ' Heat_Cool_Auto drives both outputs.
    If mcon.HvacMode = EHvacMode.Heat_Only Or mcon.HvacMode = EHvacMode.Heat_Cool_Auto Then
      If mcon.CurrentTemp < mcon.HeatSpTemp Then
        retstring = "100"
        sendToKNX(devrec.Name, items(3), knx_convert.toDPT("5.001", retstring), False)
      Else
        retstring = "0"
        sendToKNX(devrec.Name, items(3), knx_convert.toDPT("5.001", retstring), False)
      End If
      UpdateAtSend(devrec, items(3), retstring)
    End If

    ' Cooling output (Options item 4) is 100 % while the current temperature is above the cool
    ' setpoint, else 0 %.
    If mcon.HvacMode = EHvacMode.Cool_Only Or mcon.HvacMode = EHvacMode.Heat_Cool_Auto Then
      If mcon.CurrentTemp > mcon.CoolSpTemp Then
        retstring = "100"
        sendToKNX(devrec.Name, items(4), knx_convert.toDPT("5.001", retstring), False)
      Else
        retstring = "0"
        sendToKNX(devrec.Name, items(4), knx_convert.toDPT("5.001", retstring), False)
      End If
      UpdateAtSend(devrec, items(4), retstring)
    End If
  End Sub

  ''' <summary>
  ''' bits tells write whether data is a single one-bit value ("0" or "1").
  ''' </summary>
  Private Sub sendToKNX(ByVal name As String, ByVal address As String, ByVal data As String, ByVal bits As Boolean)
    ' "-" in data or address means there is nothing to send; callers use it to suppress a
    ' telegram.
    If data <> "-" And address <> "-" Then
      ' An address holding a comma is not written, only logged.
      If address.Contains(",") = False Then
        Dim ret As String
        Try
          ret = knx_con.write(address, data, bits)
        Catch ex As Exception
          ret = ex.Message
        End Try
        ' The gateway reports failures with a "|x|" prefix; an exception is turned into its
        ' message and logged the same way.
        If ret.StartsWith("|x|") Then
          SrvUtil.LogDebug("KNX connection: " & ret)
        Else
          SrvUtil.LogDebug("KNX telegram to bus: [" & address & ", " & data & "] for device [" & name & "]")
        End If
      Else
        SrvUtil.LogDebug("KNX connection: Could not send telegram with address [" & address & "]")
      End If
    End If
  End Sub

  Private Function statusSwitch(ByVal devrec As AbstractDevice, ByVal data As Object, ByVal adress As String, ByVal rawData As Boolean) As Object
    If rawData Then
      data = knx_convert.fromDPT("1.001", data, False)
    End If
    Dim retstring As String
    ' "0" and "1" map to OFF and ON; anything else sets level -1, the unknown value described for
    ' QueryDevice.
    Select Case data
      Case "0"
        retstring = "OFF"
        devrec.Level = 0
      Case "1"
        retstring = "ON"
        devrec.Level = 100
      Case Else
        retstring = "unknown"
        devrec.Level = -1
    End Select

    If SrvUtil.DebugLevel >= 2 Then
      SrvUtil.LogDebug("KNX status updated: [" & adress & ", " & retstring & "] for device [" & devrec.Name & "]")
    End If
    Return retstring
  End Function

  Private Function statusDimmer(ByVal devrec As AbstractDevice, ByVal data As Object, ByVal adress As String, ByVal rawData As Boolean) As Object
    If rawData Then
      data = knx_convert.fromDPT("5.001", data, False)
    End If
    Dim retstring As String
    ' Values outside 0..100 set level -1. CInt throws on non-numeric data, which the callers
    ' catch.
    If CInt(data) >= 0 And CInt(data) <= 100 Then
      retstring = data
      devrec.Level = data
    Else
      retstring = "unknown"
      devrec.Level = -1
    End If

    If SrvUtil.DebugLevel >= 2 Then
      SrvUtil.LogDebug("KNX status updated: [" & adress & ", " & retstring & "] for device [" & devrec.Name & "]")
    End If
    Return retstring
  End Function

  Private Function statusShades(ByVal devrec As AbstractDevice, ByVal data As Object, ByVal adress As String, ByVal rawData As Boolean) As Object
    If rawData Then
      data = knx_convert.fromDPT("5.001", data, False)
    End If
    Dim retstring As String
    If CInt(data) >= 0 And CInt(data) <= 100 Then
      retstring = data
      devrec.Level = data
    Else
      retstring = "unknown"
      devrec.Level = -1
    End If

    If SrvUtil.DebugLevel >= 2 Then
      SrvUtil.LogDebug("KNX status updated: [" & adress & ", " & retstring & "] for device [" & devrec.Name & "]")
    End If
    Return retstring
  End Function

  Private Function statusAudio(ByVal devrec As AbstractDevice, ByVal data As Object, ByVal adress As String, ByVal rawData As Boolean) As Object
    If rawData Then
      data = knx_convert.fromDPT("5.001", data, False)
    End If
    Dim retstring As String
    If CInt(data) >= 0 And CInt(data) <= 100 Then
      retstring = data
      devrec.Level = data
    Else
      retstring = "unknown"
      devrec.Level = -1
    End If

    If SrvUtil.DebugLevel >= 2 Then
      SrvUtil.LogDebug("KNX status updated: [" & adress & ", " & retstring & "] for device [" & devrec.Name & "]")
    End If
    Return retstring
  End Function

  Private Function statusThermostat(ByVal devrec As AbstractDevice, ByVal data As Object, ByVal adress As String, ByVal rawData As Boolean) As Object
    Dim retstring As String = "unknown"
    Dim mcon As EmbeddedAutomation.mServer.Api.IThermostat = devrec
    Dim items As Array = devrec.Options.Split("|")
    ' Select Case compares the telegram address with each entry in order and the first match wins,
    ' so Address is checked before the Options addresses.
    Select Case adress
      Case devrec.Address
        If rawData Then
          data = knx_convert.fromDPT("9.001", data, False)
        End If
        ' -999.0 is skipped, leaving the stored temperature as it was.
        If data <> -999.0 Then
          ' Bus temperatures are converted to Fahrenheit when the scale is Celsius, matching the
          ' conversion done in cmdThermostat before sending.
          If mcon.TempScale = ETemperatureScale.Celsius Then
            mcon.CurrentTemp = SrvUtil.ConvertToFahrenheit(data)
          Else
            mcon.CurrentTemp = data
          End If
          retstring = data
        End If
      Case items(1).Trim
        If rawData Then
          data = knx_convert.fromDPT("9.001", data, False)
        End If
        If data <> -999.0 Then
          If mcon.TempScale = ETemperatureScale.Celsius Then
            mcon.HeatSpTemp = SrvUtil.ConvertToFahrenheit(data)
          Else
            mcon.HeatSpTemp = data
          End If
          retstring = data
        End If
      Case items(2).Trim
        If rawData Then
          data = knx_convert.fromDPT("9.001", data, False)
        End If
        If data <> -999.0 Then
          If mcon.TempScale = ETemperatureScale.Celsius Then
            mcon.CoolSpTemp = SrvUtil.ConvertToFahrenheit(data)
          Else
            mcon.CoolSpTemp = data
          End If
          retstring = data
        End If
      Case items(5).Trim
        If rawData Then
          data = knx_convert.fromDPT("1.001", data, False)
        End If
        Select Case data
          Case "0"
            mcon.FanMode = EFanMode.Always_OFF
            retstring = data
          Case "1"
            mcon.FanMode = EFanMode.Always_On
            retstring = data
          Case Else
            mcon.FanMode = EFanMode.unknown
            retstring = "unknown"
        End Select
      Case Else
        retstring = "unknown"
    End Select
    ' Every thermostat reading re-evaluates the outputs, so heating and cooling telegrams may be
    ' sent in reply to any update.
    evaluateThermostat(devrec)
    Return retstring
  End Function

  Private Function openKNX() As Object
    ' A new connection object is created on each open; assigning it to the WithEvents field moves
    ' the Status_event and KNX_event handlers to it.
    knx_con = New KNX_gateway.KNX_connection
    Return knx_con.open("softDesk", prodFam, prodID, False)
  End Function

  Private Sub Status_Event_Handler(ByVal [type] As String, ByVal data As String) Handles knx_con.Status_event
    If [type] = "ConnectionStatus" Then
      Select Case data
        Case "Connection Closed"
          If SrvUtil.DebugLevel >= 2 Then
            SrvUtil.LogDebug("KNX connection: Connection lost")
          End If
        Case "Connection Opened Broken"
          If SrvUtil.DebugLevel >= 2 Then
            SrvUtil.LogDebug("KNX connection: Connection lost")
          End If
        Case "Connection Opened Driver Only"
          If SrvUtil.DebugLevel >= 2 Then
            SrvUtil.LogDebug("KNX connection: Only driver opened")
          End If
        Case "Connection Opened OK"
          conRepetitions += 1
          ' "Connection Opened OK" is reported repeatedly, so it is logged only on every 40th
          ' report.
          If conRepetitions = 40 Then
            conRepetitions = 0
            If SrvUtil.DebugLevel >= 2 Then
              SrvUtil.LogDebug("KNX connection: Connection OK")
            End If
          End If
      End Select
    End If
  End Sub

  Private Sub tid_Thermo(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles thermoTid.Elapsed
    thermoInt += 1
    ' thermoMin counts one-minute ticks, so with 15 every thermostat is re-evaluated every 15
    ' minutes even when no telegram arrives.
    If thermoInt = thermoMin Then
      Dim devices As IEnumerator = SrvUtil.GetDevicesEnumerator(Me)
      While devices.MoveNext
        If devices.Current.Module = "KNX_THERMO" Then
          evaluateThermostat(devices.Current)
        End If
      End While
      thermoInt = 0
    End If

  End Sub

  ''' <summary>
  ''' Handles the elapsed event
  ''' </summary>
  Private Sub tid_Shades(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
    tid.Stop()
    sw.Reset()
    RemoveHandler tid.Elapsed, AddressOf tid_Shades
    tid.Enabled = False
    sendToKNX("unknown", saveAddr, "0", True)
    SrvUtil.LogDebug("KNX telegram to bus: [" & saveAddr & ", 0]")
  End Sub

  Private Sub KNX_EventHandler(ByVal adress As String, ByVal data As Object) Handles knx_con.KNX_event
    Dim retstring As String = "-"
    Dim match As Boolean = False
    Dim devices As IEnumerator = SrvUtil.GetDevicesEnumerator(Me)
    While devices.MoveNext
      Dim devrec As AbstractDevice = devices.Current
      Dim deviceAddress As String
      Select Case devrec.Module
        Case "KNX_BINSW"
          ' Switches, dimmers, SHADES3 and AUDIO1 take bus updates on Options item 0, not on
          ' Address, which is used for sending.
          Dim items As Array = devrec.Options.Split("|")
          deviceAddress = "," & items(0).Trim & ","
        Case "KNX_MLSW"
          Dim items As Array = devrec.Options.Split("|")
          deviceAddress = "," & items(0).Trim & ","
        Case "KNX_THERMO"
          Dim items As Array = devrec.Options.Split("|")
          ' Everything a thermostat listens to is collected in one comma list: current
          ' temperature, both setpoints and the fan address.
          deviceAddress = "," & devrec.Address & "," & items(1).Trim & "," & "," & items(2).Trim & "," & items(5).Trim & ","
        Case "KNX_SHADES1"
          ' Modules with an empty list never match a bus telegram.
          deviceAddress = ""
        Case "KNX_SHADES2"
          deviceAddress = ""
        Case "KNX_SHADES3"
          Dim items As Array = devrec.Options.Split("|")
          deviceAddress = "," & items(0).Trim & ","
        Case "KNX_SCENE"
          deviceAddress = ""
        Case "KNX_AUDIO1"
          Dim items As Array = devrec.Options.Split("|")
          deviceAddress = "," & items(0).Trim & ","
        Case "KNX_AUDIO2"
          deviceAddress = ""
        Case "KNX_TIME"
          deviceAddress = ""
        Case Else
          deviceAddress = ""
      End Select

      deviceAddress = deviceAddress.Trim
      ' Addresses are wrapped in commas on both sides so only whole entries match, e.g. ",1/2/3,"
      ' is found in ",1/2/3,4/0/1," but not in ",1/2/30,". Every device is checked, so one
      ' telegram can update several devices.
      If deviceAddress.Contains("," & adress & ",") Then
        Try
          Select Case devrec.Module
            Case "KNX_BINSW"
              retstring = statusSwitch(devrec, data, adress, True)
            Case "KNX_MLSW"
              retstring = statusDimmer(devrec, data, adress, True)
            Case "KNX_THERMO"
              retstring = statusThermostat(devrec, data, adress, True)
            Case "KNX_SHADES1"
              retstring = "-"
            Case "KNX_SHADES2"
              retstring = "-"
            Case "KNX_SHADES3"
              retstring = statusShades(devrec, data, adress, True)
            Case "KNX_SCENE"
              retstring = "-"
            Case "KNX_AUDIO1"
              retstring = statusAudio(devrec, data, adress, True)
            Case "KNX_AUDIO2"
              retstring = "-"
            Case "KNX_TIME"
              retstring = "-"
            Case Else
              retstring = "-"
          End Select
        Catch ex As Exception
        End Try
        match = True
        If SrvUtil.DebugLevel >= 2 And retstring <> "-" Then
          SrvUtil.LogDebug("KNX telegram from bus: [" & adress & ", " & retstring & "]")
        End If
      End If
    End While

    If SrvUtil.DebugLevel >= 5 And match = False Then
      SrvUtil.LogDebug("KNX telegram from bus: [" & adress & "] - No match in mControl")
    End If

  End Sub

  Private Sub UpdateAtSend(ByVal devrecFrom As AbstractDevice, ByVal adress As String, ByVal data As String)
    If data <> "-" And adress <> "-" Then
      Dim devices As IEnumerator = SrvUtil.GetDevicesEnumerator(Me)
      While devices.MoveNext
        Dim devrec As AbstractDevice = devices.Current
        Dim deviceAddress As String
        Select Case devrec.Module
          Case "KNX_BINSW"
            Dim items As Array = devrec.Options.Split("|")
            deviceAddress = "," & items(0).Trim & ","
          Case "KNX_MLSW"
            Dim items As Array = devrec.Options.Split("|")
            deviceAddress = "," & items(0).Trim & ","
          Case "KNX_THERMO"
            Dim items As Array = devrec.Options.Split("|")
            deviceAddress = "," & devrec.Address & "," & items(1).Trim & "," & "," & items(2).Trim & "," & items(5).Trim & ","
          Case "KNX_SHADES1"
            deviceAddress = ""
          Case "KNX_SHADES2"
            deviceAddress = ""
          Case "KNX_SHADES3"
            Dim items As Array = devrec.Options.Split("|")
            deviceAddress = "," & items(0).Trim & ","
          Case "KNX_SCENE"
            deviceAddress = ""
          Case "KNX_AUDIO1"
            Dim items As Array = devrec.Options.Split("|")
            deviceAddress = "," & items(0).Trim & ","
          Case "KNX_AUDIO2"
            deviceAddress = ""
          Case "KNX_TIME"
            deviceAddress = ""
          Case Else
            deviceAddress = ""
        End Select

        deviceAddress = deviceAddress.Trim
        ' Mirrors a value just sent to every other device that listens on the same address. The
        ' sending device is skipped because its record was already set by the command. rawData is
        ' False because data is already a plain value, not bus data.
        If deviceAddress.Contains("," & adress & ",") And Not devrec.Equals(devrecFrom) Then
          Try
            Select Case devrec.Module
              Case "KNX_BINSW"
                statusSwitch(devrec, data, adress, False)
              Case "KNX_MLSW"
                statusDimmer(devrec, data, adress, False)
              Case "KNX_THERMO"
                statusThermostat(devrec, data, adress, False)
              Case "KNX_SHADES1"
              Case "KNX_SHADES2"
              Case "KNX_SHADES3"
                statusShades(devrec, data, adress, False)
              Case "KNX_SCENE"
              Case "KNX_AUDIO1"
                statusAudio(devrec, data, adress, False)
              Case "KNX_AUDIO2"
              Case "KNX_TIME"
              Case Else
            End Select
          Catch ex As Exception
          End Try
        End If
      End While
    End If
  End Sub

#End Region

End Class
