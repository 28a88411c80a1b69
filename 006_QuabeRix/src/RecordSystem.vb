''' <summary>
''' Decodes a system record. Byte 0 is a device event code that a shared 256-entry table translates
''' into eRecordEvent, and bytes 1 to 6 hold the event time.
''' </summary>
Public Class RecordSystem
    Inherits Record

    Private Shared mCodeList(-1 + 256) As Record.eRecordEvent

    Public Sub New()

    End Sub

    Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
        ' Slot 0 is 0 only before IniCode runs, because IniCode fills every slot with eEV_Invalid
        ' (255) and never maps code 0. The table is therefore built once, on first use.
        If (mCodeList(0) = 0) Then
            IniCode()
        End If
        Return mCodeList(iIndex)
    End Function

    Private Shared Sub IniCode()

        Dim i As Integer
        For i = 0 To mCodeList.Length - 1
            ' Device codes with no mapping come back as eEV_Invalid.
            mCodeList(i) = eRecordEvent.eEV_Invalid
        Next


        '-----------------集合------------------------------

        mCodeList(1) = eRecordEvent.eSystemRun '1	系统运行
        mCodeList(2) = eRecordEvent.eSystemRestart '2	系统重新启动
        mCodeList(3) = eRecordEvent.eSystemFormat '3	系统初始化
        mCodeList(4) = eRecordEvent.eSystemPrice '4	系统总价错误
        mCodeList(5) = eRecordEvent.eSystemVHigh '5	电源电压过高
        mCodeList(6) = eRecordEvent.eSystemVoltageLow '6	电源欠压
    End Sub

    Public Overrides Sub SetBytes(ByVal iType As Record.eRecordType, ByVal bData() As Byte)
        mRecordData = TryCast(bData.Clone, Byte())
        RecordType = iType
        CheckNull(bData)
        If (Me.IsNULL()) Then
            Return
        End If
        ' A byte index always falls within the 256 slots, and unmapped codes such as 0 or 7 yield
        ' eEV_Invalid.
        EventCode = GetCode(bData(0))
        EventDate = ModDefine.ByteToDateTime(copyOfRange(bData, 1, 6))

    End Sub

    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            Return 8
        End Get
    End Property
End Class
