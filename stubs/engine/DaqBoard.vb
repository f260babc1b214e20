' Stand-in for the lab's DAQ board, a device that can't be had here: it holds the voltage of each of
' its four analog-output channels and writes one console line per update.
Option Strict Off
Option Explicit On

Namespace Global.DaqBoard

    Public Module AnalogOutputs
        Public ReadOnly Voltage(3) As Single

        Public Sub Write(ByVal channel As Integer, ByVal volts As Single)
            Voltage(channel) = volts
            System.Console.WriteLine("AO" & channel & " = " & volts & " V")
        End Sub
    End Module

End Namespace
