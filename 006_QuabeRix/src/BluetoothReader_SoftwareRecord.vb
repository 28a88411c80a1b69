''' <summary>
''' Decodes an 8-byte software-control record: the door number at byte 0, six time bytes from offset
''' 1, and a code at byte 7. The code table maps software open, close, hold and lock codes, plus
''' button hold and alarm lock codes, to eRecordEvent.
''' </summary>
Public Class BluetoothReader_SoftwareRecord
	Inherits Record

	Private Shared mCodeList(255) As eRecordEvent

	Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
		If mCodeList(0) = 0 Then
			IniCode()
		End If

		Return mCodeList(iIndex)
	End Function

	Private Shared Sub IniCode()
		Dim i As Integer
		For i = 0 To mCodeList.Length - 1
			mCodeList(i) = CType(&HFF, eRecordEvent)
		Next

		mCodeList(&H1) = eRecordEvent.eSoftwareOpen
		mCodeList(&H2) = eRecordEvent.eSoftwareClose
		mCodeList(&H3) = eRecordEvent.eSoftwareHoldOpen
		mCodeList(&H6) = eRecordEvent.eButtonHoldOpen
		mCodeList(&H7) = eRecordEvent.eButtonHoldClose
		mCodeList(&H8) = eRecordEvent.eSoftwareLocked
		mCodeList(&H9) = eRecordEvent.eSoftwareUnlocked
		mCodeList(&HC) = eRecordEvent.eAlarmLocked
		mCodeList(&HD) = eRecordEvent.eAlarmUnlocked
	End Sub

	Public Overrides Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
		' The raw bytes are copied and the type is set before the empty check, so both are kept
		' even on the early return.
		mRecordData = CType(bData.Clone, Byte())
		RecordType = iType
		CheckNull(bData)
		If IsNULL() Then
			Return
		End If

		'门号
		DoorNum = bData(0)
		'时间
		EventDate = ByteToDateTime(copyOfRange(bData, 1, 6))
		'事件代码
		EventCode = GetCode(bData(7))
	End Sub

	Public Overrides ReadOnly Property DataLen() As Integer
		Get
			Return 8
		End Get
	End Property
End Class
