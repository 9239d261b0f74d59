Public Structure userType
    ' This structure defines the user preferences

    Dim enable As Byte
    ''' <summary>
    ''' These arrays start as Nothing until sized; copies of the structure share the same arrays.
    ''' </summary>
    Dim channelArray() As Short                 ' link to 4 z1c channels
    Dim typeArray() As Short                    ' link to two types of a module (tap for lines, spur for equipment)
    Dim channel As Byte
    Dim type As Byte
    Dim channelFormat As String
    Dim typeFormat As String
    Dim nameArray() As Byte
    Dim nameString As String

End Structure

Public Structure windowType
    ' window location and size

    Dim top As Integer
    Dim left As Integer
    Dim width As Integer
    Dim height As Integer
    Dim open As Boolean
    Dim windowState As Integer

End Structure
