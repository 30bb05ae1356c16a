''' <summary>
''' Per-device settings: model, name, serial and lamp grid column/row position.
''' </summary>
Public Structure IniParams
    Public Model As String
    Public Name As String
    Public Serial As String
    Public LampGridColRow As Point
End Structure
