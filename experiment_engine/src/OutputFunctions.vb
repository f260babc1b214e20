Option Strict Off
Option Explicit On

''' <summary>
''' Drives the four analog-output channels (AO0..AO3) of the lab's DAQ board.
''' </summary>
Public Module OutputFunctions

    ''' <summary>
    ''' Sets each of the four channels, 0 to 3, to 0. The AO0Update to AO3Update subs below each
    ''' write to one of these channels by its fixed index and pass the value straight to the board.
    ''' </summary>
    Public Sub ResetAO()
        For channel As Integer = 0 To 3
            DaqBoard.AnalogOutputs.Write(channel, 0)
        Next
    End Sub

    Public Sub AO0Update(ByVal value As Single)
        DaqBoard.AnalogOutputs.Write(0, value)
    End Sub

    Public Sub AO1Update(ByVal value As Single)
        DaqBoard.AnalogOutputs.Write(1, value)
    End Sub

    Public Sub AO2Update(ByVal value As Single)
        DaqBoard.AnalogOutputs.Write(2, value)
    End Sub

    Public Sub AO3Update(ByVal value As Single)
        DaqBoard.AnalogOutputs.Write(3, value)
    End Sub

End Module
