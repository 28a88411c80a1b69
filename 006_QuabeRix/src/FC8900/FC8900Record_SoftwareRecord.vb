' Decodes an 8-byte record of door commands issued by software, buttons and alarm locking. It
' reads the door number from byte 0, the time from the bytes starting at offset 1, and the event
' from byte 7. The code byte indexes a shared 256-entry table, which IniCode fills the first time
' GetCode finds slot 0 still zero. Codes 1 to 14 have events, and every other value gives
' eEV_Invalid.
Namespace FC8900
Public Class FC8900Record_SoftwareRecord
    Inherits Record
#Region "字段"
    Private Shared mCodeList(255) As eRecordEvent
#End Region
#Region "推断"
    Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
        If mCodeList(0) = 0 Then
            IniCode()
        End If
        Return mCodeList(iIndex)
    End Function
    Private Shared Sub IniCode()
        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = eRecordEvent.eEV_Invalid
        Next
        mCodeList(1) = eRecordEvent.eSoftwareOpen
        mCodeList(2) = eRecordEvent.eSoftwareClose
        mCodeList(3) = eRecordEvent.eSoftwareHoldOpen
        mCodeList(4) = eRecordEvent.eSoftwareAutoHoldOpen
        mCodeList(5) = eRecordEvent.eSoftwareAutoClosed
        mCodeList(6) = eRecordEvent.eButtonHoldOpen
        mCodeList(7) = eRecordEvent.eButtonHoldClose
        mCodeList(8) = eRecordEvent.eSoftwareLocked
        mCodeList(9) = eRecordEvent.eSoftwareUnlocked
        mCodeList(10) = eRecordEvent.eSoftwareAutoLocked
        mCodeList(11) = eRecordEvent.eSoftwareAutoUnlocked
        mCodeList(12) = eRecordEvent.eAlarmLocked
        mCodeList(13) = eRecordEvent.eAlarmUnlocked
        mCodeList(14) = eRecordEvent.eSoftwareOpenInvalid_Interlock
    End Sub
#End Region
#Region "公开方法"
    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        ' The raw bytes are cloned before the null check, so even a null record keeps its original
        ' data.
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
