''' <summary>
''' Holds a door bit mask and a password, and converts both to and from the 5-byte block that
''' DataLen reports. Byte 0 carries the door bits and bytes 1 to 4 carry the password as eight hex
''' digits padded with F. SetBytes and GetBytes are the two directions of that block. Only the
''' Password setter applies the IsNum check, so SetBytes can store any text it decodes.
''' </summary>
Public Class DoorPassword
    Implements IComparable(Of DoorPassword)
    Implements INData

    Protected mPassword As String
    Protected mDoor As New BitArray(8, False)

    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            mPassword = value
            If Not ModTool.IsNum(mPassword) Then
                mPassword = String.Empty
            End If
        End Set
    End Property

    Public Property Door() As BitArray
        Get
            Return mDoor
        End Get
        Set(ByVal value As BitArray)
            mDoor = value
        End Set
    End Property

    Public Function DoorIsNull() As Boolean
        ' Only bits 0 to 3 are tested, so bits 4 to 7 never make a door count as set.
        For i As Integer = 0 To 3
            If mDoor(i) = True Then
                Return False
            End If
        Next
        Return True
    End Function
    Public ReadOnly Property DataLen As Integer Implements QuabeRix.INData.DataLen
        Get
            Return 5
        End Get
    End Property

    Public Sub SetBytes(bData() As Byte) Implements QuabeRix.INData.SetBytes
        mDoor = New BitArray(New Byte() {bData(0)})
        Dim sPassword As String = ByteToHex(copyOfRange(bData, 1, 4))
        ' Every F is dropped, not just the padding: if ByteToHex yields 1234FFFF, the password
        ' becomes 1234.
        sPassword = sPassword.Replace("F", String.Empty)
        mPassword = sPassword


    End Sub

    Public Function GetBytes() As Byte() Implements QuabeRix.INData.GetBytes
        Dim bRet(-1 + 1) As Byte
        Dim sPassword As String = mPassword

        If sPassword = String.Empty Then
            sPassword = New String("F"c, 4 * 2)
        End If
        sPassword = CheckHexLen(sPassword, 4 * 2)

        ' mDoor must hold at most 8 bits to fit this one-byte array; the default 8-bit mask fills
        ' it exactly.
        mDoor.CopyTo(bRet, 0)
        Dim aRet As New List(Of Byte)(5)

        aRet.Add(bRet(0))
        aRet.AddRange(HexToByte(sPassword))

        Return aRet.ToArray
    End Function

    Public Function CompareTo(ByVal other As DoorPassword) As Integer Implements System.IComparable(Of DoorPassword).CompareTo
        Return mPassword.CompareTo(other.mPassword)
    End Function
End Class
