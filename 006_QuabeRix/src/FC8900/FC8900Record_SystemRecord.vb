' Decodes an 8-byte system record covering restart, power, temperature, reader wiring and network
' events. Unlike the door records, the event code sits in byte 0, with the time in the bytes from
' offset 1. Code bytes 1 to 14 map through a shared table filled on first lookup, and all other
' values give eEV_Invalid.
Namespace FC8900
Public Class FC8900Record_SystemRecord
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
        mCodeList(1) = eRecordEvent.eSystemRun
        mCodeList(2) = eRecordEvent.eSystemRestart
        mCodeList(3) = eRecordEvent.eSystemFormat
        mCodeList(4) = eRecordEvent.eSystemTemperatureHigh
        mCodeList(5) = eRecordEvent.eSystemUPS
        mCodeList(6) = eRecordEvent.eSystemTemperatureFault
        mCodeList(7) = eRecordEvent.eSystemVoltageLow
        mCodeList(8) = eRecordEvent.eSystemVHigh
        mCodeList(9) = eRecordEvent.eSystemReaderLineReverse
        mCodeList(10) = eRecordEvent.eSystemReaderLineError
        mCodeList(11) = eRecordEvent.eSystemReaderInvalid
        mCodeList(12) = eRecordEvent.eSystemVRecover
        mCodeList(13) = eRecordEvent.eLANDiscon
        mCodeList(14) = eRecordEvent.eLANRecover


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

        ' No door byte is read, and DoorNum is fixed at 255 for every system record.
        DoorNum = 255
        EventCode = GetCode(bData(0))
        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 1, 6))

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
