' Stand-in for the home-automation server's plug-in API (EmbeddedAutomation.mServer.Api and
' EmbeddedAutomation.mHome.Api): the base classes, interfaces, enums and server utilities a
' driver plug-in is built on, with the calls the host makes to set, start and stop a driver.
' It does not rebuild the server; the host example plays its part.

Imports EmbeddedAutomation.mHome.Api

Namespace EmbeddedAutomation.mServer.Api

    Public Enum EAdapterState
        Connecting
        Connected
        CommandStation
        Failure
        Disconnecting
        Disconnected
    End Enum

    Public Interface IKnownModule
        ReadOnly Property Name As String
    End Interface

    Public Class KnownModule
        Implements IKnownModule

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String Implements IKnownModule.Name
    End Class

    ''' <summary>Temperatures are Fahrenheit; TempScale is the scale the device itself speaks.</summary>
    Public Interface IThermostat
        Property CurrentTemp As Double
        Property HeatSpTemp As Double
        Property CoolSpTemp As Double
        Property TempScale As ETemperatureScale
        Property HvacMode As EHvacMode
        Property FanMode As EFanMode
    End Interface

    Public MustInherit Class AbstractDevice
        Public Property Name As String
        Public Property Address As String
        Public Property [Module] As String
        Public Property Options As String = ""
        Public Property Level As Integer
    End Class

    ''' <summary>The generic device the server creates when a driver has no class of its own.</summary>
    Public Class Device
        Inherits AbstractDevice
        Implements IThermostat

        Public Property CurrentTemp As Double Implements IThermostat.CurrentTemp
        Public Property HeatSpTemp As Double Implements IThermostat.HeatSpTemp
        Public Property CoolSpTemp As Double Implements IThermostat.CoolSpTemp
        Public Property TempScale As ETemperatureScale Implements IThermostat.TempScale
        Public Property HvacMode As EHvacMode Implements IThermostat.HvacMode
        Public Property FanMode As EFanMode Implements IThermostat.FanMode
    End Class

    Public MustInherit Class AbstractAdapterDriver

        Public MustOverride ReadOnly Property PluginName As String
        Public MustOverride ReadOnly Property PluginVersion As Version
        Public Property State As EAdapterState = EAdapterState.Disconnected

        ''' <summary>The driver parameters, name and value, as the host stores them.</summary>
        Public ReadOnly Property Parameters As New Dictionary(Of String, String)

        ''' <summary>The devices the host has added for this driver.</summary>
        Public ReadOnly Property Devices As New List(Of AbstractDevice)

        Protected Function GetParamInt(name As String, defaultValue As Integer) As Integer
            Dim value As Integer
            If Parameters.ContainsKey(name) AndAlso Integer.TryParse(Parameters(name), value) Then Return value
            Return defaultValue
        End Function

        Protected MustOverride Sub InternalSetParams()
        Protected MustOverride Sub InternalStartup()
        Protected MustOverride Sub InternalShutdown()

        Public Sub SetParams()
            InternalSetParams()
        End Sub

        Public Sub Startup()
            InternalStartup()
        End Sub

        Public Sub Shutdown()
            InternalShutdown()
        End Sub

        Public Overridable Function CreateDeviceForModule(devModule As IKnownModule) As AbstractDevice
            Return New Device With {.Module = devModule.Name}
        End Function

        Public Overridable Sub DeviceAdded(devrec As AbstractDevice)
        End Sub

        Public MustOverride Sub DeviceRemoved(devrec As AbstractDevice)
        Public MustOverride Sub InitDevice(devrec As AbstractDevice)
        Public MustOverride Sub QueryDevice(devrec As AbstractDevice)
        Public MustOverride Function SendCommand(devrec As AbstractDevice, command As String, repeatCount As Integer) As Boolean
        Public MustOverride Sub HourlyEvent()
        Public MustOverride Sub MidnightEvent()
        Public MustOverride Function AdditionalXml() As String
        Public MustOverride Function MaskedLogCommand(command As String) As String

        Public Overridable Property Port As String
            Get
                Return If(Parameters.ContainsKey("Port"), Parameters("Port"), "")
            End Get
            Set(value As String)
                Parameters("Port") = value
            End Set
        End Property

        ''' <summary>The one port of an IP-based driver.</summary>
        Public Overridable ReadOnly Property PortsList As String
            Get
                Return Port
            End Get
        End Property

        Public Overridable ReadOnly Property DevicesAddressList As String
            Get
                Return String.Join(",", Devices.Select(Function(d) d.Address.Trim))
            End Get
        End Property

    End Class

    Public NotInheritable Class SrvUtil

        Public Shared Property DebugLevel As Integer

        Public Shared Sub LogDebug(message As String)
            Console.WriteLine("DEBUG " & message)
        End Sub

        Public Shared Sub LogError(message As String)
            Console.WriteLine("ERROR " & message)
        End Sub

        Public Shared Function GetDevicesEnumerator(driver As AbstractAdapterDriver) As IEnumerator
            Return driver.Devices.ToArray.GetEnumerator
        End Function

        Public Shared Function ConvertToFahrenheit(celsius As Double) As Double
            Return celsius * 9 / 5 + 32
        End Function

        Public Shared Function ConvertToCentigrade(fahrenheit As Double) As Double
            Return (fahrenheit - 32) * 5 / 9
        End Function

        ''' <summary>Parses "SET heat cool hvacMode fanMode"; -999 leaves a setpoint unchanged.</summary>
        Public Shared Function GetThermostatSettings(command As String) As IThermostatSettings
            Dim word = command.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Return New ThermostatSettings With {
                .HeatSp = Val(word(1)), .CoolSp = Val(word(2)),
                .HvacMode = [Enum].Parse(GetType(EHvacMode), word(3)), .FanMode = [Enum].Parse(GetType(EFanMode), word(4))}
        End Function

    End Class

End Namespace

Namespace EmbeddedAutomation.mHome.Api

    Public Enum ETemperatureScale
        Celsius
        Fahrenheit
    End Enum

    Public Enum EHvacMode
        Off
        Heat_Only
        Cool_Only
        Heat_Cool_Auto
    End Enum

    Public Enum EFanMode
        unknown
        Always_OFF
        Always_On
    End Enum

    Public Interface IThermostatSettings
        Property HeatSp As Double
        Property CoolSp As Double
        Property HvacMode As EHvacMode
        Property FanMode As EFanMode
    End Interface

    Public Class ThermostatSettings
        Implements IThermostatSettings

        Public Property HeatSp As Double Implements IThermostatSettings.HeatSp
        Public Property CoolSp As Double Implements IThermostatSettings.CoolSp
        Public Property HvacMode As EHvacMode Implements IThermostatSettings.HvacMode
        Public Property FanMode As EFanMode Implements IThermostatSettings.FanMode
    End Class

End Namespace
