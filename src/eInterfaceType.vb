''' <summary>
''' Transport kinds, reported by each clComInterface subclass through InterfaceType.
''' </summary>
Public Enum eInterfaceType

    Dummy = 0
    UDP = 1
    TCP = 2
    SerialPort = 3
    HID = 4
End Enum
