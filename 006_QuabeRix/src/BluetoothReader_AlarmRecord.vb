''' <summary>
''' Decodes an 8-byte alarm record. Byte 0 gives both the door number and the reader type, six bytes
''' from offset 1 give the time, and byte 7 is looked up in a shared 256-entry table of alarm codes;
''' codes that are not mapped decode as &amp;HFF.
''' </summary>
Public Class BluetoothReader_AlarmRecord
	Inherits Record

	Private Shared mCodeList(255) As eRecordEvent

	Private Shared Function GetCode(ByVal iIndex As Integer) As eRecordEvent
		' Index 0 is never mapped, so after IniCode it holds &HFF instead of 0, and the table is
		' built only once.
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

		mCodeList(&H4) = eRecordEvent.eAlarmInvalidCard
		mCodeList(&H14) = eRecordEvent.eAlarmInvalidCardClose
		mCodeList(&H24) = eRecordEvent.eAlarmInvalidCardSoftwortClose

		mCodeList(&H9) = eRecordEvent.eAlarmBalcklist
		mCodeList(&H19) = eRecordEvent.eAlarmBalcklistClose
		mCodeList(&H29) = eRecordEvent.eAlarmBalcklistSoftwortClose
	End Sub

	Public Overrides Sub SetBytes(ByVal iType As eRecordType, ByVal bData() As Byte)
		mRecordData = CType(bData.Clone, Byte())
		RecordType = iType
		CheckNull(bData)
		If IsNULL() Then
			Return
		End If

		'门号也就是阅读器类型
		DoorNum = bData(0)
		ReaderType = bData(0)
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
