' The library's example: output Q0 of a 74HC595 on D2 (data), D3 (clock) and D4 (latch), a TMP36
' on A0 and a DS18B20 on D5; every 10 s it prints what both read and sends the DS18B20's
' reading to OpenEnergyMonitor (emoncms.org).
Imports Microsoft.SPOT
Imports NetduinoMonitoring
Imports SecretLabs.NETMF.Hardware.NetduinoPlus

Module Example
    Sub Main()
        Dim outputs As New MultiOutputPorts.IC(Pins.GPIO_PIN_D2, Pins.GPIO_PIN_D3, Pins.GPIO_PIN_D4)
        outputs.Write(0, True)
        Dim tmp36 As New Temperature.ReadTemperature(Pins.GPIO_PIN_A0)
        tmp36.Start()
        Dim ds18b20 As New TemperatureOneWire.OneWireSensor(Pins.GPIO_PIN_D5)
        ds18b20.Start()
        Do
            Threading.Thread.Sleep(10000)
            Debug.Print("TMP36: " & tmp36.Temperature & " C, DS18B20: " & ds18b20.NowCelcius.ToString("F2") & " C, average " & ds18b20.AveCelcius.ToString("F2") & " C")
            Dim sender As New allProviders.SendToProviders()
            sender.Start(Providers.OpenEnergyMonitor, "temperature:" & ds18b20.NowCelcius.ToString("F2"), "", "API Here")
        Loop
    End Sub
End Module
