''' <summary>
''' Decodes a 16-byte record: it keeps a copy of the raw bytes and the type, then, unless the data
''' is null, reads an ASCII serial from bytes 0–7, a 3-byte number from bytes 8–10, a date from
''' bytes 11–14 and the event code from byte 15.
''' </summary>
Public Class AutoTestRecord
    Inherits Record


    Public Property SN As String
    Public Property MACNum As Integer

    Public Overrides Sub SetBytes(iType As eRecordType, bData() As Byte)
        mRecordData = bData.Clone
        RecordType = iType
        CheckNull(bData)
        If IsNULL() Then Exit Sub
        SN = ASCII.GetString(bData.Copy(0, 8))
        MACNum = bData.ToInt32(8, 3)
        EventDate = BitToDateTime(bData.Copy(11, 4))
        EventCode = bData(15)
    End Sub
    Public Overrides ReadOnly Property DataLen As Integer
        Get
            Return 16
        End Get
    End Property
End Class
