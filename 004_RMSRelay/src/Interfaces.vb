' Defines a radio contract: initialize its serial port for a parent, set a center frequency, and
' close.
Imports System.IO.Ports

Module Interfaces
    Interface IRadio
        Function InitializeSerialPort(ByRef objParent As HFInterface) As Boolean
        Function SetParameters(intCenterFrequency As Integer) As Boolean
        Sub Close()
    End Interface
End Module
