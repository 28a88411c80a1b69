' Decodes an 8-byte button record: the door number from byte 0, the event time from the bytes
' starting at offset 1, and the event kind from byte 7. Raw code bytes 1 to 5 map to button events
' through a shared table that is filled on first lookup. Every other byte value maps to
' eEV_Invalid.
Namespace FC8900

Public Class FC8900Record_ButtonRecord
    Inherits Record
#Region "字段"
    Private Shared mCodeList(255) As eRecordEvent
#End Region
#Region "推断"
    Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
        ' A zero in slot 0 means IniCode has not filled the table yet.
        If mCodeList(0) = 0 Then
            IniCode()
        End If
        Return mCodeList(iIndex)
    End Function
    Private Shared Sub IniCode()

        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = eRecordEvent.eEV_Invalid
        Next
        mCodeList(1) = eRecordEvent.eButton
        mCodeList(2) = eRecordEvent.eButtonTimeInvalid
        mCodeList(3) = eRecordEvent.eButtonLocked
        mCodeList(4) = eRecordEvent.eButtonControlExpire
        mCodeList(5) = eRecordEvent.eButtonInvalid_Interlock

    End Sub
#End Region
#Region "公开方法"
    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        mRecordData = TryCast(bData.Clone, Byte())
        RecordType = iType
        CheckNull(bData)
        If IsNULL() Then
            Exit Sub
        End If


        DoorNum = bData(0)
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 1, 6))
        EventCode = GetCode(bData(7))
    End Sub

#End Region
#Region "受保护属性或方法"
    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            Return 8
        End Get
    End Property
#End Region

End Class
End Namespace
