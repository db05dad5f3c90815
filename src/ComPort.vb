''' <summary>
''' Plain record of public fields for one serial port and the device on it, such as port name, baud
''' rate, modem flag, device ident, serial and version. It has no behaviour of its own.
''' </summary>
Public Class ComPort
    Public port As String
    Public baud As Integer
    Public modem As Boolean
    Public backup As Boolean
    Public MicroVersion As Double
    Public BootBuildnum As Long
    Public LevelState As Double
    Public DeviceAddress As Long
    Public DeviceCaps As Long
    Public DeviceIdent As Long
    Public DeviceSerial As String
    Public DeviceVersion As Long
    Public MemoryEnabled As Long
    Public MemoryIntervall As Long
    Public MemoryUnused As Long
    Public OperationDays As Long
    Public Abgleichnummer As Long
    Public Flags As Long
    Public ProtocolSelect As Long
    Public InputFlags As Long
End Class
