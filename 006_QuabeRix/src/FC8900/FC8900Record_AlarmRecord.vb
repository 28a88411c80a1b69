' Decodes an 8-byte alarm record from an FC8900 controller into door number, reader type, event
' time and alarm event. SetBytes keeps a cloned copy of the raw bytes and stops if CheckNull and
' IsNULL report the data as null. Otherwise it reads byte 0, the date bytes from offset 1 and the
' code byte at offset 7. GetCode translates that code byte through a shared 256-slot table, which
' IniCode fills on first use.
Namespace FC8900
Public Class FC8900Record_AlarmRecord
    Inherits Record
#Region "字段"
    ''' <summary>
    ''' Shared by all instances and indexed by the raw code byte, so every byte value from 0 to 255
    ''' is a valid index.
    ''' </summary>
    Private Shared mCodeList(255) As eRecordEvent
#End Region
#Region "推断"
    Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
        ' If slot 0 still holds zero, the default for a new array, the table is taken as not yet
        ' filled.
        If mCodeList(0) = 0 Then IniCode()
        Return mCodeList(iIndex)
    End Function
    Private Shared Sub IniCode()
        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = eRecordEvent.eEV_Invalid
        Next

        '开始
        mCodeList(1) = eRecordEvent.eAlarmLockPicking

        ' Each close code is 16 above its start code, and each software-close code is 32 above it.
        ' For fire these are 3, 19 and 35. Code 6 has neither, so 22 and 38 stay eEV_Invalid.
        mCodeList(17) = eRecordEvent.eAlarmLockPickingClose
        mCodeList(33) = eRecordEvent.eAlarmLockPickingSoftwortClose

        mCodeList(2) = eRecordEvent.eAlarmBandit
        mCodeList(18) = eRecordEvent.eAlarmBanditClose
        mCodeList(34) = eRecordEvent.eAlarmBanditSoftwortClose

        mCodeList(3) = eRecordEvent.eAlarmFire
        mCodeList(19) = eRecordEvent.eAlarmFireClose
        mCodeList(35) = eRecordEvent.eAlarmFireSoftwortClose

        mCodeList(4) = eRecordEvent.eAlarmInvalidCard
        mCodeList(20) = eRecordEvent.eAlarmInvalidCardClose
        mCodeList(36) = eRecordEvent.eAlarmInvalidCardSoftwortClose

        mCodeList(5) = eRecordEvent.eAlarmKidnap
        mCodeList(21) = eRecordEvent.eAlarmKidnapClose
        mCodeList(37) = eRecordEvent.eAlarmKidnapSoftwortClose
        '没有结束
        mCodeList(6) = eRecordEvent.eAlarmFireSoftwort

        mCodeList(7) = eRecordEvent.eAlarmSmog
        mCodeList(23) = eRecordEvent.eAlarmSmogClose
        mCodeList(39) = eRecordEvent.eAlarmSmogSoftwortClose

        mCodeList(8) = eRecordEvent.eAlarmTheft
        mCodeList(24) = eRecordEvent.eAlarmTheftClose
        mCodeList(40) = eRecordEvent.eAlarmTheftSoftwortClose

        mCodeList(9) = eRecordEvent.eAlarmBalcklist
        mCodeList(25) = eRecordEvent.eAlarmBalcklistClose
        mCodeList(41) = eRecordEvent.eAlarmBalcklistSoftwortClose

        mCodeList(10) = eRecordEvent.eAlarmNoClosed
        mCodeList(26) = eRecordEvent.eAlarmNoClosedClose
        mCodeList(42) = eRecordEvent.eAlarmNoClosedSoftwortClose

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
        ReaderType = bData(0)
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 1, 6))
        ' An unmapped byte yields eEV_Invalid, but the record is not marked null for it.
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
