' Decodes a 13-byte card or password record. SetBytes first translates the code byte at offset 12,
' and an unmapped code marks the record null and stops. For a mapped code, mPWDCode decides
' whether the four identity bytes start at offset 0 (password, IsPassword True) or at offset 1
' (card). The time is then read from offset 5, and the combined door/reader byte at offset 11 is
' split into door number and reader type. A zero card value, or a door byte outside 1 to 8, also
' marks the record null.
Namespace FC8900
Public Class FC8900Record_CardRecord
    Inherits Record

#Region "字段"
    Private Shared mCodeList(255) As eRecordEvent
    ''' <summary>
    ''' Flag table filled by IniCode, where 1 marks codes whose identity bytes begin at offset 0. It
    ''' is indexed by the translated EventCode value, not by the raw byte.
    ''' </summary>
    Private Shared mPWDCode(255) As Byte
    Private mIsPassword As Boolean
#End Region
#Region "属性"
    Public ReadOnly Property IsPassword() As Boolean
        Get
            Return mIsPassword
        End Get
    End Property

#End Region

#Region "推断"
    Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
        ' Both shared tables are filled together on the first lookup, which is detected by slot 0
        ' still being zero.
        If mCodeList(0) = 0 Then
            IniCode()
        End If
        Return mCodeList(iIndex)
    End Function
    Private Shared Sub IniCode()

        For i As Integer = 0 To mCodeList.Length - 1
            mCodeList(i) = eRecordEvent.eEV_Invalid
        Next
        mCodeList(1) = eRecordEvent.eCardOpen
        mCodeList(2) = eRecordEvent.ePasswordOpen
        mCodeList(3) = eRecordEvent.eCardAndPasswordOpen
        mCodeList(4) = eRecordEvent.eInputCardOpen
        mCodeList(5) = eRecordEvent.eFirstCardOpen
        mCodeList(6) = eRecordEvent.eCardHoldOpen
        mCodeList(7) = eRecordEvent.eMuchCardOpen
        mCodeList(8) = eRecordEvent.eCardRepeat
        mCodeList(9) = eRecordEvent.eCardExpire
        mCodeList(10) = eRecordEvent.eCardTimeGroupExpire
        mCodeList(11) = eRecordEvent.eHolidayInvalid
        mCodeList(12) = eRecordEvent.eCardInvalid
        mCodeList(13) = eRecordEvent.ePatrolCard
        mCodeList(14) = eRecordEvent.eProbeLocked
        mCodeList(15) = eRecordEvent.eCardOpenCountInvalid
        mCodeList(16) = eRecordEvent.eSlipInto
        mCodeList(17) = eRecordEvent.ePasswordError
        mCodeList(18) = eRecordEvent.eCardPasswordError
        mCodeList(19) = eRecordEvent.eCardLocked
        mCodeList(20) = eRecordEvent.eLockedPassword
        mCodeList(21) = eRecordEvent.eFirstCardInvalid
        mCodeList(22) = eRecordEvent.eCardLose
        mCodeList(23) = eRecordEvent.eCardBlacklist
        mCodeList(24) = eRecordEvent.ePeopleFull
        mCodeList(25) = eRecordEvent.eOpenAntiTheft_Card
        mCodeList(26) = eRecordEvent.eCloseAntiTheft_Card
        mCodeList(27) = eRecordEvent.eOpenAntiTheft_PWD
        mCodeList(28) = eRecordEvent.eCloseAntiTheft_PWD
        mCodeList(29) = eRecordEvent.eInterlockCardInvalid
        mCodeList(30) = eRecordEvent.eInterlockPasswordInvalid
        mCodeList(31) = eRecordEvent.eCardRegFree
        mCodeList(32) = eRecordEvent.eMuchCardWait
        mCodeList(33) = eRecordEvent.eMuchCardError
        mCodeList(34) = eRecordEvent.eMuchCard
        mCodeList(35) = eRecordEvent.eFirstCardTimeInvalid
        mCodeList(36) = eRecordEvent.eForbidCard
        mCodeList(37) = eRecordEvent.eForbidPassword
        mCodeList(38) = eRecordEvent.eWaitEnterRequest
        mCodeList(39) = eRecordEvent.eWaitExitRequest
        mCodeList(40) = eRecordEvent.eWaitManager
        mCodeList(41) = eRecordEvent.eWaitCustomer
        mCodeList(42) = eRecordEvent.eFirstCardPasswordInvalid
        mCodeList(43) = eRecordEvent.eControlInvalid_Card

        mCodeList(44) = eRecordEvent.eControlInvalid_PWD
        mCodeList(45) = eRecordEvent.eCardImminentInvalid
        mCodeList(46) = eRecordEvent.eAreaCheckRepeatInoutOffline
        mCodeList(47) = eRecordEvent.eArealinkageLockOffline
        mCodeList(48) = eRecordEvent.eAreaCheckRepeatInout
        mCodeList(49) = eRecordEvent.eArealinkageLock

        mPWDCode(12) = 1
        mPWDCode(27) = 1
        mPWDCode(30) = 1
        mPWDCode(37) = 1
        mPWDCode(38) = 1
        mPWDCode(40) = 1
        mPWDCode(45) = 1
        mPWDCode(47) = 1
        mPWDCode(52) = 1
        mPWDCode(54) = 1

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

        mIsPassword = False
        EventCode = GetCode(bData(12))

        Select Case EventCode
            Case eRecordEvent.eEV_Invalid
                ' Exits before the card, date and door are read, so those properties are not set
                ' from this data.
                mRecordNULL = True
                Exit Sub
        End Select

        If mPWDCode(EventCode) = 1 Then
            Card = ModTool.ByteToInt32(bData, 0, 4)
            mIsPassword = True
        Else
            Card = ModTool.ByteToInt32(bData, 1, 4)
            mIsPassword = False
        End If

        EventDate = ModDefine.ByteToDateTime(ModTool.copyOfRange(bData, 5, 6))

        Dim iDoorNum As Byte = bData(11)

        ' Values 1 to 8 pack door and reader together: odd values are reader 1 and even values are
        ' reader 2 of the same door. For example, 5 gives reader 1 and door (5-1)/2+1 = 3, and 6
        ' gives reader 2 and door (6-2)/2+1 = 3.
        If iDoorNum > 0 And iDoorNum < 9 Then
            If (iDoorNum Mod 2 = 1) Then
                ReaderType = 1
            Else
                ReaderType = 2
            End If
            iDoorNum = iDoorNum - ReaderType
            ' After subtracting the reader type the value is always even, so this halving is
            ' exact.
            iDoorNum = iDoorNum / 2
            iDoorNum = iDoorNum + 1
            DoorNum = iDoorNum
        Else
            DoorNum = 0
        End If
        ' A zero card number or door number discards the record even though its event code was
        ' valid.
        If Card = 0 Or DoorNum = 0 Then
            mRecordNULL = True
        End If

    End Sub

#End Region
#Region "受保护属性或方法"
    Public Overrides ReadOnly Property DataLen() As Integer
        Get
            ' Twelve data bytes plus the code byte at offset 12.
            Return 13
        End Get
    End Property
#End Region


End Class
End Namespace
