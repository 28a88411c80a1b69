' Declares an object that is set from bytes and read back as bytes.
Option Explicit On

Public Interface INData
    Sub SetBytes(bData As Byte())
    Function GetBytes() As Byte()
    ReadOnly Property DataLen As Integer
End Interface
